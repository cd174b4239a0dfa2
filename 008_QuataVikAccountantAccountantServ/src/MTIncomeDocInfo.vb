' Defines the data contracts that carry an income document and its line items through
' DataContractSerializer. MTIncomeDocInfo holds the header and a Specification list of
' MTIncomeSpecificationRow items. MTIncomeGEDocInfo extends it with shipping, waybill and invoice
' fields. The types hold no logic, and their wire shape comes entirely from the DataMember
' attributes. Element order, the required flags and the shared namespace must therefore stay
' stable, or existing senders and readers stop matching.
Imports System.Runtime.Serialization

''' <summary>
''' Each row is one line item of the document's Specification list. Members 0–4 are required, so a
''' row whose XML lacks any of them fails with a SerializationException. RowID and UnitCode may be
''' absent and then keep their type defaults (0 and Nothing).
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class MTIncomeSpecificationRow
    Inherits SerializationBase

    ''' <summary>
    ''' Order fixes the element sequence, and DataContractSerializer reads elements in that
    ''' sequence. An element sent out of place is skipped, and because this one is required, the
    ''' whole row then fails.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public Property MTCode As String

    <DataMember(IsRequired:=True, Order:=1)>
    Public Property Quantity As Decimal

    <DataMember(IsRequired:=True, Order:=2)>
    Public Property Amount As Decimal

    <DataMember(IsRequired:=True, Order:=3)>
    Public Property Account As String

    <DataMember(IsRequired:=True, Order:=4)>
    Public Property VAT As Boolean

    <DataMember(IsRequired:=False, Order:=5)>
    Public Property RowID As Integer

    <DataMember(IsRequired:=False, Order:=6)>
    Public Property UnitCode As String
End Class


''' <summary>
''' This is the header of an income document. Data members of BaseDocInfo are written before these,
''' because a base contract's members always precede the derived ones whatever their Order.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class MTIncomeDocInfo
    Inherits BaseDocInfo

    <DataMember(IsRequired:=True, Order:=0)>
    Public Property DocumentNumber As String

    <DataMember(IsRequired:=False, Order:=1)>
    Public Property PartnerName As String

    <DataMember(IsRequired:=True, Order:=2)>
    Public Property DocumentDate As Date

    <DataMember(IsRequired:=False, Order:=3)>
    Public Property Comment As String

    <DataMember(IsRequired:=True, Order:=4)>
    Public Property CurrencyCode As String

    <DataMember(IsRequired:=True, Order:=5)>
    Public Property CurrencyExchangeRate As Decimal

    <DataMember(IsRequired:=True, Order:=6)>
    Public Property CurrencyExchangeBase As Decimal

    <DataMember(IsRequired:=False, Order:=7)>
    Public Property Storage As String

    <DataMember(IsRequired:=False, Order:=8)>
    Public Property PartnerCode As String

    <DataMember(IsRequired:=False, Order:=9)>
    Public Property PartnerAccount As String

    <DataMember(IsRequired:=False, Order:=10)>
    Public Property PrePaymentAccount As String

    <DataMember(IsRequired:=False, Order:=11)>
    Public Property AnalyticGroup1 As String

    <DataMember(IsRequired:=False, Order:=12)>
    Public Property AnalyticGroup2 As String

    ''' <summary>
    ''' Order jumps from 12 to 22. Only relative order counts, so the gap changes nothing on the
    ''' wire. Any member later given an Order in that range will sit between AnalyticGroup2 and
    ''' IncomeType in the XML.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=22)>
    Public Property IncomeType As MTIncomeTypeEnum

    ''' <summary>
    ''' With EmitDefaultValue False, a VATType equal to the enum's default (underlying value 0) is
    ''' left out of the XML. The member is optional, so a reader gets that same default back.
    ''' </summary>
    <DataMember(IsRequired:=False, EmitDefaultValue:=False, Order:=23)>
Public Property VATType As VATTypeEnum

<DataMember(IsRequired:=False, Order:=24)>
Public Property ISN As String

''' <summary>
''' There is no initializer. A document built in code, or received without a Specification element,
''' has Nothing here rather than an empty list, so check before iterating.
''' </summary>
<DataMember(IsRequired:=False, Order:=25)>
Public Property Specification As List(Of MTIncomeSpecificationRow)
End Class

''' <summary>
''' Adds shipping, waybill and invoice data to an income document. Orders 26–46 continue the base
''' numbering, though these members are serialized after all MTIncomeDocInfo members in any case.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class MTIncomeGEDocInfo
Inherits MTIncomeDocInfo

