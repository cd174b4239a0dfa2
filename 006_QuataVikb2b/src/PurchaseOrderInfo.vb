' Summarizes a purchase order for COM callers by copying fields from a subscriber Order record and
' mapping that record's state enum onto PurchaseOrderState.
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices

''' <summary>
''' Summarized information about the 'Purchase order'
''' </summary>
<Guid("FEBD9CFD-A95D-4A41-B5D7-1DEC61C71689"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)> _
Public Class PurchaseOrderInfo

    Public Property Id() As Guid
    Public Property DeliveryDate() As Date
    Public Property CreationDate() As Date
    Public Property ModifiedDate() As Date
    Public Property SupplierId() As Integer
    Public Property BuyerId() As Integer
    Public Property Comment() As String
    Public Property ExistAttachment() As Boolean
    Public Property State() As PurchaseOrderState
    Public Property StateChangeComment() As String
    ''' <summary>
    ''' This value is marshaled to COM as the Currency type rather than as a Decimal.
    ''' </summary>
    Public Property TotalAmount() As <MarshalAs(UnmanagedType.Currency)> Decimal

    Public Property Id_String() As String
        Get
            Return Me.Id.ToString()
        End Get
        Set(ByVal value As String)
            ' Guid.Parse throws on a null or badly formed string, and in that case Id keeps its
            ' previous value.
            Me.Id = Guid.Parse(value)
        End Set
    End Property


    Friend Sub New(ByVal order As b2bSubscriber.Order)
        Me.Id = order.Id
        ' When the order has no delivery date, DeliveryDate keeps its default Date value.
        If order.DeliveryDate.HasValue Then
            Me.DeliveryDate = order.DeliveryDate.Value
        End If
        Me.CreationDate = order.CreationDate
        Me.BuyerId = order.BuyerId
        ' The order's seller becomes SupplierId.
        Me.SupplierId = order.SellerId
        Me.Comment = order.Comment
        Me.State = DecodeAppState(order.State)
        Me.StateChangeComment = order.StateChangeComment
        Me.ModifiedDate = order.ModifiedDate
        ' When HasAttachment has no value, ExistAttachment is False.
        Me.ExistAttachment = order.HasAttachment.GetValueOrDefault()
        Me.TotalAmount = order.TotalAmount
    End Sub

    ''' <summary>
    ''' Maps each of the four listed subscriber states to the PurchaseOrderState of the same name,
    ''' and any other value yields Undefined.
    ''' </summary>
    Friend Shared Function DecodeAppState(ByVal state As b2bSubscriber.AppStateEnum) As PurchaseOrderState
        Select Case state
            Case b2bSubscriber.AppStateEnum.Pending
                Return PurchaseOrderState.Pending
            Case b2bSubscriber.AppStateEnum.Confirmed
                Return PurchaseOrderState.Confirmed
            Case b2bSubscriber.AppStateEnum.Rejected
                Return PurchaseOrderState.Rejected
            Case b2bSubscriber.AppStateEnum.Sent
                Return PurchaseOrderState.Sent
            Case Else
                Return PurchaseOrderState.Undefined
        End Select
    End Function

End Class
