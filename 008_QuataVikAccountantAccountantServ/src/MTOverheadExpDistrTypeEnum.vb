' Overhead distribution modes named MTOverheadExpDistrType: automatic (1) or manual (2).
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="MTOverheadExpDistrType")>
Public Enum MTOverheadExpDistrTypeEnum
	<EnumMember>
	Automatically = 1

	<EnumMember>
	Manually = 2
End Enum
