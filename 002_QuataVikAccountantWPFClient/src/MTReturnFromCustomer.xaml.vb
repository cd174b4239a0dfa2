' Edits a return of materials from a customer: a header with the document number, dates, buyer,
' currency, analytics and VAT type, and a specification grid whose rows live in MTRetFromCustList.
' Choosing a buyer loads a Partner, copies its details into the buyer fields and rebinds the buyer
' account lookup. Grid events add, duplicate, edit, move and look up rows, either directly or
' through MTRetFromCustRowAddEditDialog. The shared maxRowId counter supplies each new row's
' RowID. Most row changes end with a grid refresh and CalcSummAndSummVAT so the totals follow the
' rows.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.UI
Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.MTReturnFromCustomer)
    Private TE_Contract As TextEditExt
    Private DC_ContractDate As DateEditControl
    Private DD_BuyerSyntAcc As DropDownControl
    Private TE_BuyerName As TextEditExt
    Private TE_BuyerLegalAddress As TextEditExt
    Private DD_BuyerSettlAcc As DropDownControl
    Private CEC_BuyerForeign As CheckEditExt
    Private CB_BuyerMngPost As ComboBoxEditExt
    Private TE_BuyerMngName As TextEditExt
    Private CB_BuyerChiefAccPost As ComboBoxEditExt
    Private TE_BuyerChiefAccName As TextEditExt
    ''' <summary>
    ''' Receives the analytic group codes as soon as either analytic dropdown changes.
    ''' </summary>
    Private DocParams As PatternParams
    ''' <summary>
    ''' Holds the specification rows. Every add, duplicate and move edits this list, and the dialogs
    ''' receive it so they can add rows to it themselves.
    ''' </summary>
    Private MTRetFromCustList As BindingList(Of MTInvoiceRetail.MTInvoiceSpecificationRow)
    Private StorageCol As DocumentGridColumn
    Private ItemCodeCol As DocumentGridColumn
    Private CostSyntAccCol As DocumentGridColumn
    Private ExpAccCol As DocumentGridColumn
    Private CB_ShippingAddressStart As ComboBoxEditExt

    ''' <summary>
    ''' Next RowID to hand out. A direct add or duplicate uses it and then adds one; a dialog add
    ''' advances it by the dialog's AddedRows. For example, 5 plus 3 dialog rows gives 8. Deleting a
    ''' row never lowers it, so RowIDs are not reused.
    ''' </summary>
    Private maxRowId As Integer
    ''' <summary>
    ''' When set, choosing a buyer copies the buyer's sale discount into CE_DiscountPercent, and the
    ''' flag is passed to the row dialogs.
    ''' </summary>
    Private UseDiscount As Boolean

    ''' <summary>
    ''' Fields declared WithEvents are the controls whose events are handled below through Handles
    ''' clauses.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_Buyer As DropDownControl
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private WithEvents CB_BuyerBusinessAddress As ComboBoxEditExt
    Private WithEvents TE_BuyerTaxCode As ButtonEditExt
    Private WithEvents DD_VATType As DropDownControl
    Private WithEvents DD_Storage As DropDownControl
    Private WithEvents CE_DiscountPercent As PopupCalcEditExt
    Private WithEvents MTRetFromCustGrid As DocumentGridControl
    Private WithEvents MTRetFromCustTableView As DevExpress.Xpf.Grid.TableView
    Private WithEvents CB_CarNumber As ComboBoxEditExt

#Region "Main document fields"

#Region "Main"

    ''' <summary>
    ''' Car numbers load lazily on the first dropdown click. If loading fails, ItemsSource stays
    ''' Nothing, so the next click tries again, and the error goes to Settings.ErrorHandler instead
    ''' of propagating.
    ''' </summary>
    Private Sub CB_CarNumber_ClickDropDown(ByVal sender As Object, ByVal e As ComboBoxEditExtEventArgs) Handles CB_CarNumber.ClickDropDown
        If CB_CarNumber.ItemsSource Is Nothing Then
            Try
                Dim identityProvider As New QuataVik.Core.UI.GE.GE.RSIdentityProvider(Me)
                Dim carNumbers = Main.BOS.GetRSServiceCarNumbersDataProvider(AddressOf identityProvider.GetRSIdentity).Execute(Nothing)
                CB_CarNumber.ItemsSource = carNumbers
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

