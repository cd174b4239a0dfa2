' Compares analytic and synthetic sums for material accounts and shows the variance, in one of two
' modes fixed at construction. The as-of-date mode lists accounts at a single date. The by-analyse
' mode lists dates over a period for one account, with a precision value. The mode decides which
' parameters, columns, dialog controls and provider fields exist, and which context functions
' appear. Properties read and write the Parameters collection, and ApplyParametersToDataProvider
' copies those values to the provider before loading. In as-of mode a context function opens a new
' by-analyse view for the focused account, and that view offers journals for a row's date.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.Enums
Imports QuataVik.Accountant.Tools

Namespace Reports
	Public Class MTAnalyticSyntheticCheckDataView
		Inherits UI.DataView(Of BusinessObjects.Reports.MTAnalyticSyntheticCheckRow, BusinessObjects.BusinessObjectsServer)
		''' <summary>
		''' The mode must be stored before the data provider is requested and parameters are added,
		''' because both depend on it.
		''' </summary>
		Public Sub New(ByVal CheckByAnalyse As Boolean)
			mCheckByAnalyse = CheckByAnalyse

			DataProvider = BOS.Data.GetMTAnalyticSyntheticCheckDataProvider(mCheckByAnalyse)

			If mCheckByAnalyse Then
				AddParameter("DateBegin", Core.Resources.DatePeriodBegin, UI.Settings.HostingEnvironment().DateBegin, "dd/MM/yy", True)
				AddParameter("DateEnd", Core.Resources.DatePeriodEnd, UI.Settings.HostingEnvironment().DateEnd, "dd/MM/yy", True)
				' Precision defaults to 0.
				AddParameter("Precision", Core.Resources.Accuracy, 0D, DecimalExtension.GetCurrencyFormat(), True)
			Else
				AddParameter("AsOfDate", Core.Resources.DateWord, UI.Settings.HostingEnvironment().CurrentDate, "dd/MM/yy", True)
			End If
			' Added in both modes. Its last argument is True only in as-of mode, while the other
			' parameters always pass True.
			AddParameter("MTAccountCode", Core.Resources.Account, "", "", Not mCheckByAnalyse)

			With Columns
				' The Date column exists only in by-analyse mode, where BeforeLoadData sorts by
				' it.
				If mCheckByAnalyse Then
					.Add("Date", Core.Resources.DateWord)
				End If
				.Add("MTAccCode", Core.Resources.Account)
				.Add("MTAccCaption", Core.Resources.Name)
				' The analytic, synthetic and variance columns show totals in the grid footer.
				.Add("AnalyticSumm", BusinessObjects.Resources.Resources.AnalyticSumm).FooterSum = True
				.Add("SyntheticSumm", BusinessObjects.Resources.Resources.SyntheticSumm).FooterSum = True
				.Add("VarianceSumm", BusinessObjects.Resources.Resources.VarianceSum).FooterSum = True
			End With
		End Sub

		''' <summary>
		''' Backed only by the AsOfDate parameter, which the constructor adds only in as-of mode.
		''' </summary>
		Public Property AsOfDate As Date
			Get
				Return Parameters("AsOfDate").Value
			End Get
			Set(ByVal value As Date)
				Parameters("AsOfDate").Value = value
			End Set
		End Property

		''' <summary>
		''' Present in both modes. In by-analyse mode its value is set by whoever creates the view,
		''' not through the dialog.
		''' </summary>
		Public Property MTAccountCode As String
			Get
				Return Parameters("MTAccountCode").Value
			End Get
			Set
				Parameters("MTAccountCode").Value = Value
			End Set
		End Property

		''' <summary>
		''' DateBegin, DateEnd and Precision are backed by parameters added only in by-analyse mode.
		''' </summary>
		Public Property DateBegin As Date
			Get
				Return Parameters("DateBegin").Value
			End Get
			Set(ByVal value As Date)
				Parameters("DateBegin").Value = value
			End Set
		End Property

		Public Property DateEnd As Date
			Get
				Return Parameters("DateEnd").Value
			End Get
			Set(ByVal value As Date)
				Parameters("DateEnd").Value = value
			End Set
		End Property

		Public Property Precision As Decimal
			Get
				Return Parameters("Precision").Value
			End Get
			Set(ByVal value As Decimal)
				Parameters("Precision").Value = value
			End Set
		End Property

		''' <summary>
		''' The name differs by mode: "MTAnalyticSyntheticCheckAnalyse" versus
		''' "MTAnalyticSyntheticCheck". It is also reused as the dialog name in ShowDialog.
		''' </summary>
		Public Overrides ReadOnly Property Name As String
			Get
				Return "MTAnalyticSyntheticCheck" & If(mCheckByAnalyse, "Analyse", "")
			End Get
		End Property
		''' <summary>
		''' The by-analyse caption formats the account code and both period dates; the as-of caption
		''' appends the date only.
		''' </summary>
		Public Overrides Function Caption() As String
			If mCheckByAnalyse Then
				Return String.Format(BusinessObjects.Resources.Resources.MTAnalyticSyntheticVarianceDate, MTAccountCode, DateBegin.FormatDDMMYY, DateEnd.FormatDDMMYY)
			Else
				Return BusinessObjects.Resources.Resources.MTAnalyticSyntheticCheck & " - " & AsOfDate.FormatDDMMYY
			End If
		End Function
		Public Overrides ReadOnly Property HelpID As String
			Get
				Return "Warehouse_Reports_ConformitySyntheticsAndAnalytics"
			End Get
		End Property
		''' <summary>
		''' Applies a default ascending sort only when the user has not sorted the panel already.
		''' </summary>
		Protected Overrides Sub BeforeLoadData(ByVal dvp As UI.DataViewPanel)
			With dvp
				If Not .IsSorted Then
					If mCheckByAnalyse Then
						.ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
					Else
						.ColumnSortOrder("MTAccCode") = DevExpress.Data.ColumnSortOrder.Ascending
					End If
				End If
			End With
		End Sub
		Public Overrides ReadOnly Property LoadingIndication As QuataVik.Core.UI.LoadIndication
			Get
				Return QuataVik.Core.UI.LoadIndication.Allways
			End Get
		End Property

		Public Overrides ReadOnly Property DialogSupported As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' UseParamValues chooses between current parameter values and hosting-environment defaults
		''' for the initial control values. The store-values button appears only outside refresh
		''' mode. On OK the edited values are copied back and the result is True. On cancel the
		''' parameters are left untouched and the result is False.
		''' </summary>
		Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
			Dim lDialog As New UI.DialogWindow()

			With lDialog
				' In by-analyse mode the account is not editable, so the caption shows it instead.
				.Caption = If(mCheckByAnalyse, BusinessObjects.Resources.Resources.VarianceDate & " (" & MTAccountCode.Trim() & ")", BusinessObjects.Resources.Resources.MTAnalyticSyntheticCheck)
				.Name = Name
				.HelpId = HelpID
				Dim lCommandsGroup = .AddHorizontalLayoutGroup()
				If Not IsRefreshMode Then
					.AddStoreValuesButton(lCommandsGroup)
				End If
				If mCheckByAnalyse Then
					Dim lDateBegin = .AddDateControl(lCommandsGroup, "DateBegin", Core.Resources.DatePeriod)
					lDateBegin.EditValue = If(UseParamValues, DateBegin, UI.Settings.HostingEnvironment().DateBegin)
					Dim lDateEnd = .AddDateControl(lCommandsGroup, "DateEnd", "")
					lDateEnd.EditValue = If(UseParamValues, DateEnd, UI.Settings.HostingEnvironment().DateEnd)
					.AddSpecialDateButton(lCommandsGroup, lDateBegin, lDateEnd)
					.AddNumericControl("Precision", Core.Resources.Accuracy, 16, 2).EditValue = If(UseParamValues, Precision, 0D)
					' Period validation is attached only in by-analyse mode, the only mode with
					' two dates.
					AddHandler lDialog.WindowValidation, AddressOf ParametersDialogValidation
				Else
					Dim lAsOfDate = .AddDateControl(lCommandsGroup, "AsOfDate", Core.Resources.DateWord)
					lAsOfDate.EditValue = If(UseParamValues, AsOfDate, UI.Settings.HostingEnvironment().CurrentDate)
					.AddSpecialDateButton(lCommandsGroup, lAsOfDate)
					' Lists leaf accounts, including partner-identified ones only when
					' BOS.Params.ShowPartIdentAccounts is set.
					lDialog.AddDropDownControl("MTAccountCode", Core.Resources.Account, New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf,
					   If(BOS.Params.ShowPartIdentAccounts, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True)).Code =
						If(UseParamValues, MTAccountCode, String.Empty)
				End If
			End With
			If lDialog.ShowDialog() Then
				If mCheckByAnalyse Then
					DateBegin = lDialog.Value("DateBegin")
					DateEnd = lDialog.Value("DateEnd")
					Precision = lDialog.Value("Precision")
				Else
					AsOfDate = lDialog.Value("AsOfDate")
					MTAccountCode = lDialog.Value("MTAccountCode")
				End If
				Return True
			End If
			Return False
		End Function
		''' <summary>
		''' Passes the two dialog dates to the shared period check.
		''' </summary>
		Private Sub ParametersDialogValidation(ByVal dialog As UI.DialogWindow, ByVal args As UI.DialogWindowValidationArgs)
			With dialog
				UI.Settings.ValidateWrongPeriod(.Value("DateBegin"), .Value("DateEnd"), True)
			End With
		End Sub
		''' <summary>
		''' The cast requires the provider obtained in the constructor. The account code is copied
		''' in both modes, and the other fields only for the current mode.
		''' </summary>
		Protected Overrides Sub ApplyParametersToDataProvider()
			With CType(DataProvider, BusinessObjects.Reports.MTAnalyticSyntheticCheckDataProvider)
				If mCheckByAnalyse Then
					.DateBegin = DateBegin
					.DateEnd = DateEnd
					.Precision = Precision
				Else
					.AsOfDate = AsOfDate
				End If
				.MTAccountCode = MTAccountCode
			End With
		End Sub
		''' <summary>
		''' Adds functions only when a panel and a focused row exist. In by-analyse mode each
		''' journal function appears only if the matching access check (third argument True) passes.
		''' The opened view then gets AllowOperation from the same command checked with False. In
		''' as-of mode the variance-by-date function is always added.
		''' </summary>
		Protected Overrides Sub InitContextFunctions()
            If Not CurrentViewPanel Is Nothing Then
                With CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        If mCheckByAnalyse Then
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.Like4_1DocumentsJournal, True) Then .AddContextFunction("ContextFunctions", "ShowDocumentsJournal", Core.Resources.DocumentsJournal, New ButtonClickFunction(AddressOf myFuncShowDocumentsJournal))
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTDocumentsJournal, True) Then .AddContextFunction("ContextFunctions", "ShowMTDocumentsJournal", BusinessObjects.Resources.Resources.MTDocumentsJournalShort, New ButtonClickFunction(AddressOf myFuncShowMTDocumentsJournal))
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then .AddContextFunction("ContextFunctions", "ShowMTOperationsJournal", BusinessObjects.Resources.Resources.MTOperationsJournal, New ButtonClickFunction(AddressOf myFuncShowMTOperationsJournal))
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then .AddContextFunction("ContextFunctions", "SuspiciousDocumentsJournal", BusinessObjects.Resources.Resources.SuspiciousDocumentsJournal, New ButtonClickFunction(AddressOf myFuncShowSuspiciousDocumentsJournal))
                        Else
                            .AddContextFunction("ContextFunctions", "MTAnalyticSyntheticVarianceDate", BusinessObjects.Resources.Resources.VarianceDate, New ButtonClickFunction(AddressOf myFuncMTAnalyticSyntheticVarianceDate))
                        End If
                    End If
                End With
            End If
		End Sub
		''' <summary>
		''' Opens a new by-analyse view for the focused row's account, over the hosting
		''' environment's period with precision 0.
		''' </summary>
		Private Sub myFuncMTAnalyticSyntheticVarianceDate()
			Dim lMTAnalyticSyntheticCheckRow As BusinessObjects.Reports.MTAnalyticSyntheticCheckRow = CurrentViewPanel.FocusedRow
			If lMTAnalyticSyntheticCheckRow IsNot Nothing Then
				Dim lMTAnalyticSyntheticCheckDV As New MTAnalyticSyntheticCheckDataView(True) With {
					.DateBegin = UI.Settings.HostingEnvironment().DateBegin,
					.DateEnd = UI.Settings.HostingEnvironment().DateEnd,
					.MTAccountCode = lMTAnalyticSyntheticCheckRow.MTAccCode,
					.Precision = 0}
				lMTAnalyticSyntheticCheckDV.Show(True, True)
			End If
		End Sub
		''' <summary>
		''' Uses the row's date as both the start and end of the period, giving a single-day
		''' journal.
		''' </summary>
		Private Sub myFuncShowDocumentsJournal()
			' No Group By here - row could be results of grouping 
			Dim lCurrentMTAnalyticSyntheticCheckRow As BusinessObjects.Reports.MTAnalyticSyntheticCheckRow = CurrentViewPanel.FocusedRow
			If lCurrentMTAnalyticSyntheticCheckRow IsNot Nothing Then
				Dim lJournalDataView = New DocumentsJournalDataView("DOCUMENT", "", BusinessObjects.Common.CommonConst.TaxInvoiceTypes.ReturnBase, False)
				With lJournalDataView
					.AllowOperation = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.Like4_1DocumentsJournal, False)
					.DateBegin = lCurrentMTAnalyticSyntheticCheckRow.Date
					.DateEnd = lCurrentMTAnalyticSyntheticCheckRow.Date
				End With
				lJournalDataView.Show(True, True)
			End If
		End Sub
		Private Sub myFuncShowMTDocumentsJournal()
			' No Group By here - row could be results of grouping 
			Dim lCurrentMTAnalyticSyntheticCheckRow As BusinessObjects.Reports.MTAnalyticSyntheticCheckRow = CurrentViewPanel.FocusedRow
			If lCurrentMTAnalyticSyntheticCheckRow IsNot Nothing Then
				Dim lJournalDataView = New DocumentsJournalDataView("MTDOCUMENT", "", BusinessObjects.Common.CommonConst.TaxInvoiceTypes.ReturnBase, False)
				With lJournalDataView
					.AllowOperation = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTDocumentsJournal, False)
					.DateBegin = lCurrentMTAnalyticSyntheticCheckRow.Date
					.DateEnd = lCurrentMTAnalyticSyntheticCheckRow.Date
				End With
				lJournalDataView.Show(True, True)
			End If
		End Sub
		''' <summary>
		''' Filters by the row's account as well as its single date.
		''' </summary>
		Private Sub myFuncShowMTOperationsJournal()
			Dim lCurrentMTAnalyticSyntheticCheckRow As BusinessObjects.Reports.MTAnalyticSyntheticCheckRow = CurrentViewPanel.FocusedRow
			If lCurrentMTAnalyticSyntheticCheckRow IsNot Nothing Then
				Dim lDvMTOperationsJournal As New MTOperationsJournalDataView()
				With lDvMTOperationsJournal
					.AllowOperation = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, False)
					.DateBegin = lCurrentMTAnalyticSyntheticCheckRow.Date
					.DateEnd = lCurrentMTAnalyticSyntheticCheckRow.Date
					.AccountCode = lCurrentMTAnalyticSyntheticCheckRow.MTAccCode
				End With
				lDvMTOperationsJournal.Show(True, True)
			End If
		End Sub
		''' <summary>
		''' Unlike the other document journals, this one also receives the row's account code.
		''' </summary>
		Private Sub myFuncShowSuspiciousDocumentsJournal()
			' No Group By here - row could be results of grouping 
			Dim lCurrentMTAnalyticSyntheticCheckRow As BusinessObjects.Reports.MTAnalyticSyntheticCheckRow = CurrentViewPanel.FocusedRow
			If lCurrentMTAnalyticSyntheticCheckRow IsNot Nothing Then
				Dim lJournalDataView = New DocumentsJournalDataView("ALLDOCUMENT", lCurrentMTAnalyticSyntheticCheckRow.MTAccCode, BusinessObjects.Common.CommonConst.TaxInvoiceTypes.ReturnBase, False)
				With lJournalDataView
					.AllowOperation = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, False)
					.DateBegin = lCurrentMTAnalyticSyntheticCheckRow.Date
					.DateEnd = lCurrentMTAnalyticSyntheticCheckRow.Date
				End With
				lJournalDataView.Show(True, True)
			End If
		End Sub
		''' <summary>
		''' Set only in the constructor, so the mode never changes for an instance.
		''' </summary>
		Private mCheckByAnalyse As Boolean
	End Class
End Namespace
