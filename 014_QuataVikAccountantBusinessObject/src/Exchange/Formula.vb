Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic

Namespace Exchange
	''' <summary>
	''' Carries a formula's code, name and avs text as a serializable data contract, and on import
	''' checks their attribute rules, then passes all three to the formula data provider of the
	''' business objects server.
	''' </summary>
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
	Public Class Formula
		Inherits QuataVik.Core.Exchange.ExchangeBase

		<DataMember(Order:=0, IsRequired:=True)> _
		<StringValidator(20, True)> _
		Public Property Code() As String = ""

		<DataMember(Order:=1, IsRequired:=True)> _
		<StringValidator(50, True)> _
		Public Property Name() As String = ""

		<DataMember(Order:=2, IsRequired:=True)> _
		<StringValidator(0, True)> _
		Public Property avs() As String = ""

		Public Overrides Sub Import(ByVal BOS As BusinessObjectsServerBase, ByVal mode As ImportMode)
			' Checks the attribute rules on Code, Name and avs before any value reaches the data
			' provider.
			DoAttributeValidations(False)
			' The cast throws InvalidCastException when the server passed in is not a
			' BusinessObjectsServer.
			CType(BOS, BusinessObjectsServer).Data.GetFormulasDataProvider.Add(Code, Name, avs)
		End Sub
	End Class
End Namespace
