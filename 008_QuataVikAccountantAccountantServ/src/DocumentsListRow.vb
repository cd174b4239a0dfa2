' One row returned by the document list operations, with identity, date, number, state, partner,
' currency, amount and comment. Every member is IsRequired, so deserialization fails when any is
' absent, and SerializationBase leaves its null strings as they are.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Class DocumentsListRow
	Inherits SerializationBase
	''' <summary>
	''' ISN is a string here, while the Load operations take a Guid.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=0)>
	Public Property ISN() As String
	<DataMember(IsRequired:=True, Order:=1)>
	Public Property DocumentDate() As Date
	<DataMember(IsRequired:=True, Order:=2)>
	Public Property DocumentNumber() As String
	<DataMember(IsRequired:=True, Order:=3)>
	Public Property DocumentState() As DocumentStateEnum
	<DataMember(IsRequired:=True, Order:=4)>
	Public Property PartnerCode() As String
	<DataMember(IsRequired:=True, Order:=5)>
	Public Property PartnerName() As String
	<DataMember(IsRequired:=True, Order:=6)>
	Public Property CurrencyCode() As String
	<DataMember(IsRequired:=True, Order:=7)>
	Public Property Amount() As Decimal
	<DataMember(IsRequired:=True, Order:=8)>
	Public Property [Comment]() As String
End Class
