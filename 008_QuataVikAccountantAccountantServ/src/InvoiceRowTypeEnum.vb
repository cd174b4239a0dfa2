' Invoice row kinds named InvoiceRowType: material, service or fixed asset, numbered 1 to 3.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="InvoiceRowType")>
Public Enum InvoiceRowTypeEnum
	<EnumMember>
	Material = 1

	<EnumMember>
	Service = 2

	<EnumMember>
	FixedAsset = 3
End Enum
