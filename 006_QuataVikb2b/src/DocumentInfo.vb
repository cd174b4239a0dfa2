' Builds a COM-visible, XML-serializable description of one exchanged document from a
' b2bSubscriber.Document record, copying its fields and translating the service's enum values into
' this library's DocumentState and DocumentType. The Decode functions map service enums inward and
' the Encode functions map them back out, with every unknown value falling to Undefined in either
' direction. Signatures are kept as a .NET list for XML, while COM clients reach the same list
' through a wrapper that is created on first use.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Guid("D0A0B187-751C-43BC-B774-75231065F82B")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class DocumentInfo

#Region " Properties "

  Public Property Id As Guid
  Public Property Type As DocumentType
  Public Property CreationDate As DateTime
  Public Property ModifiedDate As DateTime
  Public Property SenderId As Integer
  Public Property ReceiverId As Integer
  Public Property Comment As String
  Public Property ExistAttachment As Boolean
  Public Property State As DocumentState
  Public Property StateChangeComment As String
  ''' <summary>
  ''' Marshalled as the COM Currency type, so COM callers see a currency value rather than a
  ''' Decimal.
  ''' </summary>
  Public Property TotalAmount() As <MarshalAs(UnmanagedType.Currency)> Decimal
  Public Property Number As String

  ''' <summary>
  ''' Each signature is written as a repeated Signature element with no wrapping list element; the
  ''' list is hidden from COM, which reaches it through SignaturesCom.
  ''' </summary>
  <XmlElement("Signature", GetType(Signature))>
  <ComVisible(False)>
  Public Property Signatures As List(Of Signature)

  ''' <summary>
  ''' Cached wrapper, created by the SignaturesCom getter the first time it is read and returned
  ''' unchanged on every later read.
  ''' </summary>
  Private _SignaturesCom As SignatureComWrapper
  Public ReadOnly Property SignaturesCom As SignatureComWrapper
    Get
      ' The wrapper is built from whatever Signatures holds at first access, which is Nothing if
      ' the constructor found no signatures.
      If _SignaturesCom Is Nothing Then
        _SignaturesCom = New SignatureComWrapper(Me.Signatures)
      End If
      Return _SignaturesCom
    End Get
  End Property

  ''' <summary>
  ''' Text form of Id: the getter formats the Guid, and the setter goes through Guid.Parse, so text
  ''' that is not a valid Guid throws instead of leaving Id unchanged.
  ''' </summary>
  Public Property Id_String() As String
    Get
      Return Id.ToString()
    End Get
    Set(ByVal value As String)
      Id = Guid.Parse(value)
    End Set
  End Property

#End Region

