' Carries one fixed-asset type record in the exchange contract. On Import, it checks the declared
' attribute rules and then passes every field, in a single call, to the fixed-asset types data
' provider so that a new type is added.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Exchange
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
	Public Class FAType
		Inherits QuataVik.Core.Exchange.ExchangeBase

		<DataMember(Order:=0, IsRequired:=True)> _
		<StringValidator(3, True)> _
		Public Property Code() As String = ""

		<DataMember(Order:=1, IsRequired:=True)> _
		<StringValidator(50, True)> _
		Public Property Name() As String = ""

		<DataMember(Order:=2, IsRequired:=False)> _
		<StringValidator(12, False)> _
		Public Property BalanceAccount() As String = ""

		<DataMember(Order:=3, IsRequired:=False)> _
		<StringValidator(12, False)> _
		Public Property DepreciationAccount() As String = ""

		''' <summary>
		''' Defaults to 0 when the optional element is absent.
		''' </summary>
		<DataMember(Order:=4, IsRequired:=False)> _
		<NumberValidator(4, 0)> _
		Public Property UseLife() As Short

		''' <summary>
		''' FAGroup and Parent have no initializer. Unlike the other strings, they stay Nothing when
		''' absent and reach Add as Nothing.
		''' </summary>
		<DataMember(Order:=5, IsRequired:=False)> _
		<StringValidator(2, False)> _
		Public Property FAGroup() As String

		<DataMember(Order:=6, IsRequired:=False)> _
		<StringValidator(3, False)> _
		Public Property Parent() As String

		Public Overrides Sub Import(ByVal BOS As BusinessObjectsServerBase, ByVal mode As ImportMode)
			DoAttributeValidations(False)

			Dim FaTypesDP As New FATypesDataProvider(BOS)
			FaTypesDP.Add(Code, Name, BalanceAccount, DepreciationAccount, UseLife, FAGroup, Parent)
		End Sub
	End Class
End Namespace
