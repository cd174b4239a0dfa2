' Edits a salary document that assigns a fee/hold without timesheet to a list of employees. Each
' employee's amount is built from a fixed sum plus an optional percentage of another fee/hold's
' amount, then passed through CalcBackAndCoeffSummForOneFeeHold for the fee/hold without
' timesheet. ConstructUI builds the controls, LoadDataToControls fills them from Doc on new, edit
' and view, and FillDocument copies them back when saving. Grid rows live in WGAutoFHList, which
' the grid displays; they come from the load button or from typing tab numbers, and either path
' runs the same amount formula. While any row exists, the calculation parameters and the load
' button stay locked. Three change handlers decide whether the hidden initial-amount column is
' shown.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports ResourcesCommon = QuataVik.Core.Resources
Imports MessageBox = QuataVik.Core.UI.MessageBox

Public Class WG_AutoFeeHoldWindow
    Inherits PODocumentWindow(Of WG_AutoFeeHold)

#Region "Элементы управления на форме"
    ''' <summary>
    ''' Controls declared WithEvents have handlers further down. The analytic-group drop-downs stay
    ''' Nothing when Doc.ParamAnalyticsCount is zero, and the second one stays Nothing unless the
    ''' count is exactly 2, so every use of them repeats that check.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_NonTabelFeeHold As DropDownControl
    Private WithEvents CE_Summa As PopupCalcEditExt
    Private WithEvents DD_FeeHold As DropDownControl
    Private WithEvents CE_Percent As PopupCalcEditExt
    Private WithEvents CE_ConfirmSumm As CheckEditExt
    Private WithEvents DD_Department As DropDownControl
    Private DD_AnalyticGroup1 As DropDownControl
    Private DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    Private WithEvents BE_LoadEmplList As System.Windows.Controls.Button
    Private WithEvents WGAutoFHGrid As DocumentGridControl
    Private WithEvents WGAutoFHTableView As TableView
    ''' <summary>
    ''' The grid's ItemsSource. Doc.EmplList is refilled from it on save, and its Count decides
    ''' whether the parameter controls and the load button are locked.
    ''' </summary>
    Private WGAutoFHList As BindingList(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

    Private DepartmentCol As DocumentGridColumn
    Private EmplTabNumCol As DocumentGridColumn
    Private EmplNameCol As DocumentGridColumn
    ''' <summary>
    ''' Bound to the row's Summa, the initial amount. It starts hidden and only the three fee/hold
    ''' and percentage handlers show it.
    ''' </summary>
    Private InitSummCol As DocumentGridColumn
    ''' <summary>
    ''' Bound to SummaR, the calculated amount kept for each employee.
    ''' </summary>
    Private SummaCol As DocumentGridColumn

    Private WithEvents BarSubItemReports As BarSubItem
    ''' <summary>
    ''' Both ribbon buttons are created in AddItemsToRibbon even when the user lacks the right to
    ''' use them, so the IsEnabled assignments in ConstructUI and AfterStore always have an object
    ''' to act on.
    ''' </summary>
    Private WithEvents BarButtonWgRepEntries As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' Properties of the fee/hold chosen in DD_FeeHold, replaced by that control's change handler.
    ''' It starts as a new empty row.
    ''' </summary>
    Private FeeHoldRow As New WFeesHoldsRow
    ''' <summary>
    ''' Properties of the fee/hold without timesheet. They are refreshed when that code or the
    ''' percentage changes, and read when the initial amount of a row is edited.
    ''' </summary>
    Private NonTabelFeeHoldRow As New WFeesHoldsRow
    ''' <summary>
    ''' Read once when the window is created. When true, an employee's department and working status
    ''' are resolved by date; otherwise the cache row's department and the on/off dates are used.
    ''' </summary>
    Private bUseHRSystem As Boolean = BOS.Params.WgUseHRSystem

#End Region

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.WgOperAutoFees
        End Get
    End Property

    ''' <summary>
    ''' Help ID
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Documents_AutoFeesHolds"
        End Get
    End Property

    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Построение UI
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        ' The base construction runs first so the layout helpers have a form to add to. The ribbon
        ' items are added next so the StoredInDb check below can disable them.
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' A document not yet in the database has no entries to report and no journal row to jump
        ' to. AfterStore enables both buttons after the first save.
        If Not Doc.StoredInDb Then
            BarButtonWgRepEntries.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        ' Дата документа 
        Dim layoutGroupInner As LayoutGroup = AddLayoutGroup(Nothing, , Orientation.Horizontal)
        DC_Date = AddDateControl(layoutGroupInner, ResourcesCommon.DateWord, , , HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)

        ' The magic button beside the number goes through BE_DocNum_MagicClick to
        ' SetNextDocumentNumber.
        BE_DocNum = AddButtonEditControl(layoutGroupInner, ResourcesCommon.DocNumber, , CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = ResourcesCommon.DocNextNumbers

        ' Код начисления без табеля
        DD_NonTabelFeeHold = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.WgFeesHoldsWithoutTabel, True, New WFeesHoldsDataView("3", True, False), , HorizontalAlignment.Stretch)

        ' Сумма
        CE_Summa = AddNumericControl(Nothing, ResourcesCommon.Summa, , 16, 2, , , HorizontalAlignment.Left)

        ' Определять размер по коду начисления
        DD_FeeHold = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FeeHold, , New WFeesHoldsDataView("3", False, False), , HorizontalAlignment.Stretch)

        ' Процент от начисления
        CE_Percent = AddNumericControl(Nothing, ResourcesCommon.Percent, , 6, 2, , , HorizontalAlignment.Left)

        ' Вычислять по подтвержденному размеру
        CE_ConfirmSumm = AddBooleanControl(Nothing, BusinessObjects.Resources.Resources.WgFromCalcSalary, HorizontalAlignment.Left)

        ' Подразделение
        DD_Department = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.Department, , New CodeCaptionPairsDataView("DEPARTMENTS"), , HorizontalAlignment.Stretch)

        ' Analytic drop-downs are created to match the configured count: none for 0, the first for
        ' any non-zero value, and the second only for exactly 2.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, , New AnalyticGroup1ListDataView, , HorizontalAlignment.Stretch)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, , New AnalyticGroup2ListDataView, , HorizontalAlignment.Stretch)
            End If
        End If

        ' Комментарий
        CB_Comment = AddComboBoxControl(Nothing, ResourcesCommon.Comment, 255, , BOS.Cache.CodeCaptionCache("STDCOMM").GetList.Select(Function(row) row.Caption), HorizontalAlignment.Stretch)

        ' Список сотрудников
        WGAutoFHGrid = AddGrid(, ResourcesCommon.Employees, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        WGAutoFHGrid.IsRequired = True

        ' The view is kept separately so its CellValueChanged event can be handled.
        WGAutoFHTableView = WGAutoFHGrid.View

        BE_LoadEmplList = WGAutoFHGrid.AddButton("fill_down_16.png", ResourcesCommon.ButtonLoad, ResourcesCommon.ButtonLoad)
        BE_LoadEmplList.IsTabStop = True

        ' The department column in the grid. DD_Department_EditValueChanged makes it read-only
        ' while a header department is set.
        DepartmentCol = WGAutoFHGrid.AddDropDownColumn("Department", BusinessObjects.Resources.Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), True)
        ' Editing this column runs the employee lookup and the amount calculation in
        ' WGConstFHTableView_CellValueChanged.
        EmplTabNumCol = WGAutoFHGrid.AddDropDownColumn("EmplCode", BusinessObjects.Resources.Resources.TabelNum, New EmployeesDataView(True, , True))
        EmplNameCol = WGAutoFHGrid.AddStringColumn("EmplName", ResourcesCommon.Name, 50, True)
        EmplNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
        EmplNameCol.Width = 225

        InitSummCol = WGAutoFHGrid.AddNumberColumn("Summa", BusinessObjects.Resources.Resources.WgListEntryInitSumm, , , , , , False)
        InitSummCol.Visible = False
        InitSummCol.ShowInColumnChooser = False

        SummaCol = WGAutoFHGrid.AddNumberColumn("SummaR", BusinessObjects.Resources.Resources.WgListEntryCalcSumm, , , , , , False)

        ' Список начислений
        WGAutoFHList = New BindingList(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        Me.MinWidth = SizeCalculator.Width(620)
        Me.MinHeight = SizeCalculator.Height(250)
        RegistryKey = DocumentType.WG_ConstFeeHoldDoc.ToString()
        RestoreSettings(1090, 440)
    End Sub

    ''' <summary>
    ''' For a new document, fields are first loaded from Doc. The date is then overwritten with the
    ''' salary calculation date parameter and the number with the next suggested number, so these
    ''' two defaults win over what Doc held.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()

        DC_Date.EditValue = BOS.Params.WgCalcDate
        SetNextDocumentNumber()

    End Sub

    ''' <summary>
    ''' A document that is neither a draft nor deleted gets its date, base fee/hold, analytics and
    ''' grid made read-only. Drafts and deleted documents stay editable.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()

        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)

        'Устанавливается фокус на поле номер
        SetFocusOnActivation = BE_DocNum
        ' Запись в историю
        WriteDocItemInHistory(Doc)
    End Sub

    ''' <summary>
    ''' Everything SetReadOnlyOnEditOnNewAfterSave covers becomes read-only. The number and comment
    ''' are locked here as well because that method does not touch them.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()

        SetReadOnlyOnEditOnNewAfterSave(True)

        BE_DocNum.IsReadOnly = True
        CB_Comment.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Загрузка данных на форму
    ''' </summary>
    Private Sub LoadDataToControls()
        ' Copies every stored value into its control. The analytic drop-downs are set only when
        ' ConstructUI created them.
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_FeeHold.Code = .SecondFeeHoldCode
            DD_NonTabelFeeHold.Code = .FeeHoldCode
            CE_Summa.Value = .AutoFHSumma
            CE_Percent.Value = .Percent
            CE_ConfirmSumm.IsChecked = .FromConfirmSumms
            DD_Department.Code = .Department
            If Doc.ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            CB_Comment.EditValue = .Comment

            ' Clearing first keeps rows from doubling if this runs more than once for the same
            ' window.
            WGAutoFHList.Clear()

            ' When EmplList is empty this whole block is skipped, so the lock state of the
            ' parameter controls and the load button is left as it was.
            If .EmplList.Count > 0 Then
                ' Выполнение условий запрета для двойного ввода по одному сотруднику
                For Each row In .EmplList
                    ' Every stored row reaches the grid, whatever its SummaR, because
                    ' FillDocument rebuilds EmplList from the grid.
                    WGAutoFHList.Add(row)
                Next

                ' Locking the fixed sum, percentage, checkbox, both fee/hold codes, department and
                ' load button while rows exist keeps the inputs the stored amounts were calculated
                ' from unchanged.
                If WGAutoFHList.Count > 0 Then
                    DD_NonTabelFeeHold.IsReadOnly = True
                    CE_Summa.IsReadOnly = True
                    CE_Percent.IsReadOnly = True
                    CE_ConfirmSumm.IsReadOnly = True
                    DD_FeeHold.IsReadOnly = True
                    DD_Department.IsReadOnly = True
                    BE_LoadEmplList.IsEnabled = False
                Else
                    DD_NonTabelFeeHold.IsReadOnly = False
                    CE_Summa.IsReadOnly = False
                    CE_Percent.IsReadOnly = False
                    CE_ConfirmSumm.IsReadOnly = False
                    DD_FeeHold.IsReadOnly = False
                    DD_Department.IsReadOnly = False
                    BE_LoadEmplList.IsEnabled = True
                End If
            End If

            ' The grid is rebound to the refilled list and refreshed so it shows the current
            ' contents.
            Me.WGAutoFHGrid.ItemsSource = Me.WGAutoFHList
            Me.WGAutoFHGrid.Grid.RefreshData()
        End With

    End Sub

    ''' <summary>
    ''' Установка запрета на редактирование при просмотре, редактировании, новом после записи
    ''' </summary>
    ''' <param name="OnEdit"></param>
    ''' <remarks></remarks>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        ' Applies one read-only flag to the date, the base fee/hold, the analytics and the grid.
        ' The fixed sum, percentage, checkbox, non-timesheet code and department are governed only
        ' by the row-count lock.
        DC_Date.IsReadOnly = OnEdit
        DD_FeeHold.IsReadOnly = OnEdit
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = OnEdit
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = OnEdit
            End If
        End If

        WGAutoFHGrid.IsReadOnly = OnEdit
    End Sub

    ''' <summary>
    ''' Decides whether the initial-amount column Summa is shown and editable, based on the fee/hold
    ''' chosen here. It acts only while no fee/hold without timesheet is selected; otherwise the
    ''' columns keep the state the other handlers gave them.
    ''' </summary>
    Private Sub DD_FeeHold_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_FeeHold.EditValueChanged
        ' The comparison is done on strings, so setting the same code again, or going from Nothing
        ' to an empty code, does nothing.
        If CStr(e.NewValue) = CStr(e.OldValue) Then Exit Sub

        FeeHoldRow = BOS.CS.GetFeeHoldProperties(DD_FeeHold.Code, False)

        If String.IsNullOrWhiteSpace(DD_NonTabelFeeHold.Code) Then
            ' Если код начисления, по которому вычисляется сумма, не пустой, то показываем поле 
            If CE_Percent.Value = 0 AndAlso Not String.IsNullOrWhiteSpace(FeeHoldRow.Code) Then
                ' Example: with percentage 0 and a code whose VarRs is False and Coeff is 1.5,
                ' Summa is shown and SummaR is locked. With Coeff 0 or 1 and VarRs False, Summa is
                ' hidden and SummaR becomes editable instead.
                If FeeHoldRow.VarRs OrElse (FeeHoldRow.Coeff <> 0 AndAlso FeeHoldRow.Coeff <> 1) Then
                    WGAutoFHGrid.Grid.Columns("Summa").Visible = True
                    WGAutoFHGrid.Grid.Columns("Summa").ShowInColumnChooser = True
                    WGAutoFHGrid.Grid.Columns("Summa").ReadOnly = False
                    WGAutoFHGrid.Grid.Columns("SummaR").ReadOnly = True
                    Exit Sub
                End If
            End If
            WGAutoFHGrid.Grid.Columns("Summa").Visible = False
            WGAutoFHGrid.Grid.Columns("Summa").ShowInColumnChooser = False
            WGAutoFHGrid.Grid.Columns("Summa").ReadOnly = True
            WGAutoFHGrid.Grid.Columns("SummaR").ReadOnly = False
        End If
    End Sub

    ''' <summary>
    ''' Fills in the suggested number again and selects it so typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' The suggestion comes straight from the AutoFeeHoldNumber parameter. AfterStore advances that
    ''' parameter after a document is saved with this number.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        Me.BE_DocNum.EditValue = BOS.Params.AutoFeeHoldNumber
    End Sub

    ''' <summary>
    ''' AddingRow copies the header department into every new row, so the grid's department column
    ''' is locked while a header department is set and free while it is blank.
    ''' </summary>
    Private Sub DD_Department_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_Department.EditValueChanged
        WGAutoFHGrid.Grid.Columns("Department").ReadOnly = Not String.IsNullOrWhiteSpace(DD_Department.Code)
    End Sub

    ''' <summary>
    ''' Throwing ASException stops the new row and reports the empty field after focusing it. The
    ''' fee/hold without timesheet is required because the amount calculation for a row depends on
    ''' it.
    ''' </summary>
    Private Sub WGConstFHGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles WGAutoFHGrid.AddingRow

        ' Код начисления без табеля
        If String.IsNullOrWhiteSpace(DD_NonTabelFeeHold.Code) Then
            SetFocus(DD_NonTabelFeeHold, True)
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, BusinessObjects.Resources.Resources.WgFeesHoldsWithoutTabel))
        End If

        ' Добавляем пустую строку
        Dim row As New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc) With {.Department = Me.DD_Department.Code}
        WGAutoFHList.Add(row)

        ' Tells the grid where the new row sits, which is the last index: for example 3 after
        ' appending to a list that had 3 rows.
        e.rowNumber = WGAutoFHList.Count - 1

        ' From the first manual row on, the same parameter lock as after loading applies.
        DD_NonTabelFeeHold.IsReadOnly = True
        CE_Summa.IsReadOnly = True
        CE_Percent.IsReadOnly = True
        CE_ConfirmSumm.IsReadOnly = True
        DD_FeeHold.IsReadOnly = True
        DD_Department.IsReadOnly = True
        BE_LoadEmplList.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Re-evaluates the lock after a deletion. It is lifted only when the last row is gone, so the
    ''' parameters and the load button become usable again.
    ''' </summary>
    Private Sub WGConstFHGrid_DeletedRow(ByVal sender As Object) Handles WGAutoFHGrid.DeletedRow
        If WGAutoFHList.Count > 0 Then
            DD_NonTabelFeeHold.IsReadOnly = True
            CE_Summa.IsReadOnly = True
            CE_Percent.IsReadOnly = True
            CE_ConfirmSumm.IsReadOnly = True
            DD_FeeHold.IsReadOnly = True
            DD_Department.IsReadOnly = True
            BE_LoadEmplList.IsEnabled = False
        Else
            DD_NonTabelFeeHold.IsReadOnly = False
            CE_Summa.IsReadOnly = False
            CE_Percent.IsReadOnly = False
            CE_ConfirmSumm.IsReadOnly = False
            DD_FeeHold.IsReadOnly = False
            DD_Department.IsReadOnly = False
            BE_LoadEmplList.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Duplicates the row under the given handle into a new row for the same Doc and appends it at
    ''' the end.
    ''' </summary>
    Private Sub WGConstFHGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles WGAutoFHGrid.DublicatingRow
        Dim sourceItem = CType(WGAutoFHGrid.Grid.GetRow(e.rowHandle), WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        If sourceItem IsNot Nothing Then
            Dim newItem As New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
            ' Clone copies the source row's values into the newly built row.
            sourceItem.Clone(newItem)

            WGAutoFHList.Add(newItem)

            ' If the source row cannot be read, nothing is added and newRowNumber is left unset.
            e.newRowNumber = WGAutoFHList.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Обрабатывает событие CellValueChanged для TableView
    ''' </summary>
    Private Sub WGConstFHTableView_CellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs) Handles WGAutoFHTableView.CellValueChanged
        ' Handles two columns. A tab number change resolves the employee and recalculates the row;
        ' an initial-amount change recalculates SummaR from Summa. Edits in any other column are
        ' ignored.
        Dim tabelNum As String
        Dim summVal As Decimal = 0
        Dim row = CType(WGAutoFHGrid.Grid.GetRow(e.RowHandle), WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        Dim employeeRow As EmployeesCacheRow

        If row Is Nothing Then Exit Sub

        If e.Column Is EmplTabNumCol Then
            ' Лицевой счет
            Try
                ' Clearing the cell resets EmplID to -1, empties the name and sets both amounts to
                ' 0.
                If e.Value Is Nothing Then
                    row.EmplID = -1
                    row.EmplName = ""
                    row.Summa = 0
                    row.SummaR = 0
                    Exit Sub
                End If

                ' A changed number drops the amount calculated for the previous employee, and it
                ' is recalculated below if the new employee is found. A first entry, where
                ' OldValue is Nothing, skips this.
                If e.OldValue IsNot Nothing AndAlso e.OldValue.ToString <> e.Value.ToString Then
                    ' при изменении табельного номера полученное значение сбрасываем
                    row.SummaR = 0
                End If

                tabelNum = (e.Value).ToString

                ' Проверка на дублирование табельного номера в текущей вкладке таблицы
                For Each dblCheckRow In WGAutoFHList
                    If row Is dblCheckRow Then Continue For
                    If tabelNum = dblCheckRow.EmplCode Then
                        MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.ExistEmplWithTabelNumInEmplList, tabelNum), CommonConst.ProgramName)
                        row.EmplCode = ""
                        row.EmplID = -1
                        row.EmplName = ""
                        WGAutoFHGrid.Grid.RefreshData()
                        Exit Sub
                    End If
                Next

                ' The employee is looked up by the row's EmplCode. An unknown code clears the
                ' employee and both amounts rather than keeping stale values.
                employeeRow = BOS.Cache.Employees().GetEmployeeByCode(row.EmplCode, True)
                If employeeRow Is Nothing Then
                    row.EmplID = -1
                    row.EmplName = ""
                    row.Summa = 0
                    row.SummaR = 0
                Else
                    row.EmplID = employeeRow.EmployeeID
                    row.EmplName = employeeRow.Caption
                    ' With the HR system, the department is looked up for the document date;
                    ' otherwise the employee cache row's department code is used.
                    If bUseHRSystem Then
                        row.Department = BOS.CS.GetEmplDepartmentByDate(DC_Date.EditValue.Value, employeeRow.EmployeeID)
                    Else
                        row.Department = employeeRow.DepartmentCode
                    End If
                    ' Summa keeps the rounded fixed sum, while the unrounded CE_Summa value is
                    ' what enters the final calculation below.
                    row.Summa = CE_Summa.Value.RoundAs(BOS.Params.WgRoundDegree)

                    ' The percentage part needs both a percentage and a base fee/hold. With the
                    ' checkbox set, the base is read for the first day of the salary calculation
                    ' month, so any day of that month becomes day 1. Otherwise the base is the
                    ' employee's amount for that fee/hold on the document date, passed through
                    ' CalcBackAndCoeffSummForOneFeeHold.
                    If CE_Percent.Value <> 0 AndAlso Not String.IsNullOrWhiteSpace(DD_FeeHold.Code) Then
                        If CE_ConfirmSumm.IsChecked.GetValueOrDefault Then
                            Dim bDate As Date = BOS.Params.WgCalcDate.Value
                            bDate = DateSerial(bDate.Year, bDate.Month, 1)
                            summVal = BOS.CS.GetSummForCalcSalary(row.EmplID, DD_FeeHold.Code, bDate)
                        Else
                            summVal = BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, row.EmplID, BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, row.EmplID, DC_Date.EditValue.Value))
                        End If
                        ' Worked example: a base of 3000 at 15% gives 450, rounded with
                        ' WgRoundDegree.
                        summVal = (summVal * CE_Percent.Value / 100).RoundAs(BOS.Params.WgRoundDegree)
                    End If

                    ' The final amount is the percentage part plus the fixed sum, run through
                    ' CalcBackAndCoeffSummForOneFeeHold for the fee/hold without timesheet. For
                    ' example, 450 + 100 passes 550. Without a percentage, summVal is still 0, so
                    ' only the fixed sum goes in.
                    summVal = BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_NonTabelFeeHold.Code, row.EmplID, summVal + CE_Summa.Value)
                    row.SummaR = summVal
                    WGAutoFHGrid.Grid.RefreshData()
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try

        ElseIf e.Column Is InitSummCol Then
            ' При изменении исходной величины пересчитываем величину
            ' если операция с ДИ необходимо отобразить рассчитанную величину
            If NonTabelFeeHoldRow.VarRs OrElse (NonTabelFeeHoldRow.Coeff <> 0 AndAlso NonTabelFeeHoldRow.Coeff <> 1) Then
                row.SummaR = BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_NonTabelFeeHold.Code, row.EmplID, row.Summa)
            Else
                row.SummaR = row.Summa
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the reports sub-menu and the jump button, adding each command only when the user's
    ''' rights allow it.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        Me.AddRibbonPageGroupReportes()
        BarSubItemReports = New BarSubItem With {
            .Content = "",
            .Glyph = Settings.GetImage("report_16.png"),
            .LargeGlyph = Settings.GetImage("report_32.png")}

        ' Проводки
        BarButtonWgRepEntries = New BarButtonItem
        ' When the user may open salary entries, the entries report gets one link in the report
        ' group and a second link, with MergeType Add, in the toolbar sub-menu.
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.SalarySS, BusinessObjects.NavigationBarCommands.WGEntries) Then
            With BarButtonWgRepEntries
                .Content = BusinessObjects.Resources.Resources.WgRepEntries
                .Glyph = Settings.GetImage("report_16.png")
                .LargeGlyph = Settings.GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonWgRepEntries.CreateLink)
            Dim barLinkRepVOrd As BarItemLink = BarButtonWgRepEntries.CreateLink
            barLinkRepVOrd.MergeType = BarItemMergeType.Add
            BarSubItemReports.ItemLinks.Add(barLinkRepVOrd)
        End If

        ' Кнопка 'Перейти к'
        BarButtonJumpTo = New BarButtonItem
        ' The actions group and the jump button links are added only when the all-documents
        ' journal is permitted.
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal) Then
            Me.AddRibbonPageGroupActions()

            With BarButtonJumpTo
                .Content = ResourcesCommon.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With

            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If

        ' The reports sub-menu goes onto the toolbar in every case; it is empty when the entries
        ' report is not permitted.
        BarManager.Items.Add(BarSubItemReports)
        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)
    End Sub

    Private Sub BarButtonWgRepEntries_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonWgRepEntries.ItemClick
        ' Opens the entries report for this document.
        ShowDocReportByISN(BusinessObjects.NavigationBarCommands.WGEntries, Doc)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Обработка события нажатия на кнопку 'Перейти к в журнал'
        JumpToDocInJournal(Doc.ISN, DocumentType.WG_AutoFeeHoldDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' Функция выполняющая проверку на корректность всех данных перед сохранением объекта
    ''' (выполняется после всех проверок на заполнение обязательных полей и т.п.)
    ''' </summary>
    ''' <param name="sr">Объект-запрос сохранения</param>
    ''' <returns>Флаг необходимости прерывания сохранения</returns>
    Protected Overrides Function BeforeStore(ByVal sr As Core.StoreRequest) As Boolean
        Dim incorrectEntryList As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        ' Checks run only for a document not yet in the database; a stored document returns True
        ' without any check.
        Dim bRet As Boolean = True

        With Doc
            If Not .StoredInDb Then
                'для проверки корректности ввода проводок в одном документе
                If .EmplList.Count = 1 Then
                    ' For one employee only CheckEntriesSingle is called, and its outcome does not
                    ' change the return value.
                    BOS.CS.CheckEntriesSingle(.EmplList.Item(0).EmplID)
                Else
                    ' For several employees, or none, the list returned by CheckEntriesMultiple is
                    ' compared by count with EmplList. On a difference the user is asked with Yes
                    ' as the default: Yes keeps only the returned rows, and No makes the method
                    ' return False.
                    incorrectEntryList = BOS.CS.CheckEntriesMultiple(.EmplList, True)
                    If .EmplList.Count <> incorrectEntryList.Count Then
                        If MessageBox.Show(BusinessObjects.Resources.Resources.ConfirmConstFeeHoldOp,
                                           Caption, MessageBoxButton.YesNo, MessageBoxImage.Question,
                                           MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                            .EmplList = incorrectEntryList
                            If .EmplList.Count = 0 Then
                                ' Keeping the returned rows must leave at least one, otherwise
                                ' saving stops with an error. The field name EmplList matches the
                                ' grid case in ControlByName.
                                Throw New ASException(BusinessObjects.Resources.Resources.InListNotExistsRowToSave, "EmplList")
                            End If
                        Else
                            bRet = False
                        End If
                    End If
                End If
            End If
        End With

        Return bRet
    End Function

    ''' <summary>
    ''' Сохранение параметров документа перед сохранением в базу
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        Dim impErrorList As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        With Doc
            ' Номер и дата документа
            .DocNum = BE_DocNum.Text
            ' An empty date control stores Nothing, which for a Date is its default value.
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If
            .Department = DD_Department.Code
            If Doc.ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If

            End If
            .FeeHoldCode = DD_NonTabelFeeHold.Code
            .SecondFeeHoldCode = DD_FeeHold.Code
            .AutoFHSumma = CE_Summa.Value
            .Percent = CE_Percent.Value
            .FromConfirmSumms = CE_ConfirmSumm.IsChecked.Value

            ' Text is stored rather than a list item, so a comment typed outside the standard list
            ' is kept.
            .Comment = CB_Comment.Text

            ' Cleared before refilling so rows deleted in the grid do not survive in Doc.
            .EmplList.Clear()

            For Each row In WGAutoFHList
                .EmplList.Add(row)
            Next

            ' Validation and the employment check run for a new document, or for a stored draft
            ' being saved as a full document. Saving as a draft, or re-saving a non-draft, skips
            ' them.
            If Not .StoredInDb OrElse (.IsDraft AndAlso Not sr.MakeDraft) Then
                Call DocumentGridRow.ValidateList(.EmplList)

                ' Проверка вхождения сотрудников в табель
                Dim impList As New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
                If bUseHRSystem Then
                    ' With the HR system, working status is checked on the document date;
                    ' otherwise the employees' on/off dates are checked.
                    impErrorList = BOS.CS.CheckEmplIsWork(DC_Date.EditValue.Value, .EmplList)
                Else
                    impErrorList = BOS.CS.CheckDateOnDateOff(.EmplList)
                End If

                ' Файл содержит сотрудников, уволенных ранее даты начисления
                ' Требуется выдать соответствующее сообщение пользователю и 
                ' предложить продолжить загрузку только корректных сотрудников
                ' (или прекратить операцию импорта, т.е. не выполнять загрузку по всем сотрудникам)
                .CheckEmployeeDateOnDateOff = False
                ' CheckEmployeeDateOnDateOff is set to False above in both cases. If the returned
                ' list differs in size from EmplList, the user is asked with No as the default. No
                ' keeps only the returned rows, and an empty result stops the save; Yes keeps the
                ' full list.
                If .EmplList.Count <> impErrorList.Count Then
                    If MessageBox.Show(BusinessObjects.Resources.Resources.ConfirmConstFeeHoldPaymentAbsentOp,
                                       Caption, MessageBoxButton.YesNo, MessageBoxImage.Question,
                                       MessageBoxResult.No) = MessageBoxResult.No Then
                        .EmplList = impErrorList
                        If .EmplList.Count = 0 Then
                            Throw New ASException(BusinessObjects.Resources.Resources.InListNotExistsRowToSave, "EmplList")
                        End If
                    End If
                End If

            End If
        End With

    End Sub

    ''' <summary>
    ''' Выполняет действия после сохранения
    ''' </summary>
    ''' <param name="sr">Объект-запрос сохранения</param>
    ''' <param name="isNewDocument">Признак того, что документ был только что создан</param>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, isNewDocument As Boolean)
        Dim dvp As DataViewPanel

        With Doc
            ' The number parameter is advanced only when the saved number equals the current
            ' suggestion after trimming, so saving with a hand-typed number leaves the sequence
            ' alone.
            If BOS.Params.AutoFeeHoldNumber.Trim = .DocNum.Trim Then
                BOS.Params.AutoFeeHoldNumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If

            ' Запись в историю 
            WriteDocItemInHistory(Doc)

            ' Обновление журнала документов 
            dvp = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            ' The journal panel found by dvpID is updated for this document only if it was found.
            If dvp IsNot Nothing Then
                dvp.Update(.ISN, True)
            End If
        End With

        ' The document is now stored, so the report and jump buttons disabled in ConstructUI
        ' become usable.
        BarButtonWgRepEntries.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Получает контрол, расположенный на форме по наименованию
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
        ' Maps field names to controls. The analytic groups return Nothing when they were not
        ' created, and any other name returns Nothing.
        Select Case name
            Case "Date"
                Return DC_Date
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "EmplList"
                Return Me.WGAutoFHGrid
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Загрузка списка сотрудников по подразделению
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BE_LoadEmplList_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BE_LoadEmplList.Click
        Dim listEmployee As ReadOnlyCollection(Of EmployeesCacheRow)
        Dim wgSpecRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
        Dim fhSumm As Decimal

        Try
            ' Three preconditions each focus the offending control and throw: a fee/hold without
            ' timesheet is required, a percentage needs a base fee/hold, and the percentage and
            ' fixed sum cannot both be zero. The Catch below reports them.
            If String.IsNullOrWhiteSpace(DD_NonTabelFeeHold.Code) Then
                SetFocus(DD_NonTabelFeeHold, True)
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, BusinessObjects.Resources.Resources.WgFeesHoldsWithoutTabel))
            End If
            If CE_Percent.Value <> 0 AndAlso String.IsNullOrWhiteSpace(DD_FeeHold.Code) Then
                SetFocus(DD_FeeHold, True)
                Throw New ASException(BusinessObjects.Resources.Resources.WOperAutoFeesProcNoFH)
            End If
            If CE_Percent.Value = 0 AndAlso CE_Summa.Value = 0 Then
                SetFocus(CE_Summa, True)
                Throw New ASException(BusinessObjects.Resources.Resources.WOperAutoFeesSumOrProc)
            End If
            ' Employees are taken from the cache for the header department code.
            listEmployee = BOS.Cache.Employees().GetList(DD_Department.Code)

            ' Rows are appended to the existing list; the button is enabled only while that list
            ' is empty.
            For Each empRow As EmployeesCacheRow In listEmployee
                wgSpecRow = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
                wgSpecRow.EmplID = empRow.EmployeeID
                wgSpecRow.EmplName = empRow.Caption
                wgSpecRow.EmplCode = empRow.EmployeeCode
                wgSpecRow.Department = empRow.DepartmentCode

                ' Reset for each employee so one employee's percentage part never carries into the
                ' next. The formula matches the tab number cell: percentage 10 on a base of 5000
                ' gives 500, and with a fixed sum of 200, 700 goes to the final calculation.
                fhSumm = 0
                If CE_Percent.Value <> 0 Then
                    If CE_ConfirmSumm.IsChecked.GetValueOrDefault Then
                        Dim bDate As Date = BOS.Params.WgCalcDate.Value
                        bDate = DateSerial(bDate.Year, bDate.Month, 1)
                        fhSumm = BOS.CS.GetSummForCalcSalary(wgSpecRow.EmplID, DD_FeeHold.Code, bDate)
                    Else
                        fhSumm = BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_FeeHold.Code, wgSpecRow.EmplID, BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, wgSpecRow.EmplID, DC_Date.EditValue.Value))
                    End If
                    fhSumm = (fhSumm * CE_Percent.Value / 100).RoundAs(BOS.Params.WgRoundDegree)
                End If
                fhSumm = BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_NonTabelFeeHold.Code, wgSpecRow.EmplID, fhSumm + CE_Summa.Value)
                wgSpecRow.Summa = CE_Summa.Value.RoundAs(BOS.Params.WgRoundDegree)
                wgSpecRow.SummaR = fhSumm

                ' Employees whose final amount is zero are left out of the list.
                If wgSpecRow.SummaR <> 0 Then WGAutoFHList.Add(wgSpecRow)
            Next

            ' Once anything was loaded, the parameters and the button are locked. If nothing was
            ' loaded they are left untouched, so the user can adjust them and load again.
            If WGAutoFHList.Count > 0 Then
                DD_NonTabelFeeHold.IsReadOnly = True
                CE_Summa.IsReadOnly = True
                CE_Percent.IsReadOnly = True
                CE_ConfirmSumm.IsReadOnly = True
                DD_FeeHold.IsReadOnly = True
                DD_Department.IsReadOnly = True
                BE_LoadEmplList.IsEnabled = False
            End If

            WGAutoFHGrid.Grid.RefreshData()

        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Управление доступности кнопки загрузки
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub WGAutoFHGrid_RefreshButtons(ByVal sender As Object, ByVal e As System.EventArgs) Handles WGAutoFHGrid.RefreshButtons
        ' Load is available only while the list is empty, the same condition the lock uses
        ' elsewhere.
        If WGAutoFHList.Count > 0 Then
            Me.BE_LoadEmplList.IsEnabled = False
        Else
            Me.BE_LoadEmplList.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Caches the non-timesheet fee/hold properties and applies the same Summa show/hide rule as
    ''' DD_FeeHold_EditValueChanged. Unlike that handler, it does not require the other code to be
    ''' empty.
    ''' </summary>
    Private Sub DD_NonTabelFeeHold_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_NonTabelFeeHold.EditValueChanged
        If CStr(e.NewValue) = CStr(e.OldValue) Then Exit Sub

        NonTabelFeeHoldRow = BOS.CS.GetFeeHoldProperties(DD_NonTabelFeeHold.Code, False)

        If CE_Percent.Value = 0 AndAlso Not String.IsNullOrWhiteSpace(NonTabelFeeHoldRow.Code) Then
            If NonTabelFeeHoldRow.VarRs OrElse (NonTabelFeeHoldRow.Coeff <> 0 AndAlso NonTabelFeeHoldRow.Coeff <> 1) Then
                WGAutoFHGrid.Grid.Columns("Summa").Visible = True
                WGAutoFHGrid.Grid.Columns("Summa").ShowInColumnChooser = True
                WGAutoFHGrid.Grid.Columns("Summa").ReadOnly = False
                WGAutoFHGrid.Grid.Columns("SummaR").ReadOnly = True
                Exit Sub
            End If
        End If

        WGAutoFHGrid.Grid.Columns("Summa").Visible = False
        WGAutoFHGrid.Grid.Columns("Summa").ShowInColumnChooser = False
        WGAutoFHGrid.Grid.Columns("Summa").ReadOnly = True
        WGAutoFHGrid.Grid.Columns("SummaR").ReadOnly = False
    End Sub

    Private Sub CE_Percent_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_Percent.EditValueChanged
        ' CDec treats Nothing as 0, so clearing a value that was already zero does nothing.
        If CDec(e.NewValue) = CDec(e.OldValue) Then Exit Sub

        NonTabelFeeHoldRow = BOS.CS.GetFeeHoldProperties(DD_NonTabelFeeHold.Code, False)

        ' The rule is evaluated with the new percentage: any non-zero value hides Summa and makes
        ' SummaR editable.
        If CDec(e.NewValue) = 0 AndAlso Not String.IsNullOrWhiteSpace(NonTabelFeeHoldRow.Code) Then
            If NonTabelFeeHoldRow.VarRs OrElse (NonTabelFeeHoldRow.Coeff <> 0 AndAlso NonTabelFeeHoldRow.Coeff <> 1) Then
                WGAutoFHGrid.Grid.Columns("Summa").Visible = True
                WGAutoFHGrid.Grid.Columns("Summa").ShowInColumnChooser = True
                WGAutoFHGrid.Grid.Columns("Summa").ReadOnly = False
                WGAutoFHGrid.Grid.Columns("SummaR").ReadOnly = True
                Exit Sub
            End If
        End If

        WGAutoFHGrid.Grid.Columns("Summa").Visible = False
        WGAutoFHGrid.Grid.Columns("Summa").ShowInColumnChooser = False
        WGAutoFHGrid.Grid.Columns("Summa").ReadOnly = True
        WGAutoFHGrid.Grid.Columns("SummaR").ReadOnly = False
    End Sub

#Region " Печать "

    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
        ' Previews or prints this document with the chosen template and mode.
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        ' Printing is also offered for a document that has not been saved yet.
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        ' Templates come from the "D" template cache for this document's type.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(Doc.DocType)
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(Doc.DocType)
    End Function

#End Region


End Class
