' Income types named MTIncomeType; only the values 1 and 4 are defined.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="MTIncomeType")>
Public Enum MTIncomeTypeEnum
	<EnumMember>
	FromSupplierWithInvoice = 1

	<EnumMember>
	FromShopWithCheck = 4
End Enum
