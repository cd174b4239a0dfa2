' Edits a document that moves short-life items from one department and responsible person to
' another, with a grid of material rows and a tab of accounting entries. LoadDataToControls copies
' the document into the controls and into QWMoveList, and FillDocument copies them back before a
' store. Party selections live in Doc.QWExpDocSelectedPartiesList and are matched to grid rows by
' RowID, so maxRowId has to give each row a distinct ID. Changing the source department, the
' source person or a row's material code drops those selections and puts the affected rows back to
' automatic selection. The base window drives the overrides, and AfterStore advances the shared
' document counter.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports AccountantGE.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.QWMove
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core.Directories
Imports QuataVik.Core.DocumentGridRow
Imports QuataVik.Core.StringExtension
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core
Imports MessageBox = QuataVik.Core.UI.MessageBox

''' <summary>
''' The base window supplies Doc, BOS, the layout and ribbon helpers and the store pipeline. This
''' class fills in the movement-specific controls, validation and row handling.
''' </summary>
Public Class QWMoveWindow
    Inherits POEntriesDocumentWindow(Of QWMove)

    ''' <summary>
    ''' Next RowID to hand out. It is loaded from Doc.MaxRowId, raised on each add, duplicate or
    ''' dialog add, and written back in FillDocument. Party selections are found by RowID, so
    ''' reusing a value would link one row to another row's parties.
    ''' </summary>
    Dim maxRowId As Integer
    WithEvents DC_Date As DateEditControl
    WithEvents BE_DocNum As ButtonEditExt
    WithEvents DD_DepartmentOut As DropDownControl
    WithEvents DD_ResponsePersonOut As DropDownControl
    WithEvents DD_DepartmentIn As DropDownControl
    ''' <summary>
    ''' Declared without WithEvents, so no handler listens to it. It is filled from
    ''' DD_DepartmentIn's employee code and read back in FillDocument.
    ''' </summary>
    Dim DD_ResponsePersonIn As DropDownControl
    WithEvents DD_AnalyticGroup1 As DropDownControl
    WithEvents DD_AnalyticGroup2 As DropDownControl
    Dim Comment As ComboBoxEditExt


    WithEvents QWMoveGrid As DocumentGridControl
    WithEvents QWMoveTableView As TableView

    ''' <summary>
    ''' Kept so the grid handlers can tell which column raised an event by comparing references with
    ''' e.Column.
    ''' </summary>
    Dim MTCodeColumn As DocumentGridColumn
    Dim QuantityColumn As DocumentGridColumn
    WithEvents BarSubItemJournals As BarSubItem
    WithEvents BarButtonQWOperJournal As BarButtonItem
    WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' Items source of the grid. It holds the same row objects as Doc.QWList, and FillDocument
    ''' copies its order back into the document.
    ''' </summary>
    Dim QWMoveList As BindingList(Of QWMoveSpecificationRow)

    WithEvents GLE_Entries As EntriesControl

    ''' <summary>
    ''' Pattern parameters shared with the entries control. The date and analytic group handlers
    ''' keep it in step with the header.
    ''' </summary>
    Dim DocParams As PatternParams


    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.DocQWMove
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "ShortLifeItems_Documents_Movement"
        End Get
    End Property

    ''' <summary>
    ''' The ribbon items are created first so the StoredInDB check can disable them. The analytic
    ''' drop-downs are created only when the document has analytics, so every later use of them
    ''' repeats the same ParamAnalyticsCount checks.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        AddtemsToRibbon()

        If Not Doc.StoredInDB Then
            BarButtonQWOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        ' One department view and one employee view each serve both the outgoing and incoming
        ' drop-downs.
        Dim DeptIDView As New FADepartmentsListDataView(True)

        Dim EmplIDRespOutView As New EmployeesDataView(True, "", True)

        Dim grp As LayoutGroup

        grp = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_Date = AddDateControl(grp, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)

        BE_DocNum = AddButtonEditControl(grp, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers


        DD_DepartmentOut = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FADepartmentOut, True, DeptIDView, False, HorizontalAlignment.Stretch)

        DD_ResponsePersonOut = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAEmployeeOut, True, EmplIDRespOutView, False, HorizontalAlignment.Stretch)

        DD_DepartmentIn = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FADepartmentIn, True, DeptIDView, False, HorizontalAlignment.Stretch)

        DD_ResponsePersonIn = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAEmployeeIn, True, EmplIDRespOutView, False, HorizontalAlignment.Stretch)

        ' With a count of 1 only the first analytic group is shown; with 2 both are shown. Any
        ' other nonzero value also shows just the first.
        If Doc.ParamAnalyticsCount <> 0 Then

            Dim AnalyticGroup1View As IDataView = New AnalyticGroup1ListDataView("")
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, False, AnalyticGroup1View, False, HorizontalAlignment.Left)

            If Doc.ParamAnalyticsCount = 2 Then

                Dim AnalyticGroup2View As IDataView = New AnalyticGroup2ListDataView("")
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, False, AnalyticGroup2View, False, HorizontalAlignment.Left)
            End If

        End If


        Dim Tabs As DXTabControl = AddTabControl(Nothing)

        Dim TabGeneral As LayoutGroup = AddTabedGroup(Tabs, Core.Resources.General, "")


        ' The comment box offers the captions cached under the STDCOMM code list as ready-made
        ' choices, while still allowing free text up to 255 characters.
        Dim comments = (From row In BOS.Cache.CodeCaptionCache("STDCOMM").GetList Select row.Caption)

        Comment = AddComboBoxControl(TabGeneral, Core.Resources.Comment, 255, False, comments, HorizontalAlignment.Stretch)

        QWMoveGrid = AddGrid(TabGeneral, BusinessObjects.Resources.Resources.QWLIST, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)

        With QWMoveGrid
            .AllowMoveUp = True
            .AllowMoveDown = True
            QWMoveTableView = .View

            ' The material code uses a drop-down column. Its button is handled in
            ' QWMoveGrid_ClickDropDown, which opens an availability browser instead of the plain
            ' list.
            MTCodeColumn = .AddDropDownColumn("MTCode", Core.Resources.Code, New MaterialsDataView(False, True, False), True, True)
            MTCodeColumn.Width = 125

            With .AddStringColumn("MTName", Core.Resources.Name, 200, True)
                .AllowEditing = DevExpress.Utils.DefaultBoolean.True
                .Width = 225
            End With

            .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True).AllowEditing = DevExpress.Utils.DefaultBoolean.True

            ' Quantity is kept in a field because changing it can invalidate the row's selected
            ' parties; see the QuantityColumn branch of the cell handler.
            QuantityColumn = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, False, True, False)

            .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.True

            ' The party column can only be set through its search button, which opens the party
            ' dialog. Its text cannot be typed.
            CType(.AddDropDownColumn("PartyMethod", Core.Resources.Party, 19, False, GlyphKind.Search).EditSettings, ButtonEditSettings).IsTextEditable = False

        End With

        ' Created empty here; LoadDataToControls fills it and binds it to the grid.
        QWMoveList = New BindingList(Of QWMoveSpecificationRow)


        grp = AddTabedGroup(Tabs, BusinessObjects.Resources.Resources.Transactions, "")

        GLE_Entries = AddEntriesControl(grp, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' Starts at the current date. DC_Date_EditValueChanged replaces it once a valid date is
        ' entered.
        DocParams = New PatternParams(Settings.HostingEnvironment().CurrentDate, BOS.NCC)
        GLE_Entries.DocParams = DocParams


        ' Minimum size is passed through SizeCalculator rather than set in raw units.
        MinWidth = SizeCalculator.Width(700)
        MinHeight = SizeCalculator.Height(400)

        ' Saved window settings are stored under the document type's name.
        RegistryKey = DocumentType.QWMoveDoc.ToString()

        RestoreSettings(1030, 550)

    End Sub

    ''' <summary>
    ''' LoadDataToControls runs first, so the current date and next number set afterwards are not
    ''' overwritten by the new document's values.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)

        LoadDataToControls()

        DC_Date.EditValue = Settings.HostingEnvironment().CurrentDate

        SetNextDocumentNumber()

    End Sub

    ''' <summary>
    ''' A fresh document is created before the base call so the base works on the new one. The grid
    ''' is emptied directly instead of being reloaded. The journal buttons are disabled because the
    ''' new document is not stored yet.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New QWMove(BOS)
        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()

        QWMoveList.Clear()
        SetReadOnlyOnEditOnNewAfterSave(False)

        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""

        BarButtonQWOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False


    End Sub

    ''' <summary>
    ''' Posted documents (not draft or deleted) get a locked header and grid, but the party column
    ''' stays usable. The number stays editable in both cases because
    ''' SetReadOnlyOnEditOnNewAfterSave does not touch it.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Locks every control, including the number and comment that edit mode leaves open, and turns
    ''' off all grid row actions.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()

        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True

        DD_DepartmentOut.IsReadOnly = True
        DD_ResponsePersonOut.IsReadOnly = True

        DD_DepartmentIn.IsReadOnly = True
        DD_ResponsePersonIn.IsReadOnly = True

        ' The analytic drop-downs exist only when created in ConstructUI, so the same checks guard
        ' them here.
        If Doc.ParamAnalyticsCount <> 0 Then

            DD_AnalyticGroup1.IsReadOnly = True

            If Doc.ParamAnalyticsCount = 2 Then

                DD_AnalyticGroup2.IsReadOnly = True

            End If

        End If

        Comment.IsReadOnly = True


        With QWMoveGrid
            .IsReadOnly = True
            .AllowAdd = False
            .AllowEdit = False
            .AllowDelete = False
            .AllowDublicate = False
            .AllowMoveUp = False
            .AllowMoveDown = False

        End With

        GLE_Entries.IsReadOnly = True

    End Sub

    ''' <summary>
    ''' Copies the document into the controls. Each stored entry goes through Clone(Doc) before the
    ''' list is handed to the entries control.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate

            DD_DepartmentOut.Code = .DepartmentOut
            DD_ResponsePersonOut.Code = .ResponsePersonOutCode

            DD_DepartmentIn.Code = .DepartmentIn
            DD_ResponsePersonIn.Code = .ResponsePersonInCode

            If .ParamAnalyticsCount <> 0 Then

                DD_AnalyticGroup1.Code = .AnalyticGroup1

                If .ParamAnalyticsCount = 2 Then

                    DD_AnalyticGroup2.Code = .AnalyticGroup2

                End If

            End If

            Comment.EditValue = .Comment

            ' Clearing first keeps repeated loads from adding the rows twice.
            QWMoveList.Clear()

            For Each row As QWMoveSpecificationRow In .QWList
                QWMoveList.Add(row)
            Next

            QWMoveGrid.ItemsSource = QWMoveList

            ' The counter continues from the stored value, so new rows never reuse IDs that saved
            ' rows already have.
            maxRowId = .MaxRowId

            Dim EntList As New List(Of EntriesRow)
            For Each entry As EntriesRow In .GetStoredEntriesList
                EntList.Add(entry.Clone(Doc))
            Next

            GLE_Entries.EntriesRows = EntList

        End With

    End Sub

    ''' <summary>
    ''' The argument is True when the controls should be locked. The party column is unlocked again
    ''' after the loop so the party dialog can still be opened on a locked document.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit

        DD_DepartmentOut.IsReadOnly = OnEdit
        DD_ResponsePersonOut.IsReadOnly = OnEdit

        DD_DepartmentIn.IsReadOnly = OnEdit
        DD_ResponsePersonIn.IsReadOnly = OnEdit

        With QWMoveGrid

            ' Sets ReadOnly on every column; the party column is undone just below.
            For Each c As GridColumn In .Grid.Columns
                c.ReadOnly = OnEdit
            Next

            .AllowAdd = Not OnEdit
            .AllowEdit = Not OnEdit
            .AllowDelete = Not OnEdit
            .AllowDublicate = Not OnEdit
            .AllowMoveUp = Not OnEdit
            .AllowMoveDown = Not OnEdit

            Dim party As GridColumn = .Grid.Columns("PartyMethod")
            party.ReadOnly = False
            ' Unlocking the column must not make the party text typeable, so IsTextEditable is set
            ' back to False.
            CType(party.EditSettings, ButtonEditSettings).IsTextEditable = False

        End With

    End Sub


    ''' <summary>
    ''' Proposes the shared next number. AfterStore advances it only when the saved number equals
    ''' it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params.QWMoveNumber
    End Sub


    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        ' Selecting the text lets the user type over the proposed number straight away.
        BE_DocNum.SelectAll()
    End Sub


    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        ' DocParams only receives a date that passes validation and is not Nothing. An invalid or
        ' cleared date leaves the previous one in place.
        If DC_Date.DoValidate Then
            If DC_Date.EditValue IsNot Nothing Then
                DocParams.ParamDate = DC_Date.EditValue
            End If
        End If
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub


    ''' <summary>
    ''' A row cannot be added until a valid date, source department and source person are set,
    ''' because the material and party lookups depend on them. Throwing ASException after moving
    ''' focus aborts the add. With maxRowId at 5 the new row gets RowID 5 and the counter moves to
    ''' 6.
    ''' </summary>
    Private Sub QWMoveGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles QWMoveGrid.AddingRow
        ValidateEmptyDate()
        If String.IsNullOrWhiteSpace(DD_DepartmentOut.Code) Then
            SetFocus(DD_DepartmentOut)
            Throw New ASException(BusinessObjects.Resources.Resources.EmptyDepartmentOut)
        End If

        If String.IsNullOrWhiteSpace(DD_ResponsePersonOut.Code) Then
            SetFocus(DD_ResponsePersonOut)
            Throw New ASException(BusinessObjects.Resources.Resources.EmptyResponsePersonOut)
        End If

        Dim newRow As New QWMoveSpecificationRow(Doc) With {.PartyMethod = Core.Resources.AutoSelection, .RowID = maxRowId}

        QWMoveList.Add(newRow)
        maxRowId += 1
        ' Reports the index of the appended row back to the grid.
        e.rowNumber = QWMoveList.Count - 1
    End Sub

    ''' <summary>
    ''' The values are cloned from the source row, but the copy gets a new RowID and automatic party
    ''' selection. Selections stay keyed to the source row's ID and are not copied.
    ''' </summary>
    Private Sub QWMoveGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles QWMoveGrid.DublicatingRow

        Dim row As QWMoveSpecificationRow = QWMoveGrid.Grid.GetRow(e.rowHandle)
        If row IsNot Nothing Then
            Dim newRow As New QWMoveSpecificationRow(Doc)
            row.Clone(newRow)
            newRow.PartyMethod = Core.Resources.AutoSelection
            newRow.RowID = maxRowId
            QWMoveList.Add(newRow)
            maxRowId += 1

            e.newRowNumber = QWMoveList.Count - 1

        End If

    End Sub

    ''' <summary>
    ''' The dialog gets the counter, the list and the grid, and appends rows itself. Only AddedRows
    ''' comes back, so the counter is advanced by that count: with maxRowId at 7 and 3 rows added it
    ''' becomes 10.
    ''' </summary>
    Private Sub QWMoveGrid_AddingRowWithDialog(sender As Object, e As DocumentGridAddingRowEventArgs) Handles QWMoveGrid.AddingRowWithDialog
        ValidateEmptyDate()

        If String.IsNullOrWhiteSpace(DD_DepartmentOut.Code) Then
            SetFocus(DD_DepartmentOut)
            Throw New ASException(BusinessObjects.Resources.Resources.EmptyDepartmentOut)
        End If

        If String.IsNullOrWhiteSpace(DD_ResponsePersonOut.Code) Then
            SetFocus(DD_ResponsePersonOut)
            Throw New ASException(BusinessObjects.Resources.Resources.EmptyResponsePersonOut)
        End If

        Dim dlg As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue, DD_DepartmentOut.Code, DD_ResponsePersonOut.Code, maxRowId, QWMoveList, QWMoveGrid, Nothing)

        dlg.ShowDialog()

        Dim added As Integer = dlg.AddedRows

        If added <> 0 Then
            maxRowId += added
            ' The dialog filled the list directly, so the grid is refreshed to show the new rows.
            QWMoveGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Same as the dialog add, but the selected row is passed so the dialog can start from its
    ''' values. Nothing happens when the handle has no row.
    ''' </summary>
    Private Sub QWMoveGrid_DublicatingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles QWMoveGrid.DublicatingRowWithDialog

        Dim row As QWMoveSpecificationRow = QWMoveGrid.Grid.GetRow(e.rowHandle)
        If row IsNot Nothing Then
            ValidateEmptyDate()

            If String.IsNullOrWhiteSpace(DD_DepartmentOut.Code) Then
                SetFocus(DD_DepartmentOut)
                Throw New ASException(BusinessObjects.Resources.Resources.EmptyDepartmentOut)
            End If

            If String.IsNullOrWhiteSpace(DD_ResponsePersonOut.Code) Then
                SetFocus(DD_ResponsePersonOut)
                Throw New ASException(BusinessObjects.Resources.Resources.EmptyResponsePersonOut)
            End If

            Dim dlg As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue, DD_DepartmentOut.Code, DD_ResponsePersonOut.Code, maxRowId, QWMoveList, QWMoveGrid, row)

            dlg.ShowDialog()

            Dim added As Integer = dlg.AddedRows

            If added <> 0 Then
                maxRowId += added
                QWMoveGrid.Grid.RefreshData()
            End If

        End If

    End Sub

    ''' <summary>
    ''' AllowEdit decides between edit and view mode for the dialog. The dialog result goes back
    ''' through Result, and the grid is refreshed only when editing was allowed and confirmed.
    ''' </summary>
    Private Sub QWMoveGrid_EditingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs, AllowEdit As Boolean, ByRef Result As Boolean) Handles QWMoveGrid.EditingRowWithDialog

        Dim row As QWMoveSpecificationRow = QWMoveGrid.Grid.GetRow(e.rowHandle)
        If row IsNot Nothing Then
            ValidateEmptyDate()

            If String.IsNullOrWhiteSpace(DD_DepartmentOut.Code) Then
                SetFocus(DD_DepartmentOut)
                Throw New ASException(BusinessObjects.Resources.Resources.EmptyDepartmentOut)
            End If

            If String.IsNullOrWhiteSpace(DD_ResponsePersonOut.Code) Then
                SetFocus(DD_ResponsePersonOut)
                Throw New ASException(BusinessObjects.Resources.Resources.EmptyResponsePersonOut)
            End If

            Dim mode As DialogWindowMode = If(AllowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode)

            Dim dlg As New MTQWSelectPartyWindow(mode, Me, DC_Date.EditValue, DD_DepartmentOut.Code, DD_ResponsePersonOut.Code, maxRowId, QWMoveList, QWMoveGrid, row)

            Result = dlg.ShowDialog()

            If AllowEdit Then
                If Result Then
                    QWMoveGrid.Grid.RefreshData()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Shared guard for the row handlers: it moves focus to the date and throws when the date is
    ''' not valid.
    ''' </summary>
    Private Sub ValidateEmptyDate()
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
    End Sub

    ''' <summary>
    ''' The material column opens a browser of available items, filtered by date, source department
    ''' and source person. Any other drop-down column, which here means PartyMethod, opens the party
    ''' dialog for the clicked row. Errors are passed to Settings.ErrorHandler instead of leaving
    ''' the handler.
    ''' </summary>
    Private Sub QWMoveGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles QWMoveGrid.ClickDropDown
        Try
            If e.column Is MTCodeColumn Then
                Dim View As IDataView = New QWAvailabilityListDataView(DC_Date.EditValue, DD_DepartmentOut.Code, DD_ResponsePersonOut.Code)
                Dim Browser As New ModalBrowser(View)

                Browser.LookUpValue = e.Value
                Browser.Owner = e.Owner
                Browser.Left = e.Left
                Browser.Top = e.Top

                ' The chosen row's value member becomes the cell's new value; a cancelled browser
                ' leaves the cell as it was.
                If Browser.Show Then
                    e.NewValue = View.ValueMember(Browser.SelectedRowIndex)
                End If
            Else
                Dim row As QWMoveSpecificationRow = QWMoveGrid.Grid.GetRow(e.rowHandle)
                If row Is Nothing Then Exit Sub

                ' These checks throw without moving focus; the Catch below reports them.
                If Not DC_Date.DoValidate Then Throw New ASException(Core.Resources.ValidateEmptyDate)
                If String.IsNullOrWhiteSpace(row.MTCode) Then Throw New ASException(Core.Resources.ValidateEmptyCode)
                If String.IsNullOrWhiteSpace(DD_DepartmentOut.Code) Then Throw New ASException(BusinessObjects.Resources.Resources.EmptyDepartmentOut)
                If String.IsNullOrWhiteSpace(DD_ResponsePersonOut.Code) Then Throw New ASException(BusinessObjects.Resources.Resources.EmptyResponsePersonOut)

                ' The last argument is 2 when the document is stored and not a draft or deleted,
                ' and 1 otherwise.
                Dim QWPartiesDlg As New QWSelectPartyWindow(DD_DepartmentOut.Code, DD_ResponsePersonOut.Code, DC_Date.EditValue,
                                                            row.MTCode, row.ExpenseMethod, row.UnitBrief,
                                                            row.Quantity, row.RowID, IIf(Doc.StoredInDB AndAlso
                                                                                          Not Doc.IsDraftOrDeleted,
                                                                                          2,
                                                                                          1))

                ' The dialog works on the document's shared selection list and hands its result
                ' back on OK.
                QWPartiesDlg.QWExpDocSelectedPartiesList = Doc.QWExpDocSelectedPartiesList
                QWPartiesDlg.load()
                QWPartiesDlg.Owner = Me


                If QWPartiesDlg.ShowDialog Then
                    Doc.QWExpDocSelectedPartiesList = QWPartiesDlg.QWExpDocSelectedPartiesList
                    ' An empty PartyMethod from the dialog leaves the row unchanged even after OK.
                    ' Otherwise the material data is reloaded and quantity and sum are taken from
                    ' the dialog totals.
                    If QWPartiesDlg.PartyMethod <> "" Then

                        Dim mt As New Material(BOS, row.MTCode, False, True)
                        row.MTID = mt.MTID
                        row.MTName = mt.Caption
                        row.UnitBrief = mt.UnitBrief
                        row.UnitFraction = mt.UnitFraction
                        row.ExpenseMethod = mt.ExpenseMethod
                        row.Quantity = QWPartiesDlg.TotalExpQty
                        row.Summa = QWPartiesDlg.TotalExpSumm
                        row.PartyMethod = QWPartiesDlg.PartyMethod

                        ' Revalidates the row after the bulk update, and the row is then redrawn.
                        row.ValidateWithoutResponse()
                        QWMoveGrid.Grid.RefreshRow(e.rowHandle)

                    End If

                End If

                QWPartiesDlg = Nothing

            End If

        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Keeps a row consistent with its material code and party selections. A blank code clears the
    ''' material fields and selections but keeps Quantity. A new code reloads the material and
    ''' resets parties. A lookup failure in the Catch also zeroes Quantity.
    ''' </summary>
    Private Sub QWMoveTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles QWMoveTableView.CellValueChanged

        Dim row As QWMoveSpecificationRow = QWMoveGrid.Grid.GetRow(e.RowHandle)

        With row

            If e.Column Is MTCodeColumn Then
                Try
                    ' Selections are matched to this row by RowID, not by position in the grid.
                    Dim rowFindPredicate As New MTRowFindPredicate(.RowID)

                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then  ' Clear required cells
                        Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)

                        .MTID = -1
                        .MTName = ""
                        .UnitBrief = ""
                        .UnitFraction = False
                        .Summa = 0
                        .ExpenseMethod = ""
                        .PartyMethod = Core.Resources.AutoSelection
                    Else
                        ' The old selections are dropped here when a non-blank code is
                        ' replaced by a different one. Any that remain are dropped below,
                        ' once the row is reset to automatic selection.
                        If e.OldValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.OldValue.ToString) AndAlso e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                            Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)
                            .Summa = 0
                            .PartyMethod = Core.Resources.AutoSelection
                        End If

                        ' A code already used on another row triggers a Yes/No question. No clears
                        ' this row's code and stops. Yes accepts the duplicate and ends the scan
                        ' at the first match.
                        Dim newMaterialCode As String = e.Value.ToString

                        'can not change elements equal to another
                        For Each tempRow In QWMoveList
                            If row IsNot Nothing AndAlso row IsNot tempRow AndAlso newMaterialCode = tempRow.MTCode Then
                                If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, newMaterialCode), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                    .MTCode = ""
                                    QWMoveGrid.Grid.RefreshData()
                                    Exit Sub
                                Else
                                    Exit For
                                End If
                            End If
                        Next

                        ' Material details come from the Material lookup for the new code.
                        ' Selections and sum are then reset, whether or not the earlier branch
                        ' already did so.
                        Dim mt As New Material(BOS, newMaterialCode, False, True)

                        .MTID = mt.MTID
                        .MTName = mt.Caption
                        .UnitBrief = mt.UnitBrief
                        .UnitFraction = mt.UnitFraction
                        .ExpenseMethod = mt.ExpenseMethod
                        Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)
                        .Summa = 0
                        .PartyMethod = Core.Resources.AutoSelection
                    End If

                Catch ex As Exception
                    .MTID = -1
                    .MTName = ""
                    .UnitBrief = ""
                    .UnitFraction = False
                    .Quantity = 0
                    .Summa = 0
                    .PartyMethod = Core.Resources.AutoSelection
                    Settings.ErrorHandler(ex)
                End Try

            ElseIf e.Column Is QuantityColumn Then
                ' Only a change away from a nonzero value counts: 0 to 5 keeps the parties, while
                ' 5 to 3 on a row with selected parties drops them and zeroes the sum. The user is
                ' told first.
                If CDec(e.OldValue) <> CDec(e.Value) AndAlso CDec(e.OldValue) <> 0 Then
                    If .PartyMethod = Core.Resources.PartySelected Then
                        MessageBox.Show(BusinessObjects.Resources.Resources.ForRowSelectedParties, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)

                        Dim rowFindPredicate As New MTRowFindPredicate(.RowID)
                        Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)

                        .PartyMethod = Core.Resources.AutoSelection
                        .Summa = 0

                    End If
                End If

            End If

        End With

    End Sub

    ''' <summary>
    ''' Removes the selections tied to the deleted row's RowID so none stay behind for a row that no
    ''' longer exists.
    ''' </summary>
    Private Sub QWMoveGrid_DeletingRow(sender As Object, e As DocumentGridDeletingRowEventArgs) Handles QWMoveGrid.DeletingRow
        Dim row As QWMoveSpecificationRow = QWMoveGrid.Grid.GetRow(e.rowHandle)

        If row IsNot Nothing Then
            Dim rowFindPredicate As New MTRowFindPredicate(row.RowID)
            Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)
        End If
    End Sub

    Private Sub QWMoveGrid_MovingRowUp(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles QWMoveGrid.MovingRowUp
        ' The row handles are turned into list indexes. When rows are hidden, the counts
        ' differ and the move is skipped so the wrong list item is not moved.
        If QWMoveTableView.Grid.VisibleRowCount = QWMoveList.Count Then
            Dim row As QWMoveSpecificationRow = QWMoveGrid.Grid.GetRow(e.rowHandle)
            If row IsNot Nothing Then
                Dim listIndex As Integer = QWMoveGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = QWMoveGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                QWMoveList.RemoveAt(listIndex)
                QWMoveList.Insert(targetIndex, row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the move up, using the next handle as the target. With list A,B,C, moving A down
    ''' removes index 0 to leave B,C, then inserts at index 1 to give B,A,C.
    ''' </summary>
    Private Sub QWMoveGrid_MovingRowDown(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles QWMoveGrid.MovingRowDown
        If QWMoveTableView.Grid.VisibleRowCount = QWMoveList.Count Then
            Dim row As QWMoveSpecificationRow = QWMoveGrid.Grid.GetRow(e.rowHandle)
            If row IsNot Nothing Then
                Dim listIndex As Integer = QWMoveGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = QWMoveGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                QWMoveList.RemoveAt(listIndex)
                QWMoveList.Insert(targetIndex, row)
            End If
        End If
    End Sub


    ''' <summary>
    ''' The source department proposes its employee as the source person. When rows exist and the
    ''' code really changed (trailing spaces ignored), every row goes back to automatic selection
    ''' with a zero sum, and all selections are cleared. The message is shown at most once, and only
    ''' when some row was not automatic.
    ''' </summary>
    Private Sub DD_DepartmentOut_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_DepartmentOut.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_DepartmentOut.Code) Then
            Dim dep As FADepartmentsCacheRow
            dep = BOS.Cache.FADepartments.GetFADepartmentByCode(DD_DepartmentOut.Code, True)
            If dep IsNot Nothing Then
                DD_ResponsePersonOut.Code = dep.EmplCode
            End If
        End If

        If QWMoveList.Count > 0 AndAlso RTrim(CStr(e.NewValue)) <> RTrim(CStr(e.OldValue)) Then

            For Each i In QWMoveList
                If i.PartyMethod <> Core.Resources.AutoSelection Then
                    MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.PartiesValuesChanged, BusinessObjects.Resources.Resources.FADepartmentOut), Caption, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit For
                End If
            Next

            ' Each row is redrawn by converting its list index to a grid handle, since the two may
            ' differ.
            For i As Integer = 0 To QWMoveList.Count - 1
                QWMoveList(i).PartyMethod = Core.Resources.AutoSelection
                QWMoveList(i).Summa = 0
                Dim rowHndl As Integer = QWMoveGrid.Grid.GetRowHandleByListIndex(i)
                QWMoveGrid.Grid.RefreshRow(rowHndl)
            Next

            Doc.QWExpDocSelectedPartiesList.Clear()

        End If

    End Sub

    ''' <summary>
    ''' Only proposes the incoming person. Nothing in the grid depends on the receiving side.
    ''' </summary>
    Private Sub DD_DepartmentIn_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_DepartmentIn.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_DepartmentIn.Code) Then
            Dim dep As FADepartmentsCacheRow
            dep = BOS.Cache.FADepartments.GetFADepartmentByCode(DD_DepartmentIn.Code, True)
            If dep IsNot Nothing Then
                DD_ResponsePersonIn.Code = dep.EmplCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same reset as for the source department, because the selected parties belong to the source
    ''' person as well.
    ''' </summary>
    Private Sub DD_ResponsePersonOut_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ResponsePersonOut.EditValueChanged
        If QWMoveList.Count > 0 AndAlso RTrim(CStr(e.NewValue)) <> RTrim(CStr(e.OldValue)) Then
            For Each i In QWMoveList
                If i.PartyMethod <> Core.Resources.AutoSelection Then
                    MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.PartiesValuesChanged, BusinessObjects.Resources.Resources.FAEmployeeOut), Caption, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit For
                End If
            Next

            For i As Integer = 0 To QWMoveList.Count - 1
                QWMoveList(i).PartyMethod = Core.Resources.AutoSelection
                QWMoveList(i).Summa = 0
                Dim rowHndl As Integer = QWMoveGrid.Grid.GetRowHandleByListIndex(i)
                QWMoveGrid.Grid.RefreshRow(rowHndl)
            Next

            Doc.QWExpDocSelectedPartiesList.Clear()

        End If
    End Sub

    ''' <summary>
    ''' For a document that is not stored, or is a draft or deleted, both person IDs are set to -1
    ''' on the document before previewing.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(template As PrintTemplate, mode As PrintMode)
        If Not Doc.StoredInDB OrElse Doc.IsDraftOrDeleted Then
            Doc.EmplIDRespIn = -1
            Doc.EmplIDRespOut = -1
        End If
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Templates and the default come from the template cache under D, filtered by this document
    ''' type.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.QWMoveDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.QWMoveDoc, "")
    End Function


    ''' <summary>
    ''' Both buttons are always created, so ConstructUI and AfterStore can set IsEnabled on them.
    ''' They are linked into the ribbon only when the user may use them. The journals sub-item is
    ''' always added.
    ''' </summary>
    Private Sub AddtemsToRibbon()
        AddRibbonPageGroupReportes()

        BarSubItemJournals = New BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png")
            .LargeGlyph = Settings.GetImage("report_32.png")
        End With

        BarButtonQWOperJournal = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.ShortLifeItemsSS, BusinessObjects.NavigationBarCommands.QWOperationsJournal) Then
            With BarButtonQWOperJournal
                .Content = BusinessObjects.Resources.Resources.QWOperations
                .Glyph = Settings.GetImage("report_16.png")
                .LargeGlyph = Settings.GetImage("report_32.png")

            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonQWOperJournal.CreateLink())
            Dim Splink As BarItemLink = BarButtonQWOperJournal.CreateLink()
            ' The copy placed in the sub-item uses the Replace merge type.
            Splink.MergeType = BarItemMergeType.Replace
            BarSubItemJournals.ItemLinks.Add(Splink)

        End If

        BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())


    End Sub


    ''' <summary>
    ''' Opens the operations journal for the current document.
    ''' </summary>
    Private Sub BarButtonQWOperJournal_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonQWOperJournal.ItemClick
        ShowDocReportByISN(BusinessObjects.NavigationBarCommands.QWOperationsJournal, Doc)
    End Sub

    ''' <summary>
    ''' Jumps to this document in the all-documents journal, using its date as both ends of the
    ''' range.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(Doc.ISN, DocumentType.QWMoveDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub


    ''' <summary>
    ''' Reverse of LoadDataToControls. QWList is rebuilt in grid order, so row moves are saved.
    ''' Manually edited entries are copied into the document; otherwise the store request asks for
    ''' entries to be regenerated.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As StoreRequest)

        With Doc

            .DocNum = BE_DocNum.Text
            ' An empty date picker is saved as Nothing.
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue
            Else
                .DocDate = Nothing
            End If

            .DepartmentOut = DD_DepartmentOut.Code
            .ResponsePersonOutCode = DD_ResponsePersonOut.Code

            .DepartmentIn = DD_DepartmentIn.Code
            .ResponsePersonInCode = DD_ResponsePersonIn.Code

            If Doc.ParamAnalyticsCount <> 0 Then

                .AnalyticGroup1 = DD_AnalyticGroup1.Code

                If Doc.ParamAnalyticsCount = 2 Then

                    .AnalyticGroup2 = DD_AnalyticGroup2.Code

                End If

            End If

            .Comment = Comment.Text


            .QWList.Clear()
            For Each row As QWMoveSpecificationRow In QWMoveList
                Doc.QWList.Add(row)
            Next

            ' Stores the counter so rows added in a later session keep getting new IDs.
            .MaxRowId = maxRowId

            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                Doc.SetNewEntryList()
                For Each entry As EntriesRow In GLE_Entries.EntriesRows
                    Doc.AddNewEntry(entry)
                Next
            Else
                sr.RegenerateEntries = True
            End If

        End With

    End Sub

    ''' <summary>
    ''' Advances the shared counter only when the saved number equals the one on offer. With the
    ''' counter at 0005 and the document saved as 0005 it moves on by NextDocNum; a typed-in number
    ''' leaves it unchanged. Then the open list panel is updated and the journal buttons are
    ''' enabled.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With Doc
            If BOS.Params.QWMoveNumber.Trim = .DocNum.Trim Then
                BOS.Params.QWMoveNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If

            WriteInHistory()

            ' The list panel may be closed, in which case there is nothing to update.
            Dim dvp As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If dvp IsNot Nothing Then
                dvp.Update(.ISN)
            End If
        End With

        BarButtonQWOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True

    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates entries without saving, and reloads the control only when that succeeds.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then RefreshEntriesControlFromDocument()
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps a field name to its control; unknown names give Nothing. The analytic controls are
    ''' Nothing when ConstructUI did not create them.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "QWList"
                Return QWMoveGrid
            Case "ResponsePersonInCode"
                Return DD_ResponsePersonIn
            Case "EntriesEngine"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Allows the grid mode to be changed in this window.
    ''' </summary>
    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

End Class
