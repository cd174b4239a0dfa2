' Handles the grid and editor events of the retail material invoice window: drop-down lookups,
' VAT-type switching, row deletion, row moves and focus changes. Each lookup opens a modal browser
' over a data view chosen by the column and the row's item type, and writes the picked value back
' through the event args only when the browser returns True. Party selections are kept in
' Doc.MTExpDocSelectedPartiesList, which the party window replaces and row deletion prunes by
' RowID. Edits that can change amounts end with CalcSummAndSummVAT so the document totals follow
' the grid.
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Directories
Imports DevExpress.Data.Filtering
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.BusinessObjects.Reporting
Imports QuataVik.Accountant.WPFClient.Reports

Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.MTInvoiceRetailGE)


    ''' <summary>
    ''' A null row exits before any browser opens. Validation failures are thrown as ASException
    ''' and, like any other error, go to Settings.ErrorHandler, so a missing date or code reports an
    ''' error instead of opening a lookup.
    ''' </summary>
    Private Sub MTInvoiceRetailGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles MTInvoiceRetailGrid.ClickDropDown
        Try
            Dim CurrentRow As MTInvoiceSpecificationRow = MTInvoiceRetailGrid.Grid.GetRow(e.rowHandle)
            If CurrentRow Is Nothing Then Exit Sub
            If e.column Is ItemCodeCol Then
                ' Service rows browse services. Material rows browse availability at the document
                ' date for the row's storage. Any other item type leaves the value unchanged.
                If CurrentRow.ItemType = GoodsItemType.OtherService Then
                    Dim DV As IDataView = New ServicesDataView(True, True)
                    Dim MB = New ModalBrowser(DV, False)
                    MB.LookUpValue = e.value
                    MB.Owner = e.Owner
                    MB.Left = e.Left
                    MB.Top = e.Top
                    MB.SearchString = e.value
                    If MB.Show(e.UpClick) Then
                        e.newValue = DV.ValueMember(MB.SelectedRowIndex)

                    End If
                ElseIf CurrentRow.ItemType = GoodsItemType.Material Then
                    ' The availability list depends on the date, so the date editor must validate
                    ' before EditValue.Value is read.
                    If Not DC_Date.DoValidate Then Throw New ASException(Core.Resources.ValidateEmptyDate)
                    Dim DV As IDataView = New MTAvailabilityListDataView(DC_Date.EditValue.Value, CurrentRow.Storage, "2", BOS.NCC)
                    Dim MB = New ModalBrowser(DV, False)
                    MB.LookUpValue = e.value
                    MB.Owner = e.Owner
                    MB.Left = e.Left
                    MB.Top = e.Top
                    MB.SearchString = e.value
                    If MB.Show(e.UpClick) Then
                        e.newValue = DV.ValueMember(MB.SelectedRowIndex)
                    End If
                End If
            ElseIf e.column Is StorageCol Then
                ' Service rows have no storage. Exit Sub here also skips the grid refresh and the
                ' totals recalculation at the end of the handler.
                If CurrentRow.ItemType = GoodsItemType.OtherService Then Exit Sub
                Dim DV As IDataView = New StoragesDataView()
                Dim MB = New ModalBrowser(DV, False)
                MB.LookUpValue = e.value
                MB.Owner = e.Owner
                MB.Left = e.Left
                MB.Top = e.Top
                MB.SearchString = e.value
                If MB.Show(e.UpClick) Then
                    e.newValue = DV.ValueMember(MB.SelectedRowIndex)
                    ' The amount is rebuilt from quantity and price, rounded to two places. For
                    ' example, 3 × 0.333 = 0.999 gives about 1.00.
                    CurrentRow.Summa = DecimalExtension.RoundAs(CurrentRow.Quantity * CurrentRow.Price, 2)
                    MTInvoiceRetailGrid.Grid.RefreshRow(e.rowHandle)
                End If

            ElseIf e.column Is ExpAccCol Then
                ' As with storage, service rows get no expense account lookup and skip the closing
                ' refresh.
                If CurrentRow.ItemType = GoodsItemType.OtherService Then Exit Sub
                Dim DV As IDataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True)
                Dim MB = New ModalBrowser(DV, False)
                MB.LookUpValue = e.value
                MB.Owner = e.Owner
                MB.Left = e.Left
                MB.Top = e.Top
                MB.SearchString = e.value
                If MB.Show(e.UpClick) Then
                    e.newValue = DV.ValueMember(MB.SelectedRowIndex)
                End If

            ElseIf e.column Is PartyCol Then
                If CurrentRow.ItemType = GoodsItemType.OtherService Then Exit Sub

                ' The party window works from storage, date and item code, so all three are
                ' checked before it is built.
                If Not DC_Date.DoValidate Then Throw New ASException(Core.Resources.ValidateEmptyDate)
                If String.IsNullOrWhiteSpace(CurrentRow.ItemCode) Then Throw New ASException(Core.Resources.ValidateEmptyCode)
                If String.IsNullOrWhiteSpace(CurrentRow.Storage) Then Throw New ASException(Core.Resources.ValidateEmptyStorage)
                ' The last argument is 2 when the document is stored and is neither a draft nor
                ' deleted, and 1 otherwise. IIf returns Object, hence the CShort.
                Dim SPW As New MTSelectPartyWindow(CurrentRow.Storage, DC_Date.EditValue.Value, CurrentRow.ItemCode, CurrentRow.ExpenseMethod, CurrentRow.UnitBrief, CurrentRow.Quantity, CurrentRow.RowID, CShort(IIf(Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted, 2, 1)))
                ' The window starts from the document's current selections. The list is copied
                ' back only on a True dialog result, so cancelling leaves the selections as they
                ' were.
                SPW.MTExpDocSelectedPartiesList = Doc.MTExpDocSelectedPartiesList
                SPW.load()
                SPW.Owner = Me
                If SPW.ShowDialog Then
                    Doc.MTExpDocSelectedPartiesList = SPW.MTExpDocSelectedPartiesList
                    ' An empty PartyMethod means no party was chosen and the row is kept.
                    ' Otherwise the material's fields are reloaded by code, the quantity becomes
                    ' the total picked quantity, and the amount is recomputed from it.
                    If SPW.PartyMethod <> "" Then
                        Dim Material As Material = New Material(BOS, CurrentRow.ItemCode, False, True)
                        CurrentRow.ItemID = Material.MTID
                        CurrentRow.ItemName = Material.Caption
                        CurrentRow.MTID = Material.MTID
                        CurrentRow.UnitBrief = Material.UnitBrief
                        CurrentRow.UnitFraction = Material.UnitFraction
                        CurrentRow.ExpenseMethod = Material.ExpenseMethod
                        CurrentRow.Quantity = SPW.TotalExpQty
                        CurrentRow.Summa = DecimalExtension.RoundAs(CurrentRow.Quantity * CurrentRow.Price, 2)
                        CurrentRow.PartyMethod = SPW.PartyMethod
                        CurrentRow.ValidateWithoutResponse()
                        MTInvoiceRetailGrid.Grid.RefreshRow(e.rowHandle)
                    End If
                End If
                SPW = Nothing
            End If
            ' Runs after every column branch that did not exit early, so the grid and totals
            ' reflect any value written above.
            MTInvoiceRetailGrid.Grid.RefreshData()
            CalcSummAndSummVAT()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub DD_VATType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_VATType.EditValueChanged
        ' Only code "1", after trimming, shows the VAT column and offers it in the column chooser.
        ' Any other code hides it from both.
        Dim State As Boolean = (DD_VATType.Code.Trim = "1")
        MTInvoiceRetailGrid.Grid.Columns.Item("VAT").Visible = State
        MTInvoiceRetailGrid.Grid.Columns.Item("VAT").ShowInColumnChooser = State
        CalcSummAndSummVAT()
        ' The VAT sum is re-validated after the totals change, so its error state matches the new
        ' VAT type.
        CE_VATSumma.DoValidate()
    End Sub

    Private Sub MTInvoiceRetailGrid_DeletedRow(sender As Object) Handles MTInvoiceRetailGrid.DeletedRow
        CalcSummAndSummVAT()
    End Sub

    ''' <summary>
    ''' Runs before the row goes away and drops every party selection carrying the row's RowID, so
    ''' none outlive the row. DeletedRow then recomputes the totals.
    ''' </summary>
    Private Sub MTInvoiceRetailGrid_DeletingRow(sender As Object, e As DocumentGridDeletingRowEventArgs) Handles MTInvoiceRetailGrid.DeletingRow
        Dim CurrentRow As MTInvoiceSpecificationRow = MTInvoiceRetailGrid.Grid.GetRow(e.rowHandle)
        If CurrentRow Is Nothing Then Exit Sub
        Dim MTRowFindPredicate As New Engines.MTRowFindPredicate(CurrentRow.RowID)
        Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf MTRowFindPredicate.FindGridRowInList)
    End Sub

    Private Sub MTInvoiceRetailGrid_MovingRowUp(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTInvoiceRetailGrid.MovingRowUp
        ' The row is moved by the list positions of the row and its displayed neighbour, because
        ' a sorted grid's row handles are not list positions. If any rows are hidden, the move is skipped.
        If MTInvoiceRetailTableView.Grid.VisibleRowCount <> MTInvoicesRetailList.Count Then Exit Sub
        Dim CurrentRow As MTInvoiceSpecificationRow = MTInvoiceRetailGrid.Grid.GetRow(e.rowHandle)
        If CurrentRow Is Nothing Then Exit Sub
        ' Remove, then reinsert at the list position of the row displayed above.
        Dim listIndex As Integer = MTInvoiceRetailGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
        Dim targetIndex As Integer = MTInvoiceRetailGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
        ' The removal shifts later list positions down by one before the insert. For example,
        ' moving up from index 3 with the neighbour at 2: remove 3, insert at 2, and the row lands
        ' before the neighbour.
        MTInvoicesRetailList.RemoveAt(listIndex)
        MTInvoicesRetailList.Insert(targetIndex, CurrentRow)
    End Sub

    Private Sub MTInvoiceRetailGrid_MovingRowDown(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTInvoiceRetailGrid.MovingRowDown
        ' Same guard as MovingRowUp: if any rows are hidden, list positions and visible rows no
        ' longer line up, so the move is skipped.
        If MTInvoiceRetailTableView.Grid.VisibleRowCount <> MTInvoicesRetailList.Count Then Exit Sub
        Dim CurrentRow As MTInvoiceSpecificationRow = MTInvoiceRetailGrid.Grid.GetRow(e.rowHandle)
        If CurrentRow Is Nothing Then Exit Sub
        ' Remove, then reinsert at the list position of the row displayed below.
        Dim listIndex As Integer = MTInvoiceRetailGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
        Dim targetIndex As Integer = MTInvoiceRetailGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
        ' For example, moving down from index 2 with the neighbour at 3: remove 2, the neighbour
        ' shifts to 2, and inserting at 3 places the row after it.
        MTInvoicesRetailList.RemoveAt(listIndex)
        MTInvoicesRetailList.Insert(targetIndex, CurrentRow)
    End Sub

    ''' <summary>
    ''' Swaps the item code column's lookup list to match the focused row's item type. This keeps
    ''' the column's own lookup consistent with what ClickDropDown offers.
    ''' </summary>
    Private Sub MTInvoiceRetailTableView_FocusedRowHandleChanged(sender As Object, e As DevExpress.Xpf.Grid.FocusedRowHandleChangedEventArgs) Handles MTInvoiceRetailTableView.FocusedRowHandleChanged
        Dim currentRowIndex = MTInvoiceRetailTableView.FocusedRowHandle
        Dim CurrentRow = CType(MTInvoiceRetailGrid.Grid.GetRow(currentRowIndex), MTInvoiceSpecificationRow)
        If CurrentRow Is Nothing Then Exit Sub
        ChangeItemCodeColumnAdditonalView(CurrentRow.ItemType)
    End Sub

    ''' <summary>
    ''' An item type that is neither material nor service leaves the previous data view in place.
    ''' </summary>
    Private Sub ChangeItemCodeColumnAdditonalView(TypeValue As String)
        If TypeValue = GoodsItemType.Material Then
            ItemCodeCol.DataView = New MaterialsDataView(False, True, False)
        ElseIf TypeValue = GoodsItemType.OtherService Then
            ItemCodeCol.DataView = New ServicesDataView(True, False)
        End If
    End Sub

End Class
