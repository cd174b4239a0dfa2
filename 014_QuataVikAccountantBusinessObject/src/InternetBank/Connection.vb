' Wraps a WCF client for the internet-bank import service. Every instance shares one
' WSHttpBinding, which the shared constructor configures once. Each instance builds its channels
' to the URL taken from its BankInfo. Login opens a new channel and keeps it only when the service
' reports success, and the payment and statement calls then use that stored channel, so they need
' a successful Login first. CloseChannel resets the status to LoggedOff and drops the channel; it
' runs on Logout, on failed Login calls and on most KeepConnected errors. The data calls turn WCF
' exceptions into ASException with resource messages.
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace InternetBank

Public Class Connection

  ''' <summary>
  ''' Runs once, before the class is first used. It sets the process-wide TLS choice to the
  ''' operating system default and builds the shared binding. TransportWithMessageCredential secures
  ''' transport with HTTPS and carries credentials in the message, which is why the transport and
  ''' proxy credential types are None.
  ''' </summary>
  Shared Sub New()
    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
    mBinding = New System.ServiceModel.WSHttpBinding(System.ServiceModel.SecurityMode.TransportWithMessageCredential)
    With mBinding
      .SendTimeout = New TimeSpan(0, 0, 40)
      .ReliableSession.InactivityTimeout = New TimeSpan(0, 0, 40)
      With .Security
        .Transport.ClientCredentialType = System.ServiceModel.HttpClientCredentialType.None
        .Transport.ProxyCredentialType = System.ServiceModel.HttpProxyCredentialType.None
      End With
      .ReceiveTimeout = New TimeSpan(0, 0, 40)
      .OpenTimeout = New TimeSpan(0, 0, 40)
      .CloseTimeout = New TimeSpan(0, 0, 40)
      ' This is only the starting limit. CreateChannel raises it to 10,000,000 bytes before it
      ' builds each factory.
      .MaxReceivedMessageSize = 5000000
    End With
  End Sub

  ''' <summary>
  ''' An instance starts logged off with no channel, and no network call is made until Login or
  ''' TestConnection.
  ''' </summary>
  Public Sub New(ByVal info As BankInfo)
    mUrl = info.URL
    mChannel = Nothing
    mStatus = ConnectionStatus.LoggedOff
  End Sub

  ''' <summary>
  ''' Works with no channel present, because TryCast then yields Nothing and only the status and
  ''' field are reset. Close is attempted only on an Opened channel, since closing a faulted WCF
  ''' channel throws.
  ''' </summary>
  Friend Sub CloseChannel()
    mStatus = ConnectionStatus.LoggedOff
    Dim ch = TryCast(mChannel, System.ServiceModel.Channels.IChannel)
    If ch IsNot Nothing AndAlso ch.State = CommunicationState.Opened Then
      ch.Close()
    End If
    mChannel = Nothing
  End Sub

  ''' <summary>
  ''' Builds a new ChannelFactory on every call. The size change writes to the shared binding, so it
  ''' applies to every instance.
  ''' </summary>
  Private Function CreateChannel() As IImportService
    Dim endPointAddress = New EndpointAddress(mUrl)
    mBinding.MaxReceivedMessageSize = 10000000
    Dim factory = New ChannelFactory(Of IImportService)(mBinding, endPointAddress)
    factory.Credentials.Windows.AllowedImpersonationLevel = System.Security.Principal.TokenImpersonationLevel.Anonymous
    Return factory.CreateChannel()
  End Function

  Public ReadOnly Property Status As ConnectionStatus
    Get
      Return mStatus
    End Get
  End Property

  ''' <summary>
  ''' The response goes back to the caller on every outcome. On a non-Success status the new channel
  ''' is discarded and the status and any stored channel stay as they were. On an exception,
  ''' CloseChannel also drops a channel stored by an earlier login before the exception is rethrown.
  ''' </summary>
  Public Function Login(ByVal userName As String, ByVal password As String, ByVal challenge As String, ByVal token As String) As LoginResponse
    Dim ch As IImportService = Me.CreateChannel()
    Dim response As LoginResponse = Nothing
    Try
      Dim request As LoginRequest = New LoginRequest
      request.UserName = userName
      request.Password = password
      request.Challenge = challenge
      request.Response = token
      ' Sends the caller's UI culture name, for example "en-US".
      request.CultureName = System.Threading.Thread.CurrentThread.CurrentUICulture.Name
      response = ch.Login(request)
      If response.Status = QuataVik.Accountant.BusinessObjects.InternetBank.LoginResponseStatus.Success Then
        mChannel = ch
        mStatus = ConnectionStatus.LoggedIn
      End If
    Catch ex As Exception
      CloseChannel()
      Throw
    End Try
    Return response
  End Function

  ''' <summary>
  ''' Does nothing when not logged in. Finally resets the local state even if the service logout
  ''' throws, and the exception still propagates.
  ''' </summary>
  Friend Sub Logout()
    If mChannel IsNot Nothing Then
      Try
        mChannel.Logout()
      Finally
        CloseChannel()
      End Try
    End If
  End Sub

  ''' <summary>
  ''' A successful ping restores LoggedIn, for example after an earlier Disconnected.
  ''' EndpointNotFoundException keeps the channel, so a later call can retry, while any other error
  ''' drops it.
  ''' </summary>
  Public Sub KeepConnected()
    If mChannel IsNot Nothing Then
      Try
        mChannel.KeepConnected()
        mStatus = ConnectionStatus.LoggedIn
      Catch ex As EndpointNotFoundException
        mStatus = ConnectionStatus.Disconnected
        Throw
      Catch ex As Exception
        CloseChannel()
        Throw
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Uses its own temporary channel rather than mChannel, so it works before Login and leaves the
  ''' status untouched. The Begin/End pair runs back to back, so the call blocks until the test
  ''' finishes and any fault is thrown.
  ''' </summary>
  Friend Sub TestConnection()
    Dim ch As IImportService = Me.CreateChannel()
    If ch IsNot Nothing Then
      Dim iar = ch.BeginTestConnection(Nothing, Nothing)
      ch.EndTestConnection(iar)
    End If
  End Sub

  Friend Sub SaveLocalPayment(request As LocalPaymentRequest)
    Try
      mChannel.SaveLocalPayment(request)
    Catch ex As EndpointNotFoundException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBEndpointNotFound)
    Catch ex As System.ServiceModel.Security.MessageSecurityException
      ' Splits message-security failures by the exact text of the inner exception. A match gives
      ' the security-error message, and any other text gives the repeat-operation message.
      If ex.InnerException.Message = "An error occurred when verifying security for the message." Then
        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBSecurityErrors)
      Else
        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBRepeatOperationErrors)
      End If
    Catch ex As CommunicationObjectFaultedException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBCommunicationErrors)
    Catch ex As FaultException(Of ValidationFaultException)
      Dim Message As New Text.StringBuilder
      For Each broken In ex.Detail.BrokenRules
        Message.AppendLine(broken.Description)
      Next
      Throw New QuataVik.Core.ASException(Message.ToString)
    Catch ex As System.ServiceModel.FaultException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBAccessDenied)
    Catch ex As System.ServiceModel.Security.SecurityAccessDeniedException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBServerError)
    End Try
  End Sub

  ''' <summary>
  ''' Maps exceptions exactly as SaveLocalPayment does.
  ''' </summary>
  Friend Sub SaveMultiplePayment(request As MultiplePaymentRequest)
    Try
      mChannel.SaveMultiplePayment(request)
    Catch ex As EndpointNotFoundException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBEndpointNotFound)
    Catch ex As System.ServiceModel.Security.MessageSecurityException
      If ex.InnerException.Message = "An error occurred when verifying security for the message." Then
        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBSecurityErrors)
      Else
        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBRepeatOperationErrors)
      End If
    Catch ex As CommunicationObjectFaultedException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBCommunicationErrors)
    Catch ex As FaultException(Of ValidationFaultException)
      Dim Message As New Text.StringBuilder
      For Each broken In ex.Detail.BrokenRules
        Message.AppendLine(broken.Description)
      Next
      Throw New QuataVik.Core.ASException(Message.ToString)
    Catch ex As System.ServiceModel.FaultException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBAccessDenied)
    Catch ex As System.ServiceModel.Security.SecurityAccessDeniedException
     Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBServerError)
    End Try
  End Sub

  ''' <summary>
  ''' There is no validation-fault branch here, so a FaultException(Of ValidationFaultException)
  ''' falls into the general FaultException case and reports access denied.
  ''' </summary>
  Friend Function GetAccountTransactions(accountNo As String, fromDate As Date, toDate As Date) As List(Of AccountTransactionResponse)
    Try
      Return mChannel.GetAccountTransactions(accountNo, fromDate, toDate)
    Catch ex As EndpointNotFoundException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBEndpointNotFound)
    Catch ex As System.ServiceModel.Security.MessageSecurityException
      If ex.InnerException.Message = "An error occurred when verifying security for the message." Then
        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBSecurityErrors)
      Else
        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBRepeatOperationErrors)
      End If
    Catch ex As CommunicationObjectFaultedException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBCommunicationErrors)
    Catch ex As System.ServiceModel.FaultException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBAccessDenied)
    Catch ex As System.ServiceModel.Security.SecurityAccessDeniedException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBServerError)
    End Try
  End Function

  Friend Function GetAccountsBalances() As List(Of AccountBalanceResponse)
    Try
      Return mChannel.GetAccountsBalances()
    Catch ex As EndpointNotFoundException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBEndpointNotFound)
    Catch ex As System.ServiceModel.Security.MessageSecurityException
      If ex.InnerException.Message = "An error occurred when verifying security for the message." Then
        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBSecurityErrors)
      Else
        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBRepeatOperationErrors)
      End If
    Catch ex As CommunicationObjectFaultedException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBCommunicationErrors)
    Catch ex As System.ServiceModel.FaultException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBAccessDenied)
    Catch ex As System.ServiceModel.Security.SecurityAccessDeniedException
      Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.IBServerError)
    End Try
  End Function

  Private mUrl As String
  ''' <summary>
  ''' Nothing until Login succeeds, and reset to Nothing by CloseChannel.
  ''' </summary>
  Private mChannel As IImportService
  Private mStatus As ConnectionStatus

  ''' <summary>
  ''' Shared by all instances and set up once in the shared constructor.
  ''' </summary>
  Private Shared mBinding As System.ServiceModel.WSHttpBinding
End Class

End Namespace
