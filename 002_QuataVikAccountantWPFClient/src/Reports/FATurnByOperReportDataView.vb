' Shows a fixed-asset turnover report. The constructor takes a data provider from the
' business-object server, registers five parameters (period, calculation, type and inventory
' number) and builds the grid columns. A nested dialog fills its controls from those parameters or
' from defaults, checks the period and writes the choices back through typed properties, which all
' read and write the shared Parameters collection. ApplyParametersToDataProvider copies the values
' onto the provider and resolves the inventory code to an ID. BeforeLoadData sets column
' visibility and a default sort, and the context menu opens a documents journal for the focused
' row.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.LayoutControl

Namespace Reports
    ''' <summary>
    ''' The rows are the provider's own DataRow type, so the focused-row cast in
    ''' myFuncShowFADocumentsJournal relies on this generic argument.
    ''' </summary>
    Public Class FATurnByOperReportDataView
        Inherits DataView(Of QuataVik.Accountant.BusinessObjects.Reports.FATurnByOperReportDataProvider.DataRow, BusinessObjectsServer)

#Region "Initial"
        Public Sub New()
            DataProvider = Main.BOS.Data().GetFaTurnByOperReportDataProvider()

            ' Built before the parameters are added because it is the lookup source for the Calc
            ' parameter, and the dialog reuses the same instance for its multi-select drop-down.
            _faCalculationsDataView = New FACalculationsDataView
            _faCalculationsDataView.GetRowByValue("1")

            ' Both period bounds start at today and display as dd/MM/yy; the dialog may replace
            ' them with hosting-environment defaults.
            AddParameter("StartDate", Core.Resources.DatePeriodBegin, Date.Today, "dd/MM/yy", True, Nothing)
            AddParameter("EndDate", Core.Resources.DatePeriodEnd, Date.Today, "dd/MM/yy", True, Nothing)

            ' Calc starts empty, but Caption and BeforeLoadData treat the exact value "1"
            ' specially, and the dialog proposes "1" when it is not reusing stored values.
            AddParameter("Calc", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACalculation, "", "", True,
                                                                                                                    _faCalculationsDataView)

            AddParameter("Type", Accountant.BusinessObjects.Resources.Resources.FAType,
                         "", "", True, Nothing)
            ' An empty or whitespace inventory code becomes InvNumID -1 in
            ' ApplyParametersToDataProvider instead of being looked up.
            AddParameter("InvNumCode", Accountant.BusinessObjects.Resources.Resources.FAInvNum,
                       "", "", True, Nothing)

            AddFATurnByOperReportColumns()
        End Sub
#End Region

