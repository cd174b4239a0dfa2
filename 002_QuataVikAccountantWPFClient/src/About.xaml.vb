' Code-behind for a dialog window: the constructor fills the info and version text, labels the
' close button, copies the font family and size from the hosting environment and makes that
' environment its owner. A bare Escape key closes it, and SplashScreen loads a Georgia-specific or
' default image.
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core
Imports QuataVik.Core.UI

Public Class About
    Public Sub New()
        InitializeComponent()

        Info.Text = GetKeyInfo
        AppInfo.Text = QuataVik.Core.Resources.Version + " " + SettingsHelper.AppVesion

        btnClose.Content = QuataVik.Core.Resources.Close
        btnClose.HorizontalAlignment = HorizontalAlignment.Left

        FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily(False))
        ' The hosting environment is cast to a WPF Control to read its FontSize; the cast throws
        ' if it is not one.
        FontSize = CType(Settings.HostingEnvironment(), System.Windows.Controls.Control).FontSize
        Owner = Settings.HostingEnvironment()

    End Sub

    Private Sub About_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Escape combined with Shift, Ctrl or Alt is ignored.
        If Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Input.Key.Escape Then
            Close()
        End If
    End Sub


    Public ReadOnly Property SplashScreen() As System.Windows.Media.ImageSource
        Get
            Dim bi As New System.Windows.Media.Imaging.BitmapImage
            Dim splashScreenImagePath As String
            If SettingsHelper.Localization = Localizations.Georgia Then
                splashScreenImagePath = SettingsHelper.CreateAppImageUri("SplashScreenGE.png", "SplashScreen/")
            Else
                splashScreenImagePath = SettingsHelper.CreateAppImageUri("SplashScreen.png", "SplashScreen/")
            End If
            bi.BeginInit()
            bi.UriSource = New Uri(splashScreenImagePath)
            bi.EndInit()
            Return bi
        End Get
    End Property

End Class
