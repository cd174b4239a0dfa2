' Edits, views and stores a document that writes materials off from a storage, where each row
' names a material, a quantity, a sum and how its lots are chosen. ConstructUI builds the header,
' a row grid bound to MTExpensesList and an entries tab. OnNew, OnEdit and OnView load Doc into
' the controls. FillDocument copies them back before a store, and AfterStore then advances the
' number counter. Grid handlers add, copy, edit, move and delete rows, and maxRowId is the source
' of their row ids. Chosen lots live in the document's selected-parties list, found by row id, so
' a change of storage, code or quantity that voids a choice also drops those lots and resets the
' row to automatic selection.
Imports System.ComponentModel

''' <summary>
''' Doc, Ribbon, BarManager and the store and print helpers used below come from the generic base
''' window; this class supplies the controls and the row rules for this document type.
''' </summary>
Public Class MTExpenseWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.MTExpense)

#Region "Controls"
    Private WithEvents BE_DocNum As Core.UI.ButtonEditExt
    Private WithEvents DC_Date As Core.UI.DateEditControl
    Private WithEvents DD_Storage As Core.UI.DropDownControl
    ''' <summary>
    ''' Expense account picker; it has no handled events, so it is only set on load and read when
    ''' the document is filled for storing.
    ''' </summary>
    Private DD_ExpenseSyntAcc As Core.UI.DropDownControl
    ''' <summary>
    ''' The analytic pickers are created only for a nonzero analytic count, and every later use
    ''' repeats the same count check, because with a count of 0 both stay Nothing.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As Core.UI.DropDownControl
    Private WithEvents DD_AnalyticGroup2 As Core.UI.DropDownControl
    Private CB_Comment As Core.UI.ComboBoxEditExt

    Private WithEvents MTExpenseGrid As Core.UI.DocumentGridControl
    Private WithEvents MTExpenseTableView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Binding source of the grid and working copy of the rows: it is filled from Doc.MTList on
    ''' load and copied back in FillDocument, so its order becomes the stored row order.
    ''' </summary>
    Private MTExpensesList As BindingList(Of BusinessObjects.MTExpense.MTExpenseSpecificationRow)
    Private MTCodeCol As Core.UI.DocumentGridColumn
    Private QuantityCol As Core.UI.DocumentGridColumn
    Private SummaCol As Core.UI.DocumentGridColumn

    Private TE_Trust As Core.UI.TextEditExt
    Private CB_Mediator As Core.UI.ComboBoxEditExt
    Private TE_Machine As Core.UI.TextEditExt
    Private TE_Chief As Core.UI.TextEditExt
    Private CB_Allower As Core.UI.ComboBoxEditExt
    Private CB_Demand As Core.UI.ComboBoxEditExt

    Private WithEvents BarSubItemJournals As DevExpress.Xpf.Bars.BarSubItem
    Private WithEvents BarButtonMTOperJournal As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem

    Private WithEvents GLE_Entries As EntriesControl
#End Region

    ''' <summary>
    ''' Shared with the entries control; the date and analytic handlers keep it in step with the
    ''' header values.
    ''' </summary>
    Private DocParams As BusinessObjects.PatternParams
    ''' <summary>
    ''' Next row id to hand out. It is loaded from Doc.MaxRowId and written back on store; each row
    ''' added or copied here takes the current value and then raises it by one, e.g. 5 gives a row
    ''' id of 5 and leaves 6, so rows added here get distinct ids for the lot lookups.
    ''' </summary>
    Private maxRowId As Integer

    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return Core.Resources.DocMTExpense
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Warehouse_Documents_WriteOff"
        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()
        ' The journal and jump buttons need a stored document, so an unsaved one starts with them
        ' disabled until AfterStore enables them. AddItemsToRibbon creates both buttons even when
        ' the user's rights hide them, so these lines never meet Nothing.
        If Not Doc.StoredInDb Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim L0 As DevExpress.Xpf.LayoutControl.LayoutGroup
        L0 = AddLayoutGroup(Nothing)

        DC_Date = AddDateControl(L0, Core.Resources.DateWord)
        DC_Date.Margin = New Windows.Thickness(0, 0, 10, 0)

        BE_DocNum = AddButtonEditControl(L0, Core.Resources.DocNumber, , CommonConst.gLenDocNum)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        ' A change of storage fills the demand field and resets every row's lots in
        ' DD_Storage_EditValueChanged.
        DD_Storage = AddDropDownControl(, Core.Resources.Storage, True, New Directories.StoragesDataView)

        Dim TC1 As DevExpress.Xpf.Core.DXTabControl = AddTabControl()

        Dim L1 As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(TC1, Core.Resources.General, "Tab_General")

        ' The expense account list holds leaf accounts only, and includes partner-identified
        ' accounts only when the ShowPartIdentAccounts setting is on.
        DD_ExpenseSyntAcc = AddDropDownControl(L1, BusinessObjects.Resources.Resources.ExpAcc, False, New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, If(Main.BOS.Params.ShowPartIdentAccounts, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", Main.BOS.NCC, False, True))
        ' A nonzero analytic count adds the first group, and a count of 2 adds the second as well.
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1 = AddDropDownControl(L1, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView, False)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(L1, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView, False)
            End If
        End If
        ' The standard comment captions feed the comment, mediator, allower and demand combo
        ' boxes, so all four offer the same list.
        Dim CommentsRows = From row In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList() Select row.Caption
        CB_Comment = AddComboBoxControl(L1, Core.Resources.Comment, 255, False, CommentsRows)

        MTExpenseGrid = AddGrid(L1, BusinessObjects.Resources.Resources.MTLIST)

        With MTExpenseGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True

            MTExpenseTableView = .View

            ' The code column's drop-down is answered in MTExpenseGrid_ClickDropDown by a browser
            ' of stock available at the document date and storage.
            MTCodeCol = .AddDropDownColumn("MTCode", Core.Resources.Code, New Directories.MaterialsDataView(False, True, False))
            MTCodeCol.Width = 125
            ' Name, unit and sum are not typed; they are filled from the material record or from
            ' the lot window.
            With .AddStringColumn("MTName", Core.Resources.Name, 200)
                .AllowEditing = DevExpress.Utils.DefaultBoolean.False
                .Width = 225
            End With

            .AddStringColumn("UnitBrief", Core.Resources.Unit, 6).AllowEditing = DevExpress.Utils.DefaultBoolean.False

            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4)
            SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, , True)
            SummaCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            ' The lot column's text can't be typed; its button opens the lot window, whose result
            ' sets this column, the quantity and the sum.
            CType(.AddDropDownColumn("PartyMethod", Core.Resources.Party, 19, False, DevExpress.Xpf.Editors.GlyphKind.Edit).EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
        End With

        ' Created here but bound to the grid in LoadDataToControls, which OnNew, OnEdit and OnView
        ' all run.
        MTExpensesList = New BindingList(Of BusinessObjects.MTExpense.MTExpenseSpecificationRow)

        Dim L2 As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(TC1, Core.Resources.Additional, "Tab_Additional")

        TE_Trust = AddStringControl(L2, Core.Resources.Trust, False, 6)
        CB_Mediator = AddComboBoxControl(L2, Core.Resources.Mediator, 50, False, CommentsRows)
        TE_Machine = AddStringControl(L2, Core.Resources.Machine, False, 9)
        TE_Chief = AddStringControl(L2, Core.Resources.ChAccPost1, False, 50)
        CB_Allower = AddComboBoxControl(L2, Core.Resources.Allower, 50, False, CommentsRows)
        CB_Demand = AddComboBoxControl(L2, Core.Resources.Demand, 50, False, CommentsRows)

        Dim L5 As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(TC1, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = AddEntriesControl(L5)

        ' Seeded with the current date; the date handler later replaces it with the document date.
        DocParams = New BusinessObjects.PatternParams(Core.UI.Settings.HostingEnvironment().CurrentDate, Main.BOS.NCC)
        GLE_Entries.DocParams = DocParams

        MinWidth = Core.UI.SizeCalculator.Width(620)
        MinHeight = Core.UI.SizeCalculator.Height(250)
        RegistryKey = BusinessObjects.DocumentType.MTExpenseDoc.ToString()
        RestoreSettings(1090, 440)

    End Sub

    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        ' A fresh, empty entries list is set before loading, so no entries from a previous
        ' document show.
        GLE_Entries.EntriesRows = New BindingList(Of BusinessObjects.EntriesEngine.EntriesRow)
        ' Loading the new document first and then setting the date and number means those two show
        ' the current date and the proposed next number instead of the values in Doc.
        LoadDataToControls()
        DC_Date.EditValue = Core.UI.Settings.HostingEnvironment().CurrentDate
        SetNextDocumentNumber()
        ' Defaults apply only while there are no rows: the user's default storage, if one is set,
        ' and the chief accountant's name.
        If MTExpensesList.Count = 0 Then
            Dim storageCode As String = Main.BOS.Params.DefaultStorage(Main.BOS.UserId)
            If Not String.IsNullOrWhiteSpace(storageCode) Then
                DD_Storage.Code = storageCode
            End If
            TE_Chief.EditValue = Main.BOS.Params.ChiefAccountantName
        End If
    End Sub

    Protected Overrides Sub OnNewAfterSave()
        ' Doc is replaced before the base call, so the base and the steps below work on the new
        ' empty document. Here only the number, rows, entries, pattern and journal buttons are
        ' reset; the other header controls keep their values for the next document.
        Doc = New BusinessObjects.MTExpense(Main.BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()

        MTExpensesList.Clear()
        SetReadOnlyOnEditOnNewAfterSave(False)
        GLE_Entries.EntriesRows = New BindingList(Of BusinessObjects.EntriesEngine.EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""
        BarButtonMTOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' Drafts and deleted documents stay fully editable; any other document gets its date,
        ' storage and rows locked, with only the lot column left usable.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        ' View mode locks every control. The one exception is the lot column, which stays
        ' clickable so its button still opens the lot window, while its text remains untypeable.
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_Storage.IsReadOnly = True
        DD_ExpenseSyntAcc.IsReadOnly = True
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CB_Comment.IsReadOnly = True
        With MTExpenseGrid
            .IsReadOnly = True
            .AllowAdd = False
            .AllowEdit = False
            .AllowDelete = False
            .AllowDublicate = False
            .AllowMoveUp = False
            .AllowMoveDown = False

            Dim partyColumn = .Grid.Columns("PartyMethod")
            partyColumn.ReadOnly = False
            CType(partyColumn.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
        End With

        TE_Trust.IsReadOnly = True
        CB_Mediator.IsReadOnly = True
        TE_Machine.IsReadOnly = True
        TE_Chief.IsReadOnly = True
        CB_Allower.IsReadOnly = True
        CB_Demand.IsReadOnly = True

        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies Doc into the controls. The rows are added to the existing bound list rather than
    ''' replacing it, and the row objects are the same ones held in Doc.MTList, so in-grid edits
    ''' change them directly. Entries are cloned against Doc before being shown.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_Storage.Code = .Storage
            DD_ExpenseSyntAcc.Code = .ExpenseSyntAcc
            If .ParamAnalyticsCount Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            CB_Comment.EditValue = .Comment
            Me.maxRowId = .MaxRowId
            MTExpensesList.Clear()
            For Each MT In .MTList
                MTExpensesList.Add(MT)
            Next
            MTExpenseGrid.ItemsSource = MTExpensesList
            TE_Trust.EditValue = .Trust
            CB_Mediator.EditValue = .Mediator
            TE_Machine.EditValue = .Machine
            TE_Chief.EditValue = .Chief
            CB_Allower.EditValue = .Allower
            CB_Demand.EditValue = .Demand
            Dim list As New List(Of BusinessObjects.EntriesEngine.EntriesRow)
            For Each row As BusinessObjects.EntriesEngine.EntriesRow In .GetStoredEntriesList()
                list.Add(row.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = list
        End With
    End Sub

    ''' <summary>
    ''' True locks the date, the storage and every grid column and turns off adding, editing,
    ''' deleting, copying and moving rows; False reverses all of it. Either way the lot column is
    ''' then set back to not read-only with untypeable text, after the loop over all columns, so its
    ''' button keeps working.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_Storage.IsReadOnly = OnEdit
        For Each clmn In MTExpenseGrid.Grid.Columns
            clmn.ReadOnly = OnEdit
        Next
        MTExpenseGrid.AllowAdd = Not OnEdit
        MTExpenseGrid.AllowEdit = Not OnEdit
        MTExpenseGrid.AllowDelete = Not OnEdit
        MTExpenseGrid.AllowDublicate = Not OnEdit
        MTExpenseGrid.AllowMoveUp = Not OnEdit
        MTExpenseGrid.AllowMoveDown = Not OnEdit
        With MTExpenseGrid
            Dim partyColumn = .Grid.Columns("PartyMethod")
            partyColumn.ReadOnly = False
            CType(partyColumn.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
        End With
    End Sub

    Private Sub DC_Date_EditValueChanged(ByVal sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        ' Only a validated date that has a value reaches DocParams; an invalid or cleared date
        ' leaves the last good date in place.
        If DC_Date.DoValidate Then
            If DC_Date.EditValue.HasValue Then
                DocParams.ParamDate = DC_Date.EditValue.Value
            End If
        End If
    End Sub

    Private Sub DD_Storage_EditValueChanged(ByVal sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Storage.EditValueChanged
        ' For an unsaved document, picking a storage copies that storage's responsible person into
        ' the demand field; stored documents keep what they have.
        If Not Doc.StoredInDb AndAlso Not String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            Dim curStorage As BusinessObjects.Directories.StoragesRow = CType(Main.BOS.Cache.Storages.GetStorageByCode(DD_Storage.Code, True), BusinessObjects.Directories.StoragesRow)
            If curStorage IsNot Nothing Then
                CB_Demand.EditValue = curStorage.Response

            End If
        End If

        ' Once rows exist, every row is reset to automatic selection with a zero sum and all lots
        ' are dropped. The user is told only when the trimmed code really changed and at least one
        ' row had a non-automatic lot choice, and the message shows once however many such rows
        ' there are.
        If MTExpensesList.Count > 0 Then
            If RTrim(e.NewValue) <> RTrim(e.OldValue) Then

                For Each tta In MTExpensesList
                    If tta.PartyMethod <> Core.Resources.AutoSelection Then
                        Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.PartiesValuesChanged, Core.Resources.Storage), Caption, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                        Exit For
                    End If
                Next
            End If
            For i As Integer = 0 To MTExpensesList.Count - 1
                MTExpensesList(i).PartyMethod = Core.Resources.AutoSelection
                MTExpensesList(i).Summa = 0
                ' Row handles and list indexes differ when the grid is sorted or filtered, so each
                ' list index is mapped to its handle before the row is refreshed.
                Dim rowHandle As Integer = MTExpenseGrid.Grid.GetRowHandleByListIndex(i)
                MTExpenseGrid.Grid.RefreshRow(rowHandle)
            Next
            Doc.MTExpDocSelectedPartiesList.Clear()
        End If
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' The proposed number comes from the stored counter, which AfterStore advances when that
    ''' number is used.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = Main.BOS.Params.MTExpenseNumber
    End Sub

    Private Sub MTExpenseGrid_AddingRow(sender As Object, args As Core.UI.DocumentGridAddingRowEventArgs) Handles MTExpenseGrid.AddingRow
        ' Rows can be added only after a valid date and a storage are set; the exception moves
        ' focus to the missing field first, and no row is created.
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New Core.ASException(Core.Resources.ValidateEmptyDate)
        End If
        If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            SetFocus(DD_Storage, True)
            Throw New Core.ASException(Core.Resources.ValidateEmptyStorage)
        End If
        ' A new row starts with automatic lot selection and the next row id; rowNumber tells the
        ' grid which list index holds it, which is always the last one.
        Dim row As New BusinessObjects.MTExpense.MTExpenseSpecificationRow(Doc)
        row.PartyMethod = Core.Resources.AutoSelection
        row.RowId = maxRowId
        maxRowId += 1
        MTExpensesList.Add(row)
        args.rowNumber = MTExpensesList.Count - 1
    End Sub

    Private Sub MTExpenseGrid_DublicatingRow(sender As Object, args As Core.UI.DocumentGridDublicatingRowEventArgs) Handles MTExpenseGrid.DublicatingRow
        ' The copy takes the source row's fields but not its lots, so its lot choice and sum are
        ' reset, and it gets a fresh id so its lots stay apart from the source's; it is appended
        ' at the end of the list.
        Dim RowObject As BusinessObjects.MTExpense.MTExpenseSpecificationRow = CType(MTExpenseGrid.Grid.GetRow(args.rowHandle), BusinessObjects.MTExpense.MTExpenseSpecificationRow)
        If RowObject IsNot Nothing Then
            Dim dr As New BusinessObjects.MTExpense.MTExpenseSpecificationRow(Doc)
            RowObject.Clone(dr)
            dr.PartyMethod = Core.Resources.AutoSelection
            dr.Summa = 0
            dr.RowId = maxRowId
            MTExpensesList.Add(dr)
            maxRowId += 1
            args.newRowNumber = MTExpensesList.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' The dialog receives the date, storage, id counter, row list and grid, and reports through
    ''' AddedRows how many rows it added. The counter is raised by that count, e.g. 7 with 3 rows
    ''' added becomes 10, and the grid is refreshed only when the count is nonzero.
    ''' </summary>
    Private Sub MTExpenseGrid_AddingRowWithDialog(sender As Object, args As Core.UI.DocumentGridAddingRowEventArgs) Handles MTExpenseGrid.AddingRowWithDialog
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New Core.ASException(Core.Resources.ValidateEmptyDate)
        End If
        If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            SetFocus(DD_Storage, True)
            Throw New Core.ASException(Core.Resources.ValidateEmptyStorage)
        End If
        Dim MT As New MTQWSelectPartyWindow(Core.UI.DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, DD_Storage.Code, maxRowId, MTExpensesList, MTExpenseGrid, Nothing)
        MT.ShowDialog()
        Dim rowsCount = MT.AddedRows
        If rowsCount Then
            maxRowId += rowsCount
            MTExpenseGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Works like adding with the dialog, but the dialog is given the row being copied; when no row
    ''' sits under the handle, the checks and the dialog are skipped.
    ''' </summary>
    Private Sub MTExpenseGrid_DublicatingRowWithDialog(sender As Object, args As Core.UI.DocumentGridDublicatingRowEventArgs) Handles MTExpenseGrid.DublicatingRowWithDialog
        Dim RowObject As BusinessObjects.MTExpense.MTExpenseSpecificationRow = CType(MTExpenseGrid.Grid.GetRow(args.rowHandle), BusinessObjects.MTExpense.MTExpenseSpecificationRow)
        If RowObject IsNot Nothing Then
            If Not DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New Core.ASException(Core.Resources.ValidateEmptyDate)
            End If
            If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
                SetFocus(DD_Storage, True)
                Throw New Core.ASException(Core.Resources.ValidateEmptyStorage)
            End If
            Dim MT As New MTQWSelectPartyWindow(Core.UI.DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, DD_Storage.Code, maxRowId, MTExpensesList, MTExpenseGrid, RowObject)
            MT.ShowDialog()
            Dim rowsCount = MT.AddedRows
            If rowsCount Then
                maxRowId += rowsCount
                MTExpenseGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the dialog on the row in edit or view mode, depending on AllowEdit, and returns the
    ''' dialog's OK or Cancel through Result; the grid is refreshed only for a confirmed edit.
    ''' </summary>
    Private Sub MTExpenseGrid_EditingRowWithDialog(sender As Object, args As Core.UI.DocumentGridDublicatingRowEventArgs, AllowEdit As Boolean, ByRef Result As Boolean) Handles MTExpenseGrid.EditingRowWithDialog
        Dim RowObject As BusinessObjects.MTExpense.MTExpenseSpecificationRow = CType(MTExpenseGrid.Grid.GetRow(args.rowHandle), BusinessObjects.MTExpense.MTExpenseSpecificationRow)
        If RowObject IsNot Nothing Then
            If Not DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New Core.ASException(Core.Resources.ValidateEmptyDate)
            End If
            If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
                SetFocus(DD_Storage, True)
                Throw New Core.ASException(Core.Resources.ValidateEmptyStorage)
            End If
            Dim MT As New MTQWSelectPartyWindow(If(AllowEdit, Core.UI.DialogWindowMode.EditMode, Core.UI.DialogWindowMode.ViewMode), Me, DC_Date.EditValue.Value, DD_Storage.Code, maxRowId, MTExpensesList, MTExpenseGrid, RowObject)
            Result = MT.ShowDialog().Value
            If AllowEdit Then
                If Result Then
                    MTExpenseGrid.Grid.RefreshData()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles both drop-down columns: the code column opens a stock browser, and the other one,
    ''' lot selection, opens the lot window. Validation failures and other errors go to the error
    ''' handler instead of escaping, unlike in the row-adding handlers.
    ''' </summary>
    Private Sub MTExpenseGrid_ClickDropDown(ByVal sender As Object, ByVal e As Core.UI.DocumentGridClickDropDownEventArgs) Handles MTExpenseGrid.ClickDropDown
        Try
            If e.column Is MTCodeCol Then
                If Not DC_Date.DoValidate Then
                    Throw New Core.ASException(Core.Resources.ValidateEmptyDate)
                End If
                If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
                    Throw New Core.ASException(Core.Resources.ValidateEmptyStorage)
                End If
                ' The browser lists stock available at the date and storage, opens on the current
                ' cell value at the position the grid gave, and on a choice hands the selected
                ' code back through newValue.
                Dim dv As Core.UI.IDataView = New Reports.MTAvailabilityListDataView(DC_Date.EditValue.Value, DD_Storage.Code)
                Dim mb As New Core.UI.ModalBrowser(dv)
                mb.LookUpValue = e.value
                mb.Owner = e.Owner
                mb.Left = e.Left
                mb.Top = e.Top
                If mb.Show Then
                    e.newValue = dv.ValueMember(mb.SelectedRowIndex)
                End If
            Else
                Dim RowObject As BusinessObjects.MTExpense.MTExpenseSpecificationRow = CType(MTExpenseGrid.Grid.GetRow(e.rowHandle), BusinessObjects.MTExpense.MTExpenseSpecificationRow)
                If RowObject Is Nothing Then
                    Exit Sub
                End If

                If Not DC_Date.DoValidate Then
                    Throw New Core.ASException(Core.Resources.ValidateEmptyDate)
                End If
                ' Lots need a material, so a row without a code is refused.
                If String.IsNullOrWhiteSpace(RowObject.MTCode) Then
                    Throw New Core.ASException(Core.Resources.ValidateEmptyCode)
                End If
                If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
                    Throw New Core.ASException(Core.Resources.ValidateEmptyStorage)
                End If
                ' The last argument is 2 for a stored document that is neither draft nor deleted,
                ' and 1 otherwise.
                Dim MTPartyWindow As New MTSelectPartyWindow(DD_Storage.Code, DC_Date.EditValue.Value, RowObject.MTCode, RowObject.ExpenseMethod, RowObject.UnitBrief, RowObject.Quantity, RowObject.RowId, CType(IIf(Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted, 2, 1), Short))
                ' The window works on the document's shared lot list, and on OK its list is put
                ' back into Doc, so the choices for all rows stay in one list.
                MTPartyWindow.MTExpDocSelectedPartiesList = Doc.MTExpDocSelectedPartiesList
                MTPartyWindow.load()
                MTPartyWindow.Owner = Me
                If MTPartyWindow.ShowDialog = True Then
                    Doc.MTExpDocSelectedPartiesList = MTPartyWindow.MTExpDocSelectedPartiesList
                    ' An empty PartyMethod from the window leaves the row unchanged. Otherwise the
                    ' material is reloaded, and the row takes the window's total quantity and sum
                    ' and is revalidated.
                    If MTPartyWindow.PartyMethod <> "" Then
                        Dim mtmaterial As New BusinessObjects.Material(Main.BOS, RowObject.MTCode, False, True)
                        RowObject.MTID = mtmaterial.MTID
                        RowObject.MTName = mtmaterial.Caption
                        RowObject.UnitBrief = mtmaterial.UnitBrief
                        RowObject.UnitFraction = mtmaterial.UnitFraction
                        RowObject.ExpenseMethod = mtmaterial.ExpenseMethod
                        RowObject.Quantity = MTPartyWindow.TotalExpQty
                        RowObject.Summa = MTPartyWindow.TotalExpSumm
                        RowObject.PartyMethod = MTPartyWindow.PartyMethod
                        RowObject.ValidateWithoutResponse()
                        MTExpenseGrid.Grid.RefreshRow(e.rowHandle)
                    End If
                End If
                MTPartyWindow = Nothing
            End If
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub MTExpenseTableView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles MTExpenseTableView.CellValueChanged
        ' Only edits in the code and quantity columns need handling here.
        Dim RowObject As BusinessObjects.MTExpense.MTExpenseSpecificationRow = TryCast(MTExpenseGrid.Grid.GetRow(e.RowHandle), BusinessObjects.MTExpense.MTExpenseSpecificationRow)
        If RowObject Is Nothing Then Exit Sub
        If e.Column Is MTCodeCol Then
            Try
                Dim MTRFP As New BusinessObjects.Engines.MTRowFindPredicate(RowObject.RowId)
                ' A cleared code empties the row's material fields and drops its lots.
                If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                    ClearMaterial(RowObject, MTRFP)
                Else
                    ' Only a real change from one nonblank code to another drops the row's lots. A
                    ' first entry, or one that differs only by surrounding spaces, drops nothing,
                    ' e.g. " A1" to "A1"; the sum and lot choice are reset further down in any
                    ' case.
                    If e.OldValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.OldValue.ToString) AndAlso e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                        Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf MTRFP.FindGridRowInList)
                        RowObject.Summa = 0
                        RowObject.PartyMethod = Core.Resources.AutoSelection
                    End If
                    Dim CodeStr As String = e.Value.ToString
                    ' On a duplicate code, the user is asked once. Yes keeps the duplicate. No
                    ' clears this row's code, lots and material fields and stops without loading the material.
                    For Each MTR In MTExpensesList
                        ' The comparison is exact, so codes that differ only in trailing spaces
                        ' are not treated as repeats.
                        If RowObject IsNot MTR AndAlso CodeStr = MTR.MTCode Then
                            If Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, CodeStr), BusinessObjects.Common.CommonConst.ProgramName, Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.Yes) = Windows.MessageBoxResult.No Then
                                RowObject.MTCode = ""
                                ClearMaterial(RowObject, MTRFP)
                                MTExpenseGrid.Grid.RefreshData()
                                Exit Sub
                            Else
                                Exit For
                            End If
                        End If
                    Next
                    ' If the material lookup or anything else here throws, the catch below blanks
                    ' the row and reports the error.
                    Dim mtmaterial As New BusinessObjects.Material(Main.BOS, CodeStr, False, True)
                    RowObject.MTID = mtmaterial.MTID
                    RowObject.MTName = mtmaterial.Caption
                    RowObject.UnitBrief = mtmaterial.UnitBrief
                    RowObject.UnitFraction = mtmaterial.UnitFraction
                    RowObject.ExpenseMethod = mtmaterial.ExpenseMethod
                    RowObject.Summa = 0
                    RowObject.PartyMethod = Core.Resources.AutoSelection
                End If


            Catch ex As Exception
                ' On failure the row is blanked including its quantity, which ClearMaterial keeps,
                ' while ExpenseMethod is left as it was.
                RowObject.MTName = ""
                RowObject.MTID = -1
                RowObject.UnitBrief = ""
                RowObject.UnitFraction = False
                RowObject.Quantity = 0
                RowObject.Summa = 0
                RowObject.PartyMethod = Core.Resources.AutoSelection
                Core.UI.Settings.ErrorHandler(ex)
            End Try
        ElseIf e.Column Is QuantityCol Then
            ' Changing the quantity of a row with selected lots voids them, e.g. 5 to 3 with
            ' PartySelected drops the row's lots and resets it to automatic selection. A change
            ' from 0, as on first entry, keeps the choice, and rows with any other lot method are
            ' not touched.
            If CDec(e.OldValue) <> CDec(e.Value) AndAlso CDec(e.OldValue) <> 0 AndAlso RowObject.PartyMethod = Core.Resources.PartySelected Then
                Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ForRowSelectedParties, BusinessObjects.Common.CommonConst.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                Dim MTRFP As New BusinessObjects.Engines.MTRowFindPredicate(RowObject.RowId)
                Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf MTRFP.FindGridRowInList)
                RowObject.PartyMethod = Core.Resources.AutoSelection
                RowObject.Summa = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops the row's lots and empties its material fields: for a cleared code, and for a repeated
    ''' code the user refuses.
    ''' </summary>
    Private Sub ClearMaterial(RowObject As BusinessObjects.MTExpense.MTExpenseSpecificationRow, MTRFP As BusinessObjects.Engines.MTRowFindPredicate)
        Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf MTRFP.FindGridRowInList)
        RowObject.MTID = -1
        RowObject.MTName = ""
        RowObject.UnitBrief = ""
        RowObject.UnitFraction = False
        RowObject.ExpenseMethod = ""
        RowObject.Summa = 0
        RowObject.PartyMethod = Core.Resources.AutoSelection
    End Sub

    Private Sub MTExpenseGrid_DeletingRow(sender As Object, args As Core.UI.DocumentGridDeletingRowEventArgs) Handles MTExpenseGrid.DeletingRow
        ' Removes the deleted row's lots so the document's lot list keeps no entries for rows that
        ' no longer exist.
        Dim dr As BusinessObjects.MTExpense.MTExpenseSpecificationRow = TryCast(MTExpenseGrid.Grid.GetRow(args.rowHandle), BusinessObjects.MTExpense.MTExpenseSpecificationRow)
        If dr IsNot Nothing Then
            Dim MTRFP As New BusinessObjects.Engines.MTRowFindPredicate(dr.RowId)
            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf MTRFP.FindGridRowInList)
        End If
    End Sub

    Private Sub MTExpenseGrid_MovingRowUp(sender As Object, args As Core.UI.DocumentGridMovingRowUpOrDownEventArgs) Handles MTExpenseGrid.MovingRowUp
        ' Rows are moved in the list by the list indexes of the row and its displayed neighbour,
        ' which is done only while every list row is visible. With a filter active, nothing is moved here.
        If MTExpenseTableView.Grid.VisibleRowCount = MTExpensesList.Count Then
            ' For example, moving the row at list index 3 up gives a listIndex of 3 and a
            ' targetIndex of 2; removing index 3 leaves the neighbour at 2, and inserting at 2
            ' puts the row before it.
            Dim dr As BusinessObjects.MTExpense.MTExpenseSpecificationRow = CType(MTExpenseGrid.Grid.GetRow(args.rowHandle), BusinessObjects.MTExpense.MTExpenseSpecificationRow)
            If dr IsNot Nothing Then
                Dim listIndex As Integer = MTExpenseGrid.Grid.GetListIndexByRowHandle(args.rowHandle)
                Dim targetIndex As Integer = MTExpenseGrid.Grid.GetListIndexByRowHandle(args.rowHandle - 1)
                MTExpensesList.RemoveAt(listIndex)
                MTExpensesList.Insert(targetIndex, dr)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors moving up under the same full-visibility rule, e.g. the row at index 2 gets
    ''' targetIndex 3; removing index 2 shifts the neighbour to 2, so inserting at 3 places the row
    ''' just after it.
    ''' </summary>
    Private Sub MTExpenseGrid_MovingRowDown(sender As Object, args As Core.UI.DocumentGridMovingRowUpOrDownEventArgs) Handles MTExpenseGrid.MovingRowDown
        If MTExpenseTableView.Grid.VisibleRowCount = MTExpensesList.Count Then
            Dim dr As BusinessObjects.MTExpense.MTExpenseSpecificationRow = CType(MTExpenseGrid.Grid.GetRow(args.rowHandle), BusinessObjects.MTExpense.MTExpenseSpecificationRow)
            If dr IsNot Nothing Then
                Dim listIndex As Integer = MTExpenseGrid.Grid.GetListIndexByRowHandle(args.rowHandle)
                Dim targetIndex As Integer = MTExpenseGrid.Grid.GetListIndexByRowHandle(args.rowHandle + 1)
                MTExpensesList.RemoveAt(listIndex)
                MTExpensesList.Insert(targetIndex, dr)
            End If
        End If
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        ' Keeps the entries' parameters in step with the analytic choice; these handlers fire only
        ' when the controls were created.
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    Protected Overrides Sub onPrintPreview(ByVal template As Core.Directories.PrintTemplate, ByVal mode As Core.UI.PrintMode)
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Printing is allowed for new, unsaved documents as well as stored ones.
    ''' </summary>
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
        ' Templates come from the template cache, filtered to this document type.
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(BusinessObjects.DocumentType.MTExpenseDoc)
    End Function

    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(BusinessObjects.DocumentType.MTExpenseDoc)
    End Function

    ''' <summary>
    ''' Both buttons are always created, so other code can set IsEnabled on them, but each is shown
    ''' only when the user's rights allow it. The journal button gets two links, one in the reports
    ''' group and one with MergeItems in the journals submenu, and the submenu itself is always
    ''' added.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        BarSubItemJournals = New DevExpress.Xpf.Bars.BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Core.UI.Settings.GetImage("report_16.png")
            .LargeGlyph = Core.UI.Settings.GetImage("report_32.png")
        End With
        BarButtonMTOperJournal = New DevExpress.Xpf.Bars.BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTOperationsJournal) Then
            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Core.UI.Settings.GetImage("report_16.png")
                .LargeGlyph = Core.UI.Settings.GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink)
            Dim journalLink As DevExpress.Xpf.Bars.BarItemLink = BarButtonMTOperJournal.CreateLink
            journalLink.MergeType = DevExpress.Xpf.Bars.BarItemMergeType.MergeItems
            BarSubItemJournals.ItemLinks.Add(journalLink)
        End If

        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Core.UI.Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Core.UI.Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If

        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)
    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ' Opens the material operations journal for this document; the button is enabled only once
        ' the document is stored.
        ShowDocReportByISN(BusinessObjects.NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Enabled only once the document is stored, since the lookup uses its ISN.
        JumpToDocInJournal(Doc.ISN, BusinessObjects.DocumentType.MTExpenseDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' Copies the controls back into Doc before a store. Text is read from the combo and text
    ''' boxes, so typed values that are not in the lists are kept. An empty date becomes
    ''' Date.MinValue, and the rows are re-added in list order, so moves persist.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As Core.StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Date.MinValue
            End If
            .Storage = DD_Storage.Code
            .ExpenseSyntAcc = DD_ExpenseSyntAcc.Code
            If .ParamAnalyticsCount Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .Comment = CB_Comment.Text
            .MaxRowId = Me.maxRowId
            .MTList.Clear()
            For Each MT In MTExpensesList
                .MTList.Add(MT)
            Next
            .Trust = TE_Trust.Text
            .Mediator = CB_Mediator.Text
            .Machine = TE_Machine.Text
            .Chief = TE_Chief.Text
            .Allower = CB_Allower.Text
            .Demand = CB_Demand.Text
            ' Manually edited entries replace the document's own; otherwise the store request asks
            ' for the entries to be regenerated from the document.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each EntryRow As BusinessObjects.EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(EntryRow)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As Core.StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            ' The counter advances only when the saved number is the one it proposed, compared
            ' without surrounding spaces; a number typed by hand leaves the counter as it is.
            If Main.BOS.Params.MTExpenseNumber.Trim = .DocNum.Trim Then
                Main.BOS.Params.MTExpenseNumber = Core.StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If
            WriteInHistory()
            ' Any open list panel with this window's panel id is refreshed with the stored
            ' document's ISN.
            Dim dvp As Core.UI.DataViewPanel = Core.UI.Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If dvp IsNot Nothing Then
                dvp.Update(.ISN, True)
            End If
        End With

        ' Now that the document is stored, the journal and jump buttons have an ISN to work with.
        BarButtonMTOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        ' Regenerates the entries without storing the document, and shows them only if that
        ' succeeded.
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps document field names to the controls that show them; any other name gives Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "ExpenseSyntAcc"
                Return DD_ExpenseSyntAcc
            Case "MTList"
                Return MTExpenseGrid
            Case "EntriesEngine"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select
    End Function

    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

End Class
