' Data contracts mirroring messages of an internet bank import service: ForeignPaymentRequest
' carries one foreign payment request, and ValidationFaultException holds a list of
' BrokenValidationRule items describing broken rules. Each class puts DataMember attributes on
' private fields and exposes them through properties, so the serialized names come from the
' attribute Name values, not from the property names. All three classes share one DataContract
' namespace, which must equal the namespace the service uses or the serializer will not match the
' members.
Imports System.Runtime.Serialization


Namespace InternetBank
'wrapper class for the internet bank web service (method init payment)
<DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService")>
Public Class ForeignPaymentRequest
    ''' <summary>
    ''' DataContractSerializer does not run field initializers when it deserializes, so these
    ''' String.Empty and Guid.Empty defaults apply only to instances created with New, and any
    ''' member left unset is sent with its default.
    ''' </summary>
    <DataMember(Name:="DocumentId")>
    Private mDocId As Guid = Guid.Empty
    <DataMember(Name:="DocumentNumber")>
    Private mDocNum As String = String.Empty
    <DataMember(Name:="DocumentDate")>
    Private mDocDate As Date
    <DataMember(Name:="PayerAccount")>
    Private mPayerAcc As String = String.Empty
    <DataMember(Name:="PayerOption")>
    Private mPayerOption As String = String.Empty
    ''' <summary>
    ''' The wire name PayerPartyIdentifier differs from the property name PayerPartyID; renaming a
    ''' property leaves the message unchanged, but changing a Name here changes it.
    ''' </summary>
    <DataMember(Name:="PayerPartyIdentifier")>
    Private mPayerPartyID As String = String.Empty
    <DataMember(Name:="PayerName")>
    Private mPayerName As String = String.Empty
    <DataMember(Name:="PayerAddress")>
    Private mPayerAddress As String = String.Empty
    <DataMember(Name:="Receiver")>
    Private mReceiver As String = String.Empty
    <DataMember(Name:="ReceiverAddress")>
    Private mReceiverAddress As String = String.Empty
    ''' <summary>
    ''' Amount and Currency are sent as given; nothing here checks sign, scale or the currency code.
    ''' </summary>
    <DataMember(Name:="Amount")>
    Private mAmount As Decimal
    <DataMember(Name:="Currency")>
    Private mCurrency As String = String.Empty
    <DataMember(Name:="Details")>
    Private mDetails As String = String.Empty
    <DataMember(Name:="ReceiverAccount")>
    Private mRecAcc As String = String.Empty
    <DataMember(Name:="ReceiverBankSwift")>
    Private mRecBankSwift As String = String.Empty
    <DataMember(Name:="ReceiverBankId")>
    Private mRecBankId As String = String.Empty
    <DataMember(Name:="ReceiverBank")>
    Private mRecBank As String = String.Empty
    <DataMember(Name:="IntermediaryBankSwift")>
    Private mIntBankSwift As String = String.Empty
    <DataMember(Name:="IntermediaryBankId")>
    Private mIntBankId As String = String.Empty
    <DataMember(Name:="IntermediaryBank")>
    Private mIntBank As String = String.Empty
    <DataMember(Name:="AdditionalInfo")>
    Private mAddInfo As String = String.Empty
    ''' <summary>
    ''' Charges and IsSelfCharged are separate members, and the class does nothing to keep them
    ''' consistent with each other.
    ''' </summary>
    <DataMember(Name:="Charges")>
    Private mCharges As String = String.Empty
    <DataMember(Name:="IsSelfCharged")>
    Private mIsSelfCharged As Boolean = False


    ''' <summary>
    ''' The properties are plain pass-throughs with no validation or trimming, so whatever is
    ''' assigned is serialized unchanged.
    ''' </summary>
    Public Property DocumentId() As Guid
        Get
            Return mDocId
        End Get
        Set(ByVal value As Guid)
            mDocId = value
        End Set
    End Property
    Public Property DocumentNumber() As String
        Get
            Return mDocNum
        End Get
        Set(ByVal value As String)
            mDocNum = value
        End Set
    End Property
    Public Property DocumentDate() As Date
        Get
            Return mDocDate
        End Get
        Set(ByVal value As Date)
            mDocDate = value
        End Set
    End Property
    Public Property PayerAccount() As String
        Get
            Return mPayerAcc
        End Get
        Set(ByVal value As String)
            mPayerAcc = value
        End Set
    End Property
    Public Property PayerOption() As String
        Get
            Return mPayerOption
        End Get
        Set(ByVal value As String)
            mPayerOption = value
        End Set
    End Property
    Public Property PayerPartyID() As String
        Get
            Return mPayerPartyID
        End Get
        Set(ByVal value As String)
            mPayerPartyID = value
        End Set
    End Property
    Public Property PayerName() As String
        Get
            Return mPayerName
        End Get
        Set(ByVal value As String)
            mPayerName = value
        End Set
    End Property
    Public Property PayerAddress() As String
        Get
            Return mPayerAddress
        End Get
        Set(ByVal value As String)
            mPayerAddress = value
        End Set
    End Property
    Public Property Receiver() As String
        Get
            Return mReceiver
        End Get
        Set(ByVal value As String)
            mReceiver = value
        End Set
    End Property
    Public Property ReceiverAddress() As String
        Get
            Return mReceiverAddress
        End Get
        Set(ByVal value As String)
            mReceiverAddress = value
        End Set
    End Property
    Public Property Amount() As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal value As Decimal)
            mAmount = value
        End Set
    End Property
    Public Property Currency() As String
        Get
            Return mCurrency
        End Get
        Set(ByVal value As String)
            mCurrency = value
        End Set
    End Property
    Public Property Details() As String
        Get
            Return mDetails
        End Get
        Set(ByVal value As String)
            mDetails = value
        End Set
    End Property
    Public Property ReceiverAccount() As String
        Get
            Return mRecAcc
        End Get
        Set(ByVal value As String)
            mRecAcc = value
        End Set
    End Property
    Public Property ReceiverBankSwift() As String
        Get
            Return mRecBankSwift
        End Get
        Set(ByVal value As String)
            mRecBankSwift = value
        End Set
    End Property
    Public Property ReceiverBankID() As String
        Get
            Return mRecBankId
        End Get
        Set(ByVal value As String)
            mRecBankId = value
        End Set
    End Property
    Public Property ReceiverBank() As String
        Get
            Return mRecBank
        End Get
        Set(ByVal value As String)
            mRecBank = value
        End Set
    End Property
    Public Property IntermediaryBankSwift() As String
        Get
            Return mIntBankSwift
        End Get
        Set(ByVal value As String)
            mIntBankSwift = value
        End Set
    End Property
    Public Property IntermediaryBankID() As String
        Get
            Return mIntBankId
        End Get
        Set(ByVal value As String)
            mIntBankId = value
        End Set
    End Property
    Public Property IntermediaryBank() As String
        Get
            Return mIntBank
        End Get
        Set(ByVal value As String)
            mIntBank = value
        End Set
    End Property
    Public Property AdditionalInfo() As String
        Get
            Return mAddInfo
        End Get
        Set(ByVal value As String)
            mAddInfo = value
        End Set
    End Property
    Public Property Charges() As String
        Get
            Return mCharges
        End Get
        Set(ByVal value As String)
            mCharges = value
        End Set
    End Property
    Public Property IsSelfCharged() As Boolean
        Get
            Return mIsSelfCharged
        End Get
        Set(ByVal value As Boolean)
            mIsSelfCharged = value
        End Set
    End Property
