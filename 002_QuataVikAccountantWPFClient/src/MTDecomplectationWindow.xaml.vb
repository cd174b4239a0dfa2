' Edits a document that breaks a kit (a complect material code and a quantity) into part rows,
' taking it from an expense storage into an income storage, and shows the accounting transactions
' produced for it. The mode overrides (OnNew, OnEdit, OnView) fill the controls from Doc through
' LoadDataToControls, and FillDocument writes them back before a store, after which AfterStore
' advances the numbering and refreshes the journal panel. The part rows live in a window-owned
' BindingList bound to the grid, and the maxRowId counter hands out their RowID values. DocParams
' is shared with the entries control and kept current by the date and analytic-group handlers.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.BaseObjects
Imports QuataVik.Core.Directories
Imports QuataVik.Core.DBCache
Imports QuataVik.Core.DocumentsEngine
Imports QuataVik.Core.UI
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Controls


Public Class MTDecomplectationWindow
    Inherits POEntriesDocumentWindow(Of MTDecomplectation)
#Region "Variables"
    ''' <summary>
    ''' Controls created in ConstructUI; the WithEvents ones feed the handlers below, so a handler
    ''' only runs once its field has been assigned there.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_StorageExpense As DropDownControl
    Private WithEvents DD_StorageIncome As DropDownControl
    Private WithEvents DD_Complect As DropDownControl
    Private CE_Quantity As PopupCalcEditExt
    Private DD_TransitAcc As DropDownControl
    ''' <summary>
    ''' The two analytic-group controls are created only when Doc.ParamAnalyticsCount allows them,
    ''' so either field can still be Nothing; every use is guarded by the same count checks.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    ''' <summary>
    ''' Shows the party-selection text; typing is disabled, and the drop-down button opens the party
    ''' dialog instead of a list.
    ''' </summary>
    Private WithEvents DD_PartyMethod As DropDownCommentControl
    Private CB_Comment As ComboBoxEditExt

    Private WithEvents BE_LoadComplectPartsList As Button
    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' Pattern parameters handed to the entries control; the date and analytic-group handlers
    ''' update them so transaction patterns see the current header values.
    ''' </summary>
    Private DocParams As PatternParams

    ''' <summary>
    ''' Next RowID to hand out to a new part row. It is loaded from Doc.MaxRowID, written back in
    ''' FillDocument, reset to 0 for a fresh document or a full reload, and advanced after each add
    ''' so IDs do not repeat within the document.
    ''' </summary>
    Private maxRowId As Int32
    Private WithEvents MTComplectTableView As TableView
    ''' <summary>
    ''' Window-owned list behind the parts grid; it holds the same row objects as
    ''' Doc.ComplectPartsList, which FillDocument rebuilds from it.
    ''' </summary>
    Private MTComplectPartsList As BindingList(Of MTDecomplectation.MTDecomplectationSpecificationRow)
    Private WithEvents MTComplectPartsGrid As DocumentGridControl
    Private MTCodeCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private PricePart As DocumentGridColumn
    Private SummaPart As DocumentGridColumn
    Private AccCol As DocumentGridColumn

    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonMTOperJournal As BarButtonItem

    Private WithEvents BarButtonJumpTo As BarButtonItem
#End Region

#Region "Overridable properties"
    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.DocMTDeComplectation
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Warehouse_Documents_MaterialsReverseKitting"
        End Get
    End Property
#End Region

#Region "overridable"
    ''' <summary>
    ''' Builds the header, the General tab with kit fields and the parts grid, and the Transactions
    ''' tab. AddItemsToRibbon must run first because it creates the two journal buttons that are
    ''' disabled here for documents not yet stored.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        AddItemsToRibbon()

        If Not Doc.StoredInDb Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim SDV As New Directories.StoragesDataView
        Dim grpMain As LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Horizontal)
        DC_Date = MyBase.AddDateControl(grpMain, Core.Resources.DateWord, True)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        BE_DocNum = MyBase.AddButtonEditControl(grpMain, Core.Resources.DocNumber, True, CommonConst.gLenDocNum)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        DD_StorageExpense = MyBase.AddDropDownControl(Nothing,
                               BusinessObjects.Resources.Resources.OutStorage, True, SDV)
        DD_StorageIncome = MyBase.AddDropDownControl(Nothing,
                              BusinessObjects.Resources.Resources.InStorage, True, SDV)

        Dim tabControl As DXTabControl = MyBase.AddTabControl()
        Dim General As LayoutGroup = MyBase.AddTabedGroup(tabControl, Core.Resources.General, "Tab_General")

        DD_Complect = MyBase.AddDropDownControl(General,
                               Core.Resources.Complect, True, New Directories.ComplectsDataView, True)
        CE_Quantity = MyBase.AddNumericControl(General, Core.Resources.Quantity, True, 14, 4)
        DD_TransitAcc = MyBase.AddDropDownControl(General, BusinessObjects.Resources.Resources.MTComplTransitAccount, False, New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, "", "", False))

        ' ParamAnalyticsCount is used as a Boolean here, so any nonzero count adds the first group
        ' and a count of exactly 2 adds the second one as well.
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1 = MyBase.AddDropDownControl(General, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.All, True))

            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = MyBase.AddDropDownControl(General, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.All, True))
            End If
        End If
        ' The party control is given a complect data view, but its text is only ever set to the
        ' auto-selection caption or to the method returned by the party dialog.
        DD_PartyMethod = MyBase.AddDropDownCommentControl(General, Core.Resources.Party, True, New Directories.ComplectsDataView, 50)
        DD_PartyMethod.IsTextEditable = False

        ' Existing standard comments from the STDCOMM code-caption cache become the combo
        ' suggestions; free text up to 255 characters is still allowed.
        Dim commAdds = BOS.Cache.CodeCaptionCache("STDCOMM").GetList

        CB_Comment = MyBase.AddComboBoxControl(General,
                               Core.Resources.Comment, 255, False, commAdds.Select(Function(row) row.Caption))

        MTComplectPartsGrid = MyBase.AddGrid(General, BusinessObjects.Resources.Resources.MTComplectsParts)
        With MTComplectPartsGrid
            .ToolTip = BusinessObjects.Resources.Resources.MTComplectsParts
            .IsRequired = True

            .AllowMoveUp = True
            .AllowMoveDown = True
            MTComplectTableView = .View
            BE_LoadComplectPartsList = .AddButton("fill_down_16.png", Core.Resources.ButtonLoad,
                                               Core.Resources.ButtonLoad)
            BE_LoadComplectPartsList.IsTabStop = True

            ' Only the code and quantity columns are freely edited; name and unit are read-only
            ' because CellValueChanged fills them from the material once a code is chosen.
            MTCodeCol = .AddDropDownColumn("MTCode", Core.Resources.Code, New Directories.MaterialsDataView(False, True, False),
                                           True)
            MTCodeCol.Width = 125

            With .AddStringColumn("MTName", Core.Resources.Name, 200, True)
                .AllowEditing = DefaultBoolean.False
                .Width = 225
            End With
            .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True).AllowEditing = DefaultBoolean.False
            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4)

            PricePart = .AddNumberColumn("PricePart", BusinessObjects.Resources.Resources.SummaPart,
                                         15, 3, False, True)
            SummaPart = .AddNumberColumn("SummaPart", BusinessObjects.Resources.Resources.SummPart,
                                         15, 3, False, True)

            ' When the ShowPartIdentAccounts parameter is off, the account list is narrowed to
            ' analytics-identified accounts instead of all partner identification types.
            AccCol = .AddDropDownColumn("SyntAcc", Core.Resources.Account,
                                        New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All _
                                        , If(BOS.Params.ShowPartIdentAccounts, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.Analytics),
                                                                                    "", "", False), False)
        End With
        MTComplectPartsList = New BindingList(Of MTDecomplectation.MTDecomplectationSpecificationRow)

        Dim RowsGroup As LayoutGroup = MyBase.AddTabedGroup(tabControl, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")

        GLE_Entries = MyBase.AddEntriesControl(RowsGroup)

        ' Starts from the hosting environment's current date; DC_Date_EditValueChanged later
        ' replaces it with the document date.
        DocParams = New PatternParams(Global.QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate, BOS.NCC)
        GLE_Entries.DocParams = DocParams

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)

        RegistryKey = DocumentType.MTDeComplectationDoc.ToString

        ' Restores saved window layout under the RegistryKey set just above, so that key must be
        ' assigned before this call.
        MyBase.RestoreSettings(1090, 600)
    End Sub

    ''' <summary>
    ''' Shows a fresh document: its empty values are loaded first, then defaults are applied on top,
    ''' so the order matters. The default storage and transit account are applied only while no part
    ''' rows exist.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New BindingList(Of BusinessObjects.EntriesEngine.EntriesRow)
        LoadDataToControls()

        ' With no kit chosen there are no selected parties, so party selection starts as
        ' automatic.
        If String.IsNullOrWhiteSpace(DD_Complect.Code) Then
            DD_PartyMethod.Text = Core.Resources.AutoSelection
        End If

        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate

        SetNextDocumentNumber()
        If MTComplectPartsList.Count = 0 Then
            Dim defaultStorage As String = BOS.Params.DefaultStorage(BOS.UserId)
            If Not String.IsNullOrWhiteSpace(defaultStorage) Then
                DD_StorageExpense.Code = defaultStorage
            End If
            DD_TransitAcc.Code = BOS.Params.VarianceAcc
        End If
    End Sub

    ''' <summary>
    ''' Doc is replaced with a new document before the base call, and then every piece of window
    ''' state tied to the saved one is reset: selected parties, part rows, the RowID counter, locks,
    ''' transactions, the chosen pattern and the journal buttons, which need a stored document.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New MTDecomplectation(BOS)
        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()
        Doc.MTExpDocSelectedPartiesList.Clear()
        DD_PartyMethod.Text = Core.Resources.AutoSelection
        MTComplectPartsList.Clear()
        maxRowId = 0
        SetReadOnlyOnEditOnNewAfterSave(False)

        GLE_Entries.EntriesRows = New BindingList(Of BusinessObjects.EntriesEngine.EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""
        BarButtonMTOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Locks the header and parts only when the document is neither a draft nor deleted, so drafts
    ''' stay fully editable.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' View mode locks everything SetReadOnlyOnEditOnNewAfterSave covers and also the number,
    ''' transit account, analytics, comment and transactions.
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
    End Sub
#End Region

    ''' <summary>
    ''' Copies Doc into the controls. Part rows are added to the window's list as the same objects
    ''' and the grid is rebound to it; maxRowId resumes from the document's stored counter.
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
            If Doc.ParamAnalyticsCount Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            DD_PartyMethod.Text = .PartyMethod
            CB_Comment.EditValue = .Comment

            MTComplectPartsList.Clear()
            Dim entries As List(Of BusinessObjects.EntriesEngine.EntriesRow)
            Dim specRow As MTDecomplectation.MTDecomplectationSpecificationRow
            For Each specRow In .ComplectPartsList
                MTComplectPartsList.Add(specRow)
            Next
            MTComplectPartsGrid.ItemsSource = MTComplectPartsList
            maxRowId = .MaxRowID

            ' Each stored entry goes through Clone(Doc), and the entries control gets the
            ' resulting new list rather than the stored list itself.
            entries = New List(Of BusinessObjects.EntriesEngine.EntriesRow)
            For Each entry As BusinessObjects.EntriesEngine.EntriesRow In .GetStoredEntriesList
                entries.Add(entry.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = entries
        End With
    End Sub

#Region "Controls validation"
    ''' <summary>
    ''' Opens the party dialog in place of the drop-down. The header must validate first, so an
    ''' empty date, storage or kit, or a non-positive quantity, throws before the dialog is built.
    ''' The dialog gets mode 2 for a stored, non-draft document and mode 1 otherwise, and it works
    ''' on the document's selected-party list. On OK the party method, the total expense quantity
    ''' (which overwrites the kit quantity) and the list come back. If the kit material is not
    ''' found, no dialog opens and the drop-down is not cancelled.
    ''' </summary>
    Private Sub DD_PartyMethod_ClickDropDown(ByVal sender As Object, ByVal e As DropDownControlEventArgs) Handles DD_PartyMethod.ClickDropDown
        ValidateDocFields()

        Dim [mE] = BOS.Cache.Materials.GetMaterialByCode(DD_Complect.Code, True)
        If [mE] IsNot Nothing Then
            Dim partyWin As New MTSelectPartyWindow(DD_StorageExpense.Code,
                                                    DC_Date.EditValue.Value,
                                                    DD_Complect.Code, [mE].ExpenseMethod,
                                                    [mE].UnitBrief, CE_Quantity.Value, 0,
                                                    CType(IIf(Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted, 2, 1), Short))
            partyWin.MTExpDocSelectedPartiesList = Doc.MTExpDocSelectedPartiesList
            partyWin.load()
            partyWin.Owner = Me
            If partyWin.ShowDialog Then

                DD_PartyMethod.Text = partyWin.PartyMethod
                CE_Quantity.Value = partyWin.TotalExpQty

                Doc.MTExpDocSelectedPartiesList = partyWin.MTExpDocSelectedPartiesList
            End If
            e.Cancel = True
        End If
    End Sub


#End Region

    ''' <summary>
    ''' True locks date, kit, both storages, quantity and every grid column and command, and hides
    ''' the load button; False unlocks them all. Number, comment, transit account and transactions
    ''' are not affected.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_Complect.IsReadOnly = OnEdit
        DD_StorageIncome.IsReadOnly = OnEdit
        DD_StorageExpense.IsReadOnly = OnEdit
        CE_Quantity.IsReadOnly = OnEdit

        For Each column In MTComplectPartsGrid.Grid.Columns
            column.ReadOnly = OnEdit
        Next

        MTComplectPartsGrid.AllowAdd = Not OnEdit
        MTComplectPartsGrid.AllowEdit = Not OnEdit
        MTComplectPartsGrid.AllowDelete = Not OnEdit
        MTComplectPartsGrid.AllowDublicate = Not OnEdit
        MTComplectPartsGrid.AllowMoveUp = Not OnEdit
        MTComplectPartsGrid.AllowMoveDown = Not OnEdit

        BE_LoadComplectPartsList.Visibility = If(OnEdit, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' Only a date that validates and is not Nothing reaches the pattern parameters, so a cleared
    ''' or invalid date keeps the previous parameter date.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(ByVal sender As Object,
                                         ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue IsNot Nothing Then
                DocParams.ParamDate = DC_Date.EditValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' The number comes from the shared parameter that AfterStore advances after each save that
    ''' used it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params.DeComplectNumber
    End Sub

#Region "Complect part grid"
    ''' <summary>
    ''' Inline adds need a valid date and a chosen kit. The new row takes the current counter as its
    ''' RowID: with maxRowId 3 the row gets 3 and the counter becomes 4. The grid is told to go to
    ''' the last list position, where the row was appended.
    ''' </summary>
    Private Sub MTComplectPartsGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) _
        Handles MTComplectPartsGrid.AddingRow
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        ElseIf String.IsNullOrWhiteSpace(DD_Complect.Code) Then
            SetFocus(DD_Complect)
            Throw New ASException(Core.Resources.EmptyComplect)
        End If

        Dim row As New MTDecomplectation.MTDecomplectationSpecificationRow(Doc) With {.RowID = maxRowId}
        maxRowId += 1
        MTComplectPartsList.Add(row)
        e.rowNumber = MTComplectPartsList.Count - 1
    End Sub

    ''' <summary>
    ''' Inline duplication is refused: whenever the source row is found, the handler throws a
    ''' message naming the row's code and the kit code.
    ''' </summary>
    Private Sub MTComplectPartsGrid_DublicatingRow(ByVal sender As Object,
                                                   ByVal e As DocumentGridDublicatingRowEventArgs) _
        Handles MTComplectPartsGrid.DublicatingRow
        Dim row As MTDecomplectation.MTDecomplectationSpecificationRow = DirectCast(MTComplectPartsGrid.Grid.GetRow(e.rowHandle),  _
            MTDecomplectation.MTDecomplectationSpecificationRow)
        If row IsNot Nothing Then
            Throw New ASException(
                String.Format(BusinessObjects.Resources.Resources.WrongComplectPart, row.MTCode, DD_Complect.Code))
        End If
    End Sub


    ''' <summary>
    ''' The dialog receives the counter, the list and the grid and adds rows itself; it reports how
    ''' many it added, and the counter is advanced by that count so that later RowIDs do not repeat
    ''' the ones it used.
    ''' </summary>
    Private Sub MTComplectPartsGrid_AddingRowWithDialog(ByVal sender As Object,
                                                        ByVal e As DocumentGridAddingRowEventArgs) _
        Handles MTComplectPartsGrid.AddingRowWithDialog
        ValidateInnerDocFields()
        Dim dialog As New MTDeComplRowAddEditDialog(DialogWindowMode.NewMode, Me, maxRowId, DD_Complect.Code, CE_Quantity.Value, MTComplectPartsList, MTComplectPartsGrid)
        dialog.Invoke()
        Dim addRows As Int32 = dialog.AddedRows
        If addRows Then
            maxRowId += addRows
            MTComplectPartsGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Same as adding with the dialog, but the chosen row is passed as the template; nothing
    ''' happens when the handle has no row.
    ''' </summary>
    Private Sub MTComplectPartsGrid_DublicatingRowWithDialog(ByVal sender As Object,
                                                             ByVal e As DocumentGridDublicatingRowEventArgs) _
        Handles MTComplectPartsGrid.DublicatingRowWithDialog
        Dim row As MTDecomplectation.MTDecomplectationSpecificationRow = DirectCast(MTComplectPartsGrid.Grid.GetRow(e.rowHandle),  _
            MTDecomplectation.MTDecomplectationSpecificationRow)
        If row Is Nothing Then Exit Sub
        ValidateInnerDocFields()
        Dim dialog As New MTDeComplRowAddEditDialog(DialogWindowMode.NewMode, Me, maxRowId, DD_Complect.Code, CE_Quantity.Value, MTComplectPartsList, MTComplectPartsGrid, row)
        dialog.Invoke()
        Dim addRows As Int32 = dialog.AddedRows
        If addRows Then
            maxRowId += addRows
            MTComplectPartsGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' AllowEdit picks edit or view mode for the dialog. Its result goes back to the grid through
    ''' the ByRef Result, and the grid is refreshed only after a confirmed edit.
    ''' </summary>
    Private Sub MTComplectPartsGrid_EditingRowWithDialog(ByVal sender As Object,
                                                         ByVal e As DocumentGridDublicatingRowEventArgs,
                                                         ByVal AllowEdit As Boolean, ByRef Result As Boolean) _
        Handles MTComplectPartsGrid.EditingRowWithDialog
        Dim row As MTDecomplectation.MTDecomplectationSpecificationRow = DirectCast(MTComplectPartsGrid.Grid.GetRow(e.rowHandle),  _
            MTDecomplectation.MTDecomplectationSpecificationRow)
        If row Is Nothing Then Exit Sub
        ValidateInnerDocFields()
        Dim dialog As New MTDeComplRowAddEditDialog(If(AllowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode),
                                                    Me, maxRowId, DD_Complect.Code, CE_Quantity.Value, MTComplectPartsList, MTComplectPartsGrid, row)
        Result = dialog.Invoke().Value
        If AllowEdit Then
            If Result Then
                MTComplectPartsGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    Private Sub MTComplectPartsGrid_MovingRowUp(ByVal sender As Object,
                                                ByVal e As DocumentGridMovingRowUpOrDownEventArgs) _
        Handles MTComplectPartsGrid.MovingRowUp

        ' The row is moved by the list indices of the row and its displayed neighbour, because a sorted
        ' grid's row handle is not the list index. With a filter or grouping hiding rows, the list is not reordered.
        If MTComplectTableView.Grid.VisibleRowCount = MTComplectPartsList.Count Then
            Dim row As MTDecomplectation.MTDecomplectationSpecificationRow =
                    DirectCast(MTComplectPartsGrid.Grid.GetRow(e.rowHandle),  _
                MTDecomplectation.MTDecomplectationSpecificationRow)
            If row Is Nothing Then Exit Sub

            ' Moving up takes the list index of the row shown above. Removing first does not shift
            ' that smaller index: list A,B,C with C moved up gives target 1, then A,B, then A,C,B.
            Dim listIndex As Integer = MTComplectPartsGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
            Dim targetIndex As Integer = MTComplectPartsGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
            MTComplectPartsList.RemoveAt(listIndex)
            MTComplectPartsList.Insert(targetIndex, row)
        End If
    End Sub

    Private Sub MTComplectPartsGrid_MovingRowDown(ByVal sender As Object,
                                                  ByVal e As DocumentGridMovingRowUpOrDownEventArgs) _
        Handles MTComplectPartsGrid.MovingRowDown
        ' Same rule as for moving up: the list is only reordered while every list row is visible.
        If MTComplectTableView.Grid.VisibleRowCount = MTComplectPartsList.Count Then
            Dim row As MTDecomplectation.MTDecomplectationSpecificationRow =
                    DirectCast(MTComplectPartsGrid.Grid.GetRow(e.rowHandle),  _
                MTDecomplectation.MTDecomplectationSpecificationRow)
            If row Is Nothing Then Exit Sub

            ' The target is the list index of the row shown below. After the removal, inserting at
            ' that index puts the row after its neighbour: A,B,C with A moved down gives target 1,
            ' then B,C, then B,A,C.
            Dim listIndex As Integer = MTComplectPartsGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
            Dim targetIndex As Integer = MTComplectPartsGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
            MTComplectPartsList.RemoveAt(listIndex)
            MTComplectPartsList.Insert(targetIndex, row)
        End If
    End Sub

    ''' <summary>
    ''' Keeps a part row consistent after an inline edit. A new code reloads the row from the
    ''' material, and a quantity, price or sum edit recomputes the dependent value. The grid is
    ''' refreshed at the end so the computed cells show.
    ''' </summary>
    Private Sub MTComplectTableView_CellValueChanged(ByVal sender As Object,
                                                     ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) _
        Handles MTComplectTableView.CellValueChanged
        Dim row As MTDecomplectation.MTDecomplectationSpecificationRow =
                DirectCast(MTComplectPartsGrid.Grid.GetRow(e.RowHandle),  _
            MTDecomplectation.MTDecomplectationSpecificationRow)
        If row IsNot Nothing Then
            If e.Column Is MTCodeCol Then
                Try
                    ' A cleared code empties the row and sets MTID to -1.
                    If e.Value Is Nothing OrElse
                        String.IsNullOrWhiteSpace(e.Value.ToString()) Then
                        row.MTID = -1
                        row.MTName = ""
                        row.UnitBrief = ""
                        row.UnitFraction = False
                        row.Quantity = 0
                        row.PricePart = 0
                        row.SummaPart = 0
                        row.SyntAcc = ""
                    Else
                        Dim MTCode As String = e.Value.ToString()
                        ' The kit cannot be one of its own parts. The code is cleared and the
                        ' throw lands in the Catch below, which empties the rest of the row and
                        ' reports the message.
                        If MTCode.Trim = DD_Complect.Code.Trim Then
                            row.MTCode = ""
                            Throw New ASException(BusinessObjects.Resources.Resources.InvalidCodeInMTComplectation)
                        End If
                        ' A repeated code is allowed only if the user confirms it. Answering No
                        ' empties the row and stops here; Yes stops the scan at the first match
                        ' and goes on to load the material.
                        For Each mfMTSpecRow In MTComplectPartsList
                            If Not row Is mfMTSpecRow Then
                                If RTrim(MTCode) = RTrim(mfMTSpecRow.MTCode) Then
                                    If Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, MTCode),
                                                       CommonConst.ProgramName,
                                                       MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                        row.MTCode = ""
                                        row.MTID = -1
                                        row.MTName = ""
                                        row.UnitBrief = ""
                                        row.UnitFraction = False
                                        row.Quantity = 0
                                        row.PricePart = 0
                                        row.SummaPart = 0
                                        row.SyntAcc = ""
                                        MTComplectPartsGrid.Grid.RefreshData()
                                        Exit Sub
                                    Else
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                        ' Loading the material can throw for an unknown code, which also ends in
                        ' the Catch reset. A new code always resets quantity, price and sum to 0.
                        Dim material As New Material(BOS, MTCode, False, True)
                        row.MTID = material.MTID
                        row.MTName = material.Caption
                        row.UnitBrief = material.UnitBrief
                        row.UnitFraction = material.UnitFraction
                        row.Quantity = 0
                        row.PricePart = 0
                        row.SummaPart = 0
                        row.SyntAcc = material.SyntAcc
                    End If
                Catch ex As Exception
                    row.MTName = ""
                    row.MTID = -1
                    row.UnitBrief = ""
                    row.UnitFraction = False
                    row.Quantity = 0
                    row.PricePart = 0
                    row.SummaPart = 0
                    row.SyntAcc = ""
                    Settings.ErrorHandler(ex)
                End Try
            ElseIf e.Column Is QuantityCol Then
                ' A price takes priority: quantity 4 with PricePart 2.5 gives SummaPart 10. With
                ' no price but a sum of 9, quantity 4 gives PricePart 2.25; a zero quantity leaves
                ' the price unchanged.
                If row.PricePart <> 0 Then
                    row.SummaPart = (CDec(e.Value) * row.PricePart).RoundAs(3)
                ElseIf row.SummaPart <> 0 Then
                    If CDec(e.Value) <> 0 Then
                        row.PricePart = (row.SummaPart / CDec(e.Value)).RoundAs(3)
                    End If
                End If
            ElseIf e.Column Is PricePart Then
                ' A price edit recomputes the sum from the current quantity. A sum edit recomputes
                ' the price only when the quantity is nonzero, which avoids division by zero.
                row.SummaPart = (CDec(e.Value) * row.Quantity).RoundAs(3)
            ElseIf e.Column Is SummaPart Then
                If row.Quantity <> 0 Then _
                    row.PricePart = (CDec(e.Value) / row.Quantity).RoundAs(3)
            End If
            MTComplectPartsGrid.Grid.RefreshData()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Reloads the next number from parameters and selects it so it can be typed over.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() _
        Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Selected parties were picked for the storage code given to the party dialog, so changing
    ''' from one non-empty storage to another drops them and goes back to automatic selection.
    ''' Setting the first storage on a new document does not.
    ''' </summary>
    Private Sub DD_StorageExpense_EditValueChanged(ByVal sender As Object,
                                                   ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
        Handles DD_StorageExpense.EditValueChanged
        If RTrim(CType(e.NewValue, String)) <> RTrim(CType(e.OldValue, String)) Then
            If Not String.IsNullOrWhiteSpace(e.OldValue.ToString()) Then
                Doc.MTExpDocSelectedPartiesList.Clear()
                DD_PartyMethod.Text = Core.Resources.AutoSelection
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the part rows from the kit's stored parts list. The kit fields must validate first,
    ''' and existing rows are replaced only after the user confirms. Any failure is passed to the
    ''' error handler.
    ''' </summary>
    Private Sub BE_LoadComplectPartsList_Click(ByVal sender As Object,
                                               ByVal e As RoutedEventArgs) Handles BE_LoadComplectPartsList.Click
        Try
            ValidateInnerDocFields()

            If MTComplectPartsList.Count > 0 Then
                If Core.UI.MessageBox.Show(Core.Resources.RefreshComplectGrid,
                                                                  CommonConst.ProgramName,
                                                                  MessageBoxButton.YesNo, MessageBoxImage.Question,
                                                                  MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                MTComplectPartsList.Clear()
            End If

            Dim MTeD = BOS.Cache.Materials.GetMaterialByCode(DD_Complect.Code, True)

            If MTeD IsNot Nothing Then
                ' Only parts of type "1" become rows; other types are skipped. The counter
                ' restarts at 0 only when the kit has parts, so an empty list leaves it unchanged.
                Dim ComplectPartsList As List(Of BusinessObjects.Directories.MTComplectsPartsRow) =
                        BOS.Data.GetMTComplectsPartsDataProvider(MTeD.MTID).Execute(Nothing)
                If ComplectPartsList.Count > 0 Then
                    maxRowId = 0
                    For Each MTComplectsPartsRowRow As BusinessObjects.Directories.MTComplectsPartsRow In ComplectPartsList
                        If MTComplectsPartsRowRow.Type = "1" Then 'Материал
                            Dim material As New Material(BOS, MTComplectsPartsRowRow.MTSourceID, False, True)
                            Dim MTDecomplectationSpecificationRowRow As New BusinessObjects.MTDecomplectation.MTDecomplectationSpecificationRow(Doc)
                            With MTDecomplectationSpecificationRowRow
                                .MTID = MTComplectsPartsRowRow.MTSourceID
                                .MTCode = MTComplectsPartsRowRow.MTSource
                                .MTName = MTComplectsPartsRowRow.MTSourceCaption
                                .UnitBrief = MTComplectsPartsRowRow.UnitBrief
                                .UnitFraction = material.UnitFraction
                                ' The part's per-kit quantity is multiplied by the kit quantity,
                                ' and the result is then divided by ComplectQTY when that is
                                ' nonzero. The material is looked up by the part's source ID to
                                ' get its unit fraction flag and account.
                                .Quantity = RoundAs(MTComplectsPartsRowRow.QTY * CE_Quantity.Value, 4)

                                .PricePart = MTComplectsPartsRowRow.SummPart
                                .SyntAcc = material.SyntAcc
                                .RowID = maxRowId
                            End With

                            If MTComplectsPartsRowRow.ComplectQTY <> 0 Then
                                MTDecomplectationSpecificationRowRow.Quantity =
                                    RoundAs(MTDecomplectationSpecificationRowRow.Quantity / MTComplectsPartsRowRow.ComplectQTY,
                                            4)
                            End If
                            ' SummaPart is taken from the quantity after it is divided by
                            ' ComplectQTY above, so it is the price times the final quantity.
                            ' Example: QTY 2, kit quantity 3 gives 6; ComplectQTY 2 leaves
                            ' Quantity 3; SummPart 1.5 then gives SummaPart 4.5.
                            MTDecomplectationSpecificationRowRow.SummaPart =
                                                RoundAs(MTComplectsPartsRowRow.SummPart * MTDecomplectationSpecificationRowRow.Quantity, 4)
                            MTComplectPartsList.Add(MTDecomplectationSpecificationRowRow)
                            maxRowId += 1
                        End If
                    Next
                End If
                MTComplectPartsGrid.Grid.RefreshData()
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Full header check used before the party dialog: date, a non-empty and existing expense
    ''' storage, then the kit fields. Each failure focuses the control and throws, so only the first
    ''' problem is reported.
    ''' </summary>
    Private Sub ValidateDocFields()
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        If String.IsNullOrWhiteSpace(DD_StorageExpense.Code) Then
            SetFocus(DD_StorageExpense)
            Throw New ASException(Core.Resources.ValidEmptyExpenseStorage)
        End If

        If Not DD_StorageExpense.DoValidate Then
            SetFocus(DD_StorageExpense)
            Throw New ASException(
                String.Format(BusinessObjects.Resources.Resources.StorageNotExist, DD_StorageExpense.Code))
        End If

        ValidateInnerDocFields()
    End Sub

    ''' <summary>
    ''' Kit checks shared by the grid dialogs and the load button: the kit code is present and
    ''' valid, and the kit quantity is above zero.
    ''' </summary>
    Private Sub ValidateInnerDocFields()
        If String.IsNullOrWhiteSpace(DD_Complect.Code) Then
            SetFocus(DD_Complect)
            Throw New ASException(Core.Resources.EmptyComplect)
        End If

        If Not DD_Complect.DoValidate Then
            SetFocus(DD_Complect)
            Throw New ASException(
                String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, DD_Complect.Code))
        End If

        If CE_Quantity.Value <= 0 Then
            SetFocus(CE_Quantity)
            Throw New ASException(BusinessObjects.Resources.Resources.ErrNegOrZeroQuantity)
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to a real change, ignoring surrounding spaces. It copies the code into Doc,
    ''' drops the selected parties if there was a previous kit, and sets Doc.MTID from the material.
    ''' </summary>
    Private Sub DD_Complect_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
        Handles DD_Complect.EditValueChanged
        If e.OldValue.ToString().Trim() <> e.NewValue.ToString().Trim Then
            With Doc
                .MTComplectCode = DD_Complect.Code

                If Not String.IsNullOrWhiteSpace(e.OldValue.ToString()) Then
                    Doc.MTExpDocSelectedPartiesList.Clear()
                    DD_PartyMethod.Text = Core.Resources.AutoSelection
                End If

                Try
                    Dim materialDb As New BusinessObjects.Material(BOS, .MTComplectCode, False, True)
                    .MTID = materialDb.MTID
                    ' A kit with a fractional unit allows four decimals in the quantity; otherwise
                    ' the mask allows whole numbers only, up to nine digits.
                    If materialDb.UnitFraction Then
                        CE_Quantity.Mask = GetCurrencyFormat(14, 4)
                    Else
                        CE_Quantity.Mask = GetCurrencyFormat(9, 0)
                    End If
                Catch EX As Exception
                    Settings.ErrorHandler(EX)
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Keeps the pattern parameters in step with the analytic group so generated transactions use
    ''' it.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As Object,
                                                   ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
        Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
        Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

#Region "Journal Localise"
    ''' <summary>
    ''' Both journal buttons are always created, even without permission, so the IsEnabled calls in
    ''' ConstructUI, OnNewAfterSave and AfterStore never meet Nothing. They are only linked into the
    ''' ribbon when AllowOperationOrView permits. The journals sub-item is always added to the
    ''' toolbar, and it holds the operations journal link only when that is permitted.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        MyBase.AddRibbonPageGroupReportes()

        BarSubItemJournals = New BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png")
            .LargeGlyph = Settings.GetImage("report_32.png")
        End With

        BarButtonMTOperJournal = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTOperationsJournal) Then
            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png")
                .LargeGlyph = Settings.GetImage("report_32.png")
            End With
            Me.RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink())

            Dim linkM As BarItemLink = BarButtonMTOperJournal.CreateLink()
            linkM.MergeType = BarItemMergeType.MergeItems
            BarSubItemJournals.ItemLinks.Add(linkM)
        End If

        BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal) Then
            MyBase.AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With
            Me.RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Me.Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        Me.BarManager.Items.Add(BarSubItemJournals)
        Me.Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(ByVal sender As Object,
                                                 ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) _
        Handles BarButtonMTOperJournal.ItemClick
        ' Opens the operations journal report for this document; it is disabled until the document
        ' has been stored.
        modDocumentWindow.ShowDocReportByISN(BusinessObjects.NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object,
                                          ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) _
        Handles BarButtonJumpTo.ItemClick
        ' Uses the document date as both ends of the journal range so the jump lands on this
        ' document.
        modDocumentWindow.JumpToDocInJournal(Doc.ISN, DocumentType.MTDeComplectationDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub
#End Region

    ''' <summary>
    ''' Writes the controls back into Doc before a store. The parts list is rebuilt from the
    ''' window's rows along with the RowID counter. Manually edited transactions are copied over
    ''' as-is; in any other state the store request is told to regenerate them.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text

            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue
            Else
                ' An empty date is stored as Nothing, which for a date value is its default value.
                .DocDate = Nothing
            End If
            .StorageIncome = DD_StorageIncome.Code
            .StorageExpense = DD_StorageExpense.Code
            .MTComplectCode = DD_Complect.Code
            .Quantity = CE_Quantity.Value
            .TransitSyntAcc = DD_TransitAcc.Code
            If Doc.ParamAnalyticsCount Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .PartyMethod = DD_PartyMethod.Text
            .Comment = CB_Comment.Text
            ' Complect parts
            .MaxRowID = maxRowId
            .ComplectPartsList.Clear()
            For Each row As BusinessObjects.MTDecomplectation.MTDecomplectationSpecificationRow In MTComplectPartsList
                .ComplectPartsList.Add(row)
            Next
            ' Transactions
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each row In GLE_Entries.EntriesRows
                    .AddNewEntry(row)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' The shared next-number parameter is advanced only when this save used that exact number, so
    ''' a hand-typed number leaves the sequence alone. The open data-view panel, if any, is updated
    ''' with the saved document and the journal buttons are enabled.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            If BOS.Params.DeComplectNumber.Trim = .DocNum.Trim Then
                BOS.Params.DeComplectNumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If
            WriteInHistory()

            Dim view = Settings.HostingEnvironment.FindDataViewPanel(DvpID)
            If view IsNot Nothing Then view.Update(.ISN, True)
        End With

        BarButtonMTOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

#Region "EntriesControl Localise"
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) _
        Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates transactions without storing the document and refreshes the control only when
    ''' that succeeds.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) _
        Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    ''' <summary>
    ''' Unlike LoadDataToControls, this hands the document's stored list to the control directly,
    ''' without cloning.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

#End Region

    ''' <summary>
    ''' Maps document field names to their controls; unknown names give Nothing, and so do the
    ''' analytic groups when ParamAnalyticsCount left them uncreated.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Date" : Return DC_Date
            Case "ComplectPartsList" : Return MTComplectPartsGrid
            Case "StorageExpense" : Return DD_StorageExpense
            Case "StorageIncome" : Return DD_StorageIncome
            Case "AnalyticGroup1" : Return DD_AnalyticGroup1
            Case "AnalyticGroup2" : Return DD_AnalyticGroup2
            Case "EntriesEngine" : Return GLE_Entries
            Case Else : Return Nothing
        End Select
    End Function

#Region "Print & Protect"

    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, mode As PrintMode)
        modDocumentWindow.PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Printing is also offered for a new, unsaved document.
    ''' </summary>
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Templates come from the "D" template cache, filtered to this document type with an empty
    ''' sub-key.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.MTDeComplectationDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.MTDeComplectationDoc, "")
    End Function

    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

#End Region

End Class
