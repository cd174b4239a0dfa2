' Defines the message shapes of two document records that a service exchanges through
' DataContractSerializer. The invoice class carries header fields, supplier and buyer details,
' shipping data, status strings and a list of specification rows. The return class reuses all of
' these and adds one reference field. Members marked IsRequired must appear in incoming messages
' or deserialization fails, while optional value-type members fall back to their type defaults.
' Order values fix the element sequence, and members of the inherited base class are written
' before these.
#Region " Imports "

Imports System.Runtime.Serialization
Imports System.ServiceModel

#End Region

#Region " MTInvoiceGEDocInfo "
''' <summary>
''' A property serializes only because it carries DataMember, so a property added without that
''' attribute is silently left out of messages. Both sides of the service must use the same contract
''' namespace, or the elements will not bind.
''' </summary>
<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Class MTInvoiceGEDocInfo
	Inherits BaseDocInfo

	''' <summary>
	''' Order numbers run from 0 to 62 without gaps. Renumbering changes the element order in the
	''' message and breaks clients that expect the existing sequence.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=0)>
	Public Property DocumentNumber As String

	<DataMember(IsRequired:=True, Order:=1)>
	Public Property DocumentDate As DateTime

	<DataMember(IsRequired:=False, Order:=2)>
	Public Property BuyerCode As String

	<DataMember(IsRequired:=True, Order:=3)>
	Public Property CurrencyCode As String

	''' <summary>
	''' Both exchange fields are required Decimals, so a message that lacks either one is rejected
	''' rather than read as 0.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=4)>
	Public Property CurrencyExchangeRate As Decimal

	<DataMember(IsRequired:=True, Order:=5)>
	Public Property CurrencyExchangeBase As Decimal

	<DataMember(IsRequired:=False, Order:=6)>
	Public Property ContractNumber As String

	''' <summary>
	''' This is nullable so that a missing contract date stays Nothing instead of becoming
	''' DateTime.MinValue. ShippingStartDate below follows the same pattern.
	''' </summary>
	<DataMember(IsRequired:=False, Order:=7)>
	Public Property ContractDate As Date?

	<DataMember(IsRequired:=False, Order:=8)>
	Public Property BuyerSyntAccount As String

	<DataMember(IsRequired:=False, Order:=9)>
	Public Property PrePaymentAccount As String

	<DataMember(IsRequired:=False, Order:=10)>
	Public Property VATSyntAccount As String

	<DataMember(IsRequired:=False, Order:=11)>
	Public Property AnalyticGroup1 As String

	<DataMember(IsRequired:=False, Order:=12)>
	Public Property AnalyticGroup2 As String

	<DataMember(IsRequired:=False, Order:=13)>
	Public Property Comment As String

	<DataMember(IsRequired:=False, Order:=14)>
	Public Property SupplierName As String

	<DataMember(IsRequired:=False, Order:=15)>
	Public Property SupplierLegalAddress As String

	<DataMember(IsRequired:=False, Order:=16)>
	Public Property SupplierBusinessAddress As String

	<DataMember(IsRequired:=False, Order:=17)>
	Public Property SupplierSettlementAccount As String

	<DataMember(IsRequired:=False, Order:=18)>
	Public Property SupplierTaxCode As String

	<DataMember(IsRequired:=False, Order:=19)>
	Public Property SupplierManagerPost As String

	<DataMember(IsRequired:=False, Order:=20)>
	Public Property SupplierManagerName As String

	<DataMember(IsRequired:=False, Order:=21)>
	Public Property SupplierChiefAccountantPost As String

	<DataMember(IsRequired:=False, Order:=22)>
	Public Property SupplierChiefAccountantName As String

	<DataMember(IsRequired:=False, Order:=23)>
	Public Property BuyerName As String

	<DataMember(IsRequired:=False, Order:=24)>
	Public Property BuyerLegalAddress As String

	<DataMember(IsRequired:=False, Order:=25)>
	Public Property BuyerBusinessAddress As String

	<DataMember(IsRequired:=False, Order:=26)>
	Public Property BuyerSettlementAccount As String

	<DataMember(IsRequired:=False, Order:=27)>
	Public Property BuyerTaxCode As String

	''' <summary>
	''' An optional Boolean cannot tell a missing element from False, because an omitted element
	''' leaves False. DriverForeign behaves the same way.
	''' </summary>
	<DataMember(IsRequired:=False, Order:=28)>
	Public Property BuyerForeign As Boolean

	<DataMember(IsRequired:=False, Order:=29)>
	Public Property BuyerManagerPost As String

	<DataMember(IsRequired:=False, Order:=30)>
	Public Property BuyerManagerName As String

	<DataMember(IsRequired:=False, Order:=31)>
	Public Property BuyerChiefAccountantPost As String

	<DataMember(IsRequired:=False, Order:=32)>
	Public Property BuyerChiefAccountantName As String

	''' <summary>
	''' Unlike the other enum members, the VAT type must be present in every message.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=33)>
	Public Property VATType As VATTypeEnum

	<DataMember(IsRequired:=False, Order:=34)>
	Public Property Storage As String

	''' <summary>
	''' This and the optional totals below read as 0 when omitted, so a 0 here cannot be told apart
	''' from a missing value.
	''' </summary>
	<DataMember(IsRequired:=False, Order:=35)>
	Public Property DiscountPercent As Decimal

	<DataMember(IsRequired:=False, Order:=36)>
	Public Property TotalAmount As Decimal

	<DataMember(IsRequired:=False, Order:=37)>
	Public Property AmountVAT As Decimal

	''' <summary>
	''' When omitted, this and the other optional enums hold the value zero.
	''' </summary>
	<DataMember(IsRequired:=False, Order:=38)>
	Public Property ShippingType As ShippingTypeEnum

	<DataMember(IsRequired:=False, Order:=39)>
	Public Property ShippingAddressStart As String

	<DataMember(IsRequired:=False, Order:=40)>
	Public Property ShippingAddressEnd As String

	<DataMember(IsRequired:=False, Order:=41)>
	Public Property TransportType As TransportTypeEnum

	<DataMember(IsRequired:=False, Order:=42)>
	Public Property DriverForeign As Boolean

	<DataMember(IsRequired:=False, Order:=43)>
	Public Property DriverID As String

	<DataMember(IsRequired:=False, Order:=44)>
	Public Property DriverPerson As String

	<DataMember(IsRequired:=False, Order:=45)>
	Public Property CarNumber As String

	<DataMember(IsRequired:=False, Order:=46)>
	Public Property ShippingTrailer As String

	<DataMember(IsRequired:=False, Order:=47)>
	Public Property ShippingCostsType As ShippingCostsTypeEnum

	<DataMember(IsRequired:=False, Order:=48)>
	Public Property ShippingCostsSumm As Decimal

	<DataMember(IsRequired:=False, Order:=49)>
	Public Property ShippingStartDate As Date?

	<DataMember(IsRequired:=False, Order:=50)>
	Public Property SubmittPerson As String

	<DataMember(IsRequired:=False, Order:=51)>
	Public Property ReceiverPerson As String

	<DataMember(IsRequired:=False, Order:=52)>
	Public Property WayBillN As String

	<DataMember(IsRequired:=False, Order:=53)>
	Public Property WayBillID As String

	<DataMember(IsRequired:=False, Order:=54)>
	Public Property InvoiceN As String

	<DataMember(IsRequired:=False, Order:=55)>
	Public Property InvoiceID As String

	<DataMember(IsRequired:=False, Order:=56)>
	Public Property UnitInvoiceISN As String

	<DataMember(IsRequired:=False, Order:=57)>
	Public Property RSWayBillState As String

	<DataMember(IsRequired:=False, Order:=58)>
	Public Property RSWayBillStatus As String

	<DataMember(IsRequired:=False, Order:=59)>
	Public Property RSInvoiceState As String

	<DataMember(IsRequired:=False, Order:=60)>
	Public Property RSInvoiceStatus As String

	<DataMember(IsRequired:=False, Order:=61)>
	Public Property ISN As String

	''' <summary>
	''' This stays Nothing when the element is missing, so readers must test for Nothing before
	''' iterating the rows.
	''' </summary>
	<DataMember(IsRequired:=False, Order:=62)>
	Public Property Specification As List(Of InvoiceSpecificationRow)

End Class
#End Region

#Region " MTReturnFromCustomerGEDocInfo "
''' <summary>
''' Shares the invoice namespace and every inherited member, and the serializer writes all invoice
''' members before this class's own.
''' </summary>
<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Class MTReturnFromCustomerGEDocInfo
	Inherits MTInvoiceGEDocInfo

	''' <summary>
	''' This is optional, so a return message without it still deserializes and leaves the value
	''' Nothing.
	''' </summary>
	<DataMember(IsRequired:=False, Order:=63)>
	Public Property BaseISN As String
End Class
#End Region
