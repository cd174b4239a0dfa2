' Byte-backed document states with contract name DocumentState; every value, including Deleted at
' 99, must fit 0 to 255.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="DocumentState")>
Public Enum DocumentStateEnum As Byte
	<EnumMember>
	DraftOrProcessed = 0S
	<EnumMember>
	Draft = 1S
	<EnumMember>
	Processed = 2S
	<EnumMember>
	Deleted = 99S
End Enum
