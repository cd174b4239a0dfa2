' Checks whether four online service addresses respond and shows a status icon beside each, then
' fetches an application token and displays its claims. The window's hyperlinks carry the
' addresses, so the text shown and the URL probed are the same value. Each address is probed in
' turn by CheckOnlineServicesInner, which reports success as a Boolean. Only the result for the
' last address, the cloud one, decides whether the token is fetched and decoded into the payload
' editor. The stored token can then be copied with Ctrl+T.
Imports System
Imports System.Text
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Net.Http
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports Jose

Public Class CheckOnlineServicesWindow
    Inherits DXWindow

    ''' <summary>
    ''' Status icons: help marks a reset row, run marks a probe in progress, checked marks a 2xx
    ''' reply and failed marks anything else.
    ''' </summary>
    Private imageChecked, imageFailed, imageRun, imageHelp As ImageSource
    ''' <summary>
    ''' Set only after a successful cloud check and a clean token fetch; the Ctrl+T copy stays
    ''' inactive until then.
    ''' </summary>
    Private Token As String

    ''' <summary>
    ''' Конструктор класса
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        Me.Owner = Settings.HostingEnvironment()
        Title = QuataVik.Core.Resources.CheckOnlineServices

        ServicesTab.Header = QuataVik.Core.Resources.Services
        VersionsUpdatesLabel.Content = QuataVik.Core.Resources.VersionsUpdates
        WCFServicesLabel.Content = QuataVik.Core.Resources.WCFServices
        RESTServicesLabel.Content = QuataVik.Core.Resources.RESTServices
        CloudServicesLabel.Content = QuataVik.Core.Resources.CloudServices

        TokenTab.Header = QuataVik.Core.Resources.Token

        ' The link text is the NavigateUri taken from the markup, so the visible address matches
        ' the one probed later.
        With VersionsUpdatesHyperlink
            .Inlines.Add(.NavigateUri.ToString)
        End With

        With WCFServicesHyperlink
            .Inlines.Add(.NavigateUri.ToString)
        End With

        With RESTServicesHyperlink
            .Inlines.Add(.NavigateUri.ToString)
        End With

        With CloudServicesHyperlink
            .Inlines.Add(.NavigateUri.ToString)
        End With

        CheckButton.Content = QuataVik.Core.Resources.Check
        CancelButton.Content = QuataVik.Core.Resources.Cancel

        ' Set images
        imageChecked = Settings.GetImage("check_32.png", False, "")
        imageFailed = Settings.GetImage("delete_32.png", False, "")
        imageRun = Settings.GetImage("run_32.png", False, "")
        imageHelp = Settings.GetImage("help_32.png", False, "")

        Settings.SetFonts(Me)

    End Sub
    ''' <summary>
    ''' Opens the address with the shell's default handler; setting Handled stops further navigation
    ''' handling. The next three handlers do the same.
    ''' </summary>
    Private Sub VersionsUpdatesHyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Process.Start(e.Uri.ToString())
        e.Handled = True
    End Sub

    Private Sub WCFServicesHyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Process.Start(e.Uri.ToString())
        e.Handled = True
    End Sub

    Private Sub RESTServicesHyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Process.Start(e.Uri.ToString())
        e.Handled = True
    End Sub

    Private Sub CloudServicesHyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Process.Start(e.Uri.ToString())
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Uses the preview event so the handled keystroke never reaches the editor. The modifier test
    ''' is an exact match, so Ctrl+Shift+T does nothing.
    ''' </summary>
    Private Sub TE_TokenPayload_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles TE_TokenPayload.PreviewKeyDown
        If Not String.IsNullOrWhiteSpace(Token) AndAlso e.Key = Input.Key.T AndAlso Input.Keyboard.Modifiers = Input.ModifierKeys.Control Then
            Clipboard.SetText(Token)
            e.Handled = True
            MessageBox.Show("B2B services token copied to clipboard.")
        End If
    End Sub

    Private Async Sub CheckButton_Click(sender As Object, e As RoutedEventArgs) Handles CheckButton.Click
        Await CheckOnlineServices()
    End Sub

    Private Async Function CheckOnlineServices() As Task

        ' Both buttons stay disabled until every probe and the token step finish, so two runs
        ' cannot overlap.
        CheckButton.IsEnabled = False
        CancelButton.IsEnabled = False

        ' All rows go back to the help icon first, so a row never shows a stale result while
        ' earlier probes are still awaited.
        VersionsUpdatesImage.Source = imageHelp
        WCFServicesImage.Source = imageHelp
        RESTServicesImage.Source = imageHelp
        CloudServicesImage.Source = imageHelp

        ' Check Versions Updates
        Await CheckOnlineServicesInner(VersionsUpdatesHyperlink, VersionsUpdatesImage)

        ' Check WCF Services
        Await CheckOnlineServicesInner(WCFServicesHyperlink, WCFServicesImage)

        ' Check REST Services
        Await CheckOnlineServicesInner(RESTServicesHyperlink, RESTServicesImage)

        ' Check Cloud Services
        Dim IsSuccessStatusCode = Await CheckOnlineServicesInner(CloudServicesHyperlink, CloudServicesImage)

        If IsSuccessStatusCode Then

            Try

                ' Awaits a one-millisecond delay on the thread pool; the token calls after it
                ' resume on the window's thread.
                Await Task.Run(
                    Function()
                        Return Task.Delay(1)
                    End Function
                )

                ' The clear call comes before the fetch, so the payload shown belongs to the token
                ' returned after that clear.
                Settings.HostingEnvironment().BOS().ClearApplicationToken()
                Token = Settings.HostingEnvironment().BOS().GetApplicationToken()

                Dim Payload = JWT.Payload(Of Dictionary(Of String, String))(Token, Nothing)
                Dim SB = New StringBuilder()

                ' Each claim becomes one line of key, space and value; for example, key sub with
                ' value abc gives the line "sub abc".
                For Each Item In Payload
                    SB.Append(Item.Key)
                    SB.Append(" ")
                    SB.AppendLine(Item.Value)
                Next

                TE_TokenPayload.EditValue = SB.ToString()

            Catch ex As Exception
                ' Any failure in fetching or decoding leaves the editor and Token as they were,
                ' and the buttons are still re-enabled.
                Exit Try
            End Try

        End If

        CheckButton.IsEnabled = True
        CancelButton.IsEnabled = True

    End Function

    ''' <summary>
    ''' Returns True only for a 2xx reply. A 404 reply, or any exception such as an unreachable
    ''' host, shows the failed icon and returns False.
    ''' </summary>
    Private Async Function CheckOnlineServicesInner(hyperlink As Documents.Hyperlink, image As Image) As Task(Of Boolean)

        Dim IsSuccessStatusCode As Boolean

        ' A new client is made and disposed on every call, together with the response when one
        ' exists.
        Dim HttpClient As New HttpClient()

        Dim HttpResponseMessage As HttpResponseMessage = Nothing

        Try

            image.Source = imageRun
            HttpResponseMessage = Await HttpClient.GetAsync(hyperlink.NavigateUri)

        Catch ex As Exception
            Exit Try
        End Try

        IsSuccessStatusCode = If(HttpResponseMessage IsNot Nothing AndAlso HttpResponseMessage.IsSuccessStatusCode, True, False)
        image.Source = If(IsSuccessStatusCode, imageChecked, imageFailed)

        If HttpResponseMessage IsNot Nothing Then HttpResponseMessage.Dispose()
        HttpClient.Dispose()

        Return IsSuccessStatusCode

    End Function

End Class
