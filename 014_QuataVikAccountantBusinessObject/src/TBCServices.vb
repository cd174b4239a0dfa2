Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' The payment order fields that every order kind shares. The order kinds in Io.vb add their
''' beneficiary or treasury fields.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TransferToOtherBankForeignCurrencyPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TransferToOtherBankNationalCurrencyPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TransferWithinBankPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TreasuryTransferPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TransferToOwnAccountPaymentOrderIo)),
 System.Serializable()>
Public Class PaymentOrderIo
    Inherits AbstractIo

    Public Property position() As Integer

    Public Property debitAccount() As AccountIdentificationIo

    Public Property creditAccount() As AccountIdentificationIo

    Public Property amount() As MoneyIo

    Public Property description() As String
End Class

''' <summary>
''' The base type's XmlInclude list lets the serializer write this subtype wherever a PaymentOrderIo
''' is declared, tagging it with xsi:type.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),
 System.Serializable()>
Public Class TransferToOtherBankForeignCurrencyPaymentOrderIo
    Inherits PaymentOrderIo

    Public Property beneficiaryName() As String
End Class

<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),
 System.Serializable()>
Public Class PaymentStatusDataIo
    Inherits AbstractIo

    Public Property paymentId() As Long

    Public Property status() As String
End Class

''' <summary>
''' AnonymousType:=True leaves this type unnamed in the schema. It is read as the body element that
''' ImportBatchPaymentOrder returns.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.mygemini.com/schemas/mygemini"),
 System.Serializable()>
Public Class ImportBatchPaymentOrderResponseIo
    Inherits AbstractIo

    ''' <summary>
    ''' On an array, XmlElement writes each result as its own repeated PaymentOrdersResults element,
    ''' with no wrapping array element around them.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("PaymentOrdersResults")>
    Public Property PaymentOrdersResults() As PaymentOrderResultIo()
End Class

''' <summary>
''' The account and the period asked for. A period bound is sent only when its Specified flag
''' is set.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),
 System.Serializable()>
Public Class AccountMovementFilterIo
    Inherits BaseFilterIo

    Public Property accountNumber() As String

    Public Property accountCurrencyCode() As String

    ''' <summary>
    ''' Date is a value type and always holds a value, so the paired Specified flag is the only way
    ''' to leave a bound out. It defaults to False, so assigning periodFrom alone sends nothing.
    ''' </summary>
    Public Property periodFrom() As Date

    ''' <summary>
    ''' XmlIgnore keeps the flag itself out of the XML. The serializer still honours it by the
    ''' Specified naming pattern.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property periodFromSpecified() As Boolean

    Public Property periodTo() As Date

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property periodToSpecified() As Boolean
End Class

''' <summary>
''' One movement of the account. debitCredit 0 is an outgoing movement.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),
 System.Serializable()>
Public Class AccountMovementDetailIo
    Inherits AbstractIo

    Public Property movementId() As String

    Public Property accountNumber() As String

    Public Property valueDate() As Date

    Public Property documentDate() As Date

    ''' <summary>
    ''' On reading, the serializer sets this flag only when the response contains documentDate. When
    ''' it is False, documentDate holds the Date default, not a real date. valueDate has no such
    ''' flag and is always read.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property documentDateSpecified() As Boolean

    Public Property documentNumber() As String

    Public Property amount() As MoneyIo

    Public Property debitCredit() As Integer

    Public Property description() As String

    Public Property additionalInformation() As String

    Public Property partnerAccountNumber() As String

    Public Property partnerName() As String

    Public Property partnerTaxCode() As String

    Public Property partnerBankCode() As String

    Public Property operationCode() As String
End Class

''' <summary>
''' Carries the object array from an asynchronous GetAccountMovements call, in the same layout that
''' Invoke returns.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code")>
Public Class GetAccountMovementsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Index 0 is the query result and index 1 the movement array, matching the return value
    ''' followed by the ByRef parameter.
    ''' </summary>
    Private results() As Object

    ''' <summary>
    ''' Being Friend, only code in this assembly can create it.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As BaseQueryResultIo
        Get
            ' RaiseExceptionIfNecessary throws when the call failed or was cancelled, so reading a
            ' result after a failure throws instead of returning a stale or empty value.
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), BaseQueryResultIo)
        End Get
    End Property

    Public ReadOnly Property accountMovement() As AccountMovementDetailIo()
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(1), AccountMovementDetailIo())
        End Get
    End Property
End Class

''' <summary>
''' The WS-Security header the dbi service reads its user name, password and nonce from.
''' </summary>
<System.Xml.Serialization.XmlRootAttribute("Security", [Namespace]:="http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")>
Public Class DbiSecurityHeader
    Inherits SoapHeader

    ''' <summary>
    ''' The token is created with the header, so its fields can be written right after the header is
    ''' constructed.
    ''' </summary>
    Public UsernameToken As New DbiUsernameToken
End Class

Public Class DbiUsernameToken
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")>
    Public Username As String

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")>
    Public Password As String

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")>
    Public Nonce As String
End Class

