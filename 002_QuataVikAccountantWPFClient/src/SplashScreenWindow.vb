' Splash screen control: it sets the thread culture from settings, loads a splash image chosen by
' localization, starts the looping "ChangeImage" storyboard and shows the version text. A handler
' on the "board" storyboard's Completed event detaches itself the first time it runs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports QuataVik.Core
Imports QuataVik.Core.UI

Partial Public Class SplashScreenWindow
    Inherits UserControl

    Public Sub New()
        ' Этот вызов является обязательным.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        SettingsHelper.SetCurrentThreadCulture(QuataVik.Core.UI.Settings.GetCurrentCultureName(False))
        Image.Source = SplashScreen()
        AddHandler CType(board, Storyboard).Completed, New EventHandler(AddressOf OnAnimationCompleted)
        Dim sb = CType(Me.Resources("ChangeImage"), Storyboard)
        ' With Forever repetition this storyboard never finishes, so it has no Completed event.
        sb.RepeatBehavior = System.Windows.Media.Animation.RepeatBehavior.Forever
        sb.Begin()
        AppInfo.Text = QuataVik.Core.Resources.Version & " " & SettingsHelper.AppVesion
    End Sub

    Private Sub OnAnimationCompleted(ByVal sender As Object, ByVal e As EventArgs)
        ' The handler unsubscribes itself, so it runs at most once.
        RemoveHandler CType(board, Storyboard).Completed, AddressOf OnAnimationCompleted
    End Sub

    Private Function SplashScreen() As ImageSource
        Dim bi = New BitmapImage()
        Dim uriS As String
        ' Georgia localization gets the GE image, and every other localization gets the default
        ' image.
        If SettingsHelper.Localization = Localizations.Georgia Then
            uriS = SettingsHelper.CreateAppImageUri("SplashScreenGE.png", "SplashScreen/")
        Else
            uriS = SettingsHelper.CreateAppImageUri("SplashScreen.png", "SplashScreen/")
        End If
        ' UriSource is assigned between BeginInit and EndInit, and the image loads once EndInit is
        ' called.
        bi.BeginInit()
        bi.UriSource = New Uri(uriS)
        bi.EndInit()
        Return bi
    End Function

End Class