End Class

<DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService")>
Public Class ValidationFaultException
    ''' <summary>
    ''' The initializer creates the list only for instances made with New; since deserialization
    ''' skips initializers, a payload without BrokenRules leaves this field Nothing.
    ''' </summary>
    <DataMember(Name:="BrokenRules")>
    Private mRules As New List(Of BrokenValidationRule)
    ''' <summary>
    ''' The property is read-only, but the list it returns can still be changed, so callers can add
    ''' or remove rules.
    ''' </summary>
    Public ReadOnly Property BrokenRules() As List(Of BrokenValidationRule)
        Get
            Return mRules
        End Get
    End Property
End Class

<DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService")>
Public Class BrokenValidationRule
    <DataMember(Name:="MethodName")>
    Private mMethodName As String = String.Empty
    <DataMember(Name:="PropertyName")>
    Private mPropertyName As String = String.Empty
    <DataMember(Name:="Description")>
    Private mDescription As String = String.Empty
    <DataMember(Name:="Reason")>
    Private mReason As String = String.Empty
    ''' <summary>
    ''' Index is stored and exposed as received; nothing in this class gives it any further meaning
    ''' or checks its range.
    ''' </summary>
    <DataMember(Name:="Index")>
    Private mIndex As Int32 = 0

    Public ReadOnly Property MethodName() As String
        Get
            Return mMethodName
        End Get
    End Property
    Public ReadOnly Property PropertyName() As String
        Get
            Return mPropertyName
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return mDescription
        End Get
    End Property
    Public ReadOnly Property Reason() As String
        Get
            Return mReason
        End Get
    End Property
    Public ReadOnly Property Index() As Int32
        Get
            Return mIndex
        End Get
    End Property
End Class

End Namespace
