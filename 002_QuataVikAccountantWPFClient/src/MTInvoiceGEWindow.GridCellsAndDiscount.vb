' Handles edits to the invoice specification grid and the discount, exchange-rate and
' storage-address editors. When a row's item type or code changes, the row is cleared or refilled
' from a Material, Service or InvNum lookup. Quantity, initial price, discount, price and sum are
' kept consistent with one another, and every grid edit ends with a grid refresh and
' CalcSummAndSummVAT. Party selections for a row live in Doc.MTExpDocSelectedPartiesList, matched
' by RowID through MTRowFindPredicate. They are removed whenever that row's type, code, storage or
' quantity changes in a way that invalidates them. ShowingEditor blocks columns that do not apply
' to a row's item type.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows

Partial Public Class MTInvoiceGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceGE)

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Dispatches on the edited column, updates the dependent fields of the same row, then
    ''' refreshes the grid and recomputes totals; this last step runs after every branch except the
    ''' duplicate-code rejection, which exits early.
    ''' </summary>
    Private Sub MTInvoiceTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles MTInvoiceTableView.CellValueChanged
        ' When the handle maps to no row, nothing is updated and totals are not recalculated.
        Dim CurrentRow As MTInvoiceRetail.MTInvoiceSpecificationRow = MTInvoiceGrid.Grid.GetRow(e.RowHandle)
        If CurrentRow Is Nothing Then Return

        If e.Column Is ItemTypeCol Then
            ' ToString is called on both values, so both must be non-null here; a change of
            ' surrounding spaces alone does not count as a new type.
            If e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                ' Everything tied to the previous item is cleared; ItemType already holds the new
                ' value, so the PartyMethod line below uses the new type.
                CurrentRow.Storage = ""
                CurrentRow.ItemCode = ""
                CurrentRow.ItemID = -1
                CurrentRow.ItemName = ""
                CurrentRow.Quantity = 0
                CurrentRow.Summa = 0
                CurrentRow.Price = 0
                CurrentRow.InitPrice = 0
                CurrentRow.IncomeSyntAcc = ""
                CurrentRow.ExpenseSyntAcc = ""
                CurrentRow.ExpenseMethod = ""
                CurrentRow.UnitBrief = ""
                CurrentRow.UnitFraction = False
                CurrentRow.ServCode = ""
                CurrentRow.ServID = -1
                CurrentRow.MTID = -1
                CurrentRow.MTCode = ""
                CurrentRow.PartyMethod = If(CurrentRow.ItemType = "1", QuataVik.Core.Resources.AutoSelection, "")
                ' Leaving type "1" drops this row's party selections from the document list.
                If e.OldValue.ToString = "1" Then
                    Dim RMTR As New MTRowFindPredicate(CurrentRow.RowID)
                    Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf RMTR.FindGridRowInList)
                End If

                ' Rows switched to type "1" start with the default sale income and expense
                ' accounts from BOS.Params.
                If e.Value.ToString = "1" Then
                    CurrentRow.ExpenseSyntAcc = BOS.Params.MTSaleExpenseAcc
                    CurrentRow.IncomeSyntAcc = BOS.Params.MTSaleIncomeAcc
                End If
                ' A value other than "1", "2" or "3" puts the old type back, but the fields
                ' cleared above stay cleared.
                If e.Value.ToString <> "1" AndAlso e.Value.ToString <> "2" AndAlso e.Value.ToString <> "3" Then
                    CurrentRow.ItemType = e.OldValue
                End If
                ' Storage was emptied above, so any row ending as type "1" here always receives
                ' DD_Storage.Code.
                If CurrentRow.ItemType = "1" AndAlso String.IsNullOrWhiteSpace(CurrentRow.Storage) Then
                    CurrentRow.Storage = DD_Storage.Code
                End If
                ChangeItemCodeColumnAdditonalView(e.Value.ToString)
            End If

        ElseIf e.Column Is ItemCodeCol Then
            Try
                Dim RMTR As New MTRowFindPredicate(CurrentRow.RowID)
                ' A blank code resets identifiers, name, unit and pricing and drops party
                ' selections; Quantity and ItemID are kept.
                If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                    Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf RMTR.FindGridRowInList)
                    CurrentRow.MTID = -1
                    CurrentRow.ServID = -1
                    CurrentRow.InvNumID = -1
                    CurrentRow.MTCode = ""
                    CurrentRow.ServCode = ""
                    CurrentRow.InvNumCode = ""
                    CurrentRow.ItemName = ""
                    CurrentRow.UnitBrief = ""
                    CurrentRow.UnitFraction = False
                    CurrentRow.ExpenseMethod = ""
                    CurrentRow.Price = 0
                    CurrentRow.InitPrice = 0
                    CurrentRow.Summa = 0
                    CurrentRow.PartyMethod = If(CurrentRow.ItemType = "1", QuataVik.Core.Resources.AutoSelection, "")
                ElseIf e.OldValue Is Nothing OrElse e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                    If CurrentRow.ItemType = "1" Then
                        If e.OldValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.OldValue.ToString) AndAlso e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf RMTR.FindGridRowInList)
                            CurrentRow.PartyMethod = QuataVik.Core.Resources.AutoSelection
                        End If
                    End If
                    Dim sItemCode As String = e.Value.ToString

                    ' Duplicate check against other rows of the same type, ignoring trailing
                    ' spaces; only the first match is acted on.
                    For Each R As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoicesList
                        If CurrentRow IsNot R AndAlso RTrim(sItemCode) = RTrim(R.ItemCode) AndAlso R.ItemType = CurrentRow.ItemType Then
                            Dim sMsg As String
                            If CurrentRow.ItemType = "1" Then
                                sMsg = BusinessObjects.Resources.Resources.MTCodeRepeatedInList
                            ElseIf CurrentRow.ItemType = "2" Then
                                sMsg = BusinessObjects.Resources.Resources.ServCodeRepeatedInList
                            Else
                                sMsg = BusinessObjects.Resources.Resources.InvNumCodeRepeatedInList
                            End If
                            ' Any answer other than No keeps the duplicate and continues with the
                            ' lookup. No clears the row and leaves the handler, so
                            ' CalcSummAndSummVAT does not run for that edit.
                            If QuataVik.Core.UI.MessageBox.Show(String.Format(sMsg, sItemCode),
                                        Common.CommonConst.ProgramName, MessageBoxButton.YesNo,
                                        MessageBoxImage.Question, MessageBoxResult.Yes) <> MessageBoxResult.No Then
                                Exit For
                            Else
                                CurrentRow.ItemCode = ""
                                CurrentRow.ItemID = -1
                                CurrentRow.ItemName = ""
                                CurrentRow.Quantity = 0
                                CurrentRow.Summa = 0
                                CurrentRow.InitPrice = 0
                                CurrentRow.Price = 0
                                CurrentRow.IncomeSyntAcc = ""
                                CurrentRow.ExpenseSyntAcc = ""
                                CurrentRow.ExpenseMethod = ""
                                CurrentRow.UnitBrief = ""
                                CurrentRow.UnitFraction = False
                                CurrentRow.ServCode = ""
                                CurrentRow.ServID = -1
                                CurrentRow.MTID = -1
                                CurrentRow.MTCode = ""
                                CurrentRow.InvNumCode = ""
                                CurrentRow.InvNumID = -1
                                CurrentRow.PartyMethod = If(CurrentRow.ItemType = "1", QuataVik.Core.Resources.AutoSelection, "")
                                MTInvoiceGrid.Grid.RefreshData()
                                Exit Sub
                            End If
                        End If
                    Next
                    ' The price type passed to GetItemPriceByDate is "1" when the document
                    ' currency equals BOS.NCC and "3" otherwise.
                    Dim PriceType As String
                    If DD_CurrCode.Code = BOS.NCC Then
                        PriceType = "1"
                    Else
                        PriceType = "3"
                    End If
                    ' Each case loads the item by code. Types "1" and "2" take InitPrice from the
                    ' price list at the document date, apply the row discount rounded to 4 places,
                    ' then compute Summa = Price * Quantity rounded to 2. For example, InitPrice
                    ' 50 and Discount 10 give Price 45.0000, and Quantity 3 gives Summa 135.00.
                    Select Case CurrentRow.ItemType
                        Case "1"
                            Dim Mat As New Material(Main.BOS, sItemCode, False, True)
                            With CurrentRow
                                .ItemName = Mat.Caption
                                .MTCode = sItemCode
                                .MTID = Mat.MTID
                                .UnitBrief = Mat.UnitBrief
                                .UnitFraction = Mat.UnitFraction
                                .ServID = -1
                                .ServCode = ""
                                .InvNumCode = ""
                                .InvNumID = -1
                                .ExpenseMethod = Mat.ExpenseMethod
                                .VAT = Mat.VAT
                                .InitPrice = Main.BOS.CS.GetItemPriceByDate(DC_Date.EditValue.Value, 1, PriceType, DD_CurrCode.Code, .MTID)
                                .Price = (.InitPrice - .InitPrice * .Discount / 100).RoundAs(4)
                                .Summa = (.Price * .Quantity).RoundAs(2)
                                ' The material's own sale accounts take priority, and each falls
                                ' back to the BOS.Params default only when blank.
                                If String.IsNullOrWhiteSpace(Mat.MTSaleIncomeAcc) Then
                                    .IncomeSyntAcc = BOS.Params.MTSaleIncomeAcc
                                Else
                                    .IncomeSyntAcc = Mat.MTSaleIncomeAcc
                                End If
                                If String.IsNullOrWhiteSpace(Mat.MTSaleExpenseAcc) Then
                                    .ExpenseSyntAcc = BOS.Params.MTSaleExpenseAcc
                                Else
                                    .ExpenseSyntAcc = Mat.MTSaleExpenseAcc
                                End If
                                .PartyMethod = QuataVik.Core.Resources.AutoSelection
                            End With
                        Case "2" 'Serv
                            Dim s As New Service(Main.BOS, sItemCode, False, True)
                            With CurrentRow
                                ' The full caption is preferred, with Caption used only when the
                                ' full caption is blank.
                                .ItemName = If(String.IsNullOrWhiteSpace(s.FullCaption), s.Caption, s.FullCaption)
                                .MTCode = ""
                                .MTID = -1
                                .UnitBrief = s.UnitBrief
                                .UnitFraction = s.UnitFraction
                                .ServID = s.ServID
                                .ServCode = sItemCode
                                .InvNumCode = ""
                                .InvNumID = -1
                                .InitPrice = Main.BOS.CS.GetItemPriceByDate(DC_Date.EditValue.Value, 2, PriceType, DD_CurrCode.Code, .ServID)
                                .Price = (.InitPrice - .InitPrice * .Discount / 100).RoundAs(4)
                                .Summa = (.Price * .Quantity).RoundAs(2)
                                ' Service rows carry no expense account; income goes to the
                                ' service's own account.
                                .ExpenseSyntAcc = ""
                                .IncomeSyntAcc = s.SyntAcc
                                .VAT = s.VAT
                                .PartyMethod = ""
                            End With
                        Case "3"
                            Dim Inv As New InvNum(Main.BOS, sItemCode)
                            ' The row is filled only when the last recorded state of the inventory
                            ' number is "4". Otherwise no field is taken from it, and neither
                            ' price nor quantity is set in this branch.
                            If Main.BOS.CS.GetFAInvNumLastState(Inv.InvNumID).State = "4" Then
                                With CurrentRow
                                    .ItemName = If(String.IsNullOrWhiteSpace(Inv.FullCaption), Inv.Caption, Inv.FullCaption)
                                    .MTCode = ""
                                    .MTID = -1
                                    .UnitBrief = "ცა"
                                    .UnitFraction = False
                                    .ServID = -1
                                    .ServCode = ""
                                    .InvNumCode = sItemCode
                                    .InvNumID = Inv.InvNumID
                                    .ExpenseSyntAcc = ""
                                    .IncomeSyntAcc = BOS.Params.ProfitsAccFromFASale
                                    .PartyMethod = ""
                                End With
                            End If
                    End Select
                End If
            Catch exc As Exception
                ' An exception from the lookups, pricing or message box is swallowed; the
                ' identity, quantity and pricing fields are reset so the row shows no half-filled
                ' item.
                With CurrentRow
                    .MTID = -1
                    .ServID = -1
                    .MTCode = ""
                    .ServCode = ""
                    .ItemName = ""
                    .ItemID = -1
                    .UnitBrief = ""
                    .UnitFraction = False
                    .Quantity = 0
                    .Price = 0
                    .InitPrice = 0
                    .Summa = 0
                    .PartyMethod = If(CurrentRow.ItemType = "1", QuataVik.Core.Resources.AutoSelection, "")
                End With
            End Try
        ElseIf e.Column Is StorageCol Then
            ' A storage change on a type "1" row with explicitly selected parties drops those
            ' selections and returns the row to automatic selection.
            If CurrentRow.ItemType = "1" AndAlso CurrentRow.PartyMethod = QuataVik.Core.Resources.PartySelected Then
                Dim RMTR As New MTRowFindPredicate(CurrentRow.RowID)
                Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf RMTR.FindGridRowInList)
                CurrentRow.PartyMethod = QuataVik.Core.Resources.AutoSelection
            End If
        ElseIf e.Column Is QuantityCol Then
            If CurrentRow.ItemType = "1" Then
                ' Selections are kept when the quantity goes from 0 to a value; they are dropped
                ' with a notice only when a nonzero quantity actually changes.
                If CDec(e.OldValue) <> CDec(e.Value) AndAlso CDec(e.OldValue) <> 0 AndAlso CurrentRow.PartyMethod = QuataVik.Core.Resources.PartySelected Then
                    QuataVik.Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ForRowSelectedParties, Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                    Dim RMTR As New MTRowFindPredicate(CurrentRow.RowID)
                    Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf RMTR.FindGridRowInList)
                    CurrentRow.PartyMethod = QuataVik.Core.Resources.AutoSelection
                End If
            End If
            ' The new quantity is read from e.Value and multiplied by the current price, rounded
            ' to 2 places.
            CurrentRow.Summa = (CDec(e.Value) * CurrentRow.Price).RoundAs(2)
        ElseIf e.Column Is InitPriceCol Then
            ' When mUseDiscount is off, Price simply mirrors InitPrice and the row's discount is
            ' ignored.
            CurrentRow.InitPrice = CDec(e.Value)
            If mUseDiscount Then
                CurrentRow.Price = (CurrentRow.InitPrice - CurrentRow.InitPrice * CurrentRow.Discount / 100).RoundAs(4)
            Else
                CurrentRow.Price = CurrentRow.InitPrice
            End If
            CurrentRow.Summa = (CurrentRow.Price * CurrentRow.Quantity).RoundAs(2)
        ElseIf e.Column Is DiscountCol Then
            ' A discount edit is applied whatever mUseDiscount says; for example, 25 on InitPrice
            ' 80 gives Price 60.0000.
            CurrentRow.Discount = CDec(e.Value)
            CurrentRow.Price = (CurrentRow.InitPrice - CurrentRow.InitPrice * CurrentRow.Discount / 100).RoundAs(4)
            CurrentRow.Summa = (CurrentRow.Price * CurrentRow.Quantity).RoundAs(2)
        ElseIf e.Column Is PriceCol Then
            CurrentRow.Price = CDec(e.Value)
            If CurrentRow.InitPrice = 0 Then
                ' With no initial price, the initial price is rebuilt from the typed price and
                ' the current discount. For example, a price of 90 with a discount of 10 gives
                ' 90 * 100 / 90 = 100.0000. At 100 percent the discount is reset to 0 instead,
                ' so both prices are equal.
                If CurrentRow.Discount = 100 Then CurrentRow.Discount = 0
                CurrentRow.InitPrice = (CurrentRow.Price * 100 / (100 - CurrentRow.Discount)).RoundAs(4)
            Else
                ' With a known initial price, the discount is derived from the typed price.
                ' InitPrice 80 and Price 60 give 25.00, and a price above InitPrice gives a
                ' negative discount.
                CurrentRow.Discount = (100 * (CurrentRow.InitPrice - CurrentRow.Price) / CurrentRow.InitPrice).RoundAs(2)
            End If
            CurrentRow.Summa = (CurrentRow.Price * CurrentRow.Quantity).RoundAs(2)
        ElseIf e.Column Is SummaCol Then
            ' The price is derived from sum / quantity, e.g. Summa 100 with Quantity 3 gives
            ' 33.3333. Summa is not recomputed afterwards, so Price * Quantity may differ from it
            ' by rounding. With Quantity zero or below, only Summa changes.
            CurrentRow.Summa = CDec(e.Value)
            If CurrentRow.Quantity > 0 Then
                CurrentRow.Price = (CurrentRow.Summa / CurrentRow.Quantity).RoundAs(4)
                If mUseDiscount Then
                    If CurrentRow.InitPrice = 0 Then
                        ' Same rebuild as in the price branch: a 100 percent discount is reset to
                        ' 0 so the division stays defined.
                        If CurrentRow.Discount = 100 Then CurrentRow.Discount = 0
                        CurrentRow.InitPrice = (CurrentRow.Price * 100 / (100 - CurrentRow.Discount)).RoundAs(4)
                    Else
                        CurrentRow.Discount = (100 * (CurrentRow.InitPrice - CurrentRow.Price) / CurrentRow.InitPrice).RoundAs(2)
                    End If
                Else
                    ' Without discounts, the derived price becomes the initial price too.
                    CurrentRow.InitPrice = CurrentRow.Price
                End If
            End If
        End If
        ' Refresh first so the grid shows the recalculated row, then recompute document sums and
        ' VAT.
        MTInvoiceGrid.Grid.RefreshData()
        CalcSummAndSummVAT()
    End Sub

    Private Sub DD_CurrExChngRate_EditValueChanged(sender As Object, ByVal isRateChanged As Boolean, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrExChngRate.EditValueChanged
        ' The rate is stored only when the editor validates; ParamCourse is rate per one unit of
        ' base, e.g. 270 per 100 gives 2.7.
        If DD_CurrExChngRate.DoValidate() Then
            DocParams.ParamCourse = DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base
        End If
    End Sub

    ''' <summary>
    ''' Choosing a storage as the supplier address fills the address, shipping start address and
    ''' submitting person from that storage record; an unknown key leaves all three untouched.
    ''' </summary>
    Private Sub DDC_SupplierBusinessAddress_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_SupplierBusinessAddress.EditKeyValueChanged
        If KeyValue Is Nothing Then Return

        Dim Storage As BusinessObjects.Directories.StoragesRow = BOS.Cache.Storages.GetStorageByCode(KeyValue, True)
        If Storage Is Nothing Then Return
        DDC_SupplierBusinessAddress.Text = Storage.Address
        ' The shipping start copies the text just assigned, so both fields show the same address.
        TE_ShippingAddressStart.Text = DDC_SupplierBusinessAddress.Text

        TE_SubmittPerson.Text = Storage.Response
    End Sub

    ''' <summary>
    ''' Ignores a null new value, an unchanged percent and an empty list. OldValue is converted
    ''' without a null check, so it must hold a number.
    ''' </summary>
    Private Sub CE_DiscountPercent_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        If e.NewValue Is Nothing OrElse CDec(e.NewValue.ToString) = CDec(e.OldValue.ToString) OrElse
           MTInvoicesList.Count <= 0 Then
            Return
        End If

        ' Confirmation is needed when a previous percent was set or any row already has a price
        ' differing from its initial price. Declining leaves every row unchanged while the editor
        ' keeps the new percent.
        If CDec(e.OldValue) <> 0 OrElse GetDiscountUse() Then
            If QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Core.Resources.ComfirmDiscountChange),
                Common.CommonConst.ProgramName, MessageBoxButton.YesNo,
                MessageBoxImage.Question,
                MessageBoxResult.No) = MessageBoxResult.Yes Then
                CalculateDiscount(CE_DiscountPercent.EditValue)
                CalcSummAndSummVAT()
                MTInvoiceGrid.Grid.RefreshData()
            End If
        Else
            CalculateDiscount(CE_DiscountPercent.EditValue)
            CalcSummAndSummVAT()
            MTInvoiceGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Absolute differences are summed so that lower and higher prices on different rows cannot
    ''' cancel out; for example, differences of +5 and -5 give 10, so discounts count as in use.
    ''' </summary>
    Private Function GetDiscountUse() As Boolean
        Dim DiscountSum As Decimal = 0
        For Each MTInvSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoicesList
            With MTInvSpecRow
                DiscountSum += Math.Abs(.InitPrice - .Price)
            End With
        Next

        Return DiscountSum <> 0
    End Function

    ''' <summary>
    ''' Overwrites every row's discount and rebuilds the price from InitPrice whatever mUseDiscount
    ''' says, so manually typed prices are lost. For example, 10 percent on 200 gives 180.0000, and
    ''' Quantity 2 gives 360.00.
    ''' </summary>
    Private Sub CalculateDiscount(DiscountPercent As Decimal)
        For Each MTInvSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoicesList
            With MTInvSpecRow
                .Discount = DiscountPercent
                .Price = ((.InitPrice * (100 - DiscountPercent)) / 100).RoundAs(4)
                .Summa = (.Price * .Quantity).RoundAs(2)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Storage, party and expense-account cells are editable only outside types "2" and "3", the
    ''' unit only for type "3", and the item name not for type "1".
    ''' </summary>
    Private Sub MTInvoiceTableView_ShowingEditor(sender As Object, e As ShowingEditorEventArgs) Handles MTInvoiceTableView.ShowingEditor
        ' Without a data row, nothing is cancelled and the editor opens normally.
        If CType(e, ShowingEditorEventArgs).Row Is Nothing Then Exit Sub
        If e.Column Is StorageCol OrElse e.Column Is PartyCol OrElse e.Column Is ExpAccCol Then
            Dim CurrentRow As MTInvoiceRetail.MTInvoiceSpecificationRow = CType(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow)
            If CurrentRow.ItemType = "2" OrElse CurrentRow.ItemType = "3" Then
                e.Cancel = True
                Exit Sub
            End If
        ElseIf e.Column Is UnitCol AndAlso DirectCast(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType <> "3" Then
            e.Cancel = True
            Exit Sub
        ElseIf e.Column Is ItemNameCol AndAlso DirectCast(e.Row, MTInvoiceRetail.MTInvoiceSpecificationRow).ItemType = "1" Then
            e.Cancel = True
            Exit Sub
        End If
    End Sub

End Class
