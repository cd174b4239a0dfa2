' Provides the editing logic for a customer-return document whose specification grid holds
' material rows (item type "1") and InvNum rows (item type "3"). Each edited cell is handled in
' CellValueChanged, which keeps the row's initial price, discount, price, sum, cost sum and VAT
' sum consistent, then refreshes the grid and recalculates document totals through
' CalcSummAndSummVAT. ShowingEditor and the item-code lookup switch depend on the same ItemType
' value, so a row's type decides both which cells can be edited and which list the code is picked
' from. A header discount percent can be pushed to every row, a storage choice fills the shipping
' fields, and a scanned bar code appends a material row.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel
Imports System.Windows.Input

Partial Public Class MTReturnFromCustomerWindow
    Inherits POEntriesDocumentWindow(Of MTReturnFromCustomer)

#Region "Controls"
#Region "Dropdowns"
    ''' <summary>
    ''' Its EditValueChanged event keeps DocParams.ParamCourse in step with the chosen rate.
    ''' </summary>
    Private WithEvents DD_CurrExChngRate As ExchangeRateControl
    ''' <summary>
    ''' Choosing a storage code here fills the address and receiver text boxes from that storage's
    ''' record.
    ''' </summary>
    Private WithEvents DDC_SupplierBusinessAddress As DropDownCommentControl
#End Region
#Region "Calculator Fields"
    ''' <summary>
    ''' Revalidated after a bar-code row is added, so the VAT sum editor reflects the new totals.
    ''' </summary>
    Private CE_VATSumma As PopupCalcEditExt
#End Region
#End Region
#Region "Variables"
#End Region
#Region "Grid Colums"
    ''' <summary>
    ''' Grid columns are compared by reference against e.Column in the grid event handlers, so each
    ''' field must hold the exact column instance shown in the grid.
    ''' </summary>
    Private ItemTypeCol As DocumentGridColumn

    Private ItemNameCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private UnitCol As DocumentGridColumn
    Private InitPriceCol As DocumentGridColumn
    Private DiscountCol As DocumentGridColumn
    Private PriceCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn

    ''' <summary>
    ''' Cost and VAT columns are editable only on material rows, and a quantity change recomputes
    ''' the cost sum only while CostPriceCol is visible.
    ''' </summary>
    Private CostPriceCol As DocumentGridColumn
    Private CostSummaCol As DocumentGridColumn
    Private VATSummaCol As DocumentGridColumn

    ''' <summary>
    ''' Editable only on material rows.
    ''' </summary>
    Private PartyCol As DocumentGridColumn
#End Region
#Region "Text Editors"
    ''' <summary>
    ''' Receives the storage address whenever a storage is chosen in DDC_SupplierBusinessAddress.
    ''' </summary>
    Private TE_ShippingAddressEnd As TextEditExt
    Private TE_ReceiverPerson As TextEditExt
#End Region
#Region "Dropdowns"

#End Region
#Region "Calculator Fields"

#End Region
#Region "Variables"
    ''' <summary>
    ''' Treated as a percentage in UpdateVATSumma, so a value of 20 means 20 percent of the cost
    ''' sum.
    ''' </summary>
    Private ConstVAT As Decimal
#End Region
#Region "Grid Columns"

#End Region
#Region "Text Editors"
    ''' <summary>
    ''' Pressing Enter here looks up a material by bar code or code and appends it to the
    ''' specification.
    ''' </summary>
    Private WithEvents TE_BarCode As TextEditExt
#End Region
#Region "Tabs"
    Private Tabs As DevExpress.Xpf.Core.DXTabControl
    ''' <summary>
    ''' Index of the tab that the bar-code handler switches to before adding a row, so the new row
    ''' is visible.
    ''' </summary>
    Private PriceListTabControlIndex As Integer
#End Region


#Region "Table View Fields"
#End Region

