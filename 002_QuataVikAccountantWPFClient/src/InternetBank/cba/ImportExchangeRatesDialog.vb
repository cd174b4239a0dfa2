' A dialog that imports exchange rates for a period and a set of currencies. The constructor
' creates and opens one ExchangeRatesClient, which is used both by the currency drop-down and by
' validation. On validation it checks the period and asks for confirmation if rates already exist
' for that period and those currencies. It then fetches the rates and stores them, or throws if
' none came back. Finally it opens a rates view filtered by the same period and currencies.
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.InternetBank.cba
Imports QuataVik.Core
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace InternetBank.cba
	Public Class ImportExchangeRatesDialog : Inherits DialogWindow

		Private cbaClient As ExchangeRatesClient
		Dim MSDD_Currencies As MultiSelectDropDownControl
		Dim DC_DateBegin As DateEditControl
		Dim DC_DateEnd As DateEditControl

		Public Sub New()

			MyBase.New()

			Caption = Core.GE.Resources.CBAImportExchangeRates
			Name = "ImportTransactions"
			HelpId = "Bank_Operations_ImportExchangeRates"

			cbaClient = New ExchangeRatesClient
			' The client is opened before AvailableCurrenciesDataView is built from it below.
			cbaClient.Open()

			'Layout
			Dim lg As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup()
			AddStoreValuesButton(lg)
			DC_DateBegin = AddDateControl(lg, "DateBegin", Core.Resources.DatePeriod)
			DC_DateBegin.EditValue = UI.Settings.HostingEnvironment.DateBegin
			DC_DateEnd = AddDateControl(lg, "DateEnd", "")
			DC_DateEnd.EditValue = UI.Settings.HostingEnvironment.DateEnd
			MSDD_Currencies = AddMultiSelectDropDownControl("Currencies", Core.Resources.Currencies, New AvailableCurrenciesDataView(cbaClient), True)

		End Sub

		Private Sub ImportExchangeRatesDialog_WindowValidation(ByVal window As DialogWindow, ByVal args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
			' EditValue is read through .Value here, so an empty date field fails at this point.
			Dim DateBegin As Date = DC_DateBegin.EditValue.Value
			Dim DateEnd As Date = DC_DateEnd.EditValue.Value
			Settings.ValidateWrongPeriod(DateBegin, DateEnd)
			Dim CurrList As List(Of String) = MSDD_Currencies.SelectedList
			If cbaClient.ExistsExchangeRates(BOS, DateBegin, DateEnd, CurrList) Then
				If QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.ExistsExchangeRates,
														 DateBegin.FormatDDMMYY,
														 DateEnd.FormatDDMMYY),
													 Caption,
													 MessageBoxButton.YesNo,
													 MessageBoxImage.Question,
													 MessageBoxResult.Yes,
													 Me) = MessageBoxResult.No Then
					args.isValid = False
					Exit Sub
				End If
			End If
			Mouse.OverrideCursor = Cursors.Wait
			' The rates fetched are only stored when the list is not empty; an empty list throws,
			' and neither storing nor the view happens.
			Dim ratesList As List(Of Core.Directories.RatesOfExchangeRow) = cbaClient.GetExchangeRates(DateBegin, DateEnd, CurrList)
			If ratesList.Count > 0 Then
				cbaClient.StoreExchangeRates(BOS, DateBegin, DateEnd, CurrList, ratesList)
			Else
				Throw New QuataVik.Core.ASException(Core.Resources.ExchangeRatesToImportNotFound)
			End If
			Mouse.OverrideCursor = Nothing
			Dim dv As RatesOfExchangeDataView = New RatesOfExchangeDataView(False)
			dv.DateBegin = DateBegin
			dv.DateEnd = DateEnd
			' The view's currency filter uses the same selection, as one string, as the import
			' list.
			dv.Curr = MSDD_Currencies.SelectedString
			dv.Show
		End Sub

	End Class
End Namespace