''' <summary>
''' What the three dbi service clients share: the address and the user name token sent with
''' every call.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AbstractIo))>
Public MustInherit Class DbiServiceClientBase
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <summary>
    ''' SoapHeader("Security") on each service method names this field, so the header is read from
    ''' it when a call is invoked. SetUsernameToken must therefore run before the first call for
    ''' credentials to go out.
    ''' </summary>
    Public Security As DbiSecurityHeader

    ''' <summary>
    ''' SecurityProtocol is process-wide, so building any client switches every ServicePointManager
    ''' connection in the process to TLS 1.2 alone, replacing whatever protocols were set before.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' The constructor sets no address, so SetUrl has to be called before the first call.
    ''' </summary>
    Public Sub SetUrl(ByVal url As String)
        Me.Url = url
    End Sub

    ''' <summary>
    ''' Each call builds a fresh header object rather than editing the old one, so the three values
    ''' are always sent together. The nonce goes out exactly as passed.
    ''' </summary>
    Public Sub SetUsernameToken(ByVal userName As String, ByVal password As String, ByVal nonce As String)
        Me.Security = New DbiSecurityHeader()
        With Me.Security.UsernameToken
            .Username = userName
            .Password = password
            .Nonce = nonce
        End With
    End Sub
End Class

Namespace TBCAccountWebService

    ''' <summary>
    ''' Client for the account movement query. The address and the Security header come from the
    ''' shared base.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="MovementServiceBinding", [Namespace]:="http://www.mygemini.com/schemas/mygemini")>
    Public Class MovementService
        Inherits DbiServiceClientBase

        ''' <summary>
        ''' Wrapped style puts the filter inside a GetAccountMovementsRequestIo element. The
        ''' response element holds one result element plus repeated accountMovement elements.
        ''' </summary>
        <SoapHeader("Security"),
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mygemini.com/schemas/mygemini/GetAccountMovements", RequestElementName:="GetAccountMovementsRequestIo", RequestNamespace:="http://www.mygemini.com/schemas/mygemini", ResponseElementName:="GetAccountMovementsResponseIo", ResponseNamespace:="http://www.mygemini.com/schemas/mygemini", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function GetAccountMovements(ByVal accountMovementFilterIo As AccountMovementFilterIo, <System.Xml.Serialization.XmlElementAttribute("accountMovement")> ByRef accountMovement() As AccountMovementDetailIo) As <System.Xml.Serialization.XmlElementAttribute("result")> BaseQueryResultIo
            ' Invoke returns the return value first, then each ByRef parameter in declaration
            ' order. That ordering is why the movements are at index 1 and the result at index 0.
            Dim results() As Object = Me.Invoke("GetAccountMovements", New Object() {accountMovementFilterIo})
            accountMovement = CType(results(1), AccountMovementDetailIo())
            Return CType(results(0), BaseQueryResultIo)
        End Function
    End Class

    ''' <summary>
    ''' Client for the password change call. It sends only the new password; the current credentials
    ''' travel in the Security header.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="ChangePasswordServiceBinding", [Namespace]:="http://www.mygemini.com/schemas/mygemini")>
    Public Class ChangePasswordService
        Inherits DbiServiceClientBase

        <SoapHeader("Security"),
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mygemini.com/schemas/mygemini/ChangePassword", RequestElementName:="ChangePasswordRequestIo", RequestNamespace:="http://www.mygemini.com/schemas/mygemini", ResponseElementName:="ChangePasswordResponseIo", ResponseNamespace:="http://www.mygemini.com/schemas/mygemini", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function ChangePassword(ByVal newPassword As String) As <System.Xml.Serialization.XmlElementAttribute("message")> String
            ' The message element of the response comes back at index 0 as the only return value.
            Dim results() As Object = Me.Invoke("ChangePassword", New Object() {newPassword})
            Return CType(results(0), String)
        End Function
    End Class

End Namespace

Namespace TBCPaymentsWebService

    ''' <summary>
    ''' Client for importing payment orders, one request object per call.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="PaymentServiceBinding", [Namespace]:="http://www.mygemini.com/schemas/mygemini")>
    Public Class PaymentService
        Inherits DbiServiceClientBase

        ''' <summary>
        ''' Bare style makes the request object itself the body element, named by the parameter's
        ''' XmlElement, with no wrapper. The Io request type therefore defines the whole body.
        ''' </summary>
        <SoapHeader("Security"),
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mygemini.com/schemas/mygemini/ImportSinglePaymentOrders", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>
        Public Function ImportSinglePaymentOrders(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini")> ByVal ImportSinglePaymentOrdersRequestIo As ImportSinglePaymentOrdersRequestIo) As <System.Xml.Serialization.XmlElementAttribute("ImportSinglePaymentOrdersResponseIo", [Namespace]:="http://www.mygemini.com/schemas/mygemini")> ImportSinglePaymentOrdersResponseIo
            ' With Bare style, the response body element deserializes straight into the single
            ' result at index 0.
            Dim results() As Object = Me.Invoke("ImportSinglePaymentOrders", New Object() {ImportSinglePaymentOrdersRequestIo})
            Return CType(results(0), ImportSinglePaymentOrdersResponseIo)
        End Function

        <SoapHeader("Security"),
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mygemini.com/schemas/mygemini/ImportBatchPaymentOrder", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>
        Public Function ImportBatchPaymentOrder(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini")> ByVal ImportBatchPaymentOrderRequestIo As ImportBatchPaymentOrderRequestIo) As <System.Xml.Serialization.XmlElementAttribute("ImportBatchPaymentOrderResponseIo", [Namespace]:="http://www.mygemini.com/schemas/mygemini")> ImportBatchPaymentOrderResponseIo
            ' The batch response carries one PaymentOrdersResults element per order in the batch
            ' request.
            Dim results() As Object = Me.Invoke("ImportBatchPaymentOrder", New Object() {ImportBatchPaymentOrderRequestIo})
            Return CType(results(0), ImportBatchPaymentOrderResponseIo)
        End Function
    End Class

End Namespace