#End Region

#Region "FromTo"

    ''' <summary>
    ''' Fills in the suggested number and selects it, so typing replaces it at once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        ' The number is read from the parameters each time; nothing here reserves or advances it.
        BE_DocNum.EditValue = Main.BOS.Params().MTReturnFromCustNumber
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
        Handles DD_AnalyticGroup1.EditValueChanged

        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code

    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
        Handles DD_AnalyticGroup2.EditValueChanged

        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code

    End Sub

#End Region

#Region "Buyer"

    ''' <summary>
    ''' A buyer counts as chosen only when its code is non-blank and the dropdown validates.
    ''' Otherwise every buyer field is cleared under the same read-only and localization guards as
    ''' the fill branch.
    ''' </summary>
    Private Sub DD_Buyer_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Buyer.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_Buyer.Code) AndAlso DD_Buyer.DoValidate Then
            Dim Buyer As New Partner(Main.BOS, DD_Buyer.Code, True)

            With Buyer

                ' Name and tax code are overwritten only under Georgia localization or when the
                ' field is editable. Otherwise the current text is kept.
                If SettingsHelper.Localization = Localizations.Georgia OrElse Not TE_BuyerName.IsReadOnly Then
                    TE_BuyerName.Text = .Caption
                End If
                TE_BuyerLegalAddress.Text = .Address
                CB_BuyerBusinessAddress.Text = .BusinessAddress
                ' The partner's business address captions become the choices for both address
                ' combos; the shipping start combo reuses the same source below.
                CB_BuyerBusinessAddress.ItemsSource = .PartnerBusinessAddresses.Select(Function(row) row.Caption)
                ' The shipping start address is overwritten only when its layout item is visible
                ' and the combo is editable, but its choices are always replaced. The combo's
                ' parent must be a LayoutItemWithRequired, or this cast throws.
                If CType(CB_ShippingAddressStart.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible Then
                    If Not CB_ShippingAddressStart.IsReadOnly Then
                        CB_ShippingAddressStart.Text = .BusinessAddress
                    End If
                End If
                CB_ShippingAddressStart.ItemsSource = CB_BuyerBusinessAddress.ItemsSource
                CEC_BuyerForeign.IsChecked = .Foreign

                DD_BuyerSettlAcc.Code = .DefaultSettlementAccount
                ' Settlement account choices are limited to this partner's bank accounts through
                ' its PartID.
                DD_BuyerSettlAcc.DataView = New Directories.PartnerAccountsInBankDataView(.PartID)
                If SettingsHelper.Localization = Localizations.Georgia OrElse Not TE_BuyerTaxCode.IsReadOnly Then
                    TE_BuyerTaxCode.Text = .TaxCode
                End If

                CB_BuyerMngPost.EditValue = .ManagerPost
                TE_BuyerMngName.Text = .ManagerFIO
                CB_BuyerChiefAccPost.EditValue = .ChiefaccPost
                TE_BuyerChiefAccName.Text = .ChiefaccFIO

                TE_Contract.Text = .Contract
                DC_ContractDate.EditValue = .ContractDate

                If UseDiscount Then
                    ' The discount is copied only when discounts are in use, so an existing value
                    ' stays untouched otherwise.
                    CE_DiscountPercent.EditValue = Buyer.SaleDiscountPercent
                End If

            End With

        Else
            If SettingsHelper.Localization = Localizations.Georgia OrElse Not TE_BuyerName.IsReadOnly Then
                TE_BuyerName.Text = String.Empty
            End If
            TE_BuyerLegalAddress.Text = String.Empty
            CB_BuyerBusinessAddress.Text = String.Empty
            CB_BuyerBusinessAddress.ItemsSource = Nothing
            If CType(CB_ShippingAddressStart.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible Then
                If Not CB_ShippingAddressStart.IsReadOnly Then
                    CB_ShippingAddressStart.Text = String.Empty
                End If
            End If
            CB_ShippingAddressStart.ItemsSource = Nothing
            DD_BuyerSettlAcc.Code = String.Empty
            If SettingsHelper.Localization = Localizations.Georgia OrElse Not TE_BuyerTaxCode.IsReadOnly Then
                TE_BuyerTaxCode.Text = String.Empty
            End If
            ' Contract, contract date, the foreign flag and the discount keep their current values
            ' when the buyer is cleared.
            CB_BuyerMngPost.EditValue = String.Empty
            TE_BuyerMngName.Text = String.Empty
            CB_BuyerChiefAccPost.EditValue = String.Empty
            TE_BuyerChiefAccName.Text = String.Empty

            DD_BuyerSettlAcc.DataView = New Directories.PartnerAccountsInBankDataView(-1)
        End If

        ' Runs in both branches, because the kind of account lookup depends on whether a buyer is
        ' set.
        BindPartnerSyntAccDataView()

    End Sub

    ''' <summary>
    ''' Both views list leaf accounts for the current currency. With no buyer the PartnerIdent kind
    ''' is used, and with a buyer the Analytics kind. DoValidate then checks the account already
    ''' entered against the new list.
    ''' </summary>
    Private Sub BindPartnerSyntAccDataView()
        If String.IsNullOrWhiteSpace(DD_Buyer.Code) Then
            DD_BuyerSyntAcc.DataView = New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, "", DD_CurrCode.Code, False, True)
        Else
            DD_BuyerSyntAcc.DataView = New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.Analytics, "", DD_CurrCode.Code, False, True)
        End If
        DD_BuyerSyntAcc.DoValidate()
    End Sub

