' Expense methods exchanged as ExpenseMethod; numbering starts at 1, so 0 names no member.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0", Name:="ExpenseMethod")>
Public Enum ExpenseMethodEnum
	<EnumMember>
	FIFO = 1

	<EnumMember>
	LIFO = 2

	<EnumMember>
	InvariableFIFO = 3

	<EnumMember>
	InvariableLIFO = 4

	<EnumMember>
	[Average] = 5
End Enum
