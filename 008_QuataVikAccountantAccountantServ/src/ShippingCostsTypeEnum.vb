' Who bears shipping costs, named ShippingCostsType: none (0), supplier (1) or buyer (2).
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="ShippingCostsType")>
Public Enum ShippingCostsTypeEnum
	<EnumMember>
	None = 0

	<EnumMember>
	Supplier = 1

	<EnumMember>
	Buyer = 2
End Enum
