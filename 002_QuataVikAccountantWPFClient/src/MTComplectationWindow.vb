' Edits a material complectation document: a complect item and quantity, outgoing and incoming
' storages, accounts, optional analytic groups, a grid of part rows and the generated accounting
' entries. ConstructUI builds every control once. OnNew, OnEdit and OnView then fill them from Doc
' through LoadDataToControls, and FillDocument copies them back before a store. The grid is bound
' to MTComplectPartsList, whose rows are copied to and from Doc.ComplectPartsList. Each row
' carries a RowID taken from the shared maxRowId counter. Party selections for material rows live
' in Doc.MTExpDocSelectedPartiesList and are matched by that RowID, so every handler that clears,
' retypes or deletes a material row also removes its selections there.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Part rows have ItemType "1" for a material, which is costed through party selection and has no
''' editable account or sum. ItemType "2" is a service, which has an account and a sum priced by
''' date, and no party.
''' </summary>
Public Class MTComplectationWindow
    Inherits POEntriesDocumentWindow(Of MTComplectation)
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_StorageExpense As DropDownControl
    Private WithEvents DD_StorageIncome As DropDownControl
    Private WithEvents DD_Complect As DropDownControl
    ''' <summary>
    ''' Its input mask is switched between fractional and whole numbers when the complect changes;
    ''' see DD_Complect_EditValueChanged.
    ''' </summary>
    Private CE_Quantity As PopupCalcEditExt
    Private DD_MTComplectAcc As DropDownControl
    Private DD_TransitAcc As DropDownControl
    ''' <summary>
    ''' Both analytic dropdowns are created only when Doc.ParamAnalyticsCount allows them and stay
    ''' Nothing otherwise. Every access is therefore wrapped in the same count check.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    Private WithEvents BE_LoadComplectPartsList As Button
    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' Parameters handed to the entries control. The date and analytic handlers keep it in step
    ''' with the header fields.
    ''' </summary>
    Private DocParams As PatternParams

    ''' <summary>
    ''' Next RowID to hand out; each new row takes the current value and the counter is then
    ''' incremented. It is read from Doc.MaxRowId on load, written back in FillDocument, and reset
    ''' to 0 after a save-and-new or when parts are loaded from the complect.
    ''' </summary>
    Private maxRowId As Integer
    Private WithEvents MTComplectTableView As TableView
    ''' <summary>
    ''' Binding source of the parts grid. Rows are added from Doc.ComplectPartsList on load and
    ''' added back in FillDocument, so edits made in the grid reach the document only through that
    ''' copy.
    ''' </summary>
    Private MTComplectPartsList As BindingList(Of MTComplectation.MTComplectationSpecificationRow)
    Private WithEvents MTComplectPartsGrid As DocumentGridControl
    Private ItemModeCol As DocumentGridColumn
    Private ItemCodeCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    Private ItemAccCol As DocumentGridColumn
    Private ItemPartyMethodCol As DocumentGridColumn

    ''' <summary>
    ''' The ribbon items are created in AddItemsToRibbon whether or not the user has the permission,
    ''' so the IsEnabled assignments elsewhere never hit Nothing.
    ''' </summary>
    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonMTOperJournal As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return BusinessObjects.Resources.Resources.DocMTComplectation
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Warehouse_Documents_Complectation"
        End Get
    End Property

    ''' <summary>
    ''' The order of these steps matters: the ribbon buttons must exist before they are disabled,
    ''' and the parts list and DocParams must exist before any On* handler loads data into them.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        AddItemsToRibbon()
        ' A document that is not yet stored has nothing to show in the operations journal or to
        ' jump to. AfterStore enables both buttons again.
        If Not Doc.StoredInDb Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If
        ' One chart-of-accounts view, restricted to leaf accounts, feeds both the complect account
        ' and the transit account dropdowns.
        Dim chartAccDataView As New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, "", "", False, True)
        Dim storageDataView As New Directories.StoragesDataView
        Dim docMainGroup As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        DC_Date = AddDateControl(docMainGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New System.Windows.Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(docMainGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        ' The outgoing storage is created as not required, unlike the incoming one. It is checked
        ' later only where party selection needs it.
        DD_StorageExpense = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.OutStorage, False, storageDataView, False, HorizontalAlignment.Stretch)
        DD_StorageIncome = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.InStorage, True, storageDataView, False, HorizontalAlignment.Stretch)
        Dim docExtension As DocumentExtensionDefinition = BOS.MetaDataInfo.GetDocumentExtensionDefinition("MTComplectation")
        ConstructExtensionUI(docExtension)
        Dim mainTabControl As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
        Dim generalTabGroup As LayoutGroup = AddTabedGroup(mainTabControl, Core.Resources.General, "Tab_General")
        DD_Complect = AddDropDownControl(generalTabGroup, Core.Resources.Complect, True, New Directories.ComplectsDataView, True, HorizontalAlignment.Stretch)
        CE_Quantity = AddNumericControl(generalTabGroup, Core.Resources.Quantity, True, 14, 4, False, True, HorizontalAlignment.Left)
        DD_MTComplectAcc = AddDropDownControl(generalTabGroup, Core.Resources.Account, True, chartAccDataView, False, HorizontalAlignment.Stretch)
        DD_TransitAcc = AddDropDownControl(generalTabGroup, BusinessObjects.Resources.Resources.MTComplTransitAccount, False, chartAccDataView, False, HorizontalAlignment.Stretch)
        ' ParamAnalyticsCount is tested as a number: any nonzero value adds group 1, and exactly 2
        ' also adds group 2.
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1 = AddDropDownControl(generalTabGroup, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, True), False, HorizontalAlignment.Stretch)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(generalTabGroup, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, True), False, HorizontalAlignment.Stretch)
            End If
        End If

        ' Standard comments come from the "STDCOMM" code-caption cache, and only their captions
        ' are offered as combo entries.
        Dim commentsList = BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(Function(row) row.Caption)
        CB_Comment = AddComboBoxControl(generalTabGroup, Core.Resources.Comment, 255, False, commentsList, HorizontalAlignment.Stretch)

        MTComplectPartsGrid = AddGrid(generalTabGroup, Core.Resources.ItemList, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)

        With MTComplectPartsGrid
            .ToolTip = Core.Resources.List
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            ' The grid's table view is kept so that its focus, cell-change and editor events can
            ' be handled by the handlers further down.
            MTComplectTableView = .View

            BE_LoadComplectPartsList = .AddButton("fill_down_16.png", Core.Resources.ButtonLoad, Core.Resources.ButtonLoad)
            BE_LoadComplectPartsList.IsTabStop = True

            ' The type column switches a row between material ("1") and service ("2"). Changing it
            ' is handled in MTComplectTableView_CellValueChanged.
            ItemModeCol = .AddDropDownColumn("ItemType", Core.Resources.TypeWord, New DirectoriesInner.ComplectPartTypesDataView(False), False, False)
            ItemModeCol.Width = 55
            ' The code column starts with the materials lookup. ChangeItemCodeColumnAdditonalView
            ' swaps it to services when a service row is focused.
            ItemCodeCol = .AddDropDownColumn("ItemCode", Core.Resources.Code, New Directories.MaterialsDataView(False, True, False), True, True)
            ItemCodeCol.Width = 125
            With .AddStringColumn("ItemName", Core.Resources.Name, 200, True)
                .AllowEditing = DevExpress.Utils.DefaultBoolean.False
                .Width = 225
            End With
            With .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True)
                .AllowEditing = DevExpress.Utils.DefaultBoolean.False
            End With
            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, False, True, False)
            SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)
            ItemAccCol = .AddDropDownColumn("SyntAcc", Core.Resources.Account, 12, True, GlyphKind.Regular)
            ' The party column opens a search dialog rather than taking typed text; see the last
            ' branch of MTComplectPartsGrid_ClickDropDown.
            ItemPartyMethodCol = .AddDropDownColumn("PartyMethod", Core.Resources.Party, 19, False, GlyphKind.Search)
            DirectCast(ItemPartyMethodCol.EditSettings, ButtonEditSettings).IsTextEditable = False

            ' The list is created empty here and bound to the grid only in LoadDataToControls.
            MTComplectPartsList = New BindingList(Of MTComplectation.MTComplectationSpecificationRow)
        End With

        Dim transactionTabGroup As LayoutGroup = AddTabedGroup(mainTabControl, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = AddEntriesControl(transactionTabGroup, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
        ' DocParams starts at the environment's current date. DC_Date_EditValueChanged later
        ' replaces that date with the document date.
        DocParams = New PatternParams(QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate, BOS.NCC)
        GLE_Entries.DocParams = DocParams
        ConstructExtensionTabedUI(docExtension, mainTabControl)

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)
        ' Window size and layout settings are stored under the document type name; 1090 by 600 is
        ' the size used when nothing has been saved yet.
        RegistryKey = DocumentType.MTComplectationDoc.ToString
        RestoreSettings(1090, 600)
    End Sub

    ''' <summary>
    ''' Prepares a fresh document: loads Doc's defaults into the controls, then overrides the date
    ''' and number, and fills default storage and transit account only for an empty parts list.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)

        LoadDataToControls()
        ' Set after LoadDataToControls, which would otherwise leave the document's own date in the
        ' control.
        DC_Date.EditValue = QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate
        SetNextDocumentNumber()
        ' The defaults are applied only when the loaded document has no part rows, so values on a
        ' document that already has parts are kept.
        If MTComplectPartsList.Count = 0 Then
            Dim DefaultStorageCode As String = BOS.Params.DefaultStorage(BOS.UserId)
            If Not String.IsNullOrWhiteSpace(DefaultStorageCode) Then
                DD_StorageExpense.Code = DefaultStorageCode
            End If
            ' The transit account defaults to the variance account from the parameters.
            DD_TransitAcc.Code = BOS.Params.VarianceAcc
        End If

        SetExtensionDefaultValues()
    End Sub

    ''' <summary>
    ''' After a save-and-new, the window gets a new document object, a cleared grid, a restarted row
    ''' counter, unlocked fields and empty entries with no pattern selected.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New MTComplectation(BOS)
        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()
        MTComplectPartsList.Clear()
        ' Safe to restart at 0 because the list, and with it every used RowID, has just been
        ' cleared.
        maxRowId = 0
        SetReadOnlyOnEditOnNewAfterSave(False)
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""

        SetExtensionDefaultValues()

        ' The new document is not stored yet, so the journal and jump buttons are disabled as in
        ' ConstructUI.
        BarButtonMTOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' A document that is neither draft nor deleted opens with its header and grid locked. The
    ''' party column stays usable; see SetReadOnlyOnEditOnNewAfterSave.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' View mode locks everything SetReadOnlyOnEditOnNewAfterSave locks, plus the number, transit
    ''' account, analytics, comment and entries.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()

        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(True)
        BE_DocNum.IsReadOnly = True
        DD_TransitAcc.IsReadOnly = True
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CB_Comment.IsReadOnly = True
        GLE_Entries.IsReadOnly = True

        SetExtensionUIReadOnly(True)
    End Sub

    ''' <summary>
    ''' Copies every document field into its control, rebuilds the grid list from
    ''' Doc.ComplectPartsList and shows the stored entries. The grid is bound here and not in
    ''' ConstructUI.
    ''' </summary>
    Private Sub LoadDataToControls()

        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_StorageExpense.Code = .StorageExpense
            DD_StorageIncome.Code = .StorageIncome
            DD_Complect.Code = .MTComplectCode
            CE_Quantity.EditValue = .Quantity

            DD_TransitAcc.Code = .TransitSyntAcc
            DD_MTComplectAcc.Code = .ComplectSyntAcc
            If Doc.ParamAnalyticsCount Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            CB_Comment.EditValue = .Comment

            ' The list is cleared first so that loading again does not append the rows a second
            ' time.
            MTComplectPartsList.Clear()
            For Each row As MTComplectation.MTComplectationSpecificationRow In .ComplectPartsList
                MTComplectPartsList.Add(row)
            Next
            MTComplectPartsGrid.ItemsSource = MTComplectPartsList
            maxRowId = .MaxRowId

            ' The control gets rows produced by Clone(Doc) instead of the stored entry objects, so
            ' the rows shown are not the stored list itself.
            Dim clonedEntriesList As New List(Of EntriesEngine.EntriesRow)
            For Each row As EntriesEngine.EntriesRow In .GetStoredEntriesList
                clonedEntriesList.Add(row.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = clonedEntriesList
            If .HasExtension Then
                LoadDataToExtensionControls()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Passing True locks the date, complect, storages, complect account, quantity and the whole
    ''' parts grid, including its add, edit, delete, duplicate and move actions and the load button;
    ''' passing False unlocks them.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_Complect.IsReadOnly = OnEdit
        DD_StorageIncome.IsReadOnly = OnEdit
        DD_StorageExpense.IsReadOnly = OnEdit
        DD_MTComplectAcc.IsReadOnly = OnEdit
        CE_Quantity.IsReadOnly = OnEdit
        For Each col As GridColumn In MTComplectPartsGrid.Grid.Columns
            col.ReadOnly = OnEdit
        Next
        MTComplectPartsGrid.AllowAdd = Not OnEdit
        MTComplectPartsGrid.AllowEdit = Not OnEdit
        MTComplectPartsGrid.AllowDelete = Not OnEdit
        MTComplectPartsGrid.AllowDublicate = Not OnEdit
        MTComplectPartsGrid.AllowMoveUp = Not OnEdit
        MTComplectPartsGrid.AllowMoveDown = Not OnEdit
        BE_LoadComplectPartsList.Visibility = If(OnEdit, Visibility.Collapsed, Visibility.Visible)
        ' Runs after the column loop on purpose: the party column is always left editable so that
        ' parties can be chosen or viewed even on a locked document, while its text stays
        ' non-typable.
        With DirectCast(MTComplectPartsGrid.Grid.Columns("PartyMethod"), GridColumn)
            .ReadOnly = False
            DirectCast(.EditSettings, ButtonEditSettings).IsTextEditable = False
        End With
    End Sub

    ''' <summary>
    ''' Only a valid, non-empty date is passed to the entries parameters; an invalid or cleared date
    ''' leaves the previous ParamDate in place.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If Not DC_Date.DoValidate Then Exit Sub

        If DC_Date.EditValue.HasValue Then
            DocParams.ParamDate = DC_Date.EditValue.Value
        End If
    End Sub

    ''' <summary>
    ''' Proposes the next complectation number kept in the parameters. AfterStore advances that
    ''' stored number when it has been used.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params.ComplectNumber
    End Sub

    ''' <summary>
    ''' Adds a blank material row with automatic party selection. A date and a complect must be
    ''' present first; otherwise focus moves to the missing field and an ASException cancels the
    ''' add.
    ''' </summary>
    Private Sub MTComplectPartsGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles MTComplectPartsGrid.AddingRow
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        If String.IsNullOrWhiteSpace(DD_Complect.Code) Then
            SetFocus(DD_Complect, True)
            Throw New ASException(Core.Resources.EmptyComplect)
        End If

        Dim newRow As New MTComplectation.MTComplectationSpecificationRow(Doc)
        newRow.ItemType = "1"
        newRow.PartyMethod = Core.Resources.AutoSelection
        ' For example, with maxRowId at 3 the new row gets RowID 3 and the counter becomes 4, so
        ' no two rows share an ID.
        newRow.RowID = maxRowId
        maxRowId += 1
        MTComplectPartsList.Add(newRow)
        ' Tells the grid the list index of the appended row.
        e.rowNumber = MTComplectPartsList.Count - 1
    End Sub

    ''' <summary>
    ''' Copies the focused row into a new row with a fresh RowID. Party selections are matched by
    ''' RowID, so the copy has none and its PartyMethod is reset: automatic for a material, empty
    ''' for a service.
    ''' </summary>
    Private Sub MTComplectPartsGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles MTComplectPartsGrid.DublicatingRow
        Dim oldRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(e.rowHandle), MTComplectation.MTComplectationSpecificationRow)
        If oldRow Is Nothing Then Return

        Dim newRow As New MTComplectation.MTComplectationSpecificationRow(Doc)
        oldRow.Clone(newRow)
        newRow.PartyMethod = If(newRow.ItemType = "1", Core.Resources.AutoSelection, "")
        newRow.RowID = maxRowId
        maxRowId += 1
        MTComplectPartsList.Add(newRow)
        e.newRowNumber = MTComplectPartsList.Count - 1
    End Sub

    ''' <summary>
    ''' Adds rows through the party selection dialog. That dialog needs a date, an outgoing storage
    ''' and a complect, and it adds rows directly to MTComplectPartsList and the grid, starting from
    ''' the current maxRowId.
    ''' </summary>
    Private Sub MTComplectPartsGrid_AddingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles MTComplectPartsGrid.AddingRowWithDialog
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        If String.IsNullOrWhiteSpace(DD_StorageExpense.Code) Then
            SetFocus(DD_StorageExpense, True)
            Throw New ASException(Core.Resources.ValidEmptyExpenseStorage)
        End If

        If String.IsNullOrWhiteSpace(DD_Complect.Code) Then
            SetFocus(DD_Complect, True)
            Throw New ASException(Core.Resources.EmptyComplect)
        End If

        Dim PartySelectWin As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, DD_StorageExpense.Code, maxRowId, MTComplectPartsList, Me.MTComplectPartsGrid, Nothing)
        PartySelectWin.ShowDialog()
        ' The counter moves past the rows the dialog added. For example, with maxRowId at 5 and
        ' two rows added it becomes 7; nothing is refreshed when the dialog added no rows.
        Dim NewRowsCount As Integer = PartySelectWin.AddedRows
        If NewRowsCount Then
            maxRowId += NewRowsCount
            MTComplectPartsGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Works like MTComplectPartsGrid_AddingRowWithDialog, but passes the focused row to the dialog
    ''' so that the new rows start from it. Nothing happens when no row is focused.
    ''' </summary>
    Private Sub MTComplectPartsGrid_DublicatingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles MTComplectPartsGrid.DublicatingRowWithDialog
        Dim oldRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(e.rowHandle), MTComplectation.MTComplectationSpecificationRow)
        If oldRow Is Nothing Then Return

        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        If String.IsNullOrWhiteSpace(DD_Complect.Code) Then
            SetFocus(DD_Complect, True)
            Throw New ASException(Core.Resources.EmptyComplect)
        End If

        If String.IsNullOrWhiteSpace(DD_StorageExpense.Code) Then
            SetFocus(DD_StorageExpense, True)
            Throw New ASException(Core.Resources.ValidEmptyExpenseStorage)
        End If

        Dim PartySelectWin As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue.Value, DD_StorageExpense.Code, maxRowId, MTComplectPartsList, Me.MTComplectPartsGrid, oldRow)
        PartySelectWin.ShowDialog()
        Dim NewRowsCount As Integer = PartySelectWin.AddedRows
        If NewRowsCount Then
            maxRowId += NewRowsCount
            MTComplectPartsGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Opens the party dialog for the focused row in edit mode when AllowEdit is set, otherwise in
    ''' view mode. Result returns whether the dialog was confirmed.
    ''' </summary>
    Private Sub MTComplectPartsGrid_EditingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs, AllowEdit As Boolean, ByRef Result As Boolean) Handles MTComplectPartsGrid.EditingRowWithDialog
        Dim currentRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(e.rowHandle), MTComplectation.MTComplectationSpecificationRow)
        If currentRow Is Nothing Then Return

        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        If String.IsNullOrWhiteSpace(DD_Complect.Code) Then
            SetFocus(DD_Complect, True)
            Throw New ASException(Core.Resources.EmptyComplect)
        End If

        If String.IsNullOrWhiteSpace(DD_StorageExpense.Code) Then
            SetFocus(DD_StorageExpense, True)
            Throw New ASException(Core.Resources.ValidEmptyExpenseStorage)
        End If

        Dim PartySelectWin As New MTQWSelectPartyWindow(If(AllowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode),
                Me, DC_Date.EditValue.Value, DD_StorageExpense.Code, maxRowId, MTComplectPartsList, Me.MTComplectPartsGrid, currentRow)
        ' The grid is refreshed only for a confirmed edit, because view mode cannot change the
        ' row.
        Result = PartySelectWin.ShowDialog.Value
        If AllowEdit AndAlso Result Then
            MTComplectPartsGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Opens the lookup for the clicked cell. The account column works only for service rows; the
    ''' code column lists materials available in the outgoing storage on the date, or services; any
    ''' other column opens party selection for material rows. Exceptions go to the error handler
    ''' instead of reaching the grid.
    ''' </summary>
    Private Sub MTComplectPartsGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles MTComplectPartsGrid.ClickDropDown
        Try
            Dim currentRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(e.rowHandle), MTComplectation.MTComplectationSpecificationRow)
            If currentRow Is Nothing Then Exit Sub

            If e.column Is ItemAccCol Then

                ' Material rows have no account of their own, and ShowingEditor blocks that cell
                ' as well.
                If currentRow.ItemType = "1" Then Exit Sub
                Dim chartAccDataView As IDataView = New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, "", "", False, True)
                Dim modalBr As New ModalBrowser(chartAccDataView, False)

                ' The browser opens at the clicked position, preselected and filtered by the
                ' cell's current value. Its value member for the chosen index becomes the cell's
                ' new value only when a row is picked.
                modalBr.LookUpValue = e.value
                modalBr.Owner = e.Owner
                modalBr.Left = e.Left
                modalBr.Top = e.Top
                modalBr.SearchString = e.value

                If modalBr.Show(e.UpClick) Then
                    e.newValue = chartAccDataView.ValueMember(modalBr.SelectedRowIndex)
                End If

            ElseIf e.column Is ItemCodeCol Then

                Dim modeChangedDataView As IDataView
                ' For materials the lookup lists stock available on the document date in the
                ' outgoing storage, so a valid date is required before it opens.
                If currentRow.ItemType = "1" Then
                    If Not DC_Date.DoValidate Then
                        Throw New ASException(Core.Resources.ValidateEmptyDate)
                    End If
                    modeChangedDataView = New Reports.MTAvailabilityListDataView(DC_Date.EditValue.Value, DD_StorageExpense.Code, "", Nothing)
                Else
                    modeChangedDataView = New Directories.ServicesDataView(True, False)
                End If
                Dim modalBr As New ModalBrowser(modeChangedDataView, False)

                modalBr.LookUpValue = e.value
                modalBr.Owner = e.Owner
                modalBr.Left = e.Left
                modalBr.Top = e.Top
                modalBr.SearchString = e.value

                If modalBr.Show(e.UpClick) Then
                    e.newValue = modeChangedDataView.ValueMember(modalBr.SelectedRowIndex)
                End If

            Else

                ' Services have no parties. A material needs a date, a code and an outgoing
                ' storage before parties can be chosen for it.
                If currentRow.ItemType = "2" Then Exit Sub

                If Not DC_Date.DoValidate Then
                    Throw New ASException(Core.Resources.ValidateEmptyDate)
                End If

                If String.IsNullOrWhiteSpace(currentRow.ItemCode) Then
                    Throw New ASException(Core.Resources.ValidateEmptyCode)
                End If

                If String.IsNullOrWhiteSpace(DD_StorageExpense.Code) Then
                    Throw New ASException(Core.Resources.ValidEmptyExpenseStorage)
                End If

                ' The last argument is 2 for a stored document that is neither draft nor deleted,
                ' and 1 otherwise.
                Dim SelWin As New MTSelectPartyWindow(DD_StorageExpense.Code, DC_Date.EditValue.Value, currentRow.ItemCode, currentRow.ExpenseMethod, currentRow.UnitBrief, currentRow.Quantity, currentRow.RowID,
                                                      CShort(IIf(Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted, 2, 1)))
                ' The dialog works on the document's shared selection list, and its result
                ' replaces that list only when the dialog is confirmed.
                SelWin.MTExpDocSelectedPartiesList = Me.Doc.MTExpDocSelectedPartiesList
                SelWin.load()
                SelWin.Owner = Me
                If SelWin.ShowDialog Then
                    Me.Doc.MTExpDocSelectedPartiesList = SelWin.MTExpDocSelectedPartiesList
                    ' An empty PartyMethod from the dialog leaves the row as it was. Otherwise the
                    ' material data is reloaded, and the quantity and sum become the dialog's
                    ' totals over the chosen parties.
                    If SelWin.PartyMethod <> "" Then
                        Dim newMTObj As New Material(BOS, currentRow.ItemCode, False, True)
                        currentRow.ItemID = newMTObj.MTID
                        currentRow.ItemName = newMTObj.Caption
                        currentRow.UnitBrief = newMTObj.UnitBrief
                        currentRow.UnitFraction = newMTObj.UnitFraction
                        currentRow.ExpenseMethod = newMTObj.ExpenseMethod

                        currentRow.Quantity = SelWin.TotalExpQty
                        currentRow.Summa = SelWin.TotalExpSumm
                        currentRow.PartyMethod = SelWin.PartyMethod
                        CType(currentRow, DocumentGridRow).ValidateWithoutResponse()
                        MTComplectPartsGrid.Grid.RefreshRow(e.rowHandle)
                    End If
                End If
            End If
        Catch ex As Exception
            QuataVik.Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Revalidates the incoming storage on every change, so its required-field state stays current.
    ''' </summary>
    Private Sub DD_StorageIncome_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_StorageIncome.EditValueChanged
        DD_StorageIncome.DoValidate()
    End Sub

    ''' <summary>
    ''' Keeps the code column's lookup in step with the type of the focused row.
    ''' </summary>
    Private Sub MTComplectTableView_FocusedRowHandleChangedEventArgs(sender As Object, e As FocusedRowHandleChangedEventArgs) Handles MTComplectTableView.FocusedRowHandleChanged
        Dim rowIndex As Integer = MTComplectTableView.FocusedRowHandle
        Dim CurrentRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(rowIndex), MTComplectation.MTComplectationSpecificationRow)
        If CurrentRow IsNot Nothing Then
            ChangeItemCodeColumnAdditonalView(CurrentRow.ItemType)
        End If
    End Sub

    ''' <summary>
    ''' Only "1" (materials) and "2" (services) switch the lookup; any other value leaves the
    ''' current view in place.
    ''' </summary>
    Private Sub ChangeItemCodeColumnAdditonalView(TypeValue As String)
        If TypeValue = "1" Then
            ItemCodeCol.DataView = New Directories.MaterialsDataView(False, True, False)
        ElseIf TypeValue = "2" Then
            ItemCodeCol.DataView = New Directories.ServicesDataView(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Keeps a row consistent after a cell edit. A type change resets the row's item data, a code
    ''' change reloads it from the directory, and a quantity change resets party selections or
    ''' reprices a service.
    ''' </summary>
    Private Sub MTComplectTableView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles MTComplectTableView.CellValueChanged
        Dim currentRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(e.RowHandle), MTComplectation.MTComplectationSpecificationRow)
        If currentRow IsNot Nothing Then
            If e.Column Is ItemModeCol Then '(From 1 to 2) or (From 2 to 1) or (From 2 or 1 to NULL)
                ' The type was cleared, so every item field is emptied, including the party method
                ' and sum.
                If e.Value Is Nothing Then
                    currentRow.ItemID = -1
                    currentRow.ItemCode = String.Empty
                    currentRow.ItemName = ""
                    currentRow.UnitBrief = ""
                    currentRow.UnitFraction = False
                    currentRow.Quantity = 0
                    currentRow.SyntAcc = ""
                    currentRow.PartyMethod = ""
                    currentRow.Summa = 0D
                ElseIf (e.OldValue IsNot Nothing) Then
                    If e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                        ' Material to service: the row's party selections are dropped from the
                        ' document list, because a service has no parties.
                        If e.Value.ToString = "2" Then 'From 1 to 2
                            If Not String.IsNullOrWhiteSpace(e.OldValue.ToString) Then
                                Dim rowPred As New MTRowFindPredicate(currentRow.RowID)
                                Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowPred.FindGridRowInList)
                            End If
                            currentRow.PartyMethod = ""
                        ElseIf e.Value.ToString = "1" Then 'From 2 to 1
                            currentRow.PartyMethod = Core.Resources.AutoSelection
                        Else
                            currentRow.ItemType = CStr(e.OldValue)
                        End If
                        currentRow.ItemID = -1
                        currentRow.ItemCode = ""
                        currentRow.ItemName = ""
                        currentRow.UnitBrief = ""
                        currentRow.UnitFraction = False
                        currentRow.Quantity = 0
                        currentRow.Summa = 0D
                        currentRow.SyntAcc = ""
                        ' Switches the code lookup to match the type now on the row.
                        ChangeItemCodeColumnAdditonalView(e.Value.ToString)
                    End If
                End If
                MTComplectPartsGrid.Grid.RefreshRow(e.RowHandle)
            ElseIf e.Column Is ItemCodeCol Then
                Try
                    Dim rowPred As New MTRowFindPredicate(currentRow.RowID)
                    ' A cleared code drops the row's party selections and empties the item data. A
                    ' material row goes back to automatic party selection.
                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                        Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowPred.FindGridRowInList)
                        currentRow.ItemID = -1
                        currentRow.ItemCode = String.Empty
                        currentRow.ItemName = ""
                        currentRow.UnitBrief = ""
                        currentRow.UnitFraction = False
                        currentRow.Quantity = 0
                        currentRow.SyntAcc = ""
                        currentRow.PartyMethod = If(currentRow.ItemType = "1", Core.Resources.AutoSelection, "")
                        currentRow.Summa = 0D
                    ElseIf e.OldValue Is Nothing OrElse e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                        ' Replacing one material code with another makes the old code's party
                        ' selections invalid, so they are removed and the sum restarts at 0.
                        If currentRow.ItemType = "1" AndAlso e.OldValue IsNot Nothing AndAlso
                            Not String.IsNullOrWhiteSpace(e.OldValue.ToString) AndAlso e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowPred.FindGridRowInList)
                            currentRow.PartyMethod = Core.Resources.AutoSelection
                            currentRow.Summa = 0D
                        End If
                        Dim currentCodeValue As String = e.Value.ToString
                        Dim textCaption As String
                        ' Another row of the same type with the same code, ignoring trailing
                        ' spaces, triggers a question. Any answer other than No keeps the
                        ' duplicate and carries on loading it; No empties this row and stops.
                        For Each MTRow As MTComplectation.MTComplectationSpecificationRow In MTComplectPartsList
                            If currentRow IsNot MTRow AndAlso RTrim(currentCodeValue) = RTrim(MTRow.ItemCode) AndAlso MTRow.ItemType = currentRow.ItemType Then
                                If currentRow.ItemType = "1" Then
                                    textCaption = BusinessObjects.Resources.Resources.MTCodeRepeatedInList 'mt code repeated in list
                                Else
                                    textCaption = BusinessObjects.Resources.Resources.ServCodeRepeatedInList 'serv code repeated in list
                                End If
                                If QuataVik.Core.UI.MessageBox.Show(String.Format(textCaption, currentCodeValue), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) <> MessageBoxResult.No Then
                                    Exit For
                                End If
                                currentRow.ItemCode = ""
                                currentRow.ItemID = -1
                                currentRow.ItemName = ""
                                currentRow.Quantity = 0
                                currentRow.Summa = 0D
                                currentRow.ExpenseMethod = ""
                                currentRow.UnitBrief = ""
                                currentRow.UnitFraction = False
                                currentRow.ServCode = ""
                                currentRow.ServID = -1
                                currentRow.MTID = -1
                                currentRow.MTCode = ""
                                currentRow.PartyMethod = If(currentRow.ItemType = "1", Core.Resources.AutoSelection, "")
                                MTComplectPartsGrid.Grid.RefreshData()
                                Exit Sub
                            End If
                        Next MTRow

                        If currentRow.ItemType = "1" Then
                            ' A complect cannot list itself as a part. The exception is caught
                            ' below, which empties the row.
                            If e.Value.ToString.Trim = DD_Complect.Code Then
                                Throw New ASException(BusinessObjects.Resources.Resources.InvalidCodeInMTComplectation)
                            End If
                            Dim newMTObj As New Material(BOS, currentCodeValue, False, True)
                            currentRow.ItemID = newMTObj.MTID
                            currentRow.ItemName = newMTObj.Caption
                            currentRow.UnitBrief = newMTObj.UnitBrief
                            currentRow.UnitFraction = newMTObj.UnitFraction
                            currentRow.ExpenseMethod = newMTObj.ExpenseMethod
                            ' A material's account and sum stay empty here; its cost comes only
                            ' from the party selection dialog.
                            currentRow.SyntAcc = ""
                            currentRow.Summa = 0D
                            currentRow.PartyMethod = Core.Resources.AutoSelection
                        ElseIf currentRow.ItemType = "2" Then 'ItemType 2
                            Dim newServObj As New Service(BOS, currentCodeValue, False, True)
                            currentRow.ItemID = newServObj.ServID
                            currentRow.ItemName = newServObj.Caption
                            currentRow.UnitBrief = newServObj.UnitBrief
                            currentRow.UnitFraction = newServObj.UnitFraction
                            currentRow.SyntAcc = newServObj.SyntAcc
                            ' Service sum = price on the document date × quantity, rounded to 2
                            ' places. For example, price 12.50 with quantity 3 gives 37.50.
                            currentRow.Summa = (BOS.CS.GetItemPriceByDate(DC_Date.EditValue.Value, CShort("2"), "1", BOS.NCC, currentRow.ItemID) * currentRow.Quantity).RoundAs(2)
                            currentRow.PartyMethod = ""
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure while loading the code, such as an unknown code or a complect
                    ' listed as its own part, leaves the row empty with its default party method
                    ' before the error is reported.
                    currentRow.ItemCode = ""
                    currentRow.ItemName = ""
                    currentRow.ItemID = -1
                    currentRow.UnitBrief = ""
                    currentRow.UnitFraction = False
                    currentRow.Quantity = 0
                    currentRow.Summa = 0D
                    currentRow.SyntAcc = ""
                    currentRow.PartyMethod = If(currentRow.ItemType = "1", Core.Resources.AutoSelection, "")
                    QuataVik.Core.UI.Settings.ErrorHandler(ex)
                End Try
                MTComplectPartsGrid.Grid.RefreshRow(e.RowHandle)
            ElseIf e.Column Is QuantityCol Then
                If currentRow.ItemType = "1" Then
                    ' Selected parties were chosen for the old quantity. A change away from a
                    ' nonzero quantity on such a row discards them with a notice and returns the
                    ' row to automatic selection with a zero sum.
                    If CDec(e.OldValue) <> CDec(e.Value) AndAlso CDec(e.OldValue) <> 0 AndAlso currentRow.PartyMethod = Core.Resources.PartySelected Then 'if mt=2 from 1 and value was 1, value=2
                        QuataVik.Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ForRowSelectedParties, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        Dim rowPred As New MTRowFindPredicate(currentRow.RowID)
                        Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowPred.FindGridRowInList)
                        currentRow.PartyMethod = Core.Resources.AutoSelection
                        currentRow.Summa = 0D
                    End If
                Else
                    ' Service rows are repriced on every quantity change. For example, price 2.50
                    ' with quantity 4 gives 10.00.
                    currentRow.Summa = (BOS.CS.GetItemPriceByDate(DC_Date.EditValue.Value, CShort("2"), "1", BOS.NCC, currentRow.ItemID) * currentRow.Quantity).RoundAs(2)
                End If
                MTComplectPartsGrid.Grid.RefreshRow(e.RowHandle)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The number button fills in the next proposed number and selects it, ready to be overwritten.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Party selections belong to the outgoing storage. When the storage really changes, ignoring
    ''' trailing spaces, and rows exist, every material row goes back to automatic selection with a
    ''' zero sum, and all selections are cleared.
    ''' </summary>
    Private Sub DD_StorageExpense_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_StorageExpense.EditValueChanged
        If MTComplectPartsList.Count > 0 AndAlso RTrim(e.NewValue) <> RTrim(e.OldValue) Then

            ' One notice is shown if at least one material row had parties chosen. The loop stops
            ' at the first such row.
            For Each currentRow As MTComplectation.MTComplectationSpecificationRow In MTComplectPartsList
                If currentRow.ItemType = "1" AndAlso currentRow.PartyMethod <> Core.Resources.AutoSelection Then
                    QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.PartiesValuesChanged, BusinessObjects.Resources.Resources.OutStorage), Me.Caption, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit For
                End If
            Next
            For RowIndex As Integer = 0 To MTComplectPartsList.Count - 1
                If MTComplectPartsList(RowIndex).ItemType = "1" Then
                    MTComplectPartsList(RowIndex).PartyMethod = Core.Resources.AutoSelection
                    MTComplectPartsList(RowIndex).Summa = 0D
                End If
                ' Rows are refreshed through the handle for each list index, because the grid may
                ' show them in a different order.
                Dim handle As Integer = MTComplectPartsGrid.Grid.GetRowHandleByListIndex(RowIndex)
                MTComplectPartsGrid.Grid.RefreshRow(handle)
            Next
            Doc.MTExpDocSelectedPartiesList.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Replaces the grid with the parts of the chosen complect, scaled to the document quantity.
    ''' Existing rows and all party selections are discarded, but only after the user confirms; the
    ''' default answer is No.
    ''' </summary>
    Private Sub BE_LoadComplectPartsList_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BE_LoadComplectPartsList.Click
        Try
            ValidateDocFields()
            If MTComplectPartsList.Count > 0 Then
                If QuataVik.Core.UI.MessageBox.Show(Core.Resources.RefreshComplectGrid, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Sub
                End If
                MTComplectPartsList.Clear()
                Doc.MTExpDocSelectedPartiesList.Clear()
            End If

            Dim ComplectMTObj As BusinessObjects.Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(DD_Complect.Code, True)
            If ComplectMTObj IsNot Nothing Then

                ' When the complect has no parts the grid stays empty. maxRowId is then left
                ' unchanged.
                Dim complectDS As List(Of BusinessObjects.Directories.MTComplectsPartsRow) = BOS.Data.GetMTComplectsPartsDataProvider(ComplectMTObj.MTID).Execute(Nothing)
                If complectDS.Count > 0 Then
                    Dim newRowItem As MTComplectation.MTComplectationSpecificationRow
                    Dim servObj As Service
                    Dim matObj As Material
                    ' Numbering restarts at 0 because any earlier rows were cleared above.
                    maxRowId = 0
                    For Each CPRow As BusinessObjects.Directories.MTComplectsPartsRow In complectDS
                        newRowItem = New MTComplectation.MTComplectationSpecificationRow(Doc)
                        With newRowItem
                            .ItemType = CPRow.Type
                            .ItemCode = CPRow.MTSource
                            .ItemID = CPRow.MTSourceID
                            .ItemName = CPRow.MTSourceCaption
                            .UnitBrief = CPRow.UnitBrief
                            ' The part quantity per complect is multiplied by the document
                            ' quantity and, when ComplectQTY is nonzero, divided by it and rounded
                            ' to 4 places. For example, QTY 3 with a document quantity of 10 and
                            ' ComplectQTY 4 gives 30 / 4 = 7.5.
                            .Quantity = CPRow.QTY * CE_Quantity.Value
                            .RowID = maxRowId
                        End With
                        If CPRow.ComplectQTY <> 0 Then
                            newRowItem.Quantity = (newRowItem.Quantity / CPRow.ComplectQTY).RoundAs(4)
                        End If
                        ' Service parts are priced by date and take their account and fraction
                        ' flag from the service. Material parts start with a zero sum and
                        ' automatic party selection.
                        If CPRow.Type = "2" Then
                            servObj = New Service(BOS, CPRow.MTSourceID, False, True)
                            newRowItem.Summa = (BOS.CS.GetItemPriceByDate(DC_Date.EditValue.Value, CShort("2"), "1", BOS.NCC, newRowItem.ItemID) * newRowItem.Quantity).RoundAs(2)
                            newRowItem.SyntAcc = servObj.SyntAcc
                            newRowItem.UnitFraction = servObj.UnitFraction
                            newRowItem.PartyMethod = ""
                        Else
                            matObj = New Material(BOS, CPRow.MTSourceID, False, True)
                            newRowItem.Summa = 0
                            newRowItem.UnitFraction = matObj.UnitFraction
                            newRowItem.PartyMethod = Core.Resources.AutoSelection
                        End If
                        MTComplectPartsList.Add(newRowItem)
                        maxRowId += 1
                    Next
                End If
                MTComplectPartsGrid.Grid.RefreshData()
            End If
        Catch ex As Exception
            QuataVik.Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the header fields that loading parts needs: a valid date, a complect and a nonzero
    ''' quantity. The first one missing gets the focus and raises an ASException.
    ''' </summary>
    Private Sub ValidateDocFields()
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        If String.IsNullOrWhiteSpace(DD_Complect.Code) Then
            SetFocus(DD_Complect, True)
            Throw New ASException(Core.Resources.EmptyComplect)
        End If

        If CE_Quantity.Value = 0 Then
            SetFocus(CE_Quantity, True)
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Quantity))
        End If
    End Sub

    ''' <summary>
    ''' Blocks the cells that do not apply to a row's type: account and sum for materials, and party
    ''' for services. These are the same cases that ClickDropDown skips.
    ''' </summary>
    Private Sub MTComplectTableView_ShowingEditor(sender As Object, e As DevExpress.Xpf.Grid.ShowingEditorEventArgs) Handles MTComplectTableView.ShowingEditor
        Dim rowObj As MTComplectation.MTComplectationSpecificationRow = DirectCast(e.Row, MTComplectation.MTComplectationSpecificationRow)
        If rowObj IsNot Nothing Then

            If e.Column Is ItemAccCol AndAlso rowObj.ItemType = "1" Then
                e.Cancel = True

            ElseIf e.Column Is ItemPartyMethodCol AndAlso rowObj.ItemType = "2" Then
                e.Cancel = True

            ElseIf e.Column Is SummaCol AndAlso rowObj.ItemType = "1" Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removing a material row also removes its party selections, so none remain for a RowID no
    ''' longer in the list.
    ''' </summary>
    Private Sub MTComplectPartsGrid_DeletingRow(ByVal sender As Object, ByVal e As DocumentGridDeletingRowEventArgs) Handles MTComplectPartsGrid.DeletingRow
        Dim currentRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(e.rowHandle), MTComplectation.MTComplectationSpecificationRow)
        If currentRow Is Nothing Then Exit Sub

        If currentRow.ItemType = "1" Then
            Dim rowPred As New MTRowFindPredicate(currentRow.RowID)
            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowPred.FindGridRowInList)
        End If
    End Sub

    Private Sub MTComplectPartsGrid_MovingRowUp(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTComplectPartsGrid.MovingRowUp
        ' Rows are moved in the list only when every row is visible, by the list indexes of the row
        ' and its displayed neighbour, because a sorted grid's row handle is not the list index.
        If Me.MTComplectTableView.Grid.VisibleRowCount = MTComplectPartsList.Count Then
            Dim currentRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(e.rowHandle), MTComplectation.MTComplectationSpecificationRow)
            If currentRow IsNot Nothing Then
                Dim listIndex As Integer = MTComplectPartsGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' For example, with list order A, B, C, moving B up uses list index 1 and target
                ' index 0: removing B gives A, C, and inserting it at 0 gives B, A, C.
                Dim targetIndex As Integer = MTComplectPartsGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                MTComplectPartsList.RemoveAt(listIndex)
                MTComplectPartsList.Insert(targetIndex, currentRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This mirrors MovingRowUp with the neighbour displayed below. For example, with A, B, C,
    ''' moving B down removes it at 1, leaving A, C, then inserts it at 2, giving A, C, B.
    ''' </summary>
    Private Sub MTComplectPartsGrid_MovingRowDown(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTComplectPartsGrid.MovingRowDown
        If Me.MTComplectTableView.Grid.VisibleRowCount = MTComplectPartsList.Count Then
            Dim currentRow As MTComplectation.MTComplectationSpecificationRow = DirectCast(Me.MTComplectPartsGrid.Grid.GetRow(e.rowHandle), MTComplectation.MTComplectationSpecificationRow)
            If currentRow IsNot Nothing Then
                Dim listIndex As Integer = MTComplectPartsGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTComplectPartsGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                MTComplectPartsList.RemoveAt(listIndex)
                MTComplectPartsList.Insert(targetIndex, currentRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a real change of the complect code, ignoring surrounding spaces, is copied to the
    ''' document. The material's ID, unit type and account are then applied.
    ''' </summary>
    Private Sub DD_Complect_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Complect.EditValueChanged
        If Trim(CStr(e.OldValue)) <> Trim(CStr(e.NewValue)) Then
            With Doc

                ' The code is written to Doc before the lookup, so it stays set even if loading
                ' the material fails below.
                .MTComplectCode = DD_Complect.Code

                Try
                    Dim newMTObj As New Material(BOS, .MTComplectCode, False, True)
                    .MTID = newMTObj.MTID
                    ' Fractional units allow 14 digits with 4 decimals; otherwise the quantity is
                    ' limited to 9 whole digits.
                    If newMTObj.UnitFraction Then
                        CE_Quantity.Mask = DecimalExtension.GetCurrencyFormat(14, 4)
                    Else
                        CE_Quantity.Mask = DecimalExtension.GetCurrencyFormat(9, 0)
                    End If
                    DD_MTComplectAcc.Code = newMTObj.SyntAcc
                Catch ex As Exception
                    QuataVik.Core.UI.Settings.ErrorHandler(ex)
                End Try
            End With
        End If

    End Sub

    ''' <summary>
    ''' Analytic group changes feed the entries parameters directly.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' Adds the operations journal button and the jump-to button to the ribbon only when the user
    ''' may open those journals. The journals sub-item and its toolbar link are always added.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()

        BarSubItemJournals = New BarSubItem() With {
            .Content = "",
            .Glyph = QuataVik.Core.UI.Settings.GetImage("report_16.png", False, ""),
            .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("report_32.png", False, "")
        }

        BarButtonMTOperJournal = New BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = QuataVik.Core.UI.Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("report_32.png", False, "")
            End With
            ' The journal button gets two links: one in the reports page group and one in the
            ' journals sub-item, where it merges as Replace.
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink())
            Dim itemLink = BarButtonMTOperJournal.CreateLink()
            itemLink.MergeType = BarItemMergeType.Replace
            BarSubItemJournals.ItemLinks.Add(itemLink)
        End If

        BarButtonJumpTo = New BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    ''' <summary>
    ''' Opens the all-documents journal for a range starting and ending on the document's own date.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(Doc.ISN, DocumentType.MTComplectationDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' Reverses LoadDataToControls: copies the controls into Doc before a store. An empty date is
    ''' stored as Nothing.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As Core.StoreRequest)

        With Doc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If
            .StorageIncome = DD_StorageIncome.Code
            .StorageExpense = DD_StorageExpense.Code
            .Quantity = CE_Quantity.Value

            .ComplectSyntAcc = DD_MTComplectAcc.Code
            .TransitSyntAcc = DD_TransitAcc.Code
            .MTComplectCode = DD_Complect.Code
            If .ParamAnalyticsCount Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If

            .MaxRowId = maxRowId
            .Comment = CB_Comment.Text
            ' The document's part list is rebuilt from the grid list in its current order,
            ' including any rows moved up or down.
            .ComplectPartsList.Clear()
            For Each row As MTComplectation.MTComplectationSpecificationRow In MTComplectPartsList
                .ComplectPartsList.Add(row)
            Next

            ' Manually edited entries are copied into the document as they are. Otherwise the
            ' store request is told to regenerate the entries.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each row As EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(row)
                Next
            Else
                sr.RegenerateEntries = True
            End If

            If .HasExtension Then
                FillExtension()
            End If
        End With
    End Sub

    ''' <summary>
    ''' After a store, the proposed number advances, the document is written to history, the open
    ''' list view is updated and the journal buttons are enabled.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As Core.StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            ' The stored next number advances only when this document used it, compared without
            ' surrounding spaces, so a hand-typed number leaves the sequence alone.
            If BOS.Params.ComplectNumber.Trim = .DocNum.Trim Then
                BOS.Params.ComplectNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If

            WriteInHistory()

            ' The data view panel this window was opened from, if it is still open, gets the
            ' document's new state by ISN.
            Dim currentControl As DataViewPanel = QuataVik.Core.UI.Settings.HostingEnvironment.FindDataViewPanel(Me.dvpID)
            If currentControl IsNot Nothing Then
                currentControl.Update(.ISN, True)
            End If
        End With

        BarButtonMTOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates entries without saving, and reloads the control only when that succeeds.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    ''' <summary>
    ''' Assigns the document's stored entry list directly, whereas LoadDataToControls shows cloned
    ''' rows.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps document field names to the controls that edit them. Any name not listed returns
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "ComplectPartsList"
                Return MTComplectPartsGrid
            Case "TransitSyntAcc"
                Return DD_TransitAcc
            Case "EntriesEngine"
                Return GLE_Entries
            Case "StorageExpense"
                Return DD_StorageExpense
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub onPrintPreview(ByVal template As Core.Directories.PrintTemplate, ByVal mode As Ui.PrintMode)
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Print templates come from the "D" template cache for the complectation document type.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.MTComplectationDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.MTComplectationDoc, "")
    End Function

    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

End Class
