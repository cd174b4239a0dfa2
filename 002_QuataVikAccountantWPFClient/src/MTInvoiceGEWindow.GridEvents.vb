' Handles the events of the invoice specification grid: adding, duplicating and editing rows
' through a party selection dialog, per-column dropdown lookups, deleting rows and moving them up
' or down. The handlers share window state: maxRowId, the MTInvoicesList behind the grid, and the
' document's MTExpDocSelectedPartiesList of chosen parties. Handlers that open date-dependent
' dialogs validate the document date first and throw if it is empty. Whenever rows or amounts may
' have changed, the grid is refreshed and CalcSummAndSummVAT recomputes the document totals.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.WPFClient.Reports

Partial Public Class MTInvoiceGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceGE)

#Region "Controls"
#End Region


    ''' <summary>
    ''' Opens the party selection dialog in new mode, and the dialog adds rows to MTInvoicesList and
    ''' the grid itself. maxRowId is passed in and then advanced by the number of added rows, so
    ''' later rows get higher ids. For example, with maxRowId 10 and 3 rows added it becomes 13. If
    ''' no rows were added, nothing is refreshed.
    ''' </summary>
    Private Sub MTInvoiceGrid_AddingRowWithDialog(sender As Object, e As DocumentGridAddingRowEventArgs) Handles MTInvoiceGrid.AddingRowWithDialog
        If Not DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If

        ' True only for VAT type codes "1" and "2". Any other code gives False.
        Dim IsTaskHaveVAT As Boolean = DD_VATType.Code.Inlist("1", "2")

        ' The final Nothing means no source row, which is what separates adding from duplicating.
        Dim frm As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue, DD_Storage.Code, DD_CurrCode.Code, CE_DiscountPercent.Value, IsTaskHaveVAT, mUseDiscount, maxRowId, DD_VATType.Code, MTInvoicesList, MTInvoiceGrid, Nothing)
        frm.ShowDialog()
        Dim RowCount As Integer = frm.AddedRows
        If RowCount <> 0 Then
            maxRowId += RowCount
            MTInvoiceGrid.Grid.RefreshData()
            CalcSummAndSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Follows the same flow as adding a row, but passes the clicked row to the dialog as its
    ''' source. If the handle has no row, nothing happens and the date is not checked.
    ''' </summary>
    Private Sub MTInvoiceGrid_DublicatingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles MTInvoiceGrid.DublicatingRowWithDialog
        Dim Record As MTInvoiceSpecificationRow
        Record = MTInvoiceGrid.Grid.GetRow(e.rowHandle)
        If Record IsNot Nothing Then
            If Not DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If

            Dim IsTaskHaveVAT As Boolean = DD_VATType.Code.Inlist("1", "2")

            Dim frm As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, DC_Date.EditValue, DD_Storage.Code, DD_CurrCode.Code, CE_DiscountPercent.Value, IsTaskHaveVAT, mUseDiscount, maxRowId, DD_VATType.Code, MTInvoicesList, MTInvoiceGrid, Record)
            frm.ShowDialog()
            Dim RowCount As Integer = frm.AddedRows
            If RowCount <> 0 Then
                maxRowId += RowCount
                MTInvoiceGrid.Grid.RefreshData()
                CalcSummAndSummVAT()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the dialog on the existing row, in edit mode when AllowEdit is set and in view mode
    ''' otherwise. The dialog outcome goes back to the grid through the ByRef Result. maxRowId is
    ''' not changed here because no rows are added.
    ''' </summary>
    Private Sub MTInvoiceGrid_EditingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs, AllowEdit As Boolean, ByRef Result As Boolean) Handles MTInvoiceGrid.EditingRowWithDialog
        Dim Record As MTInvoiceSpecificationRow
        Record = MTInvoiceGrid.Grid.GetRow(e.rowHandle)
        If Record IsNot Nothing Then
            If Not DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If

            Dim IsTaskHaveVAT As Boolean = DD_VATType.Code.Inlist("1", "2")

            Dim frm As New MTQWSelectPartyWindow(If(AllowEdit = True, DialogWindowMode.EditMode, DialogWindowMode.ViewMode), Me, DC_Date.EditValue, DD_Storage.Code, DD_CurrCode.Code, CE_DiscountPercent.Value, IsTaskHaveVAT, mUseDiscount, maxRowId, DD_VATType.Code, MTInvoicesList, MTInvoiceGrid, Record)
            Result = frm.ShowDialog
            ' Refreshing and recalculating happens only for an editable, confirmed dialog, since
            ' view mode cannot change the row.
            If AllowEdit Then
                If Result Then
                    MTInvoiceGrid.Grid.RefreshData()
                    CalcSummAndSummVAT()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks a lookup browser for the clicked column. The chosen value is passed back through
    ''' e.newValue only when the user confirms. Every exception, including the validation errors
    ''' thrown below, is passed to Settings.ErrorHandler instead of propagating. Branches that exit
    ''' early skip the refresh at the end.
    ''' </summary>
    Private Sub MTInvoiceGrid_ClickDropDown(ByVal sender As Object, ByVal e As QuataVik.Core.UI.DocumentGridClickDropDownEventArgs) Handles MTInvoiceGrid.ClickDropDown
        Try
            Dim Record As MTInvoiceSpecificationRow
            Record = MTInvoiceGrid.Grid.GetRow(e.rowHandle)
            ' The item code lookup depends on the row's item type: "2" gives services, "1" gives
            ' material availability, and anything else, including a missing row, gives fixed asset
            ' card folders.
            If e.column Is ItemCodeCol Then
                If Record IsNot Nothing AndAlso Record.ItemType = "2" Then
                    Dim dv As IDataView
                    dv = New ServicesDataView(True, True)
                    Dim dlg As New ModalBrowser(dv, False)
                    dlg.LookUpValue = e.value
                    dlg.Owner = e.Owner
                    dlg.Left = e.Left
                    dlg.Top = e.Top
                    dlg.SearchString = e.value
                    If dlg.Show(e.UpClick) Then
                        e.newValue = dv.ValueMember(dlg.SelectedRowIndex)
                    End If
                ElseIf Record IsNot Nothing AndAlso Record.ItemType = "1" Then
                    If Not DC_Date.DoValidate Then
                        Throw New ASException(Core.Resources.ValidateEmptyDate)
                    End If
                    Dim dv As IDataView
                    ' Uses mode "1" when the document currency is the national one or blank, and
                    ' mode "3" for any other currency.
                    If DD_CurrCode.Code = BOS.NCC OrElse String.IsNullOrWhiteSpace(DD_CurrCode.Code) Then
                        dv = New MTAvailabilityListDataView(DC_Date.EditValue, Record.Storage, "1", DD_CurrCode.Code)
                    Else
                        dv = New MTAvailabilityListDataView(DC_Date.EditValue, Record.Storage, "3", DD_CurrCode.Code)
                    End If
                    Dim dlg1 As New ModalBrowser(dv, False)
                    dlg1.LookUpValue = e.value
                    dlg1.Owner = e.Owner
                    dlg1.Left = e.Left
                    dlg1.Top = e.Top
                    dlg1.SearchString = e.value
                    If dlg1.Show(e.UpClick) Then
                        e.newValue = dv.ValueMember(dlg1.SelectedRowIndex)
                    End If
                Else
                    Dim dv As IDataView
                    dv = New FACardFoldersDataView("4", True)
                    Dim dlg As New ModalBrowser(dv, False)
                    dlg.LookUpValue = e.value
                    dlg.Owner = e.Owner
                    dlg.Left = e.Left
                    dlg.Top = e.Top
                    dlg.SearchString = e.value
                    If dlg.Show(e.UpClick) Then
                        e.newValue = dv.ValueMember(dlg.SelectedRowIndex)
                    End If
                End If
            ElseIf e.column Is StorageCol Then
                ' Storage, expense account and party lookups apply only to rows of item type "1".
                ' For other rows the click is ignored.
                If Record Is Nothing OrElse Record.ItemType <> "1" Then
                    Exit Sub
                End If
                Dim dv As IDataView = New StoragesDataView()
                Dim dlg As New ModalBrowser(dv, False)
                dlg.LookUpValue = e.value
                dlg.Owner = e.Owner
                dlg.Left = e.Left
                dlg.Top = e.Top
                dlg.SearchString = e.value
                If dlg.Show(e.UpClick) Then
                    e.newValue = dv.ValueMember(dlg.SelectedRowIndex)
                End If
            ElseIf e.column Is ExpAccCol Then
                If Record Is Nothing OrElse Record.ItemType <> "1" Then
                    Exit Sub
                End If
                Dim dv As IDataView
                ' Offers only leaf accounts, excluding analytics partner types.
                dv = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.AllExceptAnalytics, "", "", False, True)
                Dim dlg As New ModalBrowser(dv, False)
                dlg.LookUpValue = e.value
                dlg.Owner = e.Owner
                dlg.Left = e.Left
                dlg.Top = e.Top
                dlg.SearchString = e.value
                If dlg.Show(e.UpClick) Then
                    e.newValue = dv.ValueMember(dlg.SelectedRowIndex)
                End If
            ElseIf e.column Is PartyCol Then
                If Record Is Nothing OrElse Record.ItemType <> "1" Then
                    Exit Sub
                End If
                If Not DC_Date.DoValidate Then
                    Throw New ASException(Core.Resources.ValidateEmptyDate)
                End If
                ' Party selection needs the item code and storage filled in, so each missing value
                ' raises its own validation error.
                If String.IsNullOrWhiteSpace(Record.ItemCode) Then
                    Throw New ASException(Core.Resources.ValidateEmptyCode)
                End If
                If String.IsNullOrWhiteSpace(Record.Storage) Then
                    Throw New ASException(Core.Resources.ValidateEmptyStorage)
                End If
                ' The last argument is 2 when the document is already saved and neither a draft
                ' nor deleted, and 1 otherwise.
                Dim dlg As New MTSelectPartyWindow(Record.Storage, DC_Date.EditValue, Record.ItemCode, Record.ExpenseMethod, Record.UnitBrief, Record.Quantity, Record.RowID, IIf(Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted, 2, 1))
                ' The dialog works on the document-wide list of selected parties and, on
                ' confirmation, hands the list back to replace it.
                dlg.MTExpDocSelectedPartiesList = Doc.MTExpDocSelectedPartiesList
                dlg.load()
                dlg.Owner = Me
                If dlg.ShowDialog Then
                    Doc.MTExpDocSelectedPartiesList = dlg.MTExpDocSelectedPartiesList

                    ' An empty PartyMethod means no parties were chosen, so the row is left
                    ' unchanged.
                    If dlg.PartyMethod <> "" Then
                        ' Reloads the material from the item code so the row's id, name, units and
                        ' expense method match the current directory data.
                        Dim Mat As Material = New Material(BOS, Record.ItemCode, False, True)
                        Record.ItemID = Mat.MTID
                        Record.ItemName = Mat.Caption
                        Record.MTID = Mat.MTID
                        Record.UnitBrief = Mat.UnitBrief
                        Record.UnitFraction = Mat.UnitFraction
                        Record.ExpenseMethod = Mat.ExpenseMethod
                        Record.Quantity = dlg.TotalExpQty
                        ' The amount is recomputed from the selected quantity. For example, 1.5 ×
                        ' 2.333 = 3.4995, rounded to 3.50.
                        Record.Summa = (Record.Quantity * Record.Price).RoundAs(2)
                        Record.PartyMethod = dlg.PartyMethod
                        Record.ValidateWithoutResponse()
                        MTInvoiceGrid.Grid.RefreshRow(e.rowHandle)
                    End If
                End If
                dlg = Nothing
            End If
            ' Runs after any lookup branch that did not exit early, even if the browser was
            ' cancelled, so totals always reflect the rows.
            MTInvoiceGrid.Grid.RefreshData()
            CalcSummAndSummVAT()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletion has already happened here, so only the totals need recomputing.
    ''' </summary>
    Private Sub MTInvoiceGrid_DeletedRow(ByVal sender As Object) Handles MTInvoiceGrid.DeletedRow
        CalcSummAndSummVAT()
    End Sub

    ''' <summary>
    ''' Before a row is removed, the party selections matched to its RowID are dropped from the
    ''' document-wide list so they do not outlive the row.
    ''' </summary>
    Private Sub MTInvoiceGrid_DeletingRow(ByVal sender As Object, ByVal e As DocumentGridDeletingRowEventArgs) Handles MTInvoiceGrid.DeletingRow
        Dim Record As MTInvoiceSpecificationRow
        Record = MTInvoiceGrid.Grid.GetRow(e.rowHandle)
        If Record IsNot Nothing Then
            Dim rowToRemove As MTRowFindPredicate = New MTRowFindPredicate(Record.RowID)
            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowToRemove.FindGridRowInList)
        End If
    End Sub

    Private Sub MTInvoiceGrid_MovingRowUp(ByVal sender As Object, ByVal e As QuataVik.Core.UI.DocumentGridMovingRowUpOrDownEventArgs) Handles MTInvoiceGrid.MovingRowUp
        ' Moving works on MTInvoicesList by the list indexes of the row and its displayed neighbour,
        ' and runs only when every list item is visible as a grid row; with a filter hiding rows it does nothing.
        If MTInvoiceTableView.Grid.VisibleRowCount = MTInvoicesList.Count Then
            Dim Record As MTInvoiceSpecificationRow
            Record = MTInvoiceGrid.Grid.GetRow(e.rowHandle)
            If Record IsNot Nothing Then
                ' Works as a swap. With the row at list index 3 and its upper neighbour at 2,
                ' removing at 3 and inserting at 2 puts the record before the neighbour. The lower
                ' target index is unaffected by the removal.
                Dim listIndex As Integer = MTInvoiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTInvoiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                MTInvoicesList.RemoveAt(listIndex)
                MTInvoicesList.Insert(targetIndex, Record)
            End If
        End If
    End Sub

    Private Sub MTInvoiceGrid_MovingRowDown(ByVal sender As Object, ByVal e As QuataVik.Core.UI.DocumentGridMovingRowUpOrDownEventArgs) Handles MTInvoiceGrid.MovingRowDown
        ' Same guard as moving up: the row is moved in MTInvoicesList only when no rows are hidden.
        If MTInvoiceTableView.Grid.VisibleRowCount = MTInvoicesList.Count Then
            Dim Record As MTInvoiceSpecificationRow
            Record = MTInvoiceGrid.Grid.GetRow(e.rowHandle)
            If Record IsNot Nothing Then
                ' With the row at index 2 and its lower neighbour at 3, removing at 2 shifts the
                ' neighbour to 2. Inserting at 3 then places the record just after it, which swaps
                ' the two.
                Dim listIndex As Integer = MTInvoiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTInvoiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                MTInvoicesList.RemoveAt(listIndex)
                MTInvoicesList.Insert(targetIndex, Record)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Whenever focus moves, the item code column's lookup source is switched to match the focused
    ''' row's item type.
    ''' </summary>
    Private Sub MTInvoiceTableView_FocusedRowHandleChangedEventArgs(sender As Object, e As DevExpress.Xpf.Grid.FocusedRowHandleChangedEventArgs) Handles MTInvoiceTableView.FocusedRowHandleChanged
        Dim FocusedRowHandle As Integer = MTInvoiceTableView.FocusedRowHandle
        Dim Record As MTInvoiceSpecificationRow
        Record = MTInvoiceGrid.Grid.GetRow(FocusedRowHandle)
        If Record IsNot Nothing Then
            ChangeItemCodeColumnAdditonalView(Record.ItemType)
        End If
    End Sub

    ''' <summary>
    ''' Types "1", "2" and "3" map to materials, services and fixed asset card folders. Any other
    ''' value leaves the previous data view in place.
    ''' </summary>
    Private Sub ChangeItemCodeColumnAdditonalView(ByVal TypeValue As String)
        If TypeValue = "1" Then
            ItemCodeCol.DataView = New MaterialsDataView(False, True, False)
        ElseIf TypeValue = "2" Then
            ItemCodeCol.DataView = New ServicesDataView(True, False)
        ElseIf TypeValue = "3" Then
            ItemCodeCol.DataView = New FACardFoldersDataView("4", True)
        End If
    End Sub

End Class
