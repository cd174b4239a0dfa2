' Provides a window to create, edit and view a QWOff document. The header holds a date, a number,
' a department, a responsible person, up to two analytic groups and a comment. Below it, one tab
' has a grid of specification rows (material, quantity, sum, party method) and another has
' accounting entries. LoadDataToControls copies Doc into the controls and into QWOffList. Grid and
' header handlers then change those rows and Doc.QWExpDocSelectedPartiesList, which is keyed by
' each row's RowID through MTRowFindPredicate. FillDocument writes everything back before storing,
' and AfterStore advances the number counter. ConstructUI must run before OnNew, OnEdit or OnView,
' because those use the controls it creates.
Imports QuataVik.Accountant.BusinessObjects
Imports System.ComponentModel
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Layout.Core
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.UI.SizeCalculator
Imports CoreResources = QuataVik.Core.Resources

''' <summary>
''' Its overrides are the hooks through which the inherited document window builds, loads and stores
''' the QWOff held in Doc.
''' </summary>
Public Class QWOffWindow

    Inherits POEntriesDocumentWindow(Of QWOff)

#Region "UI Controls"

    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_Department As DropDownControl
    Private WithEvents DD_ResponsePerson As DropDownControl

    ''' <summary>
    ''' Created only when Doc.ParamAnalyticsCount is nonzero, so it stays Nothing otherwise; each
    ''' direct use is guarded by the same count check.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl

    ''' <summary>
    ''' Created only when Doc.ParamAnalyticsCount equals 2, under the same guard as the first
    ''' analytic group.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup2 As DropDownControl

    ''' <summary>
    ''' Free text of up to 255 characters, offered the captions of the STDCOMM code list as
    ''' suggestions.
    ''' </summary>
    Private CB_Comment As ComboBoxEditExt

    Private WithEvents QWOffGrid As DocumentGridControl
    ''' <summary>
    ''' Taken from QWOffGrid.View; the move handlers read its visible row count and its
    ''' CellValueChanged event drives per-row recalculation.
    ''' </summary>
    Private WithEvents QWOffTableView As TableView

    ''' <summary>
    ''' Kept as fields so CellValueChanged and ClickDropDown can tell which column raised an event
    ''' by reference comparison.
    ''' </summary>
    Private MTCodeColumn As DocumentGridColumn
    Private QuantityColumn As DocumentGridColumn
    Private SummaColumn As DocumentGridColumn

#Region "List"

    'Implementation of collections
    Private QWOffList As BindingList(Of QWOff.QWOffSpecificationRow)

#End Region ' List --------------------------------------------------------------------

#Region "Journal"

    ''' <summary>
    ''' The journal submenu and its buttons are created in AddItemsToRibbon and enabled only once
    ''' the document is stored in the database.
    ''' </summary>
    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonQWOperJournal As BarButtonItem

    Private WithEvents BarButtonJumpTo As BarButtonItem

#End Region

#Region "Transactions"

    Private WithEvents GLE_Entries As EntriesControl

    ''' <summary>
    ''' Carries the header date and analytic groups into the entries control; the header change
    ''' handlers update it so entry patterns see current values.
    ''' </summary>
    Private DocParams As PatternParams

#End Region

