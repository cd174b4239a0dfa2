' Overhead distribution bases named MTOverheadDistrSumByType, with None at 0 besides sum, quantity
' and coefficient.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="MTOverheadDistrSumByType")>
Public Enum MTOverheadDistrSumByTypeEnum
	<EnumMember>
	None = 0

	<EnumMember>
	Sum = 1

	<EnumMember>
	Quantity = 2

	<EnumMember>
	Coefficient = 3
End Enum
