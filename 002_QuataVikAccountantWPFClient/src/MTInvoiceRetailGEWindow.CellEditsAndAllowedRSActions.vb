' Keeps each row of the retail invoice specification grid consistent as the user edits it, and
' permits the waybill and invoice actions the base window asks about. The cell handler branches on
' the edited column. An item type or code change resets the row or refills it from a Material or
' Service lookup. Price, discount and total edits recompute one another. Edits that invalidate a
' material row's chosen parties remove its entries from Doc.MTExpDocSelectedPartiesList and return
' it to automatic selection. Most edits end with a grid refresh and CalcSummAndSummVAT, so the
' document totals follow the rows.
Imports System.ComponentModel
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Accountant
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports DevExpress.Xpf.Grid
Imports CoreResources = QuataVik.Core.Resources
Imports BoResources = QuataVik.Accountant.BusinessObjects.Resources.Resources
Imports MessageBox = QuataVik.Core.UI.MessageBox

Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceRetailGE)

#Region "Data Members"
#End Region

#Region "Private Members"
    ''' <summary>
    ''' Runs after the grid has committed the new value, so the row already holds e.Value. The
    ''' branches below read row fields such as ItemType as the new state and use e.OldValue only to
    ''' detect what changed.
    ''' </summary>
    Private Sub MTInvoiceRetailTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles MTInvoiceRetailTableView.CellValueChanged

        Dim row As MTInvoiceSpecificationRow = MTInvoiceRetailGrid.Grid.GetRow(e.RowHandle)
        ' A handle with no data row leaves nothing to update, and the totals are not recalculated.
        If row Is Nothing Then
            Exit Sub
        End If

        If e.Column Is ItemTypeCol Then
            ' Values are compared after trimming, so re-entering the same type keeps the row. Any
            ' real change wipes item, pricing and accounting fields, because they belonged to the
            ' previous kind of item.
            If e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                row.Storage = ""
                row.ItemCode = ""
                row.ItemID = -1
                row.ItemName = ""
                row.Quantity = 0
                row.Summa = 0
                row.InitPrice = 0
                row.Price = 0
                row.IncomeSyntAcc = ""
                row.ExpenseSyntAcc = ""
                row.ExpenseMethod = ""
                row.UnitBrief = ""
                row.UnitFraction = False
                row.ServCode = ""
                row.ServID = -1
                row.MTID = -1
                row.MTCode = ""
                row.PartyMethod = If(row.ItemType = "1", CoreResources.AutoSelection, "")

                ' Party selections are kept per row id only for type "1" rows, so leaving that
                ' type must drop them.
                If e.OldValue.ToString = "1" Then
                    Dim pred As New MTRowFindPredicate(row.RowID)
                    Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf pred.FindGridRowInList)
                End If

                ' New type "1" rows get the default sale expense and retail income accounts from
                ' the parameters.
                If e.Value.ToString = "1" Then
                    row.ExpenseSyntAcc = Main.BOS.Params().MTSaleExpenseAcc
                    row.IncomeSyntAcc = Main.BOS.Params().MTRetailSaleIncomeAcc
                End If

                ' Any type other than "1" or "2" is rolled back to the old value, but the fields
                ' cleared above stay cleared.
                If e.Value.ToString <> "1" AndAlso e.Value.ToString <> "2" Then
                    row.ItemType = e.OldValue
                End If

                ' Storage was blanked above, so a type "1" row always receives the default storage
                ' code from DD_Storage here.
                If row.ItemType = "1" AndAlso String.IsNullOrWhiteSpace(row.Storage) Then
                    row.Storage = DD_Storage.Code
                End If

                ChangeItemCodeColumnAdditonalView(e.Value.ToString)
            End If

        ElseIf e.Column Is ItemCodeCol Then
            Try
                Dim mtCode As String
                Dim rowPredicate As New MTRowFindPredicate(row.RowID)
                ' Clearing the code resets the item identity and pricing but, unlike a type
                ' change, keeps Quantity and the accounts.
                If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                    Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowPredicate.FindGridRowInList)
                    row.MTID = -1
                    row.ServID = -1
                    row.InvNumID = -1
                    row.MTCode = ""
                    row.ServCode = ""
                    row.InvNumCode = ""
                    row.ItemName = ""
                    row.UnitBrief = ""
                    row.UnitFraction = False
                    row.ExpenseMethod = ""
                    row.Price = 0
                    row.InitPrice = 0
                    row.Summa = 0
                    row.PartyMethod = If(row.ItemType = "1", CoreResources.AutoSelection, "")

                ElseIf e.OldValue Is Nothing OrElse e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                    ' Replacing an existing type "1" code discards parties picked for the old
                    ' item. A first entry, where the old code is empty, has nothing to discard.
                    If row.ItemType = "1" AndAlso e.OldValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.OldValue.ToString) AndAlso e.OldValue.ToString.Trim <> e.Value.ToString.Trim Then
                        Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowPredicate.FindGridRowInList)
                        row.PartyMethod = CoreResources.AutoSelection
                    End If

                    mtCode = e.Value.ToString
                    Dim item As MTInvoiceSpecificationRow
                    ' The duplicate check ignores trailing spaces and compares only rows of the
                    ' same type. Only the first duplicate found triggers the prompt, because of
                    ' the Exit For below.
                    For Each item In MTInvoicesRetailList
                        If Not row Is item AndAlso RTrim(mtCode) = RTrim(item.ItemCode) AndAlso item.ItemType = row.ItemType Then
                            Dim message As String
                            If row.ItemType = "1" Then
                                message = BoResources.MTCodeRepeatedInList
                            Else
                                message = BoResources.ServCodeRepeatedInList
                            End If

                            ' Answering Yes keeps the duplicate code and goes on to the lookup. No
                            ' clears the row and leaves without recalculating totals.
                            If MessageBox.Show(String.Format(message, mtCode) _
                                , BoResources.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question _
                                , MessageBoxResult.Yes) = MessageBoxResult.No Then

                                row.ItemCode = ""
                                row.ItemID = -1
                                row.ItemName = ""
                                row.Quantity = 0
                                row.Summa = 0
                                row.InitPrice = 0
                                row.Price = 0
                                row.IncomeSyntAcc = ""
                                row.ExpenseSyntAcc = ""
                                row.ExpenseMethod = ""
                                row.UnitBrief = ""
                                row.UnitFraction = False
                                row.ServCode = ""
                                row.ServID = -1
                                row.MTID = -1
                                row.MTCode = ""
                                row.PartyMethod = If(row.ItemType = "1", CoreResources.AutoSelection, "")
                                MTInvoiceRetailGrid.Grid.RefreshData()
                                Exit Sub
                            End If

                            Exit For
                        End If
                    Next

                    Select Case row.ItemType
                        Case "1"
                            ' Type "1" codes are looked up as materials and type "2" codes as
                            ' services. A failed lookup or price query ends in the Catch below.
                            Dim MT As New Material(Main.BOS, mtCode, False, True)
                            With row
                                .ItemName = MT.Caption
                                .MTCode = mtCode
                                .MTID = MT.MTID
                                .UnitBrief = MT.UnitBrief
                                .UnitFraction = MT.UnitFraction
                                .ServID = -1
                                .ServCode = ""
                                .InvNumCode = ""
                                .InvNumID = -1

                                .ExpenseMethod = MT.ExpenseMethod
                                ' Quantity and Discount survive the lookup, so the total is
                                ' rebuilt from the new price. For example, InitPrice 200 with
                                ' Discount 15 gives Price 170.0000, and Quantity 3 then gives
                                ' Summa 510.00.
                                .InitPrice = Main.BOS.CS().GetItemPriceByDate(DC_Date.EditValue.Value, 1, "2", Main.BOS.NCC, .MTID)
                                .Price = (.InitPrice - (.InitPrice * .Discount) / 100).RoundAs(4)
                                .Summa = (.Price * .Quantity).RoundAs(2)
                                .VAT = MT.VAT
                                row.PartyMethod = CoreResources.AutoSelection
                            End With
                        Case "2"
                            Dim Service As New Service(Main.BOS, mtCode, False, True)
                            With row
                                .ItemName = Service.Caption
                                .MTCode = ""
                                .MTID = -1
                                .UnitBrief = Service.UnitBrief
                                .UnitFraction = Service.UnitFraction
                                .ServID = Service.ServID
                                .ServCode = mtCode
                                .InvNumCode = ""
                                .InvNumID = -1
                                ' Unlike the material branch, service rows take their income
                                ' account from the service, clear the expense account and need no
                                ' party method.
                                .InitPrice = Main.BOS.CS().GetItemPriceByDate(DC_Date.EditValue.Value, 2, "2", Main.BOS.NCC, .ServID)
                                .Price = (.InitPrice - (.InitPrice * .Discount) / 100).RoundAs(4)
                                .Summa = (.Price * .Quantity).RoundAs(2)
                                .ExpenseSyntAcc = ""
                                .IncomeSyntAcc = Service.SyntAcc
                                .PartyMethod = ""
                                .VAT = Service.VAT
                            End With
                    End Select
                End If
            Catch ex As Exception
                ' Any exception during the code handling is absorbed by resetting the row,
                ' Quantity included. The refresh and total recalculation after the If chain still
                ' run.
                row.MTID = -1
                row.ServID = -1
                row.MTCode = ""
                row.ServCode = ""
                row.ItemName = ""
                row.ItemID = -1
                row.UnitBrief = ""
                row.UnitFraction = False
                row.Quantity = 0
                row.Price = 0
                row.InitPrice = 0
                row.Summa = 0
                row.PartyMethod = If(row.ItemType = "1", CoreResources.AutoSelection, "")
            End Try

        ElseIf e.Column Is StorageCol Then
            ' Parties are chosen per storage, so moving a type "1" row to another storage drops
            ' its chosen parties.
            If row.ItemType = "1" AndAlso row.PartyMethod = CoreResources.PartySelected Then
                Dim pred As New MTRowFindPredicate(row.RowID)
                Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf pred.FindGridRowInList)
                row.PartyMethod = CoreResources.AutoSelection
            End If

        ElseIf e.Column Is QuantityCol Then
            ' The user is told when a quantity change cancels chosen parties. A change from an old
            ' quantity of 0 is exempt because no allocation could depend on it.
            If row.ItemType = "1" AndAlso CDec(e.OldValue) <> CDec(e.Value) AndAlso CDec(e.OldValue) <> 0 AndAlso row.PartyMethod = CoreResources.PartySelected Then
                MessageBox.Show(BoResources.ForRowSelectedParties _
                    , BoResources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Dim pred As New MTRowFindPredicate(row.RowID)
                Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf pred.FindGridRowInList)
                row.PartyMethod = CoreResources.AutoSelection
            End If

            ' The total uses the edited value directly. For example, Quantity 4 at Price 12.5
            ' gives Summa 50.00.
            row.Summa = (CDec(e.Value) * row.Price).RoundAs(2)

        ElseIf e.Column Is InitPriceCol Then
            row.InitPrice = e.Value
            ' When mUseDiscount is off, Discount is ignored here and Price simply mirrors
            ' InitPrice.
            If (mUseDiscount) Then
                row.Price = (row.InitPrice - (row.InitPrice * row.Discount) / 100).RoundAs(4)
            Else
                row.Price = row.InitPrice
            End If

            row.Summa = (row.Price * row.Quantity).RoundAs(2)

        ElseIf e.Column Is DiscountCol Then
            row.Discount = e.Value
            ' A discount edit reprices from InitPrice whether or not mUseDiscount is set.
            row.Price = (row.InitPrice - (row.InitPrice * row.Discount) / 100).RoundAs(4)

            row.Summa = (row.Price * row.Quantity).RoundAs(2)

        ElseIf e.Column Is PriceCol Then
            row.Price = e.Value
            ' A 100 percent discount with no initial price would divide by zero in the next
            ' formula. The entered price is therefore taken as the initial price with no discount.
            If row.InitPrice = 0 AndAlso row.Discount = 100 Then
                row.InitPrice = row.Price
                row.Discount = 0
            ElseIf row.InitPrice = 0 Then
                ' Without an initial price, it is back-calculated from the discount. For example,
                ' Price 80 with Discount 20 gives InitPrice 100.0000.
                row.InitPrice = ((row.Price * 100) / (100 - row.Discount)).RoundAs(4)
            Else
                ' Otherwise the discount is derived from the two prices. For example, InitPrice
                ' 250 and Price 200 give Discount 20.00, and a price above the initial price gives
                ' a negative discount.
                row.Discount = ((100 * (row.InitPrice - row.Price)) / row.InitPrice).RoundAs(2)
            End If

            row.Summa = (row.Price * row.Quantity).RoundAs(2)


        ElseIf e.Column Is SummaCol Then
            row.Summa = e.Value
            ' With zero or negative quantity no unit price can be derived, so only Summa is
            ' stored. For example, Summa 100 over Quantity 3 gives Price 33.3333.
            If row.Quantity > 0 Then
                row.Price = (row.Summa / row.Quantity).RoundAs(4)
                If mUseDiscount Then
                    If row.InitPrice = 0 AndAlso row.Discount = 100 Then
                        row.InitPrice = row.Price
                        row.Discount = 0
                    ElseIf row.InitPrice = 0 Then
                        row.InitPrice = ((row.Price * 100) / (100 - row.Discount)).RoundAs(4)
                    Else
                        row.Discount = ((100 * (row.InitPrice - row.Price)) / row.InitPrice).RoundAs(2)
                    End If
                Else
                    ' Without discounts the initial price must track the derived price so that
                    ' later InitPrice-based recalculations agree.
                    row.InitPrice = row.Price
                End If
            End If
        End If

        ' The refresh shows the fields set in code, and the document totals are recomputed after
        ' every row change that reaches this point.
        MTInvoiceRetailGrid.Grid.RefreshData()
        CalcSummAndSummVAT()

    End Sub
#End Region

    ''' <summary>
    ''' Each of these overrides returns True unconditionally, so the base window treats waybill
    ''' activation, correction and closing as allowed for this document type.
    ''' </summary>
    Protected Overrides Function AllowRSActivateWayBill() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowRSCorrectWayBill() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowRSCloseWayBill() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Invoice creation and sending are likewise always allowed.
    ''' </summary>
    Protected Overrides Function AllowRSCreateInvoice() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowRSSendInvoice() As Boolean
        Return True
    End Function
End Class