#End Region

    ''' <summary>
    ''' Next RowID to hand out. It is loaded from Doc.MaxRowId, raised by one per added row, and
    ''' written back in FillDocument. For example, with MaxRowId 5, adding two rows gives them IDs 5
    ''' and 6 and leaves 7 here.
    ''' </summary>
    Private maxRowId As Integer

    ''' <summary>
    ''' Also used as the title of the party-reset messages in the department and responsible-person
    ''' handlers.
    ''' </summary>
    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return QuataVik.Accountant.BusinessObjects.Resources.Resources.DocQWOff
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "ShortLifeItems_Documents_WriteOff"
        End Get
    End Property

    ''' <summary>
    ''' Builds every control once; the document-specific values are filled later by OnNew, OnEdit or
    ''' OnView.
    ''' </summary>
    Protected Overrides Sub ConstructUI()

        MyBase.ConstructUI()

        ' Must precede the IsEnabled lines below, because the journal and jump buttons are created
        ' only inside AddItemsToRibbon.
        AddItemsToRibbon()

        ' An unsaved document has no stored record for the journal report or jump to open, so both
        ' actions start disabled.
        If Not Doc.StoredInDb Then
            BarButtonQWOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        ' Only the date and the number share this horizontal group; the controls added with a
        ' Nothing parent go to the window's default layout.
        Dim MainLayOut As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")

        DC_Date = AddDateControl(MainLayOut, CoreResources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)

        ' The magic button refills the number with the next suggested value through
        ' BE_DocNum_MagicClick.
        BE_DocNum = AddButtonEditControl(MainLayOut, CoreResources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = CoreResources.DocNextNumbers

        ' Choosing a department triggers DD_Department_EditValueChanged, which also fills the
        ' responsible person from the department's cache row.
        DD_Department = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAWhereabouts, True, New Directories.FADepartmentsListDataView(True), False, HorizontalAlignment.Stretch)

        DD_ResponsePerson = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPersonInCharge, True, New Directories.EmployeesDataView(True, "", True), False, HorizontalAlignment.Stretch)

        ' A count of 1 adds only the first analytic group and a count of 2 adds both.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView, False, HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView, False, HorizontalAlignment.Left)
            End If
        End If

        Dim MainTC As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
        Dim GeneralGroup As LayoutGroup = AddTabedGroup(MainTC, QuataVik.Core.Resources.General, "")
        Dim _lst As List(Of CodeCaptionPairsRow) = BOS.Cache.CodeCaptionCache("STDCOMM").GetList()
        CB_Comment = AddComboBoxControl(GeneralGroup, QuataVik.Core.Resources.Comment, 255, False, (From row As CodeCaptionPairsRow In _lst Select row.Caption), HorizontalAlignment.Stretch)

        QWOffGrid = AddGrid(GeneralGroup, QuataVik.Accountant.BusinessObjects.Resources.Resources.QWLIST, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
        With QWOffGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            QWOffTableView = .View
            ' Clicking this column's drop-down opens an availability browser in
            ' QWOffGrid_ClickDropDown, filtered by the header date, department and responsible
            ' person.
            MTCodeColumn = .AddDropDownColumn("MTCode", CoreResources.Code, New Directories.MaterialsDataView(False, True, False), True, True)
            MTCodeColumn.Width = 125

            Dim MTNameColumn As DocumentGridColumn = .AddStringColumn("MTName", CoreResources.Name, 200, True)
            MTNameColumn.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            MTNameColumn.Width = 225

            Dim UnitColumn As DocumentGridColumn = .AddStringColumn("UnitBrief", CoreResources.Unit, 6, True)
            UnitColumn.AllowEditing = DevExpress.Utils.DefaultBoolean.False

            ' Quantity is edited directly; a change may discard the selected parties, as handled
            ' in QWOffTableView_CellValueChanged.
            QuantityColumn = .AddNumberColumn("Quantity", CoreResources.Quantity, 14, 4, False, False, True, False)

            ' Sum is not editable. It is filled only from the party selection dialog totals and
            ' reset to zero whenever parties are discarded.
            SummaColumn = .AddNumberColumn("Summa", CoreResources.Summa, 16, 2, False, True, True, False)
            SummaColumn.AllowEditing = DevExpress.Utils.DefaultBoolean.False

            ' Text entry is disabled, so the party method changes only through its button, which
            ' opens QWSelectPartyWindow in QWOffGrid_ClickDropDown.
            Dim PartyColumn As DocumentGridColumn = .AddDropDownColumn("PartyMethod", CoreResources.Party, 19)
            CType(PartyColumn.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
        End With
        ' Starts empty; LoadDataToControls fills it and binds it as the grid's ItemsSource.
        QWOffList = New BindingList(Of QWOff.QWOffSpecificationRow)

        Dim TransactionsGroup As LayoutGroup = AddTabedGroup(MainTC, QuataVik.Accountant.BusinessObjects.Resources.Resources.Transactions, "")

        GLE_Entries = AddEntriesControl(TransactionsGroup, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' Starts with the current date; DC_Date_EditValueChanged replaces it with the document
        ' date once one is valid.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, BOS.NCC)
        GLE_Entries.DocParams = DocParams

        MinWidth = SizeCalculator.Width(750)
        MinHeight = SizeCalculator.Height(400)

        ' Names the stored window settings; RestoreSettings falls back to 1030 by 550 when none
        ' are saved.
        RegistryKey = DocumentType.QWOffDoc.ToString

        RestoreSettings(1030, 550)
    End Sub

    ''' <summary>
    ''' Loads the new Doc first and then overwrites the date and number, because LoadDataToControls
    ''' would otherwise replace these defaults with the document's empty values.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)

        LoadDataToControls()

        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate

        SetNextDocumentNumber()

    End Sub

    ''' <summary>
    ''' Prepares the window for another new document after a save. Doc is replaced before the base
    ''' call so the base works on the fresh object.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()

        Doc = New QWOff(BOS)

        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()

        ' The rows still belong to the previous, stored document, so they are dropped and the grid
        ' shows an empty list.
        QWOffList.Clear()

        ' Passing False unlocks the header and grid that may have been locked for a stored
        ' document.
        SetReadOnlyOnEditOnNewAfterSave(False)

        'Only after call onNew()
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
        ' Clears the selected entry pattern so the next document does not reuse the previous one.
        GLE_Entries.cmbPatterns.Code = ""

        BarButtonQWOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Loads the stored document and locks editing unless it is a draft or deleted; the party
    ''' column stays usable even then.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()

        LoadDataToControls()

        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)

        ' The number field receives focus when the window is activated.
        SetFocusOnActivation = BE_DocNum

        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Loads the document and makes every header control and the grid read-only.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()

        LoadDataToControls()

        BE_DocNum.IsReadOnly = True

        DC_Date.IsReadOnly = True
        DD_Department.IsReadOnly = True
        DD_ResponsePerson.IsReadOnly = True

        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True

            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If

        CB_Comment.IsReadOnly = True

        With QWOffGrid
            .IsReadOnly = True
            .AllowAdd = False
            .AllowEdit = False
            .AllowDelete = False
            .AllowDublicate = False
            .AllowMoveUp = False
            .AllowMoveDown = False

            ' The party column is deliberately left not read-only, with text entry off, so its
            ' button can still open the party window; ClickDropDown passes the document state to
            ' that window.
            With .Grid.Columns("PartyMethod")
                .ReadOnly = False
                CType(.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
            End With
        End With

        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies every Doc field into the controls. The specification rows are added to QWOffList as
    ''' the same objects held by Doc.QWList, so grid edits act on those objects directly.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc

            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate

            DD_Department.Code = .Department
            DD_ResponsePerson.Code = .ResponsePersonCode

            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1

                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If

            CB_Comment.EditValue = .Comment

            ' List
            maxRowId = .MaxRowId
            ' Clearing first keeps repeated loads from duplicating rows.
            QWOffList.Clear()

            For Each _row As QWOff.QWOffSpecificationRow In .QWList
                QWOffList.Add(_row)
            Next
            QWOffGrid.ItemsSource = QWOffList

            Dim _list As New List(Of EntriesEngine.EntriesRow)
            ' Each stored entry is passed through Clone(Doc), and the resulting list is given to
            ' the entries control.
            For Each _row As EntriesEngine.EntriesRow In .GetStoredEntriesList
                _list.Add(_row.Clone(Doc))
            Next

            GLE_Entries.EntriesRows = _list

        End With

    End Sub

    ''' <summary>
    ''' With True, the date, department, person and every grid column are locked and row add, edit,
    ''' delete, duplicate and move are disabled; with False, all of these are opened.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)

        DC_Date.IsReadOnly = OnEdit
        DD_Department.IsReadOnly = OnEdit
        DD_ResponsePerson.IsReadOnly = OnEdit

        With QWOffGrid

            For Each _column As GridColumn In .Grid.Columns
                _column.ReadOnly = OnEdit
            Next

            .AllowAdd = Not OnEdit
            .AllowEdit = Not OnEdit
            .AllowDelete = Not OnEdit
            .AllowDublicate = Not OnEdit
            .AllowMoveUp = Not OnEdit
            .AllowMoveDown = Not OnEdit

            ' Runs after the column loop on purpose, because that loop would otherwise leave the
            ' party column read-only and block the party dialog.
            With .Grid.Columns("PartyMethod")
                .ReadOnly = False
                CType(.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
            End With

        End With

    End Sub

    ''' <summary>
    ''' Takes the suggested number from BOS.Params.QWOffNumber; AfterStore moves that value forward
    ''' once it is used.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params.QWOffNumber
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick

        SetNextDocumentNumber()

        ' Selects the inserted number so the user can type over it at once.
        BE_DocNum.SelectAll()

    End Sub

    ''' <summary>
    ''' Only a valid, non-empty date reaches DocParams; otherwise the previous parameter date stays.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If Me.DC_Date.DoValidate Then
            If Me.DC_Date.EditValue.HasValue Then
                Me.DocParams.ParamDate = Me.DC_Date.EditValue.Value
            End If
        End If
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        Me.DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        Me.DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' Handles a department change in two steps: it fills the responsible person, then discards
    ''' party selections.
    ''' </summary>
    Private Sub DD_Department_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Department.EditValueChanged

        ' Uses the department cache row's employee code as the responsible person. That assignment
        ' raises DD_ResponsePerson_EditValueChanged when the code differs.
        If Not String.IsNullOrWhiteSpace(DD_Department.Code) Then
            Dim dpRow As FADepartmentsCacheRow
            dpRow = BOS.Cache.FADepartments.GetFADepartmentByCode(DD_Department.Code, True, True)

            If dpRow IsNot Nothing Then
                DD_ResponsePerson.Code = dpRow.EmplCode
            End If
        End If

        ' Old and new values are compared after RTrim, and RTrim turns Nothing into an empty
        ' string. So "D1 " to "D1", or Nothing to "", counts as no change and keeps the rows.
        If QWOffList.Count > 0 AndAlso RTrim(CType(e.NewValue, String)) <> RTrim(CType(e.OldValue, String)) Then
            ' The message is shown at most once, and only if some row has a party method other
            ' than automatic selection.
            For Each _row As QWOff.QWOffSpecificationRow In QWOffList
                If _row.PartyMethod <> QuataVik.Core.Resources.AutoSelection Then
                    MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.PartiesValuesChanged, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAWhereabouts), Caption, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit For
                End If
            Next
            ' Parties are tied to the department, so every row goes back to automatic selection
            ' with a zero sum.
            For indx As Integer = 0 To QWOffList.Count - 1
                QWOffList(indx).PartyMethod = QuataVik.Core.Resources.AutoSelection
                QWOffList(indx).Summa = 0.0D
                ' The row handle is looked up from the list index because the grid's display order
                ' can differ from the list order.
                Dim rowh As Integer = QWOffGrid.Grid.GetRowHandleByListIndex(indx)
                QWOffGrid.Grid.RefreshRow(rowh)
            Next
            Doc.QWExpDocSelectedPartiesList.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Before a row is removed, its entries in the selected parties list are removed using a
    ''' predicate built from the row's RowID, so none remain for a RowID that no longer exists.
    ''' </summary>
    Private Sub QWOffGrid_DeletingRow(sender As Object, e As DocumentGridDeletingRowEventArgs) Handles QWOffGrid.DeletingRow
        Dim _row As QWOff.QWOffSpecificationRow = CType(QWOffGrid.Grid.GetRow(e.rowHandle), QWOff.QWOffSpecificationRow)
        If _row IsNot Nothing Then
            Dim _mtpredicate As New Engines.MTRowFindPredicate(_row.RowID)
            Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf _mtpredicate.FindGridRowInList)
        End If

    End Sub

    Private Sub QWOffGrid_MovingRowUp(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles QWOffGrid.MovingRowUp
        ' The move turns e.rowHandle and its neighbour into list indexes, and is made only when
        ' the grid shows exactly the rows of QWOffList. When the visible count differs, the move
        ' is skipped.
        If QWOffTableView.Grid.VisibleRowCount <> QWOffList.Count Then
            Exit Sub
        End If
        Dim _row As QWOff.QWOffSpecificationRow = CType(QWOffGrid.Grid.GetRow(e.rowHandle), QWOff.QWOffSpecificationRow)
        If _row IsNot Nothing Then
            Dim listIndex As Integer = QWOffGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
            ' For example, with list A, B, C shown unsorted and handle 2 moving up, listIndex is 2
            ' and targetIndex is 1. Removing C and inserting it at 1 gives A, C, B.
            Dim targetIndex As Integer = QWOffGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
            QWOffList.RemoveAt(listIndex)
            QWOffList.Insert(targetIndex, _row)
        End If
    End Sub

    ''' <summary>
    ''' Same rule as moving up. The row handles are turned into positions in QWOffList.
    ''' </summary>
    Private Sub QWOffGrid_MovingRowDown(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles QWOffGrid.MovingRowDown
        If QWOffTableView.Grid.VisibleRowCount <> QWOffList.Count Then
            Exit Sub
        End If
        Dim _row As QWOff.QWOffSpecificationRow = CType(QWOffGrid.Grid.GetRow(e.rowHandle), QWOff.QWOffSpecificationRow)
        If _row IsNot Nothing Then
            Dim listIndex As Integer = QWOffGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
            ' For example, with list A, B, C and handle 0 moving down, listIndex is 0 and
            ' targetIndex is 1. Removing A leaves B, C, and inserting A at 1 gives B, A, C.
            Dim targetIndex As Integer = QWOffGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
            QWOffList.RemoveAt(listIndex)
            QWOffList.Insert(targetIndex, _row)
        End If
    End Sub

    ''' <summary>
    ''' Each validator throws ASException when its field is empty, which ends the handler before any
    ''' row is added.
    ''' </summary>
    Private Sub QWOffGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles QWOffGrid.AddingRow
        ValidateEmptyDate()
        ValidateEmptyDepartment()
        ValidateEmptyResponsePerson()

        Dim _row As New QWOff.QWOffSpecificationRow(Doc)
        _row.PartyMethod = QuataVik.Core.Resources.AutoSelection
        ' The new row takes the current maxRowId as its RowID, so its party entries never collide
        ' with another row's.
        _row.RowID = maxRowId
        QWOffList.Add(_row)

        maxRowId += 1
        ' Tells the grid that the new row sits at the end of the list.
        e.rowNumber = QWOffList.Count - 1
    End Sub

    ''' <summary>
    ''' Copies the source row into a new row through Clone. The copy gets its own RowID and
    ''' automatic party selection, so it does not share the source row's selected parties.
    ''' </summary>
    Private Sub QWOffGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles QWOffGrid.DublicatingRow
        Dim _row1 As QWOff.QWOffSpecificationRow = CType(QWOffGrid.Grid.GetRow(e.rowHandle), QWOff.QWOffSpecificationRow)
        If _row1 IsNot Nothing Then

            Dim NR As New QWOff.QWOffSpecificationRow(Doc)

            _row1.Clone(NR)
            NR.PartyMethod = QuataVik.Core.Resources.AutoSelection
            NR.RowID = maxRowId
            QWOffList.Add(NR)

            maxRowId += 1
            e.newRowNumber = QWOffList.Count - 1
        End If
    End Sub

    Private Sub QWOffGrid_AddingRowWithDialog(sender As Object, e As DocumentGridAddingRowEventArgs) Handles QWOffGrid.AddingRowWithDialog
        ValidateEmptyDate()
        ValidateEmptyDepartment()
        ValidateEmptyResponsePerson()
        ' The dialog receives maxRowId, QWOffList and the grid, and adds rows itself; AddedRows
        ' reports how many RowIDs it used, so the counter advances by exactly that amount.
        Dim wnd As MTQWSelectPartyWindow = New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, DD_Department.Code, DD_ResponsePerson.Code, maxRowId, QWOffList, QWOffGrid, Nothing)
        wnd.ShowDialog()
        Dim inc As Integer = wnd.AddedRows
        If inc <> 0 Then
            maxRowId += inc
            QWOffGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Works like the dialog add, but passes the selected row to the dialog as its starting point.
    ''' </summary>
    Private Sub QWOffGrid_DublicatingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles QWOffGrid.DublicatingRowWithDialog
        Dim _row As QWOff.QWOffSpecificationRow = CType(QWOffGrid.Grid.GetRow(e.rowHandle), QWOff.QWOffSpecificationRow)
        If _row IsNot Nothing Then
            ValidateEmptyDate()
            ValidateEmptyDepartment()
            ValidateEmptyResponsePerson()
            Dim wnd As MTQWSelectPartyWindow
            wnd = New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, DD_Department.Code, DD_ResponsePerson.Code, maxRowId, QWOffList, QWOffGrid, _row)
            wnd.ShowDialog()
            Dim inc As Integer = wnd.AddedRows
            If inc <> 0 Then
                maxRowId += inc
                QWOffGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the row dialog in edit or view mode depending on AllowEdit. The dialog result goes
    ''' back to the grid through the ByRef Result, and the grid refreshes only after a confirmed
    ''' edit.
    ''' </summary>
    Private Sub QWOffGrid_EditingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs, AllowEdit As Boolean, ByRef Result As Boolean) Handles QWOffGrid.EditingRowWithDialog
        Dim _row As QWOff.QWOffSpecificationRow = CType(QWOffGrid.Grid.GetRow(e.rowHandle), QWOff.QWOffSpecificationRow)
        If _row IsNot Nothing Then
            ValidateEmptyDate()
            ValidateEmptyDepartment()
            ValidateEmptyResponsePerson()
            Dim wnd As MTQWSelectPartyWindow
            If AllowEdit Then
                wnd = New MTQWSelectPartyWindow(DialogWindowMode.EditMode, Me, DC_Date.EditValue.Value, DD_Department.Code, DD_ResponsePerson.Code, maxRowId, QWOffList, QWOffGrid, _row)
            Else
                wnd = New MTQWSelectPartyWindow(DialogWindowMode.ViewMode, Me, DC_Date.EditValue.Value, DD_Department.Code, DD_ResponsePerson.Code, maxRowId, QWOffList, QWOffGrid, _row)
            End If
            Result = wnd.ShowDialog()
            If AllowEdit Then
                If Result Then
                    QWOffGrid.Grid.RefreshData()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each of these three validators moves focus to the offending control before throwing, so the
    ''' user lands on the field to fill.
    ''' </summary>
    Private Sub ValidateEmptyDate()
        If Not Me.DC_Date.DoValidate Then
            SetFocus(Me.DC_Date, True)
            Throw New ASException(CoreResources.ValidateEmptyDate)
        End If
    End Sub

    Private Sub ValidateEmptyDepartment()
        If String.IsNullOrWhiteSpace(DD_Department.Code) Then
            SetFocus(DD_Department, True)
            Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.EmptyDepartment)
        End If
    End Sub

    Private Sub ValidateEmptyResponsePerson()
        If String.IsNullOrWhiteSpace(DD_ResponsePerson.Code) Then
            SetFocus(DD_ResponsePerson, True)
            Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.EmptyResponsePerson)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes row fields after a cell edit, but only for the material code and quantity
    ''' columns.
    ''' </summary>
    Private Sub QWOffTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles QWOffTableView.CellValueChanged
        Dim Row As QWOff.QWOffSpecificationRow = CType(QWOffGrid.Grid.GetRow(e.RowHandle), QWOff.QWOffSpecificationRow)
        With Row
            If e.Column Is MTCodeColumn Then
                Try
                    Dim _mtpredicate As New Engines.MTRowFindPredicate(.RowID)
                    ' An empty code clears the material data and sum, drops the row's parties and
                    ' restores automatic selection.
                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                        Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf _mtpredicate.FindGridRowInList)
                        .MTID = -1
                        .MTName = ""
                        .UnitBrief = ""
                        .UnitFraction = False
                        .Summa = 0.0D
                        .ExpenseMethod = ""
                        .PartyMethod = QuataVik.Core.Resources.AutoSelection
                    Else
                        ' Replacing one nonempty code with a different one drops the parties
                        ' picked for the old material here. Any that remain, as when the same code
                        ' is retyped, are dropped below with the reset to automatic selection.
                        If e.OldValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.OldValue.ToString) AndAlso e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                            Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf _mtpredicate.FindGridRowInList)
                            .Summa = 0.0D
                            .PartyMethod = QuataVik.Core.Resources.AutoSelection
                        End If
                        ' Looks for another row with exactly the same code (no trimming). Any
                        ' answer other than No keeps the duplicate and continues; No clears the
                        ' code and leaves before the material is looked up.
                        Dim val As String = e.Value.ToString
                        For Each _row As QWOff.QWOffSpecificationRow In QWOffList
                            If Not Row Is Nothing AndAlso Row IsNot _row AndAlso val = _row.MTCode Then
                                If MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MTCodeRepeatedInList, val), QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) <> MessageBoxResult.No Then
                                    Exit For
                                End If
                                .MTCode = ""
                                QWOffGrid.Grid.RefreshData()
                                Exit Sub
                            End If
                        Next
                        ' Loads the material by code to fill identity, name, unit, fraction flag
                        ' and expense method.
                        Dim mtr As New Material(BOS, val)
                        .MTID = mtr.MTID
                        .MTName = mtr.Caption
                        .UnitBrief = mtr.UnitBrief
                        .UnitFraction = mtr.UnitFraction
                        .ExpenseMethod = mtr.ExpenseMethod
                        Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf _mtpredicate.FindGridRowInList)
                        .Summa = 0.0D
                        .PartyMethod = QuataVik.Core.Resources.AutoSelection
                    End If
                Catch ex As Exception
                    .MTID = -1
                    .MTName = ""
                    .UnitBrief = ""
                    .UnitFraction = False
                    .Quantity = 0.0D
                    .Summa = 0.0D
                    .PartyMethod = QuataVik.Core.Resources.AutoSelection
                    Settings.ErrorHandler(ex)
                End Try
            ElseIf e.Column Is QuantityColumn Then
                ' Applies only when the quantity really changes from a nonzero value on a row
                ' whose parties were selected manually. For example, 10 to 12 discards the parties
                ' and zeroes the sum, while 0 to 5 changes nothing else.
                If CDec(e.OldValue) <> CDec(e.Value) AndAlso CDec(e.OldValue) <> 0D AndAlso Row.PartyMethod = QuataVik.Core.Resources.PartySelected Then
                    MessageBox.Show(QuataVik.Accountant.BusinessObjects.Resources.Resources.ForRowSelectedParties, QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                    Dim _mtpredicate As New Engines.MTRowFindPredicate(.RowID)
                    Doc.QWExpDocSelectedPartiesList.RemoveAll(AddressOf _mtpredicate.FindGridRowInList)
                    .PartyMethod = QuataVik.Core.Resources.AutoSelection
                    .Summa = 0.0D
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Serves two drop-downs: the material code picks from an availability browser, and the party
    ''' button opens the party selection window. Any exception, including the validation errors
    ''' below, is passed to Settings.ErrorHandler instead of propagating.
    ''' </summary>
    Private Sub QWOffGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles QWOffGrid.ClickDropDown
        Try
            If e.column Is MTCodeColumn Then
                'Open modal browser for selecting  material code
                Dim dv As IDataView = New Reports.QWAvailabilityListDataView(DC_Date.EditValue.Value, DD_Department.Code, DD_ResponsePerson.Code)
                Dim browser As ModalBrowser = New ModalBrowser(dv, False)
                browser.LookUpValue = e.value
                browser.Owner = e.Owner
                browser.Left = e.Left
                browser.Top = e.Top
                ' Only a confirmed selection sets e.newValue, taken as the data view's value
                ' member at the selected index.
                If browser.Show(False) Then e.newValue = dv.ValueMember(browser.SelectedRowIndex)
            Else
                Dim _row As QWOff.QWOffSpecificationRow = CType(QWOffGrid.Grid.GetRow(e.rowHandle), QWOff.QWOffSpecificationRow)
                If _row Is Nothing Then Exit Sub

                'calculation of equipment spending 
                If Not DC_Date.DoValidate Then Throw New ASException(CoreResources.ValidateEmptyDate)
                If String.IsNullOrWhiteSpace(_row.MTCode) Then Throw New ASException(CoreResources.ValidateEmptyCode)
                If String.IsNullOrWhiteSpace(DD_Department.Code) Then Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.EmptyDepartment)
                If String.IsNullOrWhiteSpace(DD_ResponsePerson.Code) Then Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.EmptyResponsePerson)
                ' The last argument is 2 for a stored document that is not a draft or deleted, and
                ' 1 otherwise.
                Dim wnd As New QWSelectPartyWindow(DD_Department.Code, DD_ResponsePerson.Code, DC_Date.EditValue.Value, _row.MTCode, _row.ExpenseMethod, _row.UnitBrief, _row.Quantity, _row.RowID, IIf(Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted, 2, 1))
                ' The dialog works on the document's selected parties list and hands its result
                ' back only when confirmed.
                wnd.QWExpDocSelectedPartiesList = Doc.QWExpDocSelectedPartiesList
                wnd.load()
                wnd.Owner = Me
                If wnd.ShowDialog Then
                    Doc.QWExpDocSelectedPartiesList = wnd.QWExpDocSelectedPartiesList
                    ' An empty party method from the dialog leaves the row unchanged. Otherwise
                    ' the material is reloaded and the quantity and sum are taken from the
                    ' dialog's totals.
                    If wnd.PartyMethod <> "" Then
                        Dim mtr As New Material(BOS, _row.MTCode)
                        _row.MTID = mtr.MTID
                        _row.MTName = mtr.Caption
                        _row.UnitBrief = mtr.UnitBrief
                        _row.UnitFraction = mtr.UnitFraction
                        _row.ExpenseMethod = mtr.ExpenseMethod
                        _row.Quantity = wnd.TotalExpQty
                        _row.Summa = wnd.TotalExpSumm
                        _row.PartyMethod = wnd.PartyMethod
                        _row.ValidateWithoutResponse()
                        QWOffGrid.Grid.RefreshRow(e.rowHandle)
                    End If
                End If
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same reset rule as the department handler. Parties depend on the responsible
    ''' person, so a real change returns every row to automatic selection with a zero sum and clears
    ''' the selected parties.
    ''' </summary>
    Private Sub DD_ResponsePerson_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_ResponsePerson.EditValueChanged
        If QWOffList.Count > 0 AndAlso RTrim(CType(e.NewValue, String)) <> RTrim(CType(e.OldValue, String)) Then
            For Each _row As QWOff.QWOffSpecificationRow In QWOffList
                If _row.PartyMethod <> QuataVik.Core.Resources.AutoSelection Then
                    MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.PartiesValuesChanged, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPersonInCharge), Caption, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit For
                End If
            Next
            For indx As Integer = 0 To QWOffList.Count - 1
                QWOffList(indx).PartyMethod = QuataVik.Core.Resources.AutoSelection
                QWOffList(indx).Summa = 0.0D
                Dim rowh As Integer = QWOffGrid.Grid.GetRowHandleByListIndex(indx)
                QWOffGrid.Grid.RefreshRow(rowh)
            Next
            Doc.QWExpDocSelectedPartiesList.Clear()
        End If
    End Sub

