' Edits a payroll document that applies one fee/hold code to a list of employee rows, each with
' days, hours, an initial sum (Summa) and a calculated sum (SummaR). ConstructUI builds the header
' controls and the employee grid. OnNew, OnEdit and OnView then fill them through
' LoadDataToControls, and FillDocument copies them back into Doc on save, with BeforeStore and
' AfterStore around it. A change in DD_FeeHold loads FeeHoldRow, TabelDays and TabelHours, and the
' load button, the grid's drop-down browser and the cell-change handler all read that shared state
' to derive hours and to prorate sums. Once the grid holds rows, the fee/hold and department
' pickers are locked and the load button is disabled, because every row was calculated for those
' two values.
Option Explicit On

Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Bars
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Engines

''' <summary>
''' Window for WG_ConstFeeHold documents. Doc is the document instance that the base window
''' supplies, and every handler below reads and writes it.
''' </summary>
Public Class WG_ConstFeeHoldWindow : Inherits PODocumentWindow(Of WG_ConstFeeHold)

    Dim WithEvents BE_DocNum As ButtonEditExt
    Dim WithEvents DC_Date As DateEditControl
    Dim WithEvents DD_FeeHold As DropDownControl
    Dim WithEvents DD_Department As DropDownControl
    Dim DD_AnalyticGroup1, DD_AnalyticGroup2 As DropDownControl
    Dim CB_Comment As ComboBoxEditExt
    Dim WithEvents BE_LoadEmplList As System.Windows.Controls.Button
    Dim WithEvents WGConstFHGrid As DocumentGridControl
    Dim WithEvents WGConstFHTableView As TableView
    ''' <summary>
    ''' Working copy of the specification rows and the grid's ItemsSource. FillDocument copies it
    ''' into Doc.EmplList, so grid edits reach the document only through this list.
    ''' </summary>
    Dim WGConstFHList As System.ComponentModel.BindingList(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
    Dim DepartmentCol, EmplTabNumCol, EmplNameCol, DaysCol, HoursCol, InitSummCol, SummaCol As DocumentGridColumn
    Dim WithEvents BarSubItemReports As BarSubItem
    Dim WithEvents BarButtonWgRepEntries As BarButtonItem
    Dim WithEvents BarButtonJumpTo As BarButtonItem
    ''' <summary>
    ''' Starts as an empty WFeesHoldsRow, so its VarRs and Coeff flags are those of a new row until
    ''' DD_FeeHold_EditValueChanged replaces it.
    ''' </summary>
    Dim FeeHoldRow As WFeesHoldsRow = New WFeesHoldsRow
    ''' <summary>
    ''' Filled by GetTabelInformation together with TabelDays. It is used as the multiplier in Hours
    ''' = TabelDays * TabelHours, and the value 1 switches the Days column off.
    ''' </summary>
    Dim TabelHours As Decimal
    Dim TabelDays As Decimal
    ''' <summary>
    ''' Read once when the window is created. It chooses between HR-based department and employment
    ''' checks and the employee cache's own department and date checks.
    ''' </summary>
    Dim bUseHRSystem As Boolean = Main.BOS.Params.WgUseHRSystem

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return QuataVik.Accountant.BusinessObjects.Resources.Resources.WgOperConstFees
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Documents_ConstFeesHolds"
        End Get
    End Property

    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        Call AddItemsToRibbon()
        ' The report and jump buttons need a document that is already stored. AfterStore enables
        ' them after the first save.
        If (Not Doc.StoredInDb) Then
            BarButtonWgRepEntries.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False

        End If
        ' Horizontal group, so the date and the document number sit on one row.
        Dim lGroupHorisontal = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group,
                                               System.Windows.Controls.Orientation.Horizontal, "")
        DC_Date = AddDateControl(lGroupHorisontal, Core.Resources.DateWord, True, False, System.Windows.HorizontalAlignment.Left)
        DC_Date.Margin = New System.Windows.Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(lGroupHorisontal, Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, System.Windows.HorizontalAlignment.Left)
        ' The magic button calls BE_DocNum_MagicClick, which fills in the stored next number.
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        DD_FeeHold = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.FeeHold, True, New WFeesHoldsDataView("3", False, False), False, System.Windows.HorizontalAlignment.Stretch)
        DD_Department = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.Department, False, New CodeCaptionPairsDataView("DEPARTMENTS"), False, System.Windows.HorizontalAlignment.Stretch)

        ' ParamAnalyticsCount decides how many analytic pickers exist: none for 0, only the first
        ' for 1, both for 2. Every later use of DD_AnalyticGroup1/2 repeats this check, because
        ' the fields stay Nothing otherwise.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), False, System.Windows.HorizontalAlignment.Stretch)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), False, System.Windows.HorizontalAlignment.Stretch)
            End If
        End If

        ' Offers the captions of the STDCOMM cache as suggestions. The combo still accepts free
        ' text up to 255 characters.
        Dim comments = Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList
        Dim comments_txt = From row In comments Select row.Caption
        CB_Comment = AddComboBoxControl(Nothing, Core.Resources.Comment, 255, False, comments_txt, System.Windows.HorizontalAlignment.Stretch)

        WGConstFHGrid = AddGrid(Nothing, Core.Resources.Employees, System.Windows.HorizontalAlignment.Stretch, System.Windows.VerticalAlignment.Stretch, False)
        With WGConstFHGrid
            .IsRequired = True
            WGConstFHTableView = .View
            BE_LoadEmplList = .AddButton("fill_down_16.png", Core.Resources.ButtonLoad, Core.Resources.ButtonLoad)
            BE_LoadEmplList.IsTabStop = True

            ' Columns bind to row properties by name. DD_Department_EditValueChanged makes this
            ' one read-only whenever the header has a department.
            DepartmentCol = .AddDropDownColumn("Department", QuataVik.Accountant.BusinessObjects.Resources.Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), True, False)

            ' Employee code column. Its drop-down opens the browser in
            ' WGConstFHGrid_ClickDropDown, and typed values are handled in CellValueChanged.
            EmplTabNumCol = .AddDropDownColumn("EmplCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.TabelNum, 12, True, DevExpress.Xpf.Editors.GlyphKind.Regular)

            EmplNameCol = .AddStringColumn("EmplName", Core.Resources.Name, 50, True)
            EmplNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            EmplNameCol.Width = 225
            DaysCol = .AddNumberColumn("Days", QuataVik.Accountant.BusinessObjects.Resources.Resources.WgListEntryDay, 4, 0, False, False, True, False)
            HoursCol = .AddNumberColumn("Hours", Core.Resources.Time, 6, 2, False, False, True, False)
            ' Bound to Summa and hidden at first. DD_FeeHold_EditValueChanged shows it and makes
            ' it editable only for fee/holds that recalculate SummaR from Summa.
            InitSummCol = .AddNumberColumn("Summa", QuataVik.Accountant.BusinessObjects.Resources.Resources.WgListEntryInitSumm, 16, 2, False, True, True, False) 'Readonly = true
            InitSummCol.Visible = False
            InitSummCol.ShowInColumnChooser = False
            ' Bound to SummaR, the value shown as the calculated sum.
            SummaCol = .AddNumberColumn("SummaR", QuataVik.Accountant.BusinessObjects.Resources.Resources.WgListEntryCalcSumm, 16, 2, False, True, True, False) 'Readonly = true
            ' Created empty here. LoadDataToControls fills it and binds it to the grid.
            WGConstFHList = New System.ComponentModel.BindingList(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        End With

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)
        RegistryKey = DocumentType.WG_ConstFeeHoldDoc.ToString()
        RestoreSettings(1090, 440)

    End Sub

    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        Call LoadDataToControls()
        ' Replaces the date that LoadDataToControls copied from the new document with the current
        ' payroll calculation date.
        DC_Date.EditValue = Main.BOS.Params.WgCalcDate
        Call SetNextDocumentNumber()
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' Drafts and deleted documents stay editable. Any other stored document gets date,
        ' fee/hold, grid and analytics locked, while the number and the comment remain editable.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        WriteDocItemInHistory(Doc)
    End Sub

    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(True)
        ' View mode locks the number and the comment as well, which
        ' SetReadOnlyOnEditOnNewAfterSave leaves alone.
        BE_DocNum.IsReadOnly = True
        CB_Comment.IsReadOnly = True
    End Sub

    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_FeeHold.Code = .FeeHoldCode
            DD_Department.Code = .Department
            CB_Comment.EditValue = .Comment
            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            ' Cleared first so that a second call does not duplicate rows.
            WGConstFHList.Clear()
            If (.EmplList.Count > 0) Then
                For Each row As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In .EmplList
                    ' Every stored row is shown, whatever its SummaR.
                    WGConstFHList.Add(row)
                Next
            End If
            WGConstFHGrid.ItemsSource = WGConstFHList
            ' Rows were calculated for the stored fee/hold and department, so both pickers are
            ' locked while any row exists.
            If WGConstFHList.Count > 0 Then
                DD_FeeHold.IsReadOnly = True
                DD_Department.IsReadOnly = True
                BE_LoadEmplList.IsEnabled = False
            Else
                BE_LoadEmplList.IsEnabled = True
            End If
            WGConstFHGrid.Grid.RefreshData()
        End With
    End Sub

    ''' <summary>
    ''' The parameter is a read-only flag: True locks the listed controls and False unlocks them.
    ''' The department picker and the comment are not touched here.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_FeeHold.IsReadOnly = OnEdit

        WGConstFHGrid.IsReadOnly = OnEdit

        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = OnEdit
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = OnEdit
            End If
        End If

    End Sub

    Private Sub DD_FeeHold_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_FeeHold.EditValueChanged
        ' Compared as strings, so setting the same code again does not reload the fee/hold
        ' properties or reset the columns.
        If CStr(e.NewValue) <> CStr(e.OldValue) Then
            FeeHoldRow = Main.BOS.CS.GetFeeHoldProperties(DD_FeeHold.Code, False)
            ' With no fee/hold, or a fee/hold without a TabCode, no time sheet applies, so Days
            ' and Hours are hidden and removed from the column chooser.
            If String.IsNullOrWhiteSpace(FeeHoldRow.Code) OrElse String.IsNullOrWhiteSpace(FeeHoldRow.TabCode) Then
                WGConstFHGrid.Grid.Columns("Days").Visible = False
                WGConstFHGrid.Grid.Columns("Days").ShowInColumnChooser = False
                WGConstFHGrid.Grid.Columns("Hours").Visible = False
                WGConstFHGrid.Grid.Columns("Hours").ShowInColumnChooser = False
            Else
                ' Time-sheet figures come from the month of the payroll calculation date, not from
                ' the document date. For example, TabelDays 21 with TabelHours 8 later gives rows
                ' Hours = 168.
                TabelDays = Main.BOS.CS.GetTabelInformation(CStr(Month(Main.BOS.Params.WgCalcDate.Value)), FeeHoldRow.TabCode, TabelHours)
                ' A TabelHours of 1 hides the Days column, and the row builders then store Days =
                ' 0.
                If (TabelHours = 1) Then
                    WGConstFHGrid.Grid.Columns("Days").Visible = False
                    WGConstFHGrid.Grid.Columns("Days").ShowInColumnChooser = False
                Else
                    WGConstFHGrid.Grid.Columns("Days").Visible = True
                    WGConstFHGrid.Grid.Columns("Days").ShowInColumnChooser = True
                End If
                WGConstFHGrid.Grid.Columns("Hours").Visible = True
                WGConstFHGrid.Grid.Columns("Hours").ShowInColumnChooser = True
            End If

            ' AndAlso binds tighter than OrElse, so the test reads VarRs OrElse (Coeff <> 0
            ' AndAlso Coeff <> 1). In that case Summa is entered and SummaR is derived and locked.
            ' Otherwise Summa is hidden and SummaR is edited directly.
            If Not String.IsNullOrWhiteSpace(FeeHoldRow.Code) AndAlso (FeeHoldRow.VarRs OrElse FeeHoldRow.Coeff <> 0 AndAlso FeeHoldRow.Coeff <> 1) Then
                WGConstFHGrid.Grid.Columns("Summa").Visible = True
                WGConstFHGrid.Grid.Columns("Summa").ShowInColumnChooser = True
                WGConstFHGrid.Grid.Columns("Summa").ReadOnly = False
                WGConstFHGrid.Grid.Columns("SummaR").ReadOnly = True
            Else
                WGConstFHGrid.Grid.Columns("Summa").Visible = False
                WGConstFHGrid.Grid.Columns("Summa").ShowInColumnChooser = False
                WGConstFHGrid.Grid.Columns("Summa").ReadOnly = True
                WGConstFHGrid.Grid.Columns("SummaR").ReadOnly = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills in the suggested number and selects it so that typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        Call SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        ' Only reads the stored counter. AfterStore advances it once a document saved with this
        ' number.
        BE_DocNum.EditValue = Main.BOS.Params.FeeHoldNumber
    End Sub

    Private Sub DD_Department_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Department.EditValueChanged
        ' New rows inherit the header department (see AddingRow), so the per-row department is
        ' editable only when the header one is blank.
        WGConstFHGrid.Grid.Columns("Department").ReadOnly = Not String.IsNullOrWhiteSpace(DD_Department.Code)
    End Sub


    Private Sub WGConstFHGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles WGConstFHGrid.AddingRow
        ' Throws before any row is added, because every row calculation depends on the chosen
        ' fee/hold.
        If String.IsNullOrWhiteSpace(DD_FeeHold.Code) Then
            SetFocus(DD_FeeHold, True)
            Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.ValidateEmptyFeeHold)
        End If
        ' The new row belongs to Doc and takes the header department.
        Dim row = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc) With {.Department = DD_Department.Code}
        WGConstFHList.Add(row)
        ' Reports the list index of the added row back to the grid.
        e.rowNumber = WGConstFHList.Count - 1
        DD_Department.IsReadOnly = True
        DD_FeeHold.IsReadOnly = True
        BE_LoadEmplList.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Locks or unlocks the pickers and the load button to match whether any rows remain after a
    ''' delete.
    ''' </summary>
    Private Sub WGConstFHGrid_DeletedRow(sender As Object) Handles WGConstFHGrid.DeletedRow
        If WGConstFHList.Count > 0 Then
            DD_Department.IsReadOnly = True
            DD_FeeHold.IsReadOnly = True
            BE_LoadEmplList.IsEnabled = False
        Else
            DD_Department.IsReadOnly = False
            DD_FeeHold.IsReadOnly = False
            BE_LoadEmplList.IsEnabled = True
        End If
    End Sub

    Private Sub WGConstFHGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles WGConstFHGrid.DublicatingRow
        ' Ignores handles that do not resolve to a row. A new row is created for Doc, passed to
        ' the source row's Clone, appended, and its index returned.
        Dim row = DirectCast(WGConstFHGrid.Grid.GetRow(e.rowHandle), WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        If IsNothing(row) Then Exit Sub
        Dim newrow = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
        row.Clone(newrow)
        WGConstFHList.Add(newrow)
        e.newRowNumber = WGConstFHList.Count - 1
    End Sub

    Private Sub WGConstFHGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles WGConstFHGrid.ClickDropDown
        Dim row = DirectCast(WGConstFHGrid.Grid.GetRow(e.rowHandle), WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        If IsNothing(row) Then Exit Sub
        Try
            If e.column Is EmplTabNumCol Then
                ' The browser is filtered by the fee/hold, the row's department and the document
                ' date. The date must have a value here.
                Dim browser As IDataView = New EmployeeOrdersDataView("ALLEMPLOYEES", -1, DD_FeeHold.Code, row.Department, DC_Date.EditValue.Value)
                Dim browserWindow = New ModalBrowser(browser, False)
                browserWindow.LookUpValue = e.value
                browserWindow.Owner = e.Owner
                browserWindow.Left = e.Left
                browserWindow.Top = e.Top
                ' Show returns True when a row was chosen. The cell receives the browser's value
                ' member, and the row's employee fields are copied from the selected record.
                If browserWindow.Show(False) Then
                    e.newValue = browser.ValueMember(browserWindow.SelectedRowIndex)
                    Dim emplRow As EmployeeOrdersRow = DirectCast(browser.Data(browserWindow.SelectedRowIndex), EmployeeOrdersRow)
                    row.EmplID = emplRow.EmplID
                    row.EmplName = emplRow.EmplName
                    row.EmplCode = emplRow.EmplCode
                    ' Hours = TabelDays * TabelHours rounded to 2 places, for example 21 * 8 =
                    ' 168. SummaR takes the browser's Summa directly, and Summa is left unchanged.
                    row.Hours = (TabelDays * TabelHours).RoundAs(2)
                    row.Days = TabelDays
                    row.SummaR = emplRow.Summa
                End If
            End If
        Catch MyException As Exception
            Settings.ErrorHandler(MyException)
        End Try
    End Sub

    Private Sub WGConstFHTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles WGConstFHTableView.CellValueChanged
        ' Central recalculation after any cell edit, branching on the edited column. The row is
        ' read from the grid by handle.
        Dim row As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow = DirectCast(WGConstFHGrid.Grid.GetRow(e.RowHandle), WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        If IsNothing(row) Then Exit Sub
        Dim EmployeeRow As EmployeesCacheRow
        Dim tmp As Decimal
        Dim TabName As String
        ' tmp is the employee's current fee/hold sum, rounded to WgRoundDegree and back-calculated
        ' for recalculating fee/holds. It stays 0 for rows without an employee or a date. Only the
        ' Hours branch uses this value, and the employee-code branch recomputes tmp itself.
        If row.EmplID > 0 AndAlso DC_Date.EditValue.HasValue Then
            tmp = Main.BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, row.EmplID, DC_Date.EditValue.Value, False).RoundAs(Main.BOS.Params.WgRoundDegree)

            If (FeeHoldRow.VarRs OrElse (FeeHoldRow.Coeff <> 0 AndAlso FeeHoldRow.Coeff <> 1)) Then
                tmp = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, tmp) 'For SumROK And VarRS
            End If

        End If

        If e.Column Is EmplTabNumCol Then
            Try
                ' A cleared code resets the employee identity and all figures on the row.
                If e.Value Is Nothing Then
                    row.EmplID = -1
                    row.EmplName = ""
                    row.Hours = 0
                    row.Days = 0
                    row.Summa = 0
                    row.SummaR = 0
                Else
                    ' A changed code drops the previous SummaR before the new employee's sum is
                    ' worked out.
                    If (Not e.OldValue Is Nothing) AndAlso e.OldValue.ToString <> e.Value.ToString Then
                        row.SummaR = 0
                    End If

                    TabName = e.Value.ToString()
                    ' An employee code may appear in only one row. A duplicate shows a message,
                    ' blanks the code, ID and name of the edited row, and stops there.
                    For Each r As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In WGConstFHList
                        If Not (r Is row) AndAlso TabName = r.EmplCode Then
                            MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ExistEmplWithTabelNumInEmplList, TabName), CommonConst.ProgramName)
                            row.EmplCode = ""
                            row.EmplID = -1
                            row.EmplName = ""
                            WGConstFHGrid.Grid.RefreshData()
                            Exit Sub
                        End If
                    Next

                    EmployeeRow = Main.BOS.Cache.Employees.GetEmployeeByCode(row.EmplCode, True)
                    If EmployeeRow Is Nothing Then
                        row.EmplID = -1
                        row.EmplName = ""
                        row.Hours = 0
                        row.Days = 0
                        row.Summa = 0
                        row.SummaR = 0
                    Else
                        row.EmplID = EmployeeRow.EmployeeID
                        row.EmplName = EmployeeRow.Caption

                        ' With the HR system, the department is the one valid on the document
                        ' date. Otherwise it is the cached employee's department.
                        If bUseHRSystem Then
                            row.Department = Main.BOS.CS.GetEmplDepartmentByDate(DC_Date.EditValue.Value, EmployeeRow.EmployeeID)
                        Else
                            row.Department = EmployeeRow.DepartmentCode
                        End If

                        tmp = Main.BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, row.EmplID, DC_Date.EditValue.Value, False)
                        ' A zero sum leaves Hours, Days and the sums as they were, apart from the
                        ' SummaR reset above.
                        If tmp <> 0 Then
                            row.Hours = (TabelDays * TabelHours).RoundAs(2)
                            If TabelHours = 1 Then
                                row.Days = 0
                            Else
                                row.Days = TabelDays
                            End If

                            ' Summa holds the rounded sum. SummaR is either the back-calculated
                            ' figure or a copy of Summa, matching the column setup in
                            ' DD_FeeHold_EditValueChanged.
                            row.Summa = tmp.RoundAs(Main.BOS.Params.WgRoundDegree) 'For ALL

                            If (FeeHoldRow.VarRs OrElse (FeeHoldRow.Coeff <> 0 AndAlso FeeHoldRow.Coeff <> 1)) Then
                                row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, row.Summa) 'For SumROK And VarRS
                            Else
                                row.SummaR = row.Summa
                            End If
                        End If
                        WGConstFHGrid.Grid.RefreshData()

                    End If
                End If

            Catch MyException As Exception
                Settings.ErrorHandler(MyException)
            End Try

        ElseIf e.Column Is InitSummCol Then
            ' Edited Summa. SummaR is first recomputed from the full Summa. For VarRs it is then
            ' recomputed from a prorated Summa: by days when TabelDays > 1 (Summa 3000, TabelDays
            ' 20, Days 15 gives 2250), by hours when TabelDays = 1.
            If row.EmplID > 0 Then
                If (FeeHoldRow.VarRs OrElse (FeeHoldRow.Coeff <> 0 AndAlso FeeHoldRow.Coeff <> 1)) Then
                    row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, row.Summa) 'For SumROK And VarRS
                Else
                    row.SummaR = row.Summa 'For ALL
                End If
                If (FeeHoldRow.VarRs) Then
                    If (TabelDays > 1) Then
                        row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, ((row.Summa / TabelDays) * row.Days).RoundAs(Main.BOS.Params.WgRoundDegree)) 'For SumROK And VarRS
                    ElseIf (TabelDays = 1 AndAlso TabelHours <> 0) Then
                        row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, ((row.Summa / TabelHours) * row.Hours).RoundAs(Main.BOS.Params.WgRoundDegree)) 'For SumROK And VarRS
                    ElseIf TabelDays = 0 OrElse TabelHours = 0 Then
                        row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, row.Summa) 'For SumROK And VarRS
                    End If
                End If
            Else
                ' A row with no employee simply mirrors Summa into SummaR.
                row.SummaR = row.Summa
            End If

        ElseIf e.Column Is DaysCol Then
            ' Prorates Summa by days and passes the result to the back-calculation, then sets
            ' Hours to match. For example, Summa 2100, TabelDays 21 and Days 10 passes 1000, and
            ' with TabelHours 8 gives Hours 80. A zero in either time-sheet figure skips this to
            ' avoid dividing by zero.
            If CDec(e.OldValue) <> CDec(e.Value) Then
                If TabelDays <> 0 AndAlso TabelHours <> 0 Then
                    row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, ((row.Summa / TabelDays) * CDec(e.Value)).RoundAs(2)) 'For SumROK And VarRS
                    row.Hours = (CDec(e.Value) * TabelHours).RoundAs(2)
                End If
            End If

        ElseIf e.Column Is HoursCol Then
            If CDec(e.OldValue) <> CDec(e.Value) Then
                If TabelDays <> 0 AndAlso TabelHours <> 0 Then
                    ' VarRs with TabelDays = 1 prorates by TabelHours. VarRs with more days
                    ' prorates over all time-sheet hours, for example 2100 / (21 * 8) * 80 = 1000
                    ' before back-calculation.
                    If (FeeHoldRow.VarRs AndAlso (TabelDays = 1)) Then
                        row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, ((row.Summa / TabelHours) * row.Hours).RoundAs(Main.BOS.Params.WgRoundDegree)) 'For SumROK And VarRS
                    ElseIf (FeeHoldRow.VarRs AndAlso (TabelDays > 1)) Then
                        row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, ((row.Summa / (TabelDays * TabelHours)) * row.Hours).RoundAs(Main.BOS.Params.WgRoundDegree)) 'For SumROK And VarRS
                    Else
                        ' Other fee/holds prorate tmp directly, with no back-calculation: tmp 1680
                        ' over 168 hours for 80 hours gives 800, rounded to WgRoundDegree.
                        row.SummaR = ((tmp / (TabelDays * TabelHours)) * CDec(e.Value)).RoundAs(Main.BOS.Params.WgRoundDegree) 'For ALL
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both bar buttons are always created, so their handlers and the IsEnabled calls in
    ''' ConstructUI and AfterStore work. They only get ribbon links when the user has the matching
    ''' permission.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        BarSubItemReports = New BarSubItem
        With BarSubItemReports
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonWgRepEntries = New BarButtonItem
        If (Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries, True)) Then
            With BarButtonWgRepEntries
                .Content = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgRepEntries
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonWgRepEntries.CreateLink)

            Dim browseLink As BarItemLink = BarButtonWgRepEntries.CreateLink
            ' The sub-menu link uses Replace merging. The report sub-item itself is added further
            ' down whether or not it received any links.
            browseLink.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(browseLink)
        End If

        BarButtonJumpTo = New BarButtonItem
        If (Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True)) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
        BarManager.Items.Add(BarSubItemReports)
        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)
    End Sub

    Private Sub BarButtonWgRepEntries_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonWgRepEntries.ItemClick
        ShowDocReportByISN(NavigationBarCommands.WGEntries, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal filtered to this document's ISN and type, with its date
        ' as both ends of the range.
        JumpToDocInJournal(Doc.ISN, DocumentType.WG_ConstFeeHoldDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' Runs only for documents not yet stored. A single row is checked with CheckEntriesSingle.
    ''' Several rows go to CheckEntriesMultiple, and if it returns fewer rows the user chooses to
    ''' keep only those (an empty result throws) or to return False.
    ''' </summary>
    Protected Overrides Function BeforeStore(sr As Core.StoreRequest) As Boolean
        Dim res As Boolean = True
        With Doc
            If Not .StoredInDb Then
                If .EmplList.Count = 1 Then
                    Main.BOS.CS.CheckEntriesSingle(.EmplList(0).EmplID, False, Nothing)
                Else
                    Dim ConfirmConstFeeHold = Main.BOS.CS.CheckEntriesMultiple(.EmplList, True)
                    If .EmplList.Count <> ConfirmConstFeeHold.Count Then
                        Dim answer As System.Windows.MessageBoxResult = MessageBox.Show(QuataVik.Accountant.BusinessObjects.Resources.Resources.ConfirmConstFeeHoldOp, Caption, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.Yes)
                        If answer = System.Windows.MessageBoxResult.Yes Then
                            .EmplList = ConfirmConstFeeHold
                            If .EmplList.Count = 0 Then
                                Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.InListNotExistsRowToSave, "EmplList")
                            End If
                        Else
                            res = False
                        End If
                    End If
                End If
            End If
        End With
        Return res
    End Function

    Protected Overrides Sub FillDocument(sr As Core.StoreRequest)
        With Doc
            ' Copies each header control into Doc. A blank date becomes Date.MinValue.
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Date.MinValue
            End If

            .Department = DD_Department.Code

            .FeeHoldCode = DD_FeeHold.Code

            .Comment = CB_Comment.Text

            If Doc.ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If

            ' EmplList is rebuilt from the grid on every save. Rows removed from the grid
            ' are therefore not written back.
            .EmplList.Clear()
            For Each row As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In WGConstFHList
                .EmplList.Add(row)
            Next
            ' Employee checks run for new documents and for drafts being saved as final, not when
            ' storing a draft.
            If ((Not .StoredInDb) OrElse (.IsDraft AndAlso (Not sr.MakeDraft))) Then
                Dim incorrectRows As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow) = New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
                ' Rows are validated first, then checked by employment on the document date (HR
                ' system) or by each employee's start and end dates.
                DocumentGridRow.ValidateList(.EmplList, Nothing, Nothing)
                If bUseHRSystem Then
                    incorrectRows = Main.BOS.CS.CheckEmplIsWork(DC_Date.EditValue.Value, .EmplList)
                Else
                    incorrectRows = Main.BOS.CS.CheckDateOnDateOff(.EmplList)
                End If

                ' The check has just been done here, so the document's own date-on/date-off check
                ' is switched off.
                .CheckEmployeeDateOnDateOff = False
                If .EmplList.Count <> incorrectRows.Count Then
                    ' Shown only when the check returned a different number of rows. The default
                    ' answer is No, which keeps only the returned rows, and throws when none
                    ' remain.
                    Dim ConfirmConstFeeHold = MessageBox.Show(QuataVik.Accountant.BusinessObjects.Resources.Resources.ConfirmConstFeeHoldPaymentAbsentOp, Caption, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No)

                    If ConfirmConstFeeHold = System.Windows.MessageBoxResult.No Then
                        .EmplList = incorrectRows
                        If (.EmplList.Count = 0) Then
                            Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.InListNotExistsRowToSave, "EmplList")
                        End If
                    End If

                End If
            End If
        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As Core.StoreRequest, isNewDocument As Boolean)
        With Doc
            ' Advances the shared counter only when the saved number equals the suggested one, so
            ' a hand-typed number leaves the sequence as it is.
            If Main.BOS.Params.FeeHoldNumber.Trim = .DocNum.Trim Then
                Main.BOS.Params.FeeHoldNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
            WriteDocItemInHistory(Doc)
            ' Refreshes the data view panel that opened this window, if it is still open, for this
            ' document's ISN.
            Dim dvp = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If Not dvp Is Nothing Then
                dvp.Update(.ISN, True)
            End If
        End With
        BarButtonWgRepEntries.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Maps validation field names to the controls to focus. Any other name, or an analytic picker
    ''' that was never created, yields Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As System.Windows.Controls.Control
        Dim res As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                res = DC_Date
            Case "AnalyticGroup1"
                res = DD_AnalyticGroup1
            Case "AnalyticGroup2"
                res = DD_AnalyticGroup2
            Case "EmplList"
                res = WGConstFHGrid
        End Select
        Return res
    End Function

    Private Sub BE_LoadEmplList_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BE_LoadEmplList.Click
        Dim row As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
        ' Time-sheet figures use the payroll calculation date, while the employee query uses the
        ' document date.
        Dim calcDate As Date = Main.BOS.Params.WgCalcDate.Value

        Try
            If String.IsNullOrWhiteSpace(DD_FeeHold.Code) Then
                SetFocus(DD_FeeHold, True)
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, QuataVik.Accountant.BusinessObjects.Resources.Resources.FeeHold))
            End If

            ' Re-reads the time sheet with the TabCode of the FeeHoldRow loaded by the last
            ' DD_FeeHold change.
            TabelDays = Main.BOS.CS.GetTabelInformation(CStr(Month(calcDate)), FeeHoldRow.TabCode, TabelHours)

            ' Rows are appended to the list. The button is only enabled while the list is empty,
            ' so this normally fills an empty grid.
            For Each EmplFeeHold As WGEngine.WGEntriesRow In Main.BOS.CS.GetEmplFeeHoldSumm(DD_FeeHold.Code, DD_Department.Code, bUseHRSystem, DC_Date.EditValue.Value)
                row = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
                With EmplFeeHold
                    row.EmplID = .EmplID
                    row.EmplName = .EmplName
                    row.EmplCode = .EmplCode
                    row.Department = .Department
                    ' Same rule as elsewhere: TabelHours = 1 stores Days = 0. Hours is TabelDays *
                    ' TabelHours, and SummaR follows the recalculation test of
                    ' DD_FeeHold_EditValueChanged.
                    If TabelHours = 1 Then
                        row.Days = 0
                    Else
                        row.Days = TabelDays
                    End If
                    row.Hours = (TabelDays * TabelHours).RoundAs(2)
                    row.Summa = .Summa
                    'SumROK And VarRS
                    If (FeeHoldRow.VarRs OrElse (FeeHoldRow.Coeff <> 0 AndAlso FeeHoldRow.Coeff <> 1)) Then
                        row.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, row.Summa)
                    Else
                        row.SummaR = row.Summa
                    End If
                End With
                WGConstFHList.Add(row)
            Next
            ' Locks the pickers only if the query returned rows, so an empty result leaves
            ' everything editable.
            If WGConstFHList.Count > 0 Then
                DD_Department.IsReadOnly = True
                DD_FeeHold.IsReadOnly = True
                BE_LoadEmplList.IsEnabled = False
            End If
            WGConstFHGrid.Grid.RefreshData()
        Catch MyException As Exception
            Settings.ErrorHandler(MyException)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the load button enabled only while the grid list is empty.
    ''' </summary>
    Private Sub WGConstFHGrid_RefreshButtons(sender As Object, e As EventArgs) Handles WGConstFHGrid.RefreshButtons
        If WGConstFHList.Count > 0 Then
            BE_LoadEmplList.IsEnabled = False
        Else
            BE_LoadEmplList.IsEnabled = True
        End If
    End Sub

End Class
