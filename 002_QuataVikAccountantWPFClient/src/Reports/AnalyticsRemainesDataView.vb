' Builds a report of remaining balances per analytic code (group 1 or group 2), broken down by
' synthetic account and currency as of a chosen date. The constructor picks the data provider,
' registers named parameters and defines the grid columns. ShowDialog fills the typed parameter
' properties from a dialog window, and ApplyParametersToDataProvider copies them onto the
' provider. BeforeLoadData uses the same values to set column visibility, footer sums, grouping
' and sort on the panel. When a list of selected rows is given, the account and balance-type
' filters are left out of both the parameter set and the dialog, and so is the currency filter for
' currency reports.
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Directories
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports System.Windows
Imports DevExpress.Data
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace Reports
Public Class AnalyticsRemainesDataView
	Inherits DataView(Of AnalyticsRemainsRow, BusinessObjectsServer)
	Private IsAnalytic1Enabled As Boolean = Main.BOS.Params.AnalyticsCount <> 0
	Private IsAnalytic2Enabled As Boolean = Main.BOS.Params.AnalyticsCount = 2
	''' <summary>
	''' A value of 1 selects the group-1 wording, name and help ID; any other value is treated as
	''' group 2.
	''' </summary>
	Private mAnalyticNumber As Short
	Private mRemRepCurr As Boolean
	''' <summary>
	''' True whenever the constructor received a non-null SelectedRows list, even an empty one.
	''' </summary>
	Private bSelectedRows As Boolean
	Public Sub New(AnalyticNumber As Short, Optional RemRepCurr As Boolean = False, Optional SelectedRows As List(Of BusinessObjects.ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing)
		mAnalyticNumber = AnalyticNumber
		mRemRepCurr = RemRepCurr
		bSelectedRows = Not SelectedRows Is Nothing
		mReportCurrsDataView = New ReportCurrsDataView
		mSyntheticAccountsBalanceTypesDataView = New SyntheticAccountsBalanceTypesDataView
		mSyntheticAccountsBalanceTypesDataView.GetRowByValue("1")
		' The provider receives the analytic number, the currency flag and the selected rows;
		' InnerDataProvider later reads this same instance back as an
		' AnalyticsRemainsDataProvider.
		Me.DataProvider = Main.BOS.Data.GetAnalyticRemsDataProvider(mAnalyticNumber, mRemRepCurr, SelectedRows)
		AddParameter("Date", Core.Resources.DateWord, UI.Settings.HostingEnvironment.CurrentDate, "dd/MM/yy")
		' The boolean argument is False when selected rows were supplied, mirroring ShowDialog,
		' which then adds no control for this parameter.
		AddParameter("AnalyticCode", Core.Resources.Partner, "", , Not bSelectedRows)
		AddParameter("SyntAcc", Core.Resources.Account, "", , Not bSelectedRows)
		' The flag is False only when selected rows were given and RemRepCurr is True; for
		' example, with selected rows and RemRepCurr False it stays True.
		AddParameter("CurrCode", Core.Resources.Curr, "", , Not bSelectedRows OrElse Not mRemRepCurr)
		' This data view is shared with the ReportCurrTypes drop-down in ShowDialog.
		AddParameter("ReportCurrTypes", Core.Resources.ReportCurr, "", , True, mReportCurrsDataView)
		AddParameter("SyntAccBalanceTypes", BusinessObjects.Resources.AccTypeBalance, "", , Not bSelectedRows, mSyntheticAccountsBalanceTypesDataView)
		AddParameter("ShowNames", Core.Resources.ShowNames, False)
		AddParameter("ShowNullRows", Core.Resources.ShowZeroRows, False)
		AddParameter("SubTotalType", Core.Resources.ShowSubTotals, "")
		' These column keys are the names BeforeLoadData uses to toggle visibility, footers,
		' grouping and sort, so a rename has to be made in both places.
		With Me.Columns
			If mAnalyticNumber = 1 Then
				.Add("AnalyticCode", BusinessObjects.Resources.AnalyticGroup1)
			Else
				.Add("AnalyticCode", BusinessObjects.Resources.AnalyticGroup2)
			End If
			.Add("AnalyticCaption", Core.Resources.Name)
			.Add("SyntAcc", Core.Resources.Account)
			.Add("CurrCode", Core.Resources.CurrShort)
			.Add("RemDbCurr", Core.Resources.CurrDb)
			.Add("RemCrCurr", Core.Resources.CurrCr)
			' Only the two national-currency columns get a fixed footer sum here; footers on the
			' currency-amount columns are switched in BeforeLoadData.
			.Add("RemDbNCC", BusinessObjects.Resources.DebitNC).FooterSum = True
			.Add("RemCrNCC", BusinessObjects.Resources.CreditNC).FooterSum = True
			.Add("OffBalance", BusinessObjects.Resources.AccOffBalanceShort)
		End With
	End Sub

	''' <summary>
	''' Besides identifying the report, this value is used as the dialog window name.
	''' </summary>
	Public Overrides ReadOnly Property Name As String
		Get
			If mAnalyticNumber = 1 Then
				Return "Analytic1Rems"
			Else
				Return "Analytic2Rems"
			End If
		End Get
	End Property

	Public Overrides Function Caption() As String
		Return InnerCaption
	End Function

	Private ReadOnly Property InnerCaption As String
		Get
			' The caption is built from the current Date parameter, so it follows any date chosen
			' in the dialog.
			Dim sDate As String = Core.DateExtension.FormatDDMMYY([Date])
			If mAnalyticNumber = 1 Then
				Return String.Format(BusinessObjects.Resources.Analytic1RemainsByDate, sDate)
			Else
				Return String.Format(BusinessObjects.Resources.Analytic2RemainsByDate, sDate)
			End If
		End Get
	End Property

	Public Overrides ReadOnly Property HelpID As String
		Get
			If mAnalyticNumber = 1 Then
				Return "Accounting_Reports_AnalyticReports_AnalyticGroup1Remains"
			Else
				Return "Accounting_Reports_AnalyticReports_AnalyticGroup2Remains"
			End If
		End Get
	End Property

	''' <summary>
	''' This relies on the provider assigned in the constructor being an
	''' AnalyticsRemainsDataProvider; the conversion is implicit.
	''' </summary>
	Public ReadOnly Property InnerDataProvider As AnalyticsRemainsDataProvider
		Get
			Return Me.DataProvider
		End Get
	End Property

	Private mReportCurrsDataView As ReportCurrsDataView
	Private mSyntheticAccountsBalanceTypesDataView As SyntheticAccountsBalanceTypesDataView

	''' <summary>
	''' When set, this value is passed negated as the last argument when ShowDialog adds the date
	''' and filter controls.
	''' </summary>
	Private IsShowFromSyntAcc As Boolean = False
	Public WriteOnly Property ShowFromSyntAcc As Boolean
		Set(value As Boolean)
			IsShowFromSyntAcc = value
		End Set
	End Property