#Region "Printing"

    ''' <summary>
    ''' A document that is unsaved, a draft or deleted has EmplIDRespIn set to -1 before the preview
    ''' is produced.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(ByVal template As QuataVik.Core.Directories.PrintTemplate, ByVal mode As PrintMode)
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then
            Doc.EmplIDRespIn = -1
        End If

        modDocumentWindow.PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Both template lookups use the "D" template cache, filtered to this document type.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.QWOffDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.QWOffDoc, "")
    End Function

#End Region

#Region "Journal"

    ''' <summary>
    ''' The journal and jump buttons are always created, so other methods can set IsEnabled on them.
    ''' They are linked into the ribbon only when the user is allowed the matching operation; the
    ''' journals submenu is added to the bar manager and the toolbar in every case.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()

        BarSubItemJournals = New BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonQWOperJournal = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.ShortLifeItemsSS, NavigationBarCommands.QWOperationsJournal, True) Then
            With BarButtonQWOperJournal
                .Content = QuataVik.Accountant.BusinessObjects.Resources.Resources.QWOperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonQWOperJournal.CreateLink)
            Dim journalLink As BarItemLink = BarButtonQWOperJournal.CreateLink
            ' Replace is the merge behaviour of this link when ribbons are merged.
            journalLink.MergeType = DevExpress.Xpf.Bars.BarItemMergeType.Replace
            Me.BarSubItemJournals.ItemLinks.Add(journalLink)
        End If

        BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = CoreResources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If

        BarManager.Items.Add(BarSubItemJournals)

        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)
    End Sub

    Private Sub BarButtonQWOperJournal_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonQWOperJournal.ItemClick
        modDocumentWindow.ShowDocReportByISN(NavigationBarCommands.QWOperationsJournal, Doc, False)
    End Sub

    ''' <summary>
    ''' The journal opens on a date range that begins and ends on the document date.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        modDocumentWindow.JumpToDocInJournal(Doc.ISN, DocumentType.QWOffDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

#Region "Transactions"

    ''' <summary>
    ''' Copies the controls into Doc before storing. A missing date becomes Date.MinValue.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)

        With Doc
            .DocNum = Me.BE_DocNum.Text
            If Me.DC_Date.EditValue.HasValue Then
                .DocDate = Me.DC_Date.EditValue.Value
            Else
                .DocDate = Date.MinValue
            End If
            .Department = Me.DD_Department.Code
            .ResponsePersonCode = Me.DD_ResponsePerson.Code

            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = Me.DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = Me.DD_AnalyticGroup2.Code
                End If
            End If
            .Comment = CB_Comment.Text

            ' List
            .MaxRowId = maxRowId
            ' The list is rebuilt from QWOffList, so the order produced by row moves is the order
            ' stored.
            .QWList.Clear()

            For Each _row As QWOff.QWOffSpecificationRow In QWOffList
                .QWList.Add(_row)
            Next

            ' Entries
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()

                For Each _GridRow As EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(_GridRow)
                Next
            Else
                sr.RegenerateEntries = True
            End If

        End With

    End Sub

    ''' <summary>
    ''' Runs after a successful store to advance the number counter, refresh history and the list
    ''' panel, and enable the journal actions.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc

            ' The counter moves only when the saved number equals the suggested one after
            ' trimming. For example, with a suggested "00012" and a saved "00012", the counter
            ' takes .DocNum.NextDocNum; a typed "00050" leaves it unchanged.
            If BOS.Params.QWOffNumber.Trim = .DocNum.Trim Then
                BOS.Params.QWOffNumber = .DocNum.NextDocNum(DocumentType.QWOffDoc)
            End If

            WriteInHistory()

            Dim Pnl As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            ' The panel found by dvpID, if open, is refreshed for this document's ISN.
            If Pnl IsNot Nothing Then Pnl.Update(.ISN, True)
        End With

        ' The document now exists in the database, so the journal and jump actions become
        ' available.
        BarButtonQWOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates the entries without storing the document and reloads the control only when that
    ''' succeeded.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    ''' <summary>
    ''' Assigns the document's stored entries directly, unlike LoadDataToControls, which passes each
    ''' one through Clone.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

#End Region

    ''' <summary>
    ''' Returns the control that matches a given name; names not listed give Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Control
        Select Case name
            Case "Date" : Return DC_Date
            Case "AnalyticGroup1" : Return DD_AnalyticGroup1
            Case "AnalyticGroup2" : Return DD_AnalyticGroup2
            Case "QWList" : Return QWOffGrid
            Case "EntriesEngine" : Return GLE_Entries
            Case Else : Return Nothing
        End Select
    End Function

    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

End Class