#Region " Friend Members "

  ''' <summary>
  ''' Friend, so only code in this assembly can build an instance from a service record; the enum
  ''' fields are translated through the Decode overloads below.
  ''' </summary>
  Friend Sub New(ByVal document As b2bSubscriber.Document)

    Id = document.Id
    Type = DecodeDocumentType(document.Type)
    CreationDate = document.CreationDate
    SenderId = document.SenderId
    ReceiverId = document.ReceiverId
    Comment = document.Comment
    State = DecodeDocumentState(document.State)
    StateChangeComment = document.StateChangeComment
    ModifiedDate = document.ModifiedDate
    ExistAttachment = document.HasAttachment.Value
    TotalAmount = document.TotalAmount
    Number = document.Number
    ' When the record has no signatures, Signatures stays Nothing rather than an empty list, so
    ' readers must check for Nothing.
    If document.Signatures IsNot Nothing Then
      Me.Signatures = document.Signatures.Select(Function(item) New Signature(item)).ToList()
    End If
  End Sub

  Friend Shared Function DecodeDocumentState(ByVal state As b2bSubscriber.AppStateEnum) As DocumentState
    Select Case state
      Case b2bSubscriber.AppStateEnum.Sent
        Return DocumentState.Sent
      Case b2bSubscriber.AppStateEnum.Pending
        Return DocumentState.Pending
      Case b2bSubscriber.AppStateEnum.Proposed
        Return DocumentState.Proposed
      Case b2bSubscriber.AppStateEnum.Confirmed
        Return DocumentState.Confirmed
      Case b2bSubscriber.AppStateEnum.Rejected
        Return DocumentState.Rejected
      Case Else
        Return DocumentState.Undefined
    End Select
  End Function

  ''' <summary>
  ''' Same mapping as the overload above, for the AppStateEnum of the other service namespace; both
  ''' overloads must be kept in step when a state is added.
  ''' </summary>
  Friend Shared Function DecodeDocumentState(ByVal state As Global.QuataVik.b2b.b2b.AppStateEnum) As DocumentState
    Select Case state
      Case Global.QuataVik.b2b.b2b.AppStateEnum.Sent
        Return DocumentState.Sent
      Case Global.QuataVik.b2b.b2b.AppStateEnum.Pending
        Return DocumentState.Pending
      Case Global.QuataVik.b2b.b2b.AppStateEnum.Proposed
        Return DocumentState.Proposed
      Case Global.QuataVik.b2b.b2b.AppStateEnum.Confirmed
        Return DocumentState.Confirmed
      Case Global.QuataVik.b2b.b2b.AppStateEnum.Rejected
        Return DocumentState.Rejected
      Case Else
        Return DocumentState.Undefined
    End Select
  End Function

  ''' <summary>
  ''' Reverse of DecodeDocumentState: each known state maps to the service value of the same name,
  ''' and Undefined, like any unlisted value, becomes the service's Undefined.
  ''' </summary>
  Friend Shared Function EncodeDocumentState(ByVal state As DocumentState) As b2bSubscriber.AppStateEnum
    Select Case state
      Case DocumentState.Sent : Return b2bSubscriber.AppStateEnum.Sent
      Case DocumentState.Pending : Return b2bSubscriber.AppStateEnum.Pending
      Case DocumentState.Proposed : Return b2bSubscriber.AppStateEnum.Proposed
      Case DocumentState.Confirmed : Return b2bSubscriber.AppStateEnum.Confirmed
      Case DocumentState.Rejected : Return b2bSubscriber.AppStateEnum.Rejected
      Case Else
        Return b2bSubscriber.AppStateEnum.Undefined
    End Select
  End Function

  ''' <summary>
  ''' Order is the only value whose name changes: the service's Order becomes PurchaseOrder, and the
  ''' other three keep their names.
  ''' </summary>
  Friend Shared Function DecodeDocumentType(ByVal docType As b2bSubscriber.DocumentType) As DocumentType
    Select Case docType
      Case b2bSubscriber.DocumentType.Order
        Return DocumentType.PurchaseOrder
      Case b2bSubscriber.DocumentType.WayBill
        Return DocumentType.WayBill
      Case b2bSubscriber.DocumentType.InvoiceForPayment
        Return DocumentType.InvoiceForPayment
      Case b2bSubscriber.DocumentType.ReconciliationStatement
        Return DocumentType.ReconciliationStatement
      Case Else
        Return DocumentType.Undefined
    End Select
  End Function

  Friend Shared Function DecodeDocumentType(ByVal docType As Global.QuataVik.b2b.b2b.DocumentType) As DocumentType
    Select Case docType
      Case Global.QuataVik.b2b.b2b.DocumentType.Order
        Return DocumentType.PurchaseOrder
      Case Global.QuataVik.b2b.b2b.DocumentType.WayBill
        Return DocumentType.WayBill
      Case Global.QuataVik.b2b.b2b.DocumentType.InvoiceForPayment
        Return DocumentType.InvoiceForPayment
      Case Global.QuataVik.b2b.b2b.DocumentType.ReconciliationStatement
        Return DocumentType.ReconciliationStatement
      Case Else
        Return DocumentType.Undefined
    End Select
  End Function

  ''' <summary>
  ''' Reverse of DecodeDocumentType, so PurchaseOrder goes back to the service's Order, and a round
  ''' trip through Decode and Encode returns every known type unchanged.
  ''' </summary>
  Friend Shared Function EncodeDocumentType(ByVal docType As DocumentType) As b2bSubscriber.DocumentType
    Select Case docType
      Case DocumentType.PurchaseOrder : Return b2bSubscriber.DocumentType.Order
      Case DocumentType.WayBill : Return b2bSubscriber.DocumentType.WayBill
      Case DocumentType.InvoiceForPayment : Return b2bSubscriber.DocumentType.InvoiceForPayment
      Case DocumentType.ReconciliationStatement : Return b2bSubscriber.DocumentType.ReconciliationStatement
      Case Else
        Return b2bSubscriber.DocumentType.Undefined
    End Select
  End Function

#End Region

End Class
