' Defines an analytic turnover report grid that serves analytic group 1 or group 2, depending on
' the number given to the constructor. The constructor registers the report parameters and grid
' columns. ShowDialog builds the parameter dialog and writes the accepted values back through the
' typed properties. ApplyParametersToDataProvider then copies those values onto the provider
' before loading. BeforeLoadData reshapes the grid for the chosen currency mode, balance type and
' subtotal type. The analytic number also selects the captions, report name, help ID, analytic
' dropdown list and subtotal list.
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports DevExpress.Xpf.Editors
Imports DevExpress.Data
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.DirectoriesInner


Namespace Reports

	''' <summary>
	''' Parameter values live in the base class's Parameters collection under the keys registered in
	''' the constructor. The same key string appears in the constructor, the typed property, the
	''' dialog control name and the provider copy, so renaming a key means changing it in all four
	''' places.
	''' </summary>
	Public Class AnalyticsTurnOverDataView
		Inherits DataView(Of AnalyticsTurnOverRow, BusinessObjectsServer)

		''' <summary>
		''' A value of 1 selects the group 1 texts and lists. Any other value takes the Else
		''' branches, which serve group 2.
		''' </summary>
		Private mAnalyticNumber As Short
		Private mRemRepCurr As Boolean

		''' <summary>
		''' These views are kept as fields so the same instances back both the registered parameter
		''' and the matching dialog dropdown for ReportCurrTypes and SyntAccBalanceTypes.
		''' </summary>
		Dim mReportCurrsDataView As ReportCurrsDataView
		Dim mSyntheticAccountsBalanceTypesDataView As SyntheticAccountsBalanceTypesDataView
		''' <summary>
		''' Set only through ShowFromSyntAcc. ShowDialog passes its negation as the last argument of
		''' both date controls, so it must be set before the dialog is shown to have any effect.
		''' </summary>
		Private IsShowFromSyntAcc As Boolean = False


		Public Sub New(ByVal AnalyticNumber As Short)

			mAnalyticNumber = AnalyticNumber
			mReportCurrsDataView = New ReportCurrsDataView
			mSyntheticAccountsBalanceTypesDataView = New SyntheticAccountsBalanceTypesDataView

			mSyntheticAccountsBalanceTypesDataView.GetRowByValue("1")

			' The provider is chosen by analytic number. ApplyParametersToDataProvider later casts
			' it to AnalyticsTurnOverDataProvider, so the returned object must be of that type or
			' the cast fails.
			DataProvider = Main.BOS.Data.GetAnalyticTurnOverDataProvider(mAnalyticNumber)

			' The dates default to the hosting environment's period and use the dd/MM/yy format.
			' The text parameters start empty and the two Boolean parameters start False, so every
			' getter below has a convertible value before any dialog runs.
			AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy")
			AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy")
			AddParameter("AnalyticCode", Core.Resources.Partner, "", "")
			AddParameter("SyntAcc", Core.Resources.Account, "", "")
			AddParameter("CurrCode", Core.Resources.Curr, "", "")
			' ReportCurrTypes and SyntAccBalanceTypes are the only parameters registered with the
			' extra True flag and a data view. These are the same views later shown as dropdowns
			' in the dialog.
			AddParameter("ReportCurrTypes", Core.Resources.ReportCurr, "", "", True, mReportCurrsDataView)
			AddParameter("SyntAccBalanceTypes", BusinessObjects.Resources.Resources.AccTypeBalance, "", "", True, mSyntheticAccountsBalanceTypesDataView)
			AddParameter("ShowNames", Core.Resources.ShowNames, False, "")
			AddParameter("ShowNullRows", Core.Resources.ShowZeroRows, False, "")
			AddParameter("SubTotalType", Core.Resources.ShowSubTotals, "", "")

			' Only the NCC columns get footer sums here. The Curr columns get theirs in
			' BeforeLoadData, and only when a currency code is set.
			With Columns
				If mAnalyticNumber = 1 Then
					.Add("AnalyticCode", BusinessObjects.Resources.Resources.AnalyticGroup1)
				Else
					.Add("AnalyticCode", BusinessObjects.Resources.Resources.AnalyticGroup2)
				End If
				.Add("AnalyticCaption", Core.Resources.Name)
				.Add("SyntAcc", Core.Resources.Account)
				.Add("CurrCode", Core.Resources.Curr)
				.Add("StartRemDbCurr", BusinessObjects.Resources.Resources.TurnStartRemDBCur)
				.Add("StartRemCrCurr", BusinessObjects.Resources.Resources.TurnStartRemCRCur)
				.Add("StartRemDbNCC", BusinessObjects.Resources.Resources.InitRemDbNC).FooterSum = True
				.Add("StartRemCrNCC", BusinessObjects.Resources.Resources.InitRemCrNC).FooterSum = True
				.Add("TurnOverDbCurr", BusinessObjects.Resources.Resources.TurnOverDBCur)
				.Add("TurnOverCrCurr", BusinessObjects.Resources.Resources.TurnOverCRCur)
				.Add("TurnOverDbNCC", BusinessObjects.Resources.Resources.TurnOverDBAmd).FooterSum = True
				.Add("TurnOverCrNCC", BusinessObjects.Resources.Resources.TurnOverCRAmd).FooterSum = True
				.Add("EndRemDbCurr", BusinessObjects.Resources.Resources.TurnEndRemDBCur)
				.Add("EndRemCrCurr", BusinessObjects.Resources.Resources.TurnEndRemCRCur)
				.Add("EndRemDbNCC", BusinessObjects.Resources.Resources.TurnEndRemDBAmd).FooterSum = True
				.Add("EndRemCrNCC", BusinessObjects.Resources.Resources.TurnEndRemCRAmd).FooterSum = True
				.Add("OffBalance", BusinessObjects.Resources.Resources.AccOffBalanceShort)
			End With

		End Sub
		Public WriteOnly Property ShowFromSyntAcc As Boolean
			Set(value As Boolean)
				IsShowFromSyntAcc = value
			End Set
		End Property
		''' <summary>
		''' Each property reads and writes the parameter of the same name. The getter converts the
		''' stored Object with CDate, CStr or CBool, and the setter stores the value back unchanged.
		''' </summary>
		Public Property DateBegin As Date
			Get
				Return CDate(Parameters("DateBegin").Value)
			End Get
			Set(ByVal value As Date)
				Parameters("DateBegin").Value = value
			End Set
		End Property

		Public Property DateEnd As Date
			Get
				Return CDate(Parameters("DateEnd").Value)
			End Get
			Set(ByVal value As Date)
				Parameters("DateEnd").Value = value
			End Set
		End Property

		Public Property AnalyticCode As String
			Get
				Return CStr(Parameters("AnalyticCode").Value)
			End Get
			Set(ByVal value As String)
				Parameters("AnalyticCode").Value = value
			End Set
		End Property

		Public Property SyntAcc As String
			Get
				Return CStr(Parameters("SyntAcc").Value)
			End Get
			Set(ByVal value As String)
				Parameters("SyntAcc").Value = value
			End Set
		End Property

		Public Property CurrCode As String
			Get
				Return CStr(Parameters("CurrCode").Value)
			End Get
			Set(ByVal value As String)
				Parameters("CurrCode").Value = value
			End Set
		End Property

		Public Property ReportCurrTypes As String
			Get
				Return CStr(Parameters("ReportCurrTypes").Value)
			End Get
			Set(ByVal value As String)
				Parameters("ReportCurrTypes").Value = value
			End Set
		End Property

		Public Property SyntAccBalanceTypes As String
			Get
				Return CStr(Parameters("SyntAccBalanceTypes").Value)
			End Get
			Set(ByVal value As String)
				Parameters("SyntAccBalanceTypes").Value = value
			End Set
		End Property

		Public Property ShowNames As Boolean
			Get
				Return CBool(Parameters("ShowNames").Value)
			End Get
			Set(ByVal value As Boolean)
				Parameters("ShowNames").Value = value
			End Set
		End Property

		Public Property ShowNullRows As Boolean
			Get
				Return CBool(Parameters("ShowNullRows").Value)
			End Get
			Set(ByVal value As Boolean)
				Parameters("ShowNullRows").Value = value
			End Set
		End Property

		Public Property SubTotalType As String
			Get
				Return CStr(Parameters("SubTotalType").Value)
			End Get
			Set(ByVal value As String)
				Parameters("SubTotalType").Value = value
			End Set
		End Property

		''' <summary>
		''' Also assigned as the dialog's Name in ShowDialog, together with HelpID.
		''' </summary>
		Public Overrides ReadOnly Property Name As String
			Get
				If mAnalyticNumber = 1 Then
					Return "Analytic1TurnOver"
				Else
					Return "Analytic2TurnOver"
				End If
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID As String
			Get
				If mAnalyticNumber = 1 Then
					Return "Accounting_Reports_AnalyticReports_AnalyticGroup1TurnOver"
				Else
					Return "Accounting_Reports_AnalyticReports_AnalyticGroup2TurnOver"
				End If
			End Get
		End Property

		Public Overrides Function Caption() As String
			Return InnerCaption
		End Function
		Private ReadOnly Property InnerCaption As String
			Get
				If mAnalyticNumber = 1 Then
					Return String.Format(BusinessObjects.Resources.Resources.Analytic1TurnOverForDate, DateBegin.FormatDDMMYY, DateEnd.FormatDDMMYY)
				Else
					Return String.Format(BusinessObjects.Resources.Resources.Analytic2TurnOverForDate, DateBegin.FormatDDMMYY, DateEnd.FormatDDMMYY)
				End If
			End Get
		End Property
		''' <summary>
		''' Builds the same text as Caption, adding the trimmed currency code in parentheses only
		''' when CurrCode is not blank and ReportCurrTypes is "1". For example, CurrCode " EUR "
		''' with type "1" appends " - (EUR)", while type "2" or a blank code appends nothing.
		''' </summary>
		Public Overrides Function CaptionToolTip() As String
			Dim mCurrencyName As String
			Dim res As String = ""
			If mAnalyticNumber = 1 Then
				res = String.Format(BusinessObjects.Resources.Resources.Analytic1TurnOverForDate, DateBegin.FormatDDMMYY, DateEnd.FormatDDMMYY)
			Else
				res = String.Format(BusinessObjects.Resources.Resources.Analytic2TurnOverForDate, DateBegin.FormatDDMMYY, DateEnd.FormatDDMMYY)
			End If

			mCurrencyName = If(Not String.IsNullOrWhiteSpace(CurrCode) AndAlso ReportCurrTypes = "1", " - (" & CurrCode.Trim & ")", "")

			Return res & mCurrencyName
		End Function


		Public Overrides ReadOnly Property LoadingIndication As LoadIndication
			Get
				Return LoadIndication.Allways
			End Get
		End Property

		Public Overrides ReadOnly Property DialogSupported As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' When UseParamValues is True, the controls are filled from the current parameters.
		''' Otherwise they get defaults: the hosting period dates, empty codes, "1" for both type
		''' dropdowns, ShowNames checked and ShowNullRows unchecked. On acceptance the values go
		''' back through the properties and the method returns True. If ShowDialog returns False or
		''' Nothing, the parameters are left untouched and the method returns False.
		''' </summary>
		Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean

			Dim dlg As New DialogWindow
			Dim ci As DropDownControl

			If mAnalyticNumber = 1 Then
				dlg.Caption = BusinessObjects.Resources.Resources.Analytic1TurnOvers
			Else
				dlg.Caption = BusinessObjects.Resources.Resources.Analytic2TurnOvers
			End If
			dlg.Name = Name
			dlg.HelpId = HelpID
			Dim p As DevExpress.Xpf.LayoutControl.LayoutGroup = dlg.AddHorizontalLayoutGroup
			' The store-values button appears only when the dialog is opened outside refresh mode.
			If Not IsRefreshMode Then dlg.AddStoreValuesButton(p)
			Dim dc As DateEditControl = dlg.AddDateControl(p, "DateBegin", Core.Resources.DatePeriod, False, True, Not IsShowFromSyntAcc)
			dc.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
			Dim dc1 As DateEditControl = dlg.AddDateControl(p, "DateEnd", "", False, True, Not IsShowFromSyntAcc)
			dc1.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
			' The special date button is given both date controls so it can set the begin and end
			' of the period together.
			dlg.AddSpecialDateButton(p, dc, dc1)
			If mAnalyticNumber = 1 Then
				ci = dlg.AddDropDownControl("AnalyticCode", BusinessObjects.Resources.Resources.AnalyticGroup1, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.InnerNode, True))
			Else
				ci = dlg.AddDropDownControl("AnalyticCode", BusinessObjects.Resources.Resources.AnalyticGroup2, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.InnerNode, True))
			End If
			' The variable ci is reused for every dropdown, so each control's Code must be set
			' right after that control is created and before ci is reassigned.
			ci.Code = If(UseParamValues, AnalyticCode, String.Empty)
			ci = dlg.AddDropDownControl("SyntAcc", Core.Resources.Account, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.InnerNode, ChartOfAccountsPartnerIdentType.Analytics, "", "", False, True))
			ci.Code = If(UseParamValues, SyntAcc, String.Empty)

			ci = dlg.AddDropDownControl("CurrCode", Core.Resources.Curr, New CurrencyDataView(True, False, ""))
			ci.Code = If(UseParamValues, CurrCode, String.Empty)

			ci = dlg.AddDropDownControl("ReportCurrTypes", Core.Resources.ReportCurr, mReportCurrsDataView, True)
			ci.Code = If(UseParamValues, ReportCurrTypes, "1")

			ci = dlg.AddDropDownControl("SyntAccBalanceTypes", BusinessObjects.Resources.Resources.AccTypeBalance, mSyntheticAccountsBalanceTypesDataView, True)
			ci.Code = If(UseParamValues, SyntAccBalanceTypes, "1")


			dlg.AddLine()

			CType(dlg.AddBooleanControl("ShowNames", Core.Resources.ShowNames, True), CheckEdit).IsChecked = If(UseParamValues, ShowNames, True)
			CType(dlg.AddBooleanControl("ShowNullRows", Core.Resources.ShowZeroRows, True), CheckEdit).IsChecked = If(UseParamValues, ShowNullRows, False)

			dlg.AddLine()
			' The subtotal list is built from the analytic number, so groups 1 and 2 can offer
			' different choices.
			ci = dlg.AddDropDownControl("SubTotalType", Core.Resources.ShowSubTotals, New AnalyticsSubTotalsTypesDataView(mAnalyticNumber))
			ci.Code = If(UseParamValues, SubTotalType, String.Empty)

			If dlg.ShowDialog.GetValueOrDefault() Then

				DateBegin = CType(dlg.Value("DateBegin"), Date)
				DateEnd = CType(dlg.Value("DateEnd"), Date)
				AnalyticCode = CStr(dlg.Value("AnalyticCode"))
				' SyntAcc, CurrCode and SyntAccBalanceTypes are written back only when the dialog
				' holds a control with that name; otherwise the parameter keeps its earlier value.
				' The remaining values are read without that check.
				If dlg.GetUIElement("SyntAcc") IsNot Nothing Then
					SyntAcc = CStr(dlg.Value("SyntAcc"))
				End If
				If dlg.GetUIElement("CurrCode") IsNot Nothing Then
					CurrCode = CStr(dlg.Value("CurrCode"))
				End If
				ReportCurrTypes = CStr(dlg.Value("ReportCurrTypes"))

				If dlg.GetUIElement("SyntAccBalanceTypes") IsNot Nothing Then
					SyntAccBalanceTypes = CStr(dlg.Value("SyntAccBalanceTypes"))
				End If
				ShowNames = CBool(dlg.Value("ShowNames"))
				ShowNullRows = CBool(dlg.Value("ShowNullRows"))
				SubTotalType = CStr(dlg.Value("SubTotalType"))

				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Passes the begin and end dates entered in the dialog to Settings.ValidateWrongPeriod,
		''' with True as the third argument.
		''' </summary>
		Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
			Settings.ValidateWrongPeriod(CType(dialog.Value("DateBegin"), Date), CType(dialog.Value("DateEnd"), Date), True)
		End Sub

		''' <summary>
		''' Copies every parameter to the provider except SubTotalType. That value only affects
		''' grouping and summaries on the grid in BeforeLoadData.
		''' </summary>
		Protected Overrides Sub ApplyParametersToDataProvider()
			Dim mDataProvider As AnalyticsTurnOverDataProvider = CType(DataProvider, AnalyticsTurnOverDataProvider)

			mDataProvider.DateBegin = DateBegin
			mDataProvider.DateEnd = DateEnd
			mDataProvider.AnalyticCode = AnalyticCode
			mDataProvider.SyntAcc = SyntAcc
			mDataProvider.CurrCode = CurrCode
			mDataProvider.ReportCurrTypes = ReportCurrTypes
			mDataProvider.SyntAccBalanceTypes = SyntAccBalanceTypes
			mDataProvider.ShowNullRows = ShowNullRows
			mDataProvider.ShowNames = ShowNames
		End Sub
		''' <summary>
		''' ReportCurrTypes drives the two column sets. With "1", mOnlyAmd is False and mNoAmd is
		''' True, so the Curr columns and CurrCode are hidden and the NCC columns are shown. With
		''' "2", the Curr columns are shown and the NCC columns are hidden. Any other value,
		''' including an empty one, makes both flags True and shows every amount column.
		''' </summary>
		Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
			Dim mOnlyAmd As Boolean = CBool(ReportCurrTypes <> "1")
			Dim mNoAmd As Boolean = CBool(ReportCurrTypes <> "2")
			With dvp
				' Earlier grouping is cleared first, so switching SubTotalType between loads does
				' not leave the previous grouping applied to the grid.
				.RemoveGrouping()
				.ColumnVisible("CurrCode") = mOnlyAmd
				.ColumnVisible("StartRemDbCurr") = mOnlyAmd
				.ColumnVisible("StartRemCrCurr") = mOnlyAmd
				.ColumnVisible("TurnOverDbCurr") = mOnlyAmd
				.ColumnVisible("TurnOverCrCurr") = mOnlyAmd
				.ColumnVisible("EndRemDbCurr") = mOnlyAmd
				.ColumnVisible("EndRemCrCurr") = mOnlyAmd
				.ColumnVisible("StartRemDbNCC") = mNoAmd
				.ColumnVisible("StartRemCrNCC") = mNoAmd
				.ColumnVisible("TurnOverDbNCC") = mNoAmd
				.ColumnVisible("TurnOverCrNCC") = mNoAmd
				.ColumnVisible("EndRemDbNCC") = mNoAmd
				.ColumnVisible("EndRemCrNCC") = mNoAmd

				.ColumnVisible("AnalyticCaption") = ShowNames
				' The OffBalance column is visible only when the balance type is "3".
				.ColumnVisible("OffBalance") = CBool(SyntAccBalanceTypes = "3")

				' Summing the Curr columns in the footer is enabled only when a single currency
				' code is chosen. With no code set, those sums are turned off.
				Dim mShowFooterSum As Boolean = Not String.IsNullOrWhiteSpace(CurrCode)
				.ColumnFooterSum("StartRemDbCurr") = mShowFooterSum
				.ColumnFooterSum("StartRemCrCurr") = mShowFooterSum
				.ColumnFooterSum("TurnOverDbCurr") = mShowFooterSum
				.ColumnFooterSum("TurnOverCrCurr") = mShowFooterSum
				.ColumnFooterSum("EndRemDbCurr") = mShowFooterSum
				.ColumnFooterSum("EndRemCrCurr") = mShowFooterSum

				' Group summaries are added only when a subtotal type is chosen. "1" groups by
				' AnalyticCaption and "2" by SyntAcc. Any other non-empty value adds the
				' summaries without grouping.
				If Not String.IsNullOrWhiteSpace(SubTotalType) Then
					.ColumnGroupSummary("StartRemDbCurr") = SummaryItemType.Sum
					.ColumnGroupSummary("StartRemCrCurr") = SummaryItemType.Sum
					.ColumnGroupSummary("TurnOverDbCurr") = SummaryItemType.Sum
					.ColumnGroupSummary("TurnOverCrCurr") = SummaryItemType.Sum
					.ColumnGroupSummary("EndRemDbCurr") = SummaryItemType.Sum
					.ColumnGroupSummary("EndRemCrCurr") = SummaryItemType.Sum
					.ColumnGroupSummary("StartRemDbNCC") = SummaryItemType.Sum
					.ColumnGroupSummary("StartRemCrNCC") = SummaryItemType.Sum
					.ColumnGroupSummary("TurnOverDbNCC") = SummaryItemType.Sum
					.ColumnGroupSummary("TurnOverCrNCC") = SummaryItemType.Sum
					.ColumnGroupSummary("EndRemDbNCC") = SummaryItemType.Sum
					.ColumnGroupSummary("EndRemCrNCC") = SummaryItemType.Sum

					Select Case SubTotalType
						Case "1"
							.GroupByColumns("AnalyticCaption")
						Case "2"
							.GroupByColumns("SyntAcc")
					End Select
				End If

				' The default sort is applied only when the grid has no sort yet, so a sort the
				' user chose is kept across reloads. CurrCode joins the sort only when its column
				' is visible, that is, when mOnlyAmd is True.
				If Not .IsSorted Then
					.ColumnSortOrder("AnalyticCaption") = DevExpress.Data.ColumnSortOrder.Ascending
					.ColumnSortOrder("SyntAcc") = DevExpress.Data.ColumnSortOrder.Ascending
					If mOnlyAmd Then
						.ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
					End If
				End If
			End With
		End Sub
	End Class

End Namespace