#Region "Parameters"
	''' <summary>
	''' Each property below reads and writes the Parameters entry registered in the constructor
	''' under the same key. The stored value is converted implicitly to the property type.
	''' </summary>
	Public Property [Date] As Date
		Get
			Return Me.Parameters("Date").Value
		End Get
		Set(value As Date)
			Me.Parameters("Date").Value = value
		End Set
	End Property

	Public Property AnalyticCode As String
		Get
			Return Me.Parameters("AnalyticCode").Value
		End Get
		Set(value As String)
			Me.Parameters("AnalyticCode").Value = value
		End Set
	End Property

	Public Property SyntAcc As String
		Get
			Return Me.Parameters("SyntAcc").Value
		End Get
		Set(value As String)
			Me.Parameters("SyntAcc").Value = value
		End Set
	End Property

	Public Property CurrCode As String
		Get
			Return Me.Parameters("CurrCode").Value
		End Get
		Set(value As String)
			Me.Parameters("CurrCode").Value = value
		End Set
	End Property

	Public Property ReportCurrTypes As String
		Get
			Return Me.Parameters("ReportCurrTypes").Value
		End Get
		Set(value As String)
			Me.Parameters("ReportCurrTypes").Value = value
		End Set
	End Property

	Public Property SyntAccBalanceTypes As String
		Get
			Return Me.Parameters("SyntAccBalanceTypes").Value
		End Get
		Set(value As String)
			Me.Parameters("SyntAccBalanceTypes").Value = value
		End Set
	End Property


	Public Property ShowNames As Boolean
		Get
			Return Me.Parameters("ShowNames").Value
		End Get
		Set(value As Boolean)
			Me.Parameters("ShowNames").Value = value
		End Set
	End Property
	Public Property ShowNullRows As Boolean
		Get
			Return Me.Parameters("ShowNullRows").Value
		End Get
		Set(value As Boolean)
			Me.Parameters("ShowNullRows").Value = value
		End Set
	End Property
	Public Property SubTotalType As String
		Get
			Return Me.Parameters("SubTotalType").Value
		End Get
		Set(value As String)
			Me.Parameters("SubTotalType").Value = value
		End Set
	End Property
