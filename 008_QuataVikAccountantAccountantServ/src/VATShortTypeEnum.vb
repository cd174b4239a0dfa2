' Short VAT choices named VATShortType; value 2 is skipped, so it names no member.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="VATShortType")>
Public Enum VATShortTypeEnum
	<EnumMember>
	None = 0

	<EnumMember>
	CostWithOrWithInVAT = 1

	<EnumMember>
	CostWithoutVAT = 3

	<EnumMember>
	CostZeroVAT = 4
End Enum
