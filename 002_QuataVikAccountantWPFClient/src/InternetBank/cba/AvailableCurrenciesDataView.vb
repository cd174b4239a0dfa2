' Lists the currencies offered by an exchange rates client in a code and name table usable as a
' drop-down. The data provider comes from the client passed to the constructor, which the import
' dialog opens before creating this view. ValueMember and CommentMember supply each row's code and
' caption for drop-down selection.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.InternetBank.cba
Imports QuataVik.Core
Imports QuataVik.Core.Directories

Namespace InternetBank.cba
	Public Class AvailableCurrenciesDataView : Inherits DataView(Of CurrencyRow, BusinessObjectsServer)

		Sub New(ByVal cbaClient As ExchangeRatesClient)

			MyBase.New()

			DataProvider = cbaClient.GetAvailableCurrenciesDataProvider(BOS)

			With Columns
				.Add("Curr", Core.Resources.Code)
				.Add("Caption", Core.Resources.Name)
			End With

		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.Currencies
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "AvailableFromCBACurrencies"
			End Get
		End Property

		Protected Overrides ReadOnly Property DropDownSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides Function ValueMemberLength() As Short
			' The value column, which holds Curr, is declared as three characters long.
			Return 3
		End Function

		Protected Overrides Function ValueMember(ByVal Index As Integer) As String
			Return Data.Item(Index).Curr
		End Function

		Protected Overrides Function CommentMember(ByVal Index As Integer) As String
			' The caption is shown next to the code in the drop-down.
			Return Data.Item(Index).Caption
		End Function

	End Class
End Namespace
