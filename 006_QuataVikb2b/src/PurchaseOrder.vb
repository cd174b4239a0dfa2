' Represents a purchase order that XmlSerializer writes and reads under the PurchaseOrder root
' element. Dates are kept as date-only fields that the serializer ignores, and yyyyMMdd string
' twins carry the XML elements, with Specified flags deciding whether each date is written. The
' order goes from the buyer to the supplier, as the sender and receiver overrides show. Its total
' is summed from the lines by RecalulateTotals, which callers must run after changing Lines. Parse
' turns an XML string back into an instance.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Guid("816DAA66-9F21-4674-833A-0433FB6EB248"), _
ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)> _
<XmlRoot(Namespace:="http://www.b2bvendor.example/b2b/", ElementName:="PurchaseOrder", IsNullable:=False), XmlType(Namespace:="http://www.b2bvendor.example/b2b/")> _
Public Class PurchaseOrder
    Inherits b2bDocument

    Friend Const RootElement As String = "PurchaseOrder"


    <Xml.Serialization.XmlIgnore()> _
    Public Property DeliveryDate() As Date
        Get
            Return mDeliveryDate
        End Get
        Set(ByVal value As Date)
            ' Only the date part is kept, so a value carrying 15:30 is stored as midnight of the
            ' same day.
            mDeliveryDate = value.Date
        End Set
    End Property
    Private mDeliveryDate As Date
    <Xml.Serialization.XmlIgnore(), ComVisible(False)> _
    Public ReadOnly Property DeliveryDateAsStringSpecified() As Boolean
        Get
            ' XmlSerializer reads this flag to leave out DeliveryDate while it still holds the
            ' default Date that the constructor sets.
            Return mDeliveryDate <> Nothing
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

    <XmlElement()> _
    Public Property Supplier() As WayBillActorInfo
    <XmlElement()> _
    Public Property Buyer() As WayBillActorInfo
    <XmlElement()> _
    Public Property Delivery() As WayBillDeliveryInfo

    ''' <summary>
    ''' Each line is written as its own POLine element directly under the root, with no wrapping
    ''' list element.
    ''' </summary>
    <XmlElement(ElementName:="POLine", Type:=GetType(POLine)), ComVisible(False)> _
    Public Property Lines() As List(Of POLine)
    ''' <summary>
    ''' The COM wrapper is built on first access over the list that Lines holds at that moment, and
    ''' later calls reuse it.
    ''' </summary>
    Public ReadOnly Property LinesCom() As POLinesComWrapper
        Get
            If wrapper Is Nothing Then
                wrapper = New POLinesComWrapper(Me.Lines)
            End If
            Return wrapper
        End Get
    End Property
    Private wrapper As POLinesComWrapper

    Sub New()
        Version = "1.0"
        CreationDate = Date.Now
        DeliveryDate = Nothing
        Supplier = New WayBillActorInfo()
        Buyer = New WayBillActorInfo()
        Delivery = New WayBillDeliveryInfo()
        Lines = New List(Of POLine)
        ' Runs after Lines is created, so a new order starts with TotalAmount 0.
        RecalulateTotals()
    End Sub

    ''' <summary>
    ''' do not forget to invoke this method whenever modifying the lines
    ''' </summary>
    Public Sub RecalulateTotals()
        Me.TotalAmount = 0
        If Me.Lines IsNot Nothing Then
            For Each wl As POLine In Me.Lines
                ' Example: lines with Amount 10.50 and 4.25 give TotalAmount 14.75, and a Nothing
                ' Lines list leaves it at 0.
                Me.TotalAmount += wl.Amount
            Next
        End If
    End Sub

    Public Overrides Function Comment() As String
        Return Me.Buyer.AdditionalData
    End Function

    Public Overrides Function ReceiverId() As Integer
        Return Me.Supplier.ActorId
    End Function

    Public Overrides Function SenderId() As Integer
        Return Me.Buyer.ActorId
    End Function

    Friend Shared Function Parse(ByVal source As String) As PurchaseOrder
        Dim serializer As New XmlSerializer(GetType(PurchaseOrder))
        Dim deserialized As Object = Nothing
        Using reader As New StringReader(source)
            ' Malformed XML or a different root element makes Deserialize throw instead of
            ' returning Nothing.
            deserialized = serializer.Deserialize(reader)
        End Using
        Return (DirectCast(deserialized, PurchaseOrder))
    End Function

End Class
