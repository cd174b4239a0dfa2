' Shows a modal window that builds an application token request from the current session's key
' serial, database name and user name, using a master database connection. It sends that request
' to the cloud service for a token and displays the request, the token and the token's decoded
' payload claims. A second button copies the displayed token to the clipboard, and both actions
' pass any exception to the host's error handler.
Imports System.ServiceModel
Imports System.Text
Imports System.Windows
Imports Jose
Imports QuataVik.Cloud.Client

Partial Public Class AppTokenViewerWindow
    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Me.Icon = HostingEnvironment.Icon
        SetFonts(Me)
    End Sub
    Public Shared Sub ShowWindow()
        Dim Window As New AppTokenViewerWindow()
        Window.Owner = HostingEnvironment()
        ' ShowDialog blocks until the window is closed.
        Window.ShowDialog()
    End Sub

    Private Sub ButtonGetToken_Click(sender As Object, e As RoutedEventArgs) Handles ButtonGetToken.Click
        Try
            Dim TokenRequest As String = Nothing
            Dim Token As String = Nothing

            Using joConn As System.Data.SqlClient.SqlConnection = HostingEnvironment.BOS().ConnectionManager.CreateSQLMasterDBConnection
                Dim joTokensManager As New AppKeyTokensManager(joConn)
                TokenRequest = joTokensManager.CreateApplicationTokenRequest(HostingEnvironment.BOS().KeySerial, HostingEnvironment.BOS().DatabaseName, HostingEnvironment.BOS().UserName)
                ' The request is displayed before the cloud call, so it stays visible even if that
                ' call fails.
                TE_TokenRequest.EditValue = TokenRequest
            End Using 'joConn
            Using joCloudClient As New CloudClient("", SettingsHelper.B2BCloudBaseAddress)
                Token = joCloudClient.AS7X.GetApplicationToken(TokenRequest)
                TE_Token.EditValue = Token
            End Using

            ' Claims are read as string pairs and listed one per line as "key value".
            Dim joPayload = JWT.Payload(Of Dictionary(Of String, String))(Token)
            Dim joString As New System.Text.StringBuilder
            For Each item In joPayload
                joString.Append(item.Key)
                joString.Append(" ")
                joString.AppendLine(item.Value)
            Next
            TE_TokenPayload.EditValue = joString.ToString
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub ButtonCopy_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCopy.Click
        Try
            Clipboard.SetText(TE_Token.Text)
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try

    End Sub
End Class
