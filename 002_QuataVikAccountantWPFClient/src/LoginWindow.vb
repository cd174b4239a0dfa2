''' <summary>
''' Supplies the login picture by building an application image URI for LoginImage.png.
''' </summary>
Public Class LoginWindow
    Inherits Global.QuataVik.Core.UI.LoginWindowBase

    Protected Overrides Function ImageURI() As String
        Return Core.SettingsHelper.CreateAppImageUri("LoginImage.png", "")
    End Function

End Class
