' Shows a welcome, thank-you or banner web page, chosen by culture and login count when the window
' loads; the window is owned by the hosting environment. English resources are used only for the
' EN-US culture, and the Ge resources for every other culture. LoginQty selects welcome or
' thank-you, and ShowOnlyFBThankYouWindow switches to the banner page instead. If navigating to a
' welcome or thank-you page throws, a packaged PNG is shown in place of the browser.
Option Explicit On

Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.Native

Public Class RallenoContact
    ''' <summary>
    ''' Each welcome and thank-you page has a matching PNG, used when the browser cannot navigate.
    ''' </summary>
    Private AS_URI_WelcomeEn As New System.Uri("http://www.product-welcome.example/welcome/en_welcome_acc_demo.html")
    Private AS_URI_ThanksEn As New System.Uri("http://www.product-welcome.example/welcome/en_thanks_acc_demo.html")
    Private AS_URI_WelcomeGe As New System.Uri("http://www.product-welcome.example/welcome/ge_welcome_acc_demo.html")
    Private AS_URI_ThanksGe As New System.Uri("http://www.product-welcome.example/welcome/ge_thanks_acc_demo.html")
    Private AS_Png_WelcomeEn As String = "pack://application:,,,/Images/Logo/Welcome_EN_acc_demo.PNG"
    Private AS_Png_ThanksEn As String = "pack://application:,,,/Images/Logo/Thanks_EN_acc_demo.PNG"
    Private AS_Png_MarketFreeEn As String = "pack://application:,,,/Images/Logo/MP_GE_FREE EN.PNG"
    Private AS_Png_WelcomeGe As String = "pack://application:,,,/Images/Logo/Welcome_GE_acc_demo.PNG"
    Private AS_Png_ThanksGe As String = "pack://application:,,,/Images/Logo/Thanks_GE_acc_demo.PNG"
    Private AS_Png_MarketFreeGe As String = "pack://application:,,,/Images/Logo/MP_GE_FREE GE.PNG"
    Private AS_URI_FBThanksEn As New System.Uri("http://www.vendor-banners.example/banners/fb_banner_en.html")
    Private AS_URI_FBThanksGE As New System.Uri("http://www.vendor-banners.example/banners/fb_banner_ge.html")
    Private AS_Uri As System.Uri
    Private AS_Png As String = ""
    Public Property LoginQty As Integer = 0
    Public Property ShowOnlyMarketPlaceAdds As Boolean = False
    Public Property ShowOnlyFBThankYouWindow As Boolean = False
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Owner = Settings.HostingEnvironment()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        ' ShowDialog returns True to the caller when the window is closed with this button.
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub RallenoContact_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Makes a named part of the DXWindow visible. The part is found by the string name of an
        ' OtherParts enum value.
        Dim MyElement = LayoutHelper.FindElementByName(Me, CType(2, DXWindow.OtherParts).ToString())
        MyElement.SetValue(System.Windows.UIElement.VisibilityProperty, System.Windows.Visibility.Visible)
        ' Banner mode navigates and returns before the welcome/thanks choice. It sits outside the
        ' Try, so it has no image fallback and a navigation exception here propagates.
        If ShowOnlyFBThankYouWindow = True Then
            ' The culture name is upper-cased, so "en-US" matches. Any other culture, including
            ' other English ones such as en-GB, gets the Ge resources.
            If UCase(Settings.GetCurrentCultureName(False)) = "EN-US" Then
                AS_Uri = AS_URI_FBThanksEn
            Else
                AS_Uri = AS_URI_FBThanksGE
            End If
            Me.WB.Source = AS_Uri
            Me.WB.Navigate(AS_Uri)
            Exit Sub
        End If
        If UCase(Settings.GetCurrentCultureName(False)) = "EN-US" Then
            ' LoginQty 0 or 1 shows the welcome page; 2 or more shows the thank-you page.
            If LoginQty <= 1 Then
                AS_Uri = AS_URI_WelcomeEn
                AS_Png = AS_Png_WelcomeEn
            Else
                AS_Uri = AS_URI_ThanksEn
                AS_Png = AS_Png_ThanksEn
            End If
        Else
            If LoginQty <= 1 Then
                AS_Uri = AS_URI_WelcomeGe
                AS_Png = AS_Png_WelcomeGe
            Else
                AS_Uri = AS_URI_ThanksGe
                AS_Png = AS_Png_ThanksGe
            End If
        End If
        Try
            Me.WB.Source = AS_Uri
            Me.WB.Navigate(AS_Uri)
        Catch ex As Exception
            ' The browser is hidden and the PNG chosen alongside the page above is shown instead.
            WB.Visibility = System.Windows.Visibility.Hidden
            Img.Source = New System.Windows.Media.ImageSourceConverter().ConvertFromString(AS_Png)
            Img.Visibility = System.Windows.Visibility.Visible
        End Try
    End Sub
End Class
