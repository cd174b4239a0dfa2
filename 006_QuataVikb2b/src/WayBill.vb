' Represents a waybill that XmlSerializer writes and reads under the WayBill root element. The
' typed Date and Guid properties are ignored by the serializer, and string companions carry the
' DeliveryDate, CreationDate and POId elements. Each optional element has a read-only Specified
' flag, so a blank tax number, unset dates, an empty POId and zero totals are left out of the XML.
' The waybill goes from the supplier to the buyer, as the sender and receiver overrides show.
' RecalulateTotals rebuilds four totals from the lines and must be run after editing Lines, and
' Parse rebuilds an instance from an XML string.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Guid("B8D24998-FFE3-48E9-A570-F22E2FA8BC63"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)> _
<XmlRoot(Namespace:="http://www.b2bvendor.example/b2b/", ElementName:="WayBill", IsNullable:=False), XmlType(Namespace:="http://www.b2bvendor.example/b2b/")> _
Public Class WayBill
    Inherits b2bDocument

    Friend Const RootElement As String = "WayBill"

    <XmlElement()> _
    Public Property TaxServiceNumber() As String
    <Xml.Serialization.XmlIgnore, ComVisible(False)> _
    Public ReadOnly Property TaxServiceNumberSpecified() As Boolean
        Get
            ' A whitespace-only number counts as absent, so a value of "   " is not written.
            Return Not String.IsNullOrWhiteSpace(Me.TaxServiceNumber)
        End Get
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public Property DeliveryDate() As Date
        Get
            Return mDeliveryDate
        End Get
        Set(ByVal value As Date)
            ' The time of day is dropped, so a value at 15:30 is stored as midnight of that day.
            mDeliveryDate = value.Date
        End Set
    End Property
    Private mDeliveryDate As Date
    <Xml.Serialization.XmlIgnore(), ComVisible(False)> _
    Public ReadOnly Property DeliveryDateAsStringSpecified() As Boolean
        Get
            ' With the constructor's EmptyDate, no DeliveryDate element is written until a real
            ' date is set.
            Return mDeliveryDate <> EmptyDate
        End Get
    End Property
    ''' <summary>
    ''' format yyyyMMdd
    ''' </summary>
    <XmlElement(ElementName:="DeliveryDate")> _
    Public Property DeliveryDateAsString() As String
        Get
            Return FormatYYYYMMDD(Me.mDeliveryDate)
        End Get
        Set(ByVal value As String)
            Me.mDeliveryDate = YYYYMMDDToDate(value)
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public Property CreationDate() As Date
        Get
            Return mCreationDate
        End Get
        Set(ByVal value As Date)
            mCreationDate = value.Date
        End Set
    End Property
    Private mCreationDate As Date
    <Xml.Serialization.XmlIgnore(), ComVisible(False)> _
    Public ReadOnly Property CreationDateAsStringSpecified() As Boolean
        Get
            Return mCreationDate <> EmptyDate
        End Get
    End Property
    <XmlElement(ElementName:="CreationDate")> _
    Public Property CreationDateAsString() As String
        Get
            Return FormatYYYYMMDD(Me.mCreationDate)
        End Get
        Set(ByVal value As String)
            Me.mCreationDate = YYYYMMDDToDate(value)
        End Set
    End Property

    ''' <summary>
    ''' POIdAsGuid and POId both read and write mPOId, so .NET code works with the Guid while XML
    ''' and COM use the string form.
    ''' </summary>
    <Xml.Serialization.XmlIgnore(), ComVisible(False)> _
    Public Property POIdAsGuid() As Guid
        Get
            Return mPOId
        End Get
        Set(ByVal value As Guid)
            mPOId = value
        End Set
    End Property
    <XmlElement()> _
    Public Property POId() As String
        Get
            Return mPOId.ToString()
        End Get
        Set(ByVal value As String)
            ' Guid.Parse throws on a badly formed string, so a bad POId element makes
            ' deserialization fail.
            mPOId = Guid.Parse(value)
        End Set
    End Property
    <Xml.Serialization.XmlIgnore(), ComVisible(False)> _
    Public ReadOnly Property POIdSpecified() As Boolean
        Get
            ' Guid.Empty is the value the constructor sets, and it leaves POId out of the XML.
            Return mPOId <> Guid.Empty
        End Get
    End Property
    Private mPOId As Guid

    <XmlElement()> _
    Public Property Supplier() As WayBillActorInfo
    <XmlElement()> _
    Public Property Buyer() As WayBillActorInfo
    <XmlElement()> _
    Public Property Delivery() As WayBillDeliveryInfo

    <XmlElement()> _
    Public Property TotalVAT() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return mTotalVAT
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
            mTotalVAT = value
        End Set
    End Property
    Private mTotalVAT As Decimal
    <Xml.Serialization.XmlIgnore(), ComVisible(False)> _
    Public ReadOnly Property TotalVATSpecified() As Boolean
        Get
            ' Zero is treated as unset, so a waybill whose lines carry no VAT writes no TotalVAT
            ' element.
            Return TotalVAT <> 0
        End Get
    End Property
    <XmlElement()> _
    Public Property TotalDiscountAmount() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return mTotalDiscountAmount
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
            mTotalDiscountAmount = value
        End Set
    End Property
    Private mTotalDiscountAmount As Decimal
    <Xml.Serialization.XmlIgnore(), ComVisible(False)> _
    Public ReadOnly Property TotalDiscountAmountSpecified() As Boolean
        Get
            Return TotalDiscountAmount <> 0
        End Get
    End Property
    <XmlElement()> _
    Public Property TotalAmountWithoutDiscount() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return mTotalAmountWithoutDiscount
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
            mTotalAmountWithoutDiscount = value
        End Set
    End Property
    Private mTotalAmountWithoutDiscount As Decimal
    <Xml.Serialization.XmlIgnore(), ComVisible(False)> _
    Public ReadOnly Property TotalAmountWithoutDiscountSpecified() As Boolean
        Get
            Return TotalAmountWithoutDiscount <> 0
        End Get
    End Property

    <XmlElement(ElementName:="WayBillLine", Type:=GetType(WayBillLine)), ComVisible(False)> _
    Public Property Lines() As List(Of WayBillLine)
    ''' <summary>
    ''' The COM wrapper is built on first access over the list that Lines holds at that moment, and
    ''' later calls reuse it.
    ''' </summary>
    Public ReadOnly Property LinesCom() As WayBillLinesComWrapper
        Get
            If wrapper Is Nothing Then
                wrapper = New WayBillLinesComWrapper(Me.Lines)
            End If
            Return wrapper
        End Get
    End Property
    Private wrapper As WayBillLinesComWrapper

    Sub New()
        Version = "1.0"
        POIdAsGuid = Guid.Empty
        TaxServiceNumber = ""
        CreationDate = Date.Now
        ' Setting EmptyDate makes DeliveryDateAsStringSpecified False on a new waybill.
        DeliveryDate = EmptyDate
        Supplier = New WayBillActorInfo()
        Buyer = New WayBillActorInfo()
        Delivery = New WayBillDeliveryInfo()
        Lines = New List(Of WayBillLine)
        ' Runs after Lines is created, so all four totals start at 0.
        RecalulateTotals()
    End Sub

    ''' <summary>
    ''' do not forget to invoke this method whenever modifying the lines
    ''' </summary>
    Public Sub RecalulateTotals()
        Me.TotalAmount = 0
        Me.TotalVAT = 0
        Me.TotalDiscountAmount = 0
        ' All four totals are cleared before summing, so calling this twice does not double them.
        Me.TotalAmountWithoutDiscount = 0
        If Me.Lines IsNot Nothing Then
            For Each wl As WayBillLine In Me.Lines
                Me.TotalAmount += wl.Amount
                Me.TotalVAT += wl.VAT
                Me.TotalDiscountAmount += wl.DiscountAmount
                ' Example: lines with VAT 2.10 and 0.90 give TotalVAT 3.00; if their discount
                ' amounts are both 0, TotalDiscountAmount stays 0 and its element is omitted.
                Me.TotalAmountWithoutDiscount += wl.AmountWithoutDiscount
            Next
        End If
    End Sub

    Public Overrides Function Comment() As String
        Return Me.Supplier.AdditionalData
    End Function

    Public Overrides Function ReceiverId() As Integer
        Return Me.Buyer.ActorId
    End Function

    Public Overrides Function SenderId() As Integer
        Return Me.Supplier.ActorId
    End Function

    Friend Shared Function Parse(ByVal source As String) As WayBill
        Dim serializer As New XmlSerializer(GetType(WayBill))
        Dim deserialized As Object = Nothing
        Using reader As New StringReader(source)
            ' Deserialize throws on malformed XML or a different root element instead of returning
            ' Nothing.
            deserialized = serializer.Deserialize(reader)
        End Using
        Return (DirectCast(deserialized, WayBill))
    End Function

End Class