''' <summary>
''' These are backing fields only. DataMember sits on the properties, so the serializer goes through
''' getters and setters that just read and write these fields.
''' </summary>
Private _ShippingType As ShippingTypeEnum
Private _ShippingAddressStart As String
Private _ShippingAddressEnd As String
Private _TransportType As TransportTypeEnum
Private _DriverID As String
Private _DriverPerson As String
Private _CarNumber As String
Private _ShippingTrailer As String
Private _ShippingCostsType As ShippingCostsTypeEnum
Private _ShippingCostsSumm As Decimal
''' <summary>
''' Nullable, so a missing start date can be held. Nothing is written as a nil element rather than
''' omitted, since EmitDefaultValue is left on.
''' </summary>
Private _ShippingStartDate As Date?
Private _SubmitPerson As String
Private _ReceiverPerson As String
Private _WayBillN As String
Private _WayBillID As String
Private _InvoiceN As String
Private _InvoiceID As String
Private _RSWayBillState As String
Private _RSWayBillStatus As String
Private _RSInvoiceState As String
Private _RSInvoiceStatus As String

<DataMember(IsRequired:=False, Order:=26)>
Public Property ShippingType As ShippingTypeEnum
Get
Return Me._ShippingType
End Get
Set(value As ShippingTypeEnum)
Me._ShippingType = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=27)>
Public Property ShippingAddressStart As String
Get
Return Me._ShippingAddressStart
End Get
Set(value As String)
Me._ShippingAddressStart = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=28)>
Public Property ShippingAddressEnd As String
Get
Return Me._ShippingAddressEnd
End Get
Set(value As String)
Me._ShippingAddressEnd = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=29)>
Public Property TransportType As TransportTypeEnum
Get
Return Me._TransportType
End Get
Set(value As TransportTypeEnum)
Me._TransportType = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=30)>
Public Property DriverID As String
Get
Return Me._DriverID
End Get
Set(value As String)
Me._DriverID = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=31)>
Public Property DriverPerson As String
Get
Return Me._DriverPerson
End Get
Set(value As String)
Me._DriverPerson = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=32)>
Public Property CarNumber As String
Get
Return Me._CarNumber
End Get
Set(value As String)
Me._CarNumber = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=33)>
Public Property ShippingTrailer As String
Get
Return Me._ShippingTrailer
End Get
Set(value As String)
Me._ShippingTrailer = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=34)>
Public Property ShippingCostsType As ShippingCostsTypeEnum
Get
Return Me._ShippingCostsType
End Get
Set(value As ShippingCostsTypeEnum)
Me._ShippingCostsType = value
End Set
End Property

''' <summary>
''' If the element is absent when reading, this stays 0, which cannot be told apart from an explicit
''' zero sum.
''' </summary>
<DataMember(IsRequired:=False, Order:=35)>
Public Property ShippingCostsSumm As Decimal
Get
Return Me._ShippingCostsSumm
End Get
Set(value As Decimal)
Me._ShippingCostsSumm = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=36)>
Public Property ShippingStartDate As Date?
Get
Return Me._ShippingStartDate
End Get
Set(value As Date?)
Me._ShippingStartDate = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=37)>
Public Property SubmitPerson As String
Get
Return Me._SubmitPerson
End Get
Set(value As String)
Me._SubmitPerson = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=38)>
Public Property ReceiverPerson As String
Get
Return Me._ReceiverPerson
End Get
Set(value As String)
Me._ReceiverPerson = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=39)>
Public Property WayBillN As String
Get
Return Me._WayBillN
End Get
Set(value As String)
Me._WayBillN = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=40)>
Public Property WayBillID As String
Get
Return Me._WayBillID
End Get
Set(value As String)
Me._WayBillID = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=41)>
Public Property InvoiceN As String
Get
Return Me._InvoiceN
End Get
Set(value As String)
Me._InvoiceN = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=42)>
Public Property InvoiceID As String
Get
Return Me._InvoiceID
End Get
Set(value As String)
Me._InvoiceID = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=43)>
Public Property RSWayBillState As String
Get
Return Me._RSWayBillState
End Get
Set(value As String)
Me._RSWayBillState = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=44)>
Public Property RSWayBillStatus As String
Get
Return Me._RSWayBillStatus
End Get
Set(value As String)
Me._RSWayBillStatus = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=45)>
Public Property RSInvoiceState As String
Get
Return Me._RSInvoiceState
End Get
Set(value As String)
Me._RSInvoiceState = value
End Set
End Property

<DataMember(IsRequired:=False, Order:=46)>
Public Property RSInvoiceStatus As String
Get
Return Me._RSInvoiceStatus
End Get
Set(value As String)
Me._RSInvoiceStatus = value
End Set
End Property

End Class