#Region "DataView Columns"

        Private Sub AddFATurnByOperReportColumns()
            With Columns
                ' The first four descriptive columns are flagged isSystem, while the amount
                ' columns below get FooterSum so the grid totals them.
                .Add("Card", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACard).isSystem = True
                .Add("InvNumCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAInvNum).isSystem = True
                .Add("Caption", Core.Resources.Name).isSystem = True
                .Add("CalcCaption", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACalculation).isSystem = True
                ' The Cost and Depr groups each run from a RemS column through movement columns to
                ' a RemE column, in the same order.
                .Add("CostRemS", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACostRemS).FooterSum = True
                .Add("CostPUR_PIO", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACostPUR_PIO).FooterSum = True
                .Add("CostOFF", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACostOFF).FooterSum = True
                .Add("CostRVLDB", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACostRVLDB).FooterSum = True
                .Add("CostRVLCR", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACostRVLCR).FooterSum = True
                .Add("CostREC", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACostREC).FooterSum = True
                .Add("CostPRT", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACostPRT).FooterSum = True
                .Add("CostRemE", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACostRemE).FooterSum = True
                .Add("DeprRemS", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADeprRemS).FooterSum = True
                .Add("DeprPUR_PIO", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADeprPIO).FooterSum = True
                .Add("DeprOFF", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADeprOFF).FooterSum = True
                .Add("DeprRVLDB", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADeprRVLDB).FooterSum = True
                .Add("DeprRVLCR", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADeprRVLCR).FooterSum = True
                .Add("DeprAMT", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADeprAMT).FooterSum = True
                .Add("DeprPRT", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADeprPRT).FooterSum = True
                .Add("DeprRemE", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADeprRemE).FooterSum = True
                .Add("Type", Core.Resources.TypeWord)
                ' BeforeLoadData shows these three account columns only when Calc is exactly "1".
                .Add("BalAcc", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAFirstCostAcc)
                .Add("DepAcc", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAAmortAcc)
                .Add("ExpAcc", QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpAcc)

                ' The list is a snapshot of the columns added above, extended with columns
                ' generated from the cached fixed-asset types; each generated caption is prefixed
                ' with the FAType text and " - ".
                _potentiallyColumns = New List(Of DataViewColumn)
                _potentiallyColumns.AddRange(.ViewList)
                For Each cl In Main.BOS.Cache.FATypes().GetDataViewColumns(QuataVik.Accountant.BusinessObjects.Resources.Resources.FAType, String.Empty,
                                                                           QuataVik.Accountant.BusinessObjects.Resources.Resources.FAType + " - ", False, True)
                    _potentiallyColumns.Add(New DataViewColumn(cl, True))
                Next
            End With
        End Sub

        Private _potentiallyColumns As List(Of DataViewColumn)
        ''' <summary>
        ''' Holds the full set of optional columns, including the per-type ones that are not in the
        ''' default view.
        ''' </summary>
        Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
            Get
                Return _potentiallyColumns
            End Get
        End Property

#End Region

#Region "Instance Properties"

        ''' <summary>
        ''' When Calc is "1", " (" + FAFinancial + ")" is appended after the period. Select Case
        ''' compares the whole string, so a multi-selection that merely contains "1" adds nothing.
        ''' </summary>
        Public Overrides Function Caption() As String
            Dim AddedByCalc = ""
            Select Case Calc
                Case "1"
                    AddedByCalc = " (" + QuataVik.Accountant.BusinessObjects.Resources.Resources.FAFinancial + ")"
                Case Else
                    AddedByCalc = ""
            End Select
            Return Me.InnerCaption + " " + Me.StartDate.FormatDDMMYY + " - " + Me.EndDate.FormatDDMMYY + AddedByCalc
        End Function

        ''' <summary>
        ''' The dialog also uses this as its window title, so the title shows no period or
        ''' calculation suffix.
        ''' </summary>
        Private ReadOnly Property InnerCaption As String
            Get
                Return QuataVik.Accountant.BusinessObjects.Resources.Resources.FAReportTurnByOper
            End Get
        End Property

        ''' <summary>
        ''' The dialog copies this name and HelpID onto itself.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "FATurnByOperReport"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "FixedAssets_Reports_TurnOver"
            End Get
        End Property

        ''' <summary>
        ''' Each typed property goes through Parameters by the key given to AddParameter, so
        ''' renaming a key in one place breaks the other. The getter relies on the stored value
        ''' converting to Date.
        ''' </summary>
        Public Property [StartDate]() As Date
            Get
                Return Parameters("StartDate").Value
            End Get
            Set(ByVal Value As Date)
                Parameters("StartDate").Value = Value
            End Set
        End Property

        Public Property [EndDate]() As Date
            Get
                Return Parameters("EndDate").Value
            End Get
            Set(ByVal Value As Date)
                Parameters("EndDate").Value = Value
            End Set
        End Property


        Public Property [Calc]() As String
            Get
                Return Parameters("Calc").Value
            End Get
            Set(ByVal Value As String)
                Parameters("Calc").Value = Value
            End Set
        End Property

        Public Property [Type]() As String
            Get
                Return Parameters("Type").Value
            End Get
            Set(ByVal Value As String)
                Parameters("Type").Value = Value
            End Set
        End Property

        Public Property [InvNumCode]() As String
            Get
                Return Parameters("InvNumCode").Value
            End Get
            Set(ByVal Value As String)
                Parameters("InvNumCode").Value = Value
            End Set
        End Property

#End Region

#Region "Common"
        ''' <summary>
        ''' The nested dialog reads this private field directly to populate its calculation
        ''' drop-down.
        ''' </summary>
        Private _faCalculationsDataView As FACalculationsDataView
        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication As Core.UI.LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        ''' <summary>
        ''' A fresh dialog is built on each call, and its result is passed back unchanged.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Return (New FATurnByOperReportDialog(Me)).ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        Protected Overrides Sub ApplyParametersToDataProvider()
            ' The cast holds because the constructor assigns a provider of this type; any other
            ' provider would make it throw.
            Dim dp = CType(Me.DataProvider, BusinessObjects.Reports.FATurnByOperReportDataProvider)
            dp.StartDate = Me.StartDate
            dp.EndDate = Me.EndDate
            dp.Calc = Me.Calc
            dp.Type = Me.Type
            ' A non-blank code is resolved by constructing an InvNum from the server and the code,
            ' and only its InvNumID reaches the provider.
            If String.IsNullOrWhiteSpace(InvNumCode) Then
                dp.InvNumID = -1
            Else
                Dim invnum = New InvNum(Main.BOS, Me.InvNumCode)
                dp.InvNumID = invnum.InvNumID
            End If
        End Sub

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)

            With dvp
                ' Trim is called on Calc, so Calc must not be Nothing here. This visibility is
                ' overwritten at the end of the method.
                .ColumnVisible("CalcCaption") = String.IsNullOrWhiteSpace(Calc.Trim)

                ' Only the exact single value "1" counts as the financial calculation.
                Dim HasFAFinancial = (Calc = "1")

                .ColumnVisible("BalAcc") = HasFAFinancial
                .ColumnVisible("DepAcc") = HasFAFinancial
                .ColumnVisible("ExpAcc") = HasFAFinancial

                ' The default ordering, Card then InvNumCode, is applied only when the panel has
                ' no user sort, so a user's own sort survives reloads.
                If Not .IsSorted Then
                    .ColumnSortOrder("Card") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("InvNumCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With

            ' This sets the final visibility of CalcCaption. With exactly one selected calculation
            ' code, every row shares it and the column is hidden; with two codes the column is
            ' shown.
            Dim selCalCode = Calc.SplitSelected
            dvp.ColumnVisible("CalcCaption") = Not (selCalCode.Count = 1)
        End Sub

        Protected Overrides Function GetDefaultFunction() As String
            ' This name matches the context function registered in InitContextFunctions, so the
            ' default action opens the same journal.
            Return "ShowFADocumentsJournal"
        End Function

        Protected Overrides Sub InitContextFunctions()
            ' The journal action is offered only when a panel exists, a row is focused and the
            ' user has access to the fixed-assets journal.
            If Main.CurrentViewPanel IsNot Nothing Then
                With Main.CurrentViewPanel
                    If Not IsNothing(.FocusedRow()) Then
                        If Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, BusinessObjects.NavigationBarCommands.FADocumentsJournal, True) Then
                            .AddContextFunction("ContextFunctions", "ShowFADocumentsJournal", Accountant.BusinessObjects.Resources.Resources.FADocumentsJournal, AddressOf myFuncShowFADocumentsJournal, "", "", False, True)
                        End If
                    End If
                End With
            End If
        End Sub

        Private Sub myFuncShowFADocumentsJournal()
            ' The focused row may be Nothing by the time the function runs, so the journal is
            ' opened only for an actual row.
            Dim row = CType(Main.CurrentViewPanel.FocusedRow(), BusinessObjects.Reports.FATurnByOperReportDataProvider.DataRow)
            If row IsNot Nothing Then
                ' The journal is filtered to the focused row's inventory code, and AllowOperation
                ' comes from a second access check on the same journal command.
                Dim actv As New DocumentsJournalDataView("FADOCUMENT", "", CommonConst.TaxInvoiceTypes.ReturnBase, False) With {
                    .AllowOperation = Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, BusinessObjects.NavigationBarCommands.FADocumentsJournal, False),
                    .InvNumCode = row.InvNumCode}

                actv.Show(True, True)
            End If
        End Sub

#Region "Dialog Window"
        ''' <summary>
        ''' Parameter dialog for the report. It reads the owner view to fill its controls and writes
        ''' the accepted values back to it.
        ''' </summary>
        Private Class FATurnByOperReportDialog
            Inherits Core.UI.DataViewParametersDialogWindow

            Private _ownerDataView As FATurnByOperReportDataView

            Public Sub New(ByVal dataView As FATurnByOperReportDataView)
                MyBase.New(dataView, Nothing)
                _ownerDataView = dataView
            End Sub

            ''' <summary>
            ''' The period controls sit in a group above a tab control whose General tab holds the
            ''' calculation, type and inventory-number pickers.
            ''' </summary>
            Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                Caption = _ownerDataView.InnerCaption
                Name = _ownerDataView.Name
                HelpId = _ownerDataView.HelpID

                Dim parentDatesLG = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
                Dim parentLG = AddTabControl(Nothing)
                Dim additionalParamsLG = AddTabedGroup(parentLG, Core.Resources.General)

                ' The store-values button and the column-selection tab are added only when the
                ' dialog is not being reopened for a refresh.
                If Not isRefreshMode Then
                    AddStoreValuesButton(parentDatesLG)
                End If

                Dim startDateControl = AddDateControl(parentDatesLG, "StartDate", Core.Resources.DatePeriod, False)
                ' If stored values are not reused, the period falls back to the hosting
                ' environment's DateBegin and DateEnd, not to today.
                startDateControl.EditValue = If(useParamValues, _ownerDataView.StartDate, Core.UI.Settings.HostingEnvironment.DateBegin)
                Dim endDateControl = AddDateControl(parentDatesLG, "EndDate", String.Empty, False)
                endDateControl.EditValue = If(useParamValues, _ownerDataView.EndDate, Core.UI.Settings.HostingEnvironment.DateEnd)

                AddSpecialDateButton(parentDatesLG, startDateControl, endDateControl)

                ' Without stored values the calculation defaults to "1", so a fresh report shows
                ' the financial caption suffix and the account columns.
                AddMultiSelectDropDownControl(additionalParamsLG, "Calc", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACalculation, _ownerDataView._faCalculationsDataView, True, True).SelectedString = If(useParamValues, _ownerDataView.Calc, "1")
                AddDropDownControl(additionalParamsLG, "Type", Accountant.BusinessObjects.Resources.Resources.FAType,
                                    New Directories.FATypesListDataView("", True), , , True).Code = If(useParamValues, _ownerDataView.Type, String.Empty)
                AddDropDownControl(additionalParamsLG, "InvNumCode", Accountant.BusinessObjects.Resources.Resources.FAInvNum,
                                    New Directories.FAInvNumsDataView(True)).Code = If(useParamValues, _ownerDataView.InvNumCode, String.Empty)

                If Not isRefreshMode Then
                    AddColumnsSelectionTab(parentLG, additionalParamsLG, Nothing)
                End If
            End Sub

            Protected Overrides Sub CustomWindowValidation(ByVal eventArg As DialogWindowValidationArgs)
                ' The period is checked before the dialog is accepted, using the same control keys
                ' that ApplyParams reads.
                Settings.ValidateWrongPeriod(CDate(Value("StartDate")), CDate(Value("EndDate")), True)
            End Sub

            Public Overrides Sub ApplyParams(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                ' The base class runs first, and then each control value is copied to the owner's
                ' typed properties, which store it in Parameters for
                ' ApplyParametersToDataProvider.
                MyBase.ApplyParams(useParamValues, isRefreshMode)

                With _ownerDataView
                    .StartDate = CDate(Value("StartDate"))
                    .EndDate = CDate(Value("EndDate"))
                    .Calc = CStr(Value("Calc"))
                    .Type = CStr(Value("Type"))
                    .InvNumCode = CStr(Value("InvNumCode"))
                End With
            End Sub


        End Class
#End Region

#End Region

    End Class
End Namespace
