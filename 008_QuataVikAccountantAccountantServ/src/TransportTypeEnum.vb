' Transport types named TransportType; None is 0, and numbering skips 5, so 5 has no member.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="TransportType")>
Public Enum TransportTypeEnum
	<EnumMember>
	None = 0

	<EnumMember>
	Cars = 1

	<EnumMember>
	Train = 2

	<EnumMember>
	Plane = 3

	<EnumMember>
	Other = 4

	<EnumMember>
	CarsForeign = 6

	<EnumMember>
	CarsCarrier = 7
End Enum