#End Region
	Public Overrides ReadOnly Property LoadingIndication As LoadIndication
		Get
			Return LoadIndication.Allways
		End Get
	End Property

	''' <summary>
	''' Currency columns are shown whenever ReportCurrTypes is not "1", and national-currency
	''' columns whenever it is not "2". So "1" shows only the national columns, "2" shows only the
	''' currency columns, and an empty or other value shows both.
	''' </summary>
	Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
		With dvp
			' Grouping is cleared first so that a grouping from an earlier load does not survive
			' after SubTotalType is cleared or changed.
			.RemoveGrouping()
			Dim bHideNativeCurr As Boolean = ReportCurrTypes <> "1"
			Dim bHideNativeNCC As Boolean = ReportCurrTypes <> "2"
			.ColumnVisible("CurrCode") = bHideNativeCurr
			.ColumnVisible("RemDbCurr") = bHideNativeCurr
			.ColumnVisible("RemCrCurr") = bHideNativeCurr
			.ColumnVisible("RemDbNCC") = bHideNativeNCC
			.ColumnVisible("RemCrNCC") = bHideNativeNCC
			.ColumnVisible("AnalyticCaption") = ShowNames
			' The OffBalance column appears only when the balance type parameter is "3".
			.ColumnVisible("OffBalance") = SyntAccBalanceTypes = "3"

			' Footer sums for the currency-amount columns are shown only when a currency code
			' filter is set.
			Dim hasCurr = Not String.IsNullOrWhiteSpace(CurrCode)
			.ColumnFooterSum("RemDbCurr") = hasCurr
			.ColumnFooterSum("RemCrCurr") = hasCurr

			' Any non-empty subtotal type adds group sums to the four amount columns. "1" groups
			' by analytic code and "2" by account; any other value adds the summaries without
			' grouping.
			If Not String.IsNullOrWhiteSpace(SubTotalType) Then
				.ColumnGroupSummary("RemDbCurr") = SummaryItemType.Sum
				.ColumnGroupSummary("RemCrCurr") = SummaryItemType.Sum
				.ColumnGroupSummary("RemDbNCC") = SummaryItemType.Sum
				.ColumnGroupSummary("RemCrNCC") = SummaryItemType.Sum
				Select Case SubTotalType
					Case "1"
						.GroupByColumns("AnalyticCode")
					Case "2"
						.GroupByColumns("SyntAcc")
				End Select
			End If

			' The default sort is applied only when the user has not already sorted. CurrCode
			' becomes a third key only when its column is visible.
			If Not .IsSorted Then
				.ColumnSortOrder("AnalyticCode") = DevExpress.Data.ColumnSortOrder.Ascending
				.ColumnSortOrder("SyntAcc") = DevExpress.Data.ColumnSortOrder.Ascending
				If bHideNativeCurr Then .ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
			End If
		End With
	End Sub


	Public Overrides ReadOnly Property DialogSupported As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' With UseParamValues False, the defaults are today's date, empty codes, report currency "1",
	''' balance type "1", names shown and zero rows hidden. The store-values button is added only
	''' outside refresh mode.
	''' </summary>
	Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
		Dim dwindow As New UI.DialogWindow
		If mAnalyticNumber = 1 Then
			dwindow.Caption = BusinessObjects.Resources.Analytic1Remains
		Else
			dwindow.Caption = BusinessObjects.Resources.Analytic2Remains
		End If
		dwindow.Name = Name
		dwindow.HelpId = HelpID
		Dim gr = dwindow.AddHorizontalLayoutGroup
		If IsRefreshMode = False Then dwindow.AddStoreValuesButton(gr)
		Dim ceDate = dwindow.AddDateControl(gr, "Date", Core.Resources.DateWord, , , Not IsShowFromSyntAcc)
		ceDate.EditValue = If(UseParamValues, [Date], UI.Settings.HostingEnvironment.CurrentDate)
		dwindow.AddSpecialDateButton(gr, ceDate)
		If mAnalyticNumber = 1 Then
			dwindow.AddDropDownControl("AnalyticCode", BusinessObjects.Resources.AnalyticGroup1, New AnalyticGroup1ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.InnerNode, True), , , Not IsShowFromSyntAcc).Code = If(UseParamValues, AnalyticCode, String.Empty)
		Else
			dwindow.AddDropDownControl("AnalyticCode", BusinessObjects.Resources.AnalyticGroup2, New AnalyticGroup2ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.InnerNode, True), , , Not IsShowFromSyntAcc).Code = If(UseParamValues, AnalyticCode, String.Empty)
		End If
		' The conditions for adding each filter control match the flags given to AddParameter in
		' the constructor.
		If Not bSelectedRows Then
			dwindow.AddDropDownControl("SyntAcc", Core.Resources.Account, New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.InnerNode, , , , , True), , , Not IsShowFromSyntAcc).Code = If(UseParamValues, SyntAcc, String.Empty)
		End If
		If Not bSelectedRows OrElse Not mRemRepCurr Then _
			dwindow.AddDropDownControl("CurrCode", Core.Resources.Curr, New Core.UI.Directories.CurrencyDataView(True), , , Not IsShowFromSyntAcc).Code = If(UseParamValues, CurrCode, String.Empty)

		' The report currency control is always added and defaults to "1", which BeforeLoadData
		' treats as hiding the currency columns.
		dwindow.AddDropDownControl("ReportCurrTypes", Core.Resources.ReportCurr, mReportCurrsDataView, True, , Not IsShowFromSyntAcc).Code = If(UseParamValues, ReportCurrTypes, "1")

		If Not bSelectedRows Then
			dwindow.AddDropDownControl("SyntAccBalanceTypes", BusinessObjects.Resources.AccTypeBalance, mSyntheticAccountsBalanceTypesDataView, True, , Not IsShowFromSyntAcc).Code = If(UseParamValues, SyntAccBalanceTypes, "1")
		End If

		dwindow.AddLine()
		Dim cePartnerLegal As CheckEdit = dwindow.AddBooleanControl("ShowNames", Core.Resources.ShowNames, True)
		cePartnerLegal.IsChecked = If(UseParamValues, ShowNames, True)
		Dim cePartnerLedgerTurnOver As CheckEdit = dwindow.AddBooleanControl("ShowNullRows", Core.Resources.ShowZeroRows, True)
		cePartnerLedgerTurnOver.IsChecked = If(UseParamValues, ShowNullRows, False)
		dwindow.AddLine()
		' The subtotal choices come from a view built for the current analytic number, and the
		' control defaults to empty, meaning no grouping.
		dwindow.AddDropDownControl("SubTotalType", Core.Resources.ShowSubTotals, New AnalyticsSubTotalsTypesDataView(mAnalyticNumber), False, False, True, True, -1).Code = If(UseParamValues, Me.SubTotalType, String.Empty)

		' On OK, values are written back to the parameters. Filters whose controls were not added
		' return Nothing from GetUIElement, so those parameters keep their previous values. Cancel
		' returns False and leaves every parameter unchanged.
		If dwindow.ShowDialog Then
			[Date] = dwindow.Value("Date")
			AnalyticCode = dwindow.Value("AnalyticCode")
			If Not dwindow.GetUIElement("SyntAcc") Is Nothing Then SyntAcc = dwindow.Value("SyntAcc")
			If Not dwindow.GetUIElement("CurrCode") Is Nothing Then CurrCode = dwindow.Value("CurrCode")
			ReportCurrTypes = dwindow.Value("ReportCurrTypes")
			If Not dwindow.GetUIElement("SyntAccBalanceTypes") Is Nothing Then SyntAccBalanceTypes = dwindow.Value("SyntAccBalanceTypes")
			ShowNames = dwindow.Value("ShowNames")
			ShowNullRows = dwindow.Value("ShowNullRows")
			SubTotalType = dwindow.Value("SubTotalType")
			Return True
		Else
			Return False
		End If
	End Function


	''' <summary>
	''' Date is copied as AsOfDate. SubTotalType is not copied because it only drives grouping in
	''' BeforeLoadData, not the data fetched.
	''' </summary>
	Protected Overrides Sub ApplyParametersToDataProvider()
		With Me.InnerDataProvider
			.AsOfDate = [Date]
			.AnalyticCode = Me.AnalyticCode
			.SyntAcc = Me.SyntAcc
			.CurrCode = Me.CurrCode
			.ReportCurrTypes = ReportCurrTypes
			.SyntAccBalanceTypes = SyntAccBalanceTypes
			.ShowNullRows = ShowNullRows
			.ShowNames = ShowNames
		End With
	End Sub

End Class

End Namespace
