' Adds one dated price for a material identified by code. Import resolves the code to a material
' through the server's materials cache, then adds the price row under that material's MTID.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Exchange
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
	Public Class MaterialPriceList
		Inherits QuataVik.Core.Exchange.ExchangeBase

		<DataMember(Order:=0, IsRequired:=True)> _
		<DateValidator(False)> _
		Public Property PriceDate() As Date

		<DataMember(Order:=1, IsRequired:=True)> _
		<StringValidator(20, True)> _
		Public Property MaterialCode() As String = ""

		<DataMember(Order:=2, IsRequired:=True)> _
		<StringValidator(1, True)> _
		Public Property Type() As String = ""

		<DataMember(Order:=3, IsRequired:=True)> _
		<StringValidator(3, True)> _
		Public Property CurrencyCode() As String = ""

		<DataMember(Order:=4, IsRequired:=True)> _
		<NumberValidator(18, 4, True)> _
		Public Property Price() As Decimal

		Public Overrides Sub Import(ByVal BOS As BusinessObjectsServerBase, ByVal mode As ImportMode)
			DoAttributeValidations()
			' A code absent from the cache gives Nothing, which the Else branch handles.
			Dim Mcr As MaterialsCacheRow = CType(BOS, BusinessObjectsServer).Cache.Materials.GetMaterialByCode(MaterialCode)
			If (Not Mcr Is Nothing) Then
				' The cached MTID selects the price-list data provider and is also passed into the
				' added row, together with MaterialCode.
				CType(BOS, BusinessObjectsServer).Data.GetPriceListsDataProvider(False, Mcr.MTID).Add(PriceDate, Mcr.MTID, Type, CurrencyCode, Price, MaterialCode)
			Else
				' The message is the MaterialNotExist resource formatted with the missing code,
				' and no row is added.
				Throw New ASException(String.Format(Resources.Resources.MaterialNotExist, MaterialCode))
			End If
		End Sub
	End Class
End Namespace
