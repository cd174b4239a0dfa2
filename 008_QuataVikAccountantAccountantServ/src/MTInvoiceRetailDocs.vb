' Defines the data contracts that DataContractSerializer exchanges. The first is a retail invoice
' header with document, supplier, buyer, VAT, shipping and status fields and a list of
' specification rows. The second is a separate row type that moves goods by code and quantity. The
' serializer writes base-class members first, then each class's own members by ascending Order,
' and gaps in the numbering are allowed. Any member marked IsRequired must be present in incoming
' XML, or deserialization throws.
Imports System.Runtime.Serialization

''' <summary>
''' The namespace is part of the wire contract. Both ends must use the same string, or the elements
''' will not bind to these properties.
''' </summary>
<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Class MTInvoiceRetailDocInfo : Inherits BaseDocInfo
   ''' <summary>
   ''' DocumentDate, DocumentNumber, VATType and TotalAmount are the required members of the header.
   ''' A message that lacks any one of them is rejected rather than filled with defaults.
   ''' </summary>
   <DataMember(IsRequired:=True, Order:=0)> Public Property DocumentDate As Date
   <DataMember(IsRequired:=True, Order:=1)> Public Property DocumentNumber As String

   <DataMember(IsRequired:=False, Order:=2)> Public Property ECRCheckNumber As String
   <DataMember(IsRequired:=False, Order:=3)> Public Property BuyerCode As String
   <DataMember(IsRequired:=False, Order:=4)> Public Property ContractNumber As String
   ''' <summary>
   ''' This is nullable, so an absent contract date stays Nothing instead of becoming Date.MinValue.
   ''' </summary>
   <DataMember(IsRequired:=False, Order:=5)> Public Property ContractDate As Date?
   <DataMember(IsRequired:=False, Order:=6)> Public Property CashDesk As String
   <DataMember(IsRequired:=False, Order:=7)> Public Property BuyerSyntAccount As String
   <DataMember(IsRequired:=False, Order:=8)> Public Property VATSyntAccount As String

   <DataMember(IsRequired:=False, Order:=12)> Public Property AnalyticGroup1 As String
   <DataMember(IsRequired:=False, Order:=13)> Public Property AnalyticGroup2 As String
   <DataMember(IsRequired:=False, Order:=14)> Public Property Comment As String

   <DataMember(IsRequired:=False, Order:=15)> Public Property SupplierName As String
   <DataMember(IsRequired:=False, Order:=16)> Public Property SupplierLegalAddress As String
   ''' <summary>
   ''' The serializer skips constructors and property initializers. If this element is absent, a
   ''' deserialized object therefore holds Nothing here, and the initializer only affects objects
   ''' built in code.
   ''' </summary>
   <DataMember(IsRequired:=False, Order:=17)> Public Property SupplierBusinessAddress As String = ""
   <DataMember(IsRequired:=False, Order:=18)> Public Property SupplierSettlementAccount As String
   <DataMember(IsRequired:=False, Order:=19)> Public Property SupplierTaxCode As String
   <DataMember(IsRequired:=False, Order:=20)> Public Property SupplierManagerPost As String
   <DataMember(IsRequired:=False, Order:=21)> Public Property SupplierManagerName As String
   <DataMember(IsRequired:=False, Order:=22)> Public Property SupplierChiefAccountantPost As String
   <DataMember(IsRequired:=False, Order:=22)> Public Property SupplierChiefAccountantName As String

   <DataMember(IsRequired:=False, Order:=23)> Public Property BuyerName As String
   <DataMember(IsRequired:=False, Order:=24)> Public Property BuyerLegalAddress As String
   <DataMember(IsRequired:=False, Order:=25)> Public Property BuyerBusinessAddress As String
   <DataMember(IsRequired:=False, Order:=26)> Public Property BuyerSettlementAccount As String
   <DataMember(IsRequired:=False, Order:=27)> Public Property BuyerTaxCode As String
   <DataMember(IsRequired:=False, Order:=28)> Public Property BuyerManagerPost As String
   <DataMember(IsRequired:=False, Order:=29)> Public Property BuyerManagerName As String
   <DataMember(IsRequired:=False, Order:=30)> Public Property BuyerChiefAccountantPost As String
   <DataMember(IsRequired:=False, Order:=31)> Public Property BuyerChiefAccountantName As String
   <DataMember(IsRequired:=False, Order:=32)> Public Property BuyerStateRegisterNumber As String

   <DataMember(IsRequired:=True, Order:=34)> Public Property VATType As VATShortTypeEnum
   <DataMember(IsRequired:=False, Order:=35)> Public Property Storage As String
   <DataMember(IsRequired:=True, Order:=36)> Public Property TotalAmount As Decimal
   ''' <summary>
   ''' Optional Decimal members read as 0 when their element is missing, so a zero amount and an
   ''' omitted one look the same to callers.
   ''' </summary>
   <DataMember(IsRequired:=False, Order:=37)> Public Property AmountVAT As Decimal

   <DataMember(IsRequired:=False, Order:=40)> Public Property ShippingType As ShippingTypeEnum
   <DataMember(IsRequired:=False, Order:=41)> Public Property ShippingAddressStart As String
   <DataMember(IsRequired:=False, Order:=42)> Public Property ShippingAddressEnd As String
   <DataMember(IsRequired:=False, Order:=43)> Public Property TransportType As TransportTypeEnum
   <DataMember(IsRequired:=False, Order:=44)> Public Property DriverForeign As Boolean
   <DataMember(IsRequired:=False, Order:=45)> Public Property DriverID As String
   <DataMember(IsRequired:=False, Order:=46)> Public Property DriverPerson As String
   <DataMember(IsRequired:=False, Order:=47)> Public Property CarNumber As String
   <DataMember(IsRequired:=False, Order:=48)> Public Property ShippingTrailer As String
   <DataMember(IsRequired:=False, Order:=49)> Public Property ShippingCostsType As ShippingCostsTypeEnum
   <DataMember(IsRequired:=False, Order:=50)> Public Property ShippingCostsSumm As Decimal
   ''' <summary>
   ''' Like ContractDate, this is nullable so that a missing start date can be told apart from a
   ''' real date.
   ''' </summary>
   <DataMember(IsRequired:=False, Order:=51)> Public Property ShippingStartDate As Date?
   <DataMember(IsRequired:=False, Order:=52)> Public Property SubmittPerson As String
   <DataMember(IsRequired:=False, Order:=53)> Public Property ReceiverPerson As String
   <DataMember(IsRequired:=False, Order:=54)> Public Property WayBillN As String
   <DataMember(IsRequired:=False, Order:=55)> Public Property WayBillID As String
   <DataMember(IsRequired:=False, Order:=56)> Public Property InvoiceN As String
   <DataMember(IsRequired:=False, Order:=57)> Public Property InvoiceID As String
   <DataMember(IsRequired:=False, Order:=58)> Public Property RSWayBillState As String
   <DataMember(IsRequired:=False, Order:=59)> Public Property RSWayBillStatus As String
   <DataMember(IsRequired:=False, Order:=60)> Public Property RSInvoiceState As String
   <DataMember(IsRequired:=False, Order:=61)> Public Property RSInvoiceStatus As String

   <DataMember(IsRequired:=False, Order:=62)> Public Property ISN As String
   <DataMember(IsRequired:=False, Order:=63)> Public Property DiscountPercent As Decimal

   ''' <summary>
   ''' This is Nothing when the element is missing and an empty list when the element is present but
   ''' has no rows. Check for Nothing before iterating.
   ''' </summary>
   <DataMember(IsRequired:=False, Order:=64)> Public Property Specification As List(Of InvoiceSpecificationRow)

End Class

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Class MTMoveSpecificationRow : Inherits SerializationBase
   <DataMember(IsRequired:=True, Order:=0)> Public Property MTCode As String = ""
   <DataMember(IsRequired:=True, Order:=1)> Public Property Quantity As Decimal
   <DataMember(IsRequired:=False, Order:=2)> Public Property Amount As Decimal
   ''' <summary>
   ''' As in the header, these string initializers apply only to rows created in code. Deserialized
   ''' rows that omit these optional elements hold Nothing.
   ''' </summary>
   <DataMember(IsRequired:=False, Order:=3)> Public Property IncomeSyntAcc As String = ""
   <DataMember(IsRequired:=False, Order:=4)> Public Property ExpenseMethod As String = ""
   <DataMember(IsRequired:=False, Order:=5)> Public Property PartyMethod As String = ""
   <DataMember(IsRequired:=False, Order:=6)> Public Property UnitCode As String
End Class
