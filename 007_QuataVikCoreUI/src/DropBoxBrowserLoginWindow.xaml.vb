' Gets a Dropbox access token through the browser-based OAuth2 token flow and remembers it for
' reuse. GetAccessToken first tries the token stored in the master database and opens this window
' only when that token is missing or Dropbox rejects it. The window opens the authorize page in
' the default browser, then Start polls the B2B service with a per-attempt state string until the
' redirect URI arrives, the user cancels, or about two minutes pass. The token, user id and
' account email are parsed into fields that GetAccessToken reads after a successful ShowDialog.
' Cancel and OnClosed share one CancellationTokenSource that stops the polling loop.
Imports System.Threading
Imports Dropbox.Api
Imports System.Diagnostics

Partial Public Class DropBoxBrowserLoginWindow

    Private oauth2State As String
    Private cts As CancellationTokenSource
    ''' <summary>
    ''' Set on close so Start does not assign DialogResult to a window that has already closed.
    ''' </summary>
    Private isClosed As Boolean

    Public ReadOnly Property AccessToken() As String
        Get
            Return mAccessToken
        End Get
    End Property
    Private mAccessToken As String

    Public ReadOnly Property UserId() As String
        Get
            Return mUserId
        End Get
    End Property
    Private mUserId As String

    Public ReadOnly Property AccounteMail() As String
        Get
            Return mAccounteMail
        End Get
    End Property
    Private mAccounteMail As String

    Public Sub New(ByVal appKey As String)
        InitializeComponent()
        Owner = Settings.HostingEnvironment
        cts = New CancellationTokenSource()

        Title = Core.Resources.AuthenticateWithDropbox
        lblMessage.Content = Core.Resources.WaitingResponseFromBrowser
        cmdCancel.Content = Core.Resources.Cancel

        Settings.SetFonts(Me)

        ' Start is queued on the dispatcher, so it runs on the UI thread once the constructor
        ' returns and the window's dialog loop is running.
        Dispatcher.BeginInvoke(Sub() Start(appKey, cts.Token))
    End Sub

    Private Sub CancelClick(sender As Object, e As Windows.RoutedEventArgs)
        Me.cts.Cancel()
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        isClosed = True
        Me.cts.Cancel()
        MyBase.OnClosed(e)
    End Sub

    Public Shared Function GetAccessToken(ByVal BOS As BusinessObjectsServerBase, ByVal appKey As String) As String
        Using cntMain As SqlClient.SqlConnection = BOS.ConnectionManager.CreateSQLMasterDBConnection

            Dim tk As String
            Dim tkManager As New TokensManager(cntMain)
            Dim uid As String = ""

            tk = tkManager.Token(TokenTypeEnum.DropBox, uid)

            ' A stored token is reused only if it is not blank and a live account request with it
            ' succeeds.
            If Not String.IsNullOrWhiteSpace(tk) AndAlso DropBoxBrowserLoginWindow.ValidateAccessToken(tk) Then Return tk

            Dim dlg As New DropBoxBrowserLoginWindow(appKey)

            If dlg.ShowDialog Then
                tk = dlg.AccessToken
                ' The token is saved with the account email, which is Nothing if the email lookup
                ' in Start failed.
                tkManager.Store(TokenTypeEnum.DropBox, tk, dlg.AccounteMail)
                Return tk
            Else
                Return String.Empty
            End If

        End Using
    End Function

    ''' <summary>
    ''' Any exception from the synchronous account request, whether a rejected token or a network
    ''' failure, yields False.
    ''' </summary>
    Public Shared Function ValidateAccessToken(ByVal token As String) As Boolean
        Dim result As Boolean = True
        Using dbx = New DropboxClient(token)
            Try
                dbx.Users.GetCurrentAccountAsync().Wait()
            Catch ex As Exception
                result = False
            End Try
        End Using
        Return result
    End Function

    Private Async Sub Start(appKey As String, CT As CancellationToken)
        Select Case SettingsHelper.SystemType
            Case SystemTypes.Accountant
                oauth2State = "A"
            Case SystemTypes.Trade
                oauth2State = "T"
            Case SystemTypes.SalesManagement
                oauth2State = "S"
        End Select
        ' The state string is the system letter, the first two characters of the culture name and
        ' a 32-hex-digit GUID, so each login attempt has its own key for the B2B lookup.
        oauth2State &= Settings.GetCurrentCultureName(False).Substring(0, 2)
        oauth2State &= Guid.NewGuid.ToString("N")
        Dim dropBoxRedirectUri = QuataVik.b2b.V2.B2BOAuth2Helper.GetDropBoxRedirectUri(SettingsHelper.B2BServiceBaseAddress)

        Dim authorizeUri As System.Uri = DropboxOAuth2Helper.GetAuthorizeUri(OAuthResponseType.Token, appKey, dropBoxRedirectUri, oauth2State)

        Process.Start(authorizeUri.ToString())
        Dim redirectUri As Uri = Nothing
        Dim CnT As Integer = 120 '~ 2 хв (При 2 хв. отримаю моличку що Dropbox заморожує підпис)

        Using B2B As QuataVik.b2b.V2.B2BClient = Settings.HostingEnvironment.BOS.CreateB2BV2Client
            ' One poll per second; each miss, including a thrown lookup, lowers CnT, so the loop
            ' gives up after about 120 seconds.
            While Not CT.IsCancellationRequested AndAlso redirectUri Is Nothing AndAlso CnT > 0
                Try
                    redirectUri = B2B.DropBox.GetRedirectUri(oauth2State)
                Catch ex As Exception
                End Try
                If redirectUri Is Nothing Then CnT -= 1
                Await Task.Delay(TimeSpan.FromMilliseconds(1000))
            End While
        End Using

        ' Cancellation, timeout or an error in the redirect closes the dialog with False.
        If CT.IsCancellationRequested OrElse redirectUri Is Nothing OrElse CnT <= 0 OrElse redirectUri.ToString.Contains("&error=") Then
            If Not isClosed Then DialogResult = False
            Exit Sub
        End If


        Dim result = DropboxOAuth2Helper.ParseTokenFragment(redirectUri)

        mAccessToken = result.AccessToken


        mUserId = result.Uid

        Using dbx = New DropboxClient(result.AccessToken)
            Try
                ' A failed email lookup is ignored; the token is still returned with an empty
                ' email.
                Dim account = Await dbx.Users.GetCurrentAccountAsync()
                mAccounteMail = account.Email
            Catch ex As Exception
            End Try
        End Using

        If Not isClosed Then Me.DialogResult = True
    End Sub

End Class