#End Region

#End Region
#Region "Specification"

    ''' <summary>
    ''' Throws instead of showing a message when the date is invalid, so the grid's add is aborted.
    ''' The new row takes its defaults from the header: storage, discount, the VAT flag (true when
    ''' the VAT type code is "1" or "2") and the accounts. With 4 rows and maxRowId 7, the row gets
    ''' RowID 7, maxRowId becomes 8 and rowNumber 4 points the grid at the new row. Totals are not
    ''' recalculated here.
    ''' </summary>
    Private Sub MTRetFromCustGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles MTRetFromCustGrid.AddingRow
        If Not DC_Date.DoValidate() Then
            SetFocus(DC_Date, True)
            Throw New ASException(QuataVik.Core.Resources.ValidateEmptyDate)
        End If

        MTRetFromCustList.Add(
            New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc) With {
                .ItemType = GoodsItemType.Material,
                .Storage = DD_Storage.Code,
                .Discount = CE_DiscountPercent.Value,
                .ExpenseSyntAcc = Main.BOS.Params.MTSaleExpenseAcc,
                .IncomeSyntAcc = IncomeSyntAcc,
                .PartyMethod = QuataVik.Core.Resources.AutoSelection,
                .VAT = DD_VATType.Code.Inlist("1", "2"),
                .RowID = maxRowId
            }
        )
        maxRowId += 1
        e.rowNumber = MTRetFromCustList.Count - 1
    End Sub

    ''' <summary>
    ''' Dialog adding is disabled when BaseISN is set. The dialog writes rows straight into the list
    ''' and reports how many it added, and that count moves maxRowId forward.
    ''' </summary>
    Private Sub MTRetFromCustGrid_AddingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles MTRetFromCustGrid.AddingRowWithDialog
        If BaseISN <> Guid.Empty Then
            Exit Sub
        End If

        If DC_Date.DoValidate Then
            If Not DC_Date.EditValue Is Nothing Then
                Dim window As New MTRetFromCustRowAddEditDialog(DialogWindowMode.NewMode, Me, DD_Storage.Code, DD_VATType.Code, CE_DiscountPercent.Value, UseDiscount, maxRowId, MTRetFromCustList, MTRetFromCustGrid, False, Nothing)
                window.Invoke()
                Dim _rowID = window.AddedRows
                ' A count of zero means nothing was added, so no refresh or recalculation is
                ' needed.
                If _rowID <> 0 Then
                    maxRowId += _rowID
                    MTRetFromCustGrid.Grid.RefreshData()
                    CalcSummAndSummVAT()
                End If
                Exit Sub
            End If
        End If

        ' Reached when the date fails validation or is empty. Unlike AddingRow, this shows a
        ' message instead of throwing.
        SetFocus(DC_Date, True)
        MessageBox.Show(QuataVik.Core.Resources.ValidateEmptyDate, CommonConst.ProgramName(), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
    End Sub

    ''' <summary>
    ''' Duplicates without a dialog and without checking the date or BaseISN. The copy gets a new
    ''' RowID, PartyBase is set to this document's ISN and PartyRow to that same RowID. The copy is
    ''' appended at the end rather than next to the original.
    ''' </summary>
    Private Sub MTRetFromCustGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles MTRetFromCustGrid.DublicatingRow
        Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow = MTRetFromCustGrid.Grid.GetRow(e.rowHandle)
        If Row Is Nothing Then Exit Sub

        Dim newRow As New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc)
        Row.Clone(newRow)
        newRow.RowID = maxRowId
        newRow.PartyBase = Doc.ISN
        newRow.PartyRow = maxRowId
        MTRetFromCustList.Add(newRow)
        maxRowId += 1

        e.newRowNumber = MTRetFromCustList.Count - 1
        MTRetFromCustGrid.Grid.RefreshData()
        CalcSummAndSummVAT()
    End Sub

    ''' <summary>
    ''' Same rules as the dialog add, but the source row is passed so the dialog starts from a copy
    ''' of it.
    ''' </summary>
    Private Sub MTRetFromCustGrid_DublicatingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles MTRetFromCustGrid.DublicatingRowWithDialog
        If BaseISN <> Guid.Empty Then
            Exit Sub
        End If

        If DC_Date.DoValidate Then
            If Not DC_Date.EditValue Is Nothing Then
                Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow = MTRetFromCustGrid.Grid.GetRow(e.rowHandle)

                If Not Row Is Nothing Then
                    Dim window As New MTRetFromCustRowAddEditDialog(DialogWindowMode.NewMode, Me, DD_Storage.Code, DD_VATType.Code, CE_DiscountPercent.Value, UseDiscount, maxRowId, MTRetFromCustList, MTRetFromCustGrid, False, Row)
                    window.Invoke()
                    Dim _rowID = window.AddedRows
                    If _rowID <> 0 Then
                        maxRowId += _rowID
                        MTRetFromCustGrid.Grid.RefreshData()
                        CalcSummAndSummVAT()
                    End If
                End If
                ' Leaves quietly when the row handle has no row; the date message is shown only
                ' for an invalid date.
                Exit Sub
            End If
        End If

        SetFocus(DC_Date, True)
        MessageBox.Show(QuataVik.Core.Resources.ValidateEmptyDate, CommonConst.ProgramName(), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
    End Sub

    ''' <summary>
    ''' Opens the dialog in edit or view mode depending on allowEdit and hands the dialog's outcome
    ''' back through result. Unlike add and duplicate it is not blocked by BaseISN; instead BaseISN
    ''' being set is passed to the dialog. Totals are recalculated only after an editable, confirmed
    ''' edit.
    ''' </summary>
    Private Sub MTRetFromCustGrid_EditingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs, ByVal allowEdit As Boolean, ByRef result As Boolean) Handles MTRetFromCustGrid.EditingRowWithDialog
        If DC_Date.DoValidate Then
            If Not DC_Date.EditValue Is Nothing Then
                Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow = MTRetFromCustGrid.Grid.GetRow(e.rowHandle)

                If Not Row Is Nothing Then
                    Dim window As New MTRetFromCustRowAddEditDialog(If(allowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode), Me, DD_Storage.Code, DD_VATType.Code, CE_DiscountPercent.Value, UseDiscount, maxRowId, MTRetFromCustList, MTRetFromCustGrid, BaseISN <> Guid.Empty, Row)
                    result = window.Invoke()

                    If allowEdit AndAlso result Then
                        MTRetFromCustGrid.Grid.RefreshData()
                        CalcSummAndSummVAT()
                    End If
                End If

                Exit Sub
            End If
        End If

        SetFocus(DC_Date, True)
        MessageBox.Show(QuataVik.Core.Resources.ValidateEmptyDate, CommonConst.ProgramName(), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
    End Sub

    ''' <summary>
    ''' Picks a lookup by column. The item code column browses materials for Material rows and the
    ''' FA card folders view for other rows. Storage and account columns open a browser only for
    ''' Material rows, and other columns open none. The picked value reaches e.newValue only when
    ''' the browser is confirmed.
    ''' </summary>
    Private Sub MTRetFromCustGrid_ClickDropDown(ByVal sender As Object, ByVal e As DocumentGridClickDropDownEventArgs) Handles MTRetFromCustGrid.ClickDropDown
        Try
            Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow = MTRetFromCustGrid.Grid.GetRow(e.rowHandle)
            If Row Is Nothing Then Exit Sub

            Dim dataView As IDataView = Nothing

            If e.column Is ItemCodeCol Then
                If Not Row Is Nothing Then
                    If Row.ItemType = CStr(GoodsItemType.Material) Then
                        dataView = New Directories.MaterialsDataView(False, True, True)
                    Else
                        dataView = New Reports.FACardFoldersDataView("4", True)
                    End If
                End If
            ElseIf Row.ItemType = CStr(GoodsItemType.Material) Then
                If e.column Is StorageCol Then
                    dataView = New Directories.StoragesDataView
                ElseIf e.column Is CostSyntAccCol OrElse e.column Is ExpAccCol Then
                    dataView = New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, "", "", False, True)
                End If
            End If

            If Not dataView Is Nothing Then
                ' The browser opens at the cell's position with the current cell value
                ' preselected.
                Dim browserList As New ModalBrowser(dataView, False) With {
                    .LookUpValue = e.value,
                    .Owner = e.Owner,
                    .Left = e.Left,
                    .Top = e.Top
                }
                If browserList.Show(False) Then
                    e.newValue = dataView.ValueMember(browserList.SelectedRowIndex)
                End If
            End If
            ' Refreshes even when no browser was shown or it was cancelled.
            MTRetFromCustGrid.Grid.RefreshData()

        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A deletion only needs the totals recalculated; maxRowId is left as it is.
    ''' </summary>
    Private Sub MTRetFromCustGrid_DeletedRow(ByVal sender As Object) Handles MTRetFromCustGrid.DeletedRow
        CalcSummAndSummVAT()
    End Sub

    Private Sub MTRetFromCustGrid_MovingRowDown(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTRetFromCustGrid.MovingRowDown
        ' A down move shifts the row one position toward the end of the list.
        MTRetFromCustGrid_MovingRow(e, +1)
    End Sub

    Private Sub MTRetFromCustGrid_MovingRowUp(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTRetFromCustGrid.MovingRowUp
        ' An up move shifts the row one position toward the start of the list.
        MTRetFromCustGrid_MovingRow(e, -1)
    End Sub

    Private Sub MTRetFromCustGrid_MovingRow(ByVal e As DocumentGridMovingRowUpOrDownEventArgs, ByVal index As Integer)
        ' The row's list position is looked up from the row itself, and rows are moved only when
        ' nothing is hidden (every list row is visible). With a filter or grouping active, the
        ' move is silently skipped.
        If MTRetFromCustTableView.Grid.VisibleRowCount = MTRetFromCustList.Count Then
            Dim listRow As MTInvoiceRetail.MTInvoiceSpecificationRow = MTRetFromCustGrid.Grid.GetRow(e.rowHandle)

            If Not listRow Is Nothing Then
                Dim listIndex As Integer = MTRetFromCustList.IndexOf(listRow)
                ' Moves that would leave the list are ignored. With 3 rows, moving the row at
                ' index 2 down gives 3, which is not below 3, so nothing happens; moving it up
                ' removes it at 2 and reinserts it at 1.
                If listIndex + index >= 0 AndAlso listIndex + index < MTRetFromCustList.Count Then
                    MTRetFromCustList.RemoveAt(listIndex)
                    MTRetFromCustList.Insert(listIndex + index, listRow)
                End If
            End If
        End If
    End Sub

#End Region


End Class