#Region "Events"
    ''' <summary>
    ''' Recomputes the dependent fields of the edited row according to which column changed; every
    ''' branch ends with a grid refresh and a totals recalculation.
    ''' </summary>
    Private Sub MTRetFromCustTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles MTRetFromCustTableView.CellValueChanged
        Dim MTSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(MTRetFromCustGrid.Grid.GetRow(e.RowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
        If MTSpecRow IsNot Nothing Then
            With MTSpecRow
                Dim Item As Material
                Dim FAItem As InvNum
                If e.Column Is ItemTypeCol Then
                    ' A real type change wipes the item, pricing, cost and account fields, because
                    ' values that belonged to the old type are meaningless for the new one.
                    If e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                        .Storage = String.Empty
                        .ItemCode = String.Empty
                        .ItemID = -1

                        .ItemName = String.Empty
                        .Quantity = 0D
                        .InitPrice = 0D
                        .Discount = 0D
                        .Price = 0D
                        .Summa = 0D
                        .IncomeSyntAcc = String.Empty
                        .ExpenseSyntAcc = String.Empty
                        .ExpenseMethod = String.Empty
                        .UnitBrief = String.Empty
                        .UnitFraction = False
                        .ServCode = String.Empty
                        .ServID = -1

                        .MTID = -1
                        .MTCode = String.Empty

                        .CostPrice = 0D
                        .CostSumma = 0D
                        .MTVAT = False
                        .VATSumma = 0D
                        .CostSyntAcc = String.Empty

                        .PartyMethod = String.Empty

                        ' Material rows get the sale expense account from the parameters and the
                        ' window's income account.
                        If e.Value.ToString = "1" Then
                            .ExpenseSyntAcc = Main.BOS.Params.MTSaleExpenseAcc
                            .IncomeSyntAcc = IncomeSyntAcc
                        End If

                        ' Only types "1" and "3" are accepted; any other value is reverted to the
                        ' old type, while the fields cleared above stay cleared.
                        If e.Value.ToString <> "1" AndAlso e.Value.ToString <> "3" Then
                            .ItemType = e.OldValue
                        End If

                        ' Storage was emptied above, so a material row always picks up the header
                        ' storage here.
                        If .ItemType = "1" AndAlso String.IsNullOrWhiteSpace(.Storage) Then
                            .Storage = DD_Storage.Code
                        End If

                        ' The item-code lookup must match the new type, otherwise the next code
                        ' would be chosen from the wrong list.
                        ChangeItemCodeColumnAdditonalView(.ItemType)
                    End If
                ElseIf e.Column Is ItemCodeCol Then
                    Try
                        Dim FindPredicate As New BusinessObjects.Engines.MTRowFindPredicate(.RowID)
                        ' An emptied code clears the item identity and all prices and sums but
                        ' keeps ItemType and Quantity, so the row can be refilled with another
                        ' code.
                        If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                            .MTID = -1
                            .ServID = -1
                            .InvNumID = -1

                            .MTCode = String.Empty
                            .ServCode = String.Empty
                            .InvNumCode = String.Empty

                            .ItemName = String.Empty
                            .UnitBrief = String.Empty
                            .UnitFraction = False
                            .ExpenseMethod = String.Empty
                            .InitPrice = 0D
                            .Discount = 0D
                            .Price = 0D
                            .Summa = 0D
                            .CostPrice = 0D
                            .CostSumma = 0D
                            .MTVAT = False
                            .VATSumma = 0D
                            .CostSyntAcc = String.Empty

                            .PartyMethod = String.Empty
                        ElseIf e.OldValue Is Nothing OrElse e.OldValue.ToString().Trim() <> e.Value.ToString().Trim() Then
                            Dim CodeValue As String = e.Value.ToString()
                            Dim invoiceType As String
                            ' The price list type is "1" when the document currency equals
                            ' Main.BOS.NCC() and "3" otherwise; it is passed to the price lookup
                            ' below.
                            If DD_CurrCode.Code = Main.BOS.NCC() Then
                                invoiceType = "1"
                            Else
                                invoiceType = "3"
                            End If
                            Select Case .ItemType
                                Case "1"
                                    ' A material row takes its name, unit, VAT flag and stock
                                    ' account from the loaded Material, and its initial price from
                                    ' the price list at the document date.
                                    Item = New Material(Main.BOS, CodeValue, False, True)
                                    .ItemName = If(String.IsNullOrWhiteSpace(Item.FullCaption), Item.Caption, Item.FullCaption)
                                    .MTCode = CodeValue
                                    .MTID = Item.MTID
                                    .UnitBrief = Item.UnitBrief
                                    .UnitFraction = Item.UnitFraction
                                    .ServID = -1
                                    .ServCode = String.Empty
                                    .InvNumCode = String.Empty
                                    .InvNumID = -1
                                    .ExpenseMethod = Item.ExpenseMethod
                                    .VAT = Item.VAT
                                    .InitPrice = Main.BOS.CS.GetItemPriceByDate(Me.DC_Date.EditValue, GoodsItemType.Material, invoiceType, DD_CurrCode.Code, .MTID)
                                    ' The current row discount is applied to the looked-up price;
                                    ' for example initial price 200 with discount 10 gives
                                    ' 180.0000, and quantity 3 then gives a sum of 540.00.
                                    .Price = (.InitPrice - .InitPrice * .Discount / 100D).RoundAs(4)
                                    .Summa = (.Price * .Quantity).RoundAs(2)
                                    .CostPrice = 0D
                                    .CostSumma = 0D
                                    .MTVAT = Item.VAT
                                    .VATSumma = 0D
                                    .CostSyntAcc = Item.SyntAcc
                                    .PartyMethod = String.Empty
                                ' An InvNum row has no material, unit or expense account, and its
                                ' income account comes from the parameters.
                                Case "3" : FAItem = New InvNum(Main.BOS) : FAItem.Load(CodeValue)
                                    .ItemName = If(String.IsNullOrWhiteSpace(FAItem.FullCaption), FAItem.Caption, FAItem.FullCaption)
                                    .MTCode = String.Empty
                                    .MTID = -1
                                    .UnitBrief = String.Empty
                                    .UnitFraction = False
                                    .ServID = -1
                                    .ServCode = String.Empty
                                    .InvNumCode = CodeValue
                                    .InvNumID = FAItem.InvNumID
                                    .ExpenseSyntAcc = String.Empty
                                    .IncomeSyntAcc = Main.BOS.Params.ProfitsAccFromFASale
                                    .CostPrice = 0.0
                                    .CostSumma = 0.0
                                    .MTVAT = False
                                    .VATSumma = 0.0
                                    .CostSyntAcc = String.Empty
                                    .PartyMethod = String.Empty
                            End Select
                        End If
                    Catch ex As Exception
                        .ItemName = String.Empty
                        .ItemID = -1
                        .MTID = -1
                        .MTCode = String.Empty
                        .InvNumID = -1
                        .InvNumCode = String.Empty
                        .ServID = -1
                        .ServCode = String.Empty
                        .UnitBrief = String.Empty
                        .UnitFraction = False
                        .Quantity = 0
                        .InitPrice = 0D
                        .Discount = 0D
                        .Price = 0
                        .Summa = 0
                        .CostPrice = 0
                        .CostSumma = 0
                        .MTVAT = False
                        .VATSumma = 0
                        .CostSyntAcc = String.Empty
                        .PartyMethod = String.Empty
                    End Try
                ElseIf e.Column Is QuantityCol Then
                    ' The new quantity is read from e.Value and multiplied by the current price;
                    ' cost and VAT sums follow only while the cost column is shown.
                    .Summa = ((CDec(e.Value) * .Price).RoundAs(2))
                    If CostPriceCol.Visible Then
                        .CostSumma = ((CDec(e.Value) * .CostPrice).RoundAs(2))
                        UpdateVATSumma(MTSpecRow)
                    End If
                ElseIf e.Column Is InitPriceCol Then
                    ' When discounts are not in use, the price simply mirrors the initial price.
                    .InitPrice = e.Value
                    If UseDiscount Then
                        .Price = (.InitPrice - .InitPrice * .Discount / 100D).RoundAs(4)
                    Else
                        .Price = .InitPrice
                    End If
                    .Summa = ((.Price * .Quantity).RoundAs(2))
                ElseIf e.Column Is DiscountCol Then
                    ' A discount edit always reprices the row, whatever UseDiscount says.
                    .Discount = CDec(e.Value)
                    .Price = (.InitPrice - .InitPrice * .Discount / 100D).RoundAs(4)
                    .Summa = ((.Price * .Quantity).RoundAs(2))
                ElseIf e.Column Is PriceCol Then
                    .Price = CDec(e.Value)
                    If .InitPrice = 0 Then
                        ' With no initial price, it is rebuilt from the price and the current
                        ' discount. For example, price 85 at 15% gives 85 * 100 / 85 = 100.0000.
                        ' At 100% the discount is reset to 0 instead, so both prices are equal.
                        If .Discount = 100 Then .Discount = 0
                        .InitPrice = (.Price * 100D / (100 - .Discount)).RoundAs(4)
                    Else
                        ' With a known initial price the discount is derived instead; for example
                        ' initial price 200 and price 150 give 100 * 50 / 200 = 25.00 percent.
                        .Discount = ((100 * (.InitPrice - .Price) / .InitPrice).RoundAs(2))
                    End If
                    .Summa = ((.Price * .Quantity).RoundAs(2))
                ElseIf e.Column Is SummaCol Then
                    ' The price is derived from the sum only for a positive quantity; for example
                    ' sum 100 over quantity 3 gives 33.3333, while with zero quantity only the sum
                    ' is stored.
                    .Summa = CDec(e.Value)
                    If .Quantity > 0 Then
                        .Price = (.Summa / .Quantity).RoundAs(4)
                        If UseDiscount Then
                            If .InitPrice = 0 Then
                                If .Discount = 100 Then .Discount = 0
                                .InitPrice = (.Price * 100D / (100 - .Discount)).RoundAs(4)
                            Else
                                .Discount = ((100 * (.InitPrice - .Price) / .InitPrice).RoundAs(2))
                            End If
                        Else
                            ' Without discounts both prices follow the derived price.
                            .InitPrice = .Price
                        End If
                    End If
                ElseIf e.Column Is CostPriceCol Then
                    ' Cost sum is the edited cost price times the quantity, rounded to 2 places,
                    ' and the VAT sum is then recomputed from it.
                    .CostSumma = ((CDec(e.Value) * .Quantity).RoundAs(2))
                    UpdateVATSumma(MTSpecRow)
                ElseIf e.Column Is CostSummaCol Then
                    ' With zero quantity no cost price can be derived, so this handler leaves the
                    ' row untouched.
                    If .Quantity <> 0D Then
                        .CostSumma = CDec(e.Value)
                        .CostPrice = (.CostSumma / .Quantity).RoundAs(4)
                        UpdateVATSumma(MTSpecRow)
                    End If
                End If
            End With
            ' Refreshing the grid shows the derived fields changed above, and the document totals
            ' are recalculated from the updated rows.
            MTRetFromCustGrid.Grid.RefreshData()
            CalcSummAndSummVAT()
        End If
    End Sub
    ''' <summary>
    ''' Recomputes the VAT sum from the cost sum only on rows flagged MTVAT; for example a cost sum
    ''' of 250 with ConstVAT 20 gives 50.00, while unflagged rows keep their current VAT sum.
    ''' </summary>
    Private Sub UpdateVATSumma(ByVal MTRetFromCustGridRow As MTInvoiceRetail.MTInvoiceSpecificationRow)
        If MTRetFromCustGridRow.MTVAT Then
            MTRetFromCustGridRow.VATSumma = ((MTRetFromCustGridRow.CostSumma * ConstVAT / 100).RoundAs(2))
        End If
    End Sub
    ''' <summary>
    ''' Applies the header discount percent to all rows, asking first if discounts are already
    ''' present.
    ''' </summary>
    Private Sub CE_DiscountPercent_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If e.NewValue Is Nothing Then Return
        ' The new and old values are compared as decimals so a formatting-only change does
        ' nothing.
        If e.OldValue IsNot Nothing AndAlso CDec(e.NewValue.ToString) = CDec(e.OldValue.ToString) Then Exit Sub
        If MTRetFromCustList.Count = 0 Then Exit Sub

        ' Confirmation is needed when the old header discount was non-zero or any row already
        ' carries its own discount; a Nothing old value converts to zero.
        If CDec(e.OldValue) <> 0D OrElse GetDiscountUse() Then
            If MessageBox.Show(String.Format(QuataVik.Core.Resources.ComfirmDiscountChange), BusinessObjects.Common.CommonConst.ProgramName(), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                CalculateDiscount(CE_DiscountPercent.EditValue)
            Else
                ' Declining leaves every row as it was; this handler does not put the old value
                ' back into the editor.
                Exit Sub
            End If
        Else
            CalculateDiscount(CE_DiscountPercent.EditValue)
        End If

        CalcSummAndSummVAT()
        MTRetFromCustGrid.Grid.RefreshData()
    End Sub

    ''' <summary>
    ''' True when at least one row's price differs from its initial price, meaning some discount or
    ''' manual price is in effect.
    ''' </summary>
    Private Function GetDiscountUse() As Boolean
        Return MTRetFromCustList.Any(Function(r As MTInvoiceRetail.MTInvoiceSpecificationRow) r.InitPrice <> r.Price)
    End Function

    ''' <summary>
    ''' Overwrites each row's discount with the given percent; for example initial price 120 at 25
    ''' percent gives 90.0000, and quantity 2 gives a sum of 180.00.
    ''' </summary>
    Private Sub CalculateDiscount(ByVal discountPercent As Decimal)
        Dim Row As MTInvoiceRetail.MTInvoiceSpecificationRow

        For Each Row In MTRetFromCustList
            With Row
                .Discount = discountPercent
                .Price = (.InitPrice * (100D - discountPercent) / 100D).RoundAs(4)
                .Summa = (.Price * .Quantity).RoundAs(2)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Blocks editors that do not apply to the row's item type, so cells stay consistent with what
    ''' CellValueChanged expects.
    ''' </summary>
    Private Sub MTRetFromCustTableView_ShowingEditor(sender As Object, e As ShowingEditorEventArgs) Handles MTRetFromCustTableView.ShowingEditor
        If e.Row Is Nothing Then Exit Sub

        ' Storage, party, account, cost and VAT cells apply only to material rows.
        If e.Column Is StorageCol OrElse e.Column Is PartyCol OrElse e.Column Is ExpAccCol OrElse e.Column Is CostSyntAccCol OrElse e.Column Is CostPriceCol OrElse e.Column Is CostSummaCol OrElse e.Column Is VATSummaCol Then
            If CType(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType <> "1" Then e.Cancel = True
        ElseIf e.Column Is UnitCol Then
            ' The unit is editable only on InvNum rows, since material rows take it from the
            ' Material.
            If CType(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType <> "3" Then e.Cancel = True
        ElseIf e.Column Is ItemNameCol Then
            ' Material names come from the Material record and cannot be typed over.
            If CType(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType = "1" Then e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Keeps the item-code lookup in step with the type of whichever row gains focus.
    ''' </summary>
    Private Sub MTRetFromCustTableView_FocusedRowHandleChangedEventArgs(sender As Object, e As DevExpress.Xpf.Grid.FocusedRowHandleChangedEventArgs) Handles MTRetFromCustTableView.FocusedRowHandleChanged
        Dim FocusedRowHandle As Integer = MTRetFromCustTableView.FocusedRowHandle
        Dim MTSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow = DirectCast(MTRetFromCustGrid.Grid.GetRow(FocusedRowHandle), MTInvoiceRetail.MTInvoiceSpecificationRow)
        If MTSpecRow IsNot Nothing Then
            ChangeItemCodeColumnAdditonalView(MTSpecRow.ItemType)
        End If
    End Sub

    ''' <summary>
    ''' Type "1" shows the materials list; every other type shows the FACardFoldersDataView list.
    ''' </summary>
    Private Sub ChangeItemCodeColumnAdditonalView(ByVal TypeValue As String)
        If TypeValue = "1" Then
            ItemCodeCol.DataView = New Directories.MaterialsDataView(False, True, True)
        Else
            ItemCodeCol.DataView = New Reports.FACardFoldersDataView("4", True)
        End If
    End Sub
    Private Sub DD_CurrExChngRate_EditValueChanged(ByVal sender As Object, ByVal isRateChanged As Boolean, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrExChngRate.EditValueChanged
        If DD_CurrExChngRate.DoValidate() Then
            ' The course is the rate per base unit; for example rate 350 for base 100 gives 3.5,
            ' and it is updated only when the control validates.
            DocParams.ParamCourse = DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base
        End If
    End Sub
    Private Sub DDC_SupplierBusinessAddress_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_SupplierBusinessAddress.EditKeyValueChanged
        If KeyValue Is Nothing Then Exit Sub
        ' The storage is looked up by the selected code; nothing changes when no storage is found.
        Dim storNum As BusinessObjects.Directories.StoragesRow = Main.BOS.Cache.Storages.GetStorageByCode(CStr(KeyValue), True)
        If storNum IsNot Nothing Then
            DDC_SupplierBusinessAddress.Text = storNum.Address
            ' The shipping address is copied from the storage address, and the storage's Response
            ' value becomes the receiver.
            TE_ShippingAddressEnd.Text = DDC_SupplierBusinessAddress.Text
            TE_ReceiverPerson.Text = storNum.Response
        End If
    End Sub

    Private Sub TE_BarCode_KeyDown(sender As Object, e As KeyEventArgs) Handles TE_BarCode.KeyDown
        ' Scanning is ignored whenever BaseISN holds a value.
        If BaseISN <> Guid.Empty Then Exit Sub
        Try
            If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso Not TE_BarCode.IsReadOnly AndAlso Not String.IsNullOrWhiteSpace(TE_BarCode.Text) Then
                Dim Item As BusinessObjects.Material = Nothing
                ' A result of -1 means no bar-code match, so the text is tried as a material code,
                ' and a loaded MTID of 0 means that failed too.
                If Main.BOS.CS.GetMaterialIDFromBarCode(TE_BarCode.Text, Item) = -1 Then
                    Item = New BusinessObjects.Material(Main.BOS, TE_BarCode.Text, False, False)
                    If Item.MTID = 0 Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.BarCodeOrCodeNotExist, TE_BarCode.Text.Trim))
                    End If
                End If
                If Item IsNot Nothing AndAlso Item.MTID > 0 Then
                    ' A material row needs a valid header storage; the storage field gets focus
                    ' and the error stops the add.
                    If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
                        SetFocus(DD_Storage, True)
                        Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Storage))
                    End If

                    If Not DD_Storage.DoValidate Then
                        SetFocus(DD_Storage, True)
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.StorageNotExist, DD_Storage.Code))
                    End If
                    If Tabs.SelectedIndex <> PriceListTabControlIndex Then
                        Tabs.SelectedContainer = Tabs.Items.Item(PriceListTabControlIndex)
                    End If
                    ' The box is cleared after adding so the next scan starts fresh, and totals
                    ' and the VAT editor are refreshed.
                    AddMTToList(Item)

                    TE_BarCode.Text = String.Empty
                    CalcSummAndSummVAT()
                    CE_VATSumma.DoValidate()
                End If
            End If
        Catch ex As Exception
            ' Every error, including the lookup and storage messages thrown above, is reported
            ' through Settings.ErrorHandler instead of escaping the key handler.
            Settings.ErrorHandler(ex)
        End Try
    End Sub
#End Region
End Class
