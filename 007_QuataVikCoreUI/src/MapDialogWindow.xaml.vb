' Hosts a MapControlExt in a dialog owned by the given window, or by Settings.HostingEnvironment
' when none is passed. On the first activation it zooms once to fit the stored items. The OK
' button sets DialogResult if it is still unset, and otherwise just closes.
Imports System.Windows

Public Class MapDialogWindow
    Public MapControl As MapControlExt

    Sub New(ByVal Owner As Window)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Title = Core.Resources.Map
        MapControl = New MapControlExt
        DocPanel.Children.Add(MapControl)
        If Owner Is Nothing Then
            Me.Owner = Settings.HostingEnvironment
        Else
            Me.Owner = Owner
        End If
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        firstActivated = True
    End Sub

    ''' <summary>
    ''' Set in the constructor and cleared on the first activation, so the zoom-to-fit below runs at
    ''' most once.
    ''' </summary>
    Dim firstActivated As Boolean
    Private Sub MapDialogWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If firstActivated Then
            ' Fitting runs only when there are two or more items.
            If MapControl.Storage.Items.Count > 1 Then
                MapControl.ZoomToFit(MapControl.Storage.Items, 0.3)
            End If
            firstActivated = False
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If IsNothing(DialogResult) Then
            DialogResult = True
        Else
            Close()
        End If
    End Sub
End Class
