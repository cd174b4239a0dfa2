' Declares a session-based WCF contract for saving local, multiple and foreign payments and for
' reading account transactions and balances. Only Login and TestConnection, with their
' asynchronous forms that initiate by default, may start a session. Every other operation must run
' inside an open session, and Logout ends it. Login and TestConnection also have Begin/End pairs
' for asynchronous calls.
#Region " Imports "

Imports System.ServiceModel

#End Region

Namespace InternetBank

    <ServiceContract(SessionMode:=SessionMode.Required)>
    Public Interface IImportService

        <OperationContract(IsOneWay:=False, IsInitiating:=True, IsTerminating:=False)>
        Function Login(ByVal request As LoginRequest) As LoginResponse

        ''' <summary>
        ''' Carries the same Action as Login, so this Begin/End pair is the asynchronous form of
        ''' that one wire operation. EndLogin, which has no attribute, completes it and returns the
        ''' LoginResponse.
        ''' </summary>
        <OperationContract(AsyncPattern:=True, Action:="http://tempuri.org/IImportService/Login", ReplyAction:="http://tempuri.org/IImportService/LoginResponse")>
        Function BeginLogin(ByVal request As LoginRequest, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult

        Function EndLogin(ByVal result As IAsyncResult) As LoginResponse

        <OperationContract(IsOneWay:=False, IsInitiating:=False, IsTerminating:=False)>
        Sub KeepConnected()

        <OperationContract(IsOneWay:=False, IsInitiating:=False, IsTerminating:=True)>
        Sub Logout()

        ''' <summary>
        ''' ValidationFaultException is declared as a fault so the service can return it as a typed
        ''' SOAP fault; the other two save operations declare the same.
        ''' </summary>
        <OperationContract(IsOneWay:=False, IsInitiating:=False, IsTerminating:=False)>
        <FaultContract(GetType(ValidationFaultException))>
        Sub SaveLocalPayment(ByVal request As LocalPaymentRequest)

        <OperationContract(IsOneWay:=False, IsInitiating:=False, IsTerminating:=False)>
        <FaultContract(GetType(ValidationFaultException))>
        Sub SaveMultiplePayment(ByVal request As MultiplePaymentRequest)

        <OperationContract(IsOneWay:=False, IsInitiating:=False, IsTerminating:=False)>
        <FaultContract(GetType(ValidationFaultException))>
        Sub SaveForeignPayment(ByVal request As ForeignPaymentRequest)

        <OperationContract(IsOneWay:=False, IsInitiating:=True, IsTerminating:=False)>
        Sub TestConnection()

        <OperationContract(AsyncPattern:=True, Action:="http://tempuri.org/IImportService/TestConnection")>
        Function BeginTestConnection(ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult

        Sub EndTestConnection(ByVal result As IAsyncResult)

        <OperationContract(IsOneWay:=False, IsInitiating:=False, IsTerminating:=False)>
        Function GetAccountTransactions(ByVal accountNo As String, ByVal fromDate As Date, ByVal toDate As Date) As List(Of AccountTransactionResponse)

        <OperationContract(IsOneWay:=False, IsInitiating:=False, IsTerminating:=False)>
        Function GetAccountsBalances() As List(Of AccountBalanceResponse)

    End Interface

End Namespace
