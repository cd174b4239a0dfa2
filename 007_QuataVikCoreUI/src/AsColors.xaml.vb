' A dialog that wraps a DevExpress ColorEdit. It takes its default color from the hosting
' environment's user color when it loads. Each color change is written back to that setting, and
' the window then hides.
Imports System.Windows
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors

Public Class AsColors

    ''' <summary>
    ''' This stays False until Loaded has run, so a color change raised before then hides the window
    ''' but leaves DialogResult unset.
    ''' </summary>
    Private MeLoaded As Boolean = False
    Public Property ColorBrush As SolidColorBrush
        Get
            ' The getter builds a new brush on each read, so changing the returned brush never
            ' alters the chooser.
            Return New SolidColorBrush(ColorChooser.Color)
        End Get
        Set(value As SolidColorBrush)
            ColorChooser.Color = value.Color
        End Set
    End Property

    Private Sub AsColors_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Title = QuataVik.Core.Resources.Color
        ColorChooser.DefaultColor = Settings.HostingEnvironment.UserColor.Color
        MeLoaded = True
    End Sub

    Private Sub ColorChooser_ColorChanged(sender As Object, e As RoutedEventArgs) Handles InnerColorChooser.ColorChanged
        Settings.HostingEnvironment.UserColor.Color = ColorChooser.Color
        If MeLoaded Then
            Me.DialogResult = True
        End If
        Me.Hide()
    End Sub

    Public ReadOnly Property ColorChooser As ColorEdit
        Get
            Return InnerColorChooser
        End Get
    End Property

    Private Sub AsColors_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

    End Sub
End Class
