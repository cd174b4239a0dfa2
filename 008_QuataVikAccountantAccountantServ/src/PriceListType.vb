' Byte-backed price list kinds; with no Name given, the contract name is PriceListType itself.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Enum PriceListType As Byte
	<EnumMember>
	WholeSalePriceWithNCC = 1

	<EnumMember>
	RetailSalePriceWithNCC = 2

	<EnumMember>
	WholeSalePriceWithCurrency = 3

	<EnumMember>
	SelfCost = 4
End Enum
