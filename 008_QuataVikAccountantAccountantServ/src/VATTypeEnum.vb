' VAT treatments named VATType, numbered 1 to 4, with no zero member.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="VATType")>
Public Enum VATTypeEnum
	<EnumMember>
	WithVAT = 1

	<EnumMember>
	WithinVAT = 2

	<EnumMember>
	WithoutVAT = 3

	<EnumMember>
	ZeroVAT = 4
End Enum
