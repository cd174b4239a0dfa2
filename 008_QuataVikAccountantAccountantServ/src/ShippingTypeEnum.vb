' Shipping types under contract name ShippingType, numbered 0 to 6 with None at 0, from internal
' shipping to sub-waybill.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="ShippingType")>
Public Enum ShippingTypeEnum
	<EnumMember>
	None = 0

	<EnumMember>
	InternalShipping = 1

	<EnumMember>
	SupplyWithShipping = 2

	<EnumMember>
	SupplyWithoutShipping = 3

	<EnumMember>
	Distribution = 4

	<EnumMember>
	Reversion = 5

	<EnumMember>
	SubWayBill = 6
End Enum
