' Reacts to edits of the item code, storage, quantity, initial price and discount percent in the
' party-selection window. It loads the chosen material, service or invoice-number item and fills
' its name, unit, quantity mask, accounts and VAT flag, then recalculates the price, discount
' price and sum. The item type is read from DD_ItemType only for invoice/retail or complectation
' documents; every other document type is treated as material. IsEditableMode is shared as a
' guard: handlers that write into other editors switch it off first, so the guarded change
' handlers exit early, and switch it back on afterwards. Quantity and storage changes reset the
' party selection through CHK_Party, MTCodeSelectedPartiesList and FillPartiesGrid.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MTQWSelectPartyWindow
    Inherits DXWindow

    ''' <summary>
    ''' Reloads the current item without resetting the quantity, because it passes False to
    ''' UpdateMaterialData. Unlike DD_ItemCode_EditValueChanged, it validates DD_ItemType before
    ''' trusting its code, ignores IsEditableMode, and leaves the income and expense accounts alone.
    ''' </summary>
    Private Sub DD_ItemCode_EditAdditionalValueChanged(sender As Object) Handles DD_ItemCode.EditAdditionalValueChanged
        Dim DD_ItemTypeCodeMode As String = GoodsItemType.Material
        If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc Then
            If Not String.IsNullOrWhiteSpace(DD_ItemType.Code) AndAlso DD_ItemType.DoValidate() Then DD_ItemTypeCodeMode = DD_ItemType.Code
        End If
        Try
            ' Stays -1 for invoice-number items, so UpdateInvoiceSumm runs only for materials and
            ' services.
            Dim ItemID As Integer = -1
            Select Case DD_ItemTypeCodeMode
                Case GoodsItemType.Material
                    Dim MtDoc As Material = New Material(Main.BOS, DD_ItemCode.Code, False, True)
                    ItemID = MtDoc.MTID
                    ' Keeping the quantity means the quantity is reset only when a whole-unit
                    ' material holds a fractional amount, and the party checkbox is reset only
                    ' when the expense method changed.
                    UpdateMaterialData(MtDoc, False)
                Case GoodsItemType.OtherService
                    Dim ServiceDoc As Service = New Service(Main.BOS, DD_ItemCode.Code, False, True)
                    ItemID = ServiceDoc.ServID
                    UpdateServiceData(ServiceDoc)
                Case GoodsItemType.Invoice
                    Dim InvNumDoc As InvNum = New InvNum(Main.BOS, DD_ItemCode.Code)
                    TE_ItemName.Text = If(String.IsNullOrWhiteSpace(InvNumDoc.FullCaption), InvNumDoc.Caption, InvNumDoc.FullCaption)
            End Select
            If IsDocTypeInvoiceOrRetail AndAlso ItemID <> -1 Then
                UpdateInvoiceSumm(ItemID)
            End If
        Catch ex As Exception
            ' Exceptions from the item constructors or the price lookup go to
            ' Settings.ErrorHandler instead of leaving the event handler.
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on a non-blank code that validates; otherwise it clears the name and unit. Here
    ''' DD_ItemType.Code is used without validation, and every path ends in
    ''' CleanSelectedPartiesList.
    ''' </summary>
    Private Sub DD_ItemCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ItemCode.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_ItemCode.Code) AndAlso DD_ItemCode.DoValidate Then
            If IsEditableMode Then
                Dim DD_ItemTypeCodeMode As String = GoodsItemType.Material
                If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc Then
                    DD_ItemTypeCodeMode = DD_ItemType.Code
                End If
                Try
                    Dim ItemID As Integer = -1
                    Select Case DD_ItemTypeCodeMode
                        Case GoodsItemType.Material
                            Dim MtDoc As Material = New Material(Main.BOS, DD_ItemCode.Code, False, True)
                            ItemID = MtDoc.MTID
                            ' The default argument zeroes the quantity and refills the parties
                            ' grid for the new material.
                            UpdateMaterialData(MtDoc)
                            ExpMethod = MtDoc.ExpenseMethod
                            ' Expense method "5" hides the IncomeDate and Comment columns and
                            ' relabels Cost with the current-price resource; any other method
                            ' restores both columns and the cost header.
                            If ExpMethod = "5" Then
                                DirectCast(PartiesGrid.Grid.Columns("IncomeDate"), GridColumn).Visible = False
                                DirectCast(PartiesGrid.Grid.Columns("Comment"), GridColumn).Visible = False
                                DirectCast(PartiesGrid.Grid.Columns("Cost"), GridColumn).Header = BusinessObjects.Resources.Resources.Currentprice
                            Else
                                DirectCast(PartiesGrid.Grid.Columns("IncomeDate"), GridColumn).Visible = True
                                DirectCast(PartiesGrid.Grid.Columns("Comment"), GridColumn).Visible = True
                                DirectCast(PartiesGrid.Grid.Columns("Cost"), GridColumn).Header = QuataVik.Core.Resources.MtCurCost
                            End If
                            ' Each account comes from the material when it is set and falls back
                            ' to the Params() default when blank. Retail uses the retail-sale
                            ' income account and invoices use the sale income account; both use
                            ' the sale expense account. Other document types keep the accounts set
                            ' in UpdateMaterialData.
                            If mDocType = DocumentType.MTInvoiceRetailDoc Then
                                If String.IsNullOrWhiteSpace(MtDoc.MTRetailSaleIncomeAcc) Then
                                    DD_IncSyntAcc.Code = Main.BOS.Params().MTRetailSaleIncomeAcc
                                Else
                                    DD_IncSyntAcc.Code = MtDoc.MTRetailSaleIncomeAcc
                                End If

                                If String.IsNullOrWhiteSpace(MtDoc.MTSaleExpenseAcc) Then
                                    DD_ExpSyntAcc.Code = Main.BOS.Params().MTSaleExpenseAcc
                                Else
                                    DD_ExpSyntAcc.Code = MtDoc.MTSaleExpenseAcc
                                End If
                            ElseIf mDocType = DocumentType.MTInvoiceDoc Then
                                If String.IsNullOrWhiteSpace(MtDoc.MTSaleIncomeAcc) Then
                                    DD_IncSyntAcc.Code = Main.BOS.Params().MTSaleIncomeAcc
                                Else
                                    DD_IncSyntAcc.Code = MtDoc.MTSaleIncomeAcc
                                End If

                                If String.IsNullOrWhiteSpace(MtDoc.MTSaleExpenseAcc) Then
                                    DD_ExpSyntAcc.Code = Main.BOS.Params().MTSaleExpenseAcc
                                Else
                                    DD_ExpSyntAcc.Code = MtDoc.MTSaleExpenseAcc
                                End If
                            End If
                        Case GoodsItemType.OtherService
                            Dim ServiceDoc As Service = New Service(Main.BOS, DD_ItemCode.Code, False, True)
                            ItemID = ServiceDoc.ServID
                            UpdateServiceData(ServiceDoc)
                        ' Invoice-number items clear the unit and take the income account from
                        ' Params().ProfitsAccFromFASale. Clearing ExpMethod makes a later material
                        ' selection count as an expense-method change.
                        Case GoodsItemType.Invoice
                            Dim InvNumDoc As InvNum = New InvNum(Main.BOS, DD_ItemCode.Code)
                            TE_ItemName.Text = If(String.IsNullOrWhiteSpace(InvNumDoc.FullCaption), InvNumDoc.Caption, InvNumDoc.FullCaption)
                            TE_Unit.Text = ""
                            DD_IncSyntAcc.Code = Main.BOS.Params().ProfitsAccFromFASale
                            DD_IncSyntAcc.DoValidate()
                            ExpMethod = ""
                    End Select
                    If IsDocTypeInvoiceOrRetail AndAlso ItemID <> -1 Then
                        UpdateInvoiceSumm(ItemID)
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End If
        Else
            TE_ItemName.Text = ""
            TE_Unit.Text = ""
        End If
        ' Also runs when the code is blank or invalid, so clearing the code unchecks the party
        ' checkbox for materials in editable mode.
        CleanSelectedPartiesList()
    End Sub

    ''' <summary>
    ''' Copies a material's display data into the editors. Invoice/retail documents prefer
    ''' FullCaption over Caption. IsSetQuantityToZero picks between two paths: a fresh start with a
    ''' zero quantity and a refilled grid, or keeping the current quantity when it fits the unit.
    ''' </summary>
    Private Sub UpdateMaterialData(MaterialDoc As Material, Optional IsSetQuantityToZero As Boolean = True)
        With MaterialDoc
            If IsDocTypeInvoiceOrRetail Then
                TE_ItemName.Text = If(String.IsNullOrWhiteSpace(.FullCaption), .Caption, .FullCaption)
            Else
                TE_ItemName.Text = .Caption
            End If
            TE_Unit.Text = .UnitBrief
            ' A fractional unit gives the mask GetCurrencyFormat(14, 4), allowing e.g. 12.3456; a
            ' whole unit gives (9, 0), allowing only integers.
            CE_Quantity.Mask = DecimalExtension.GetCurrencyFormat(CShort(If(.UnitFraction, 14, 9)), CShort(If(.UnitFraction, 4, 0)))
            ' The checkbox's read-only state is refreshed only on this keep-quantity path when the
            ' expense method changed. Methods "3" and "4" lock the checkbox unchecked.
            If ExpMethod <> .ExpenseMethod AndAlso Not IsSetQuantityToZero Then
                CHK_Party.IsChecked = False
                If .ExpenseMethod = "3" OrElse .ExpenseMethod = "4" Then
                    CHK_Party.IsReadOnly = True
                    LI_CHK_Party.IsReadOnly = True
                Else
                    CHK_Party.IsReadOnly = False
                    LI_CHK_Party.IsReadOnly = False
                End If
            End If
            ' Stored so the next call can detect a change of expense method.
            ExpMethod = .ExpenseMethod
            If IsDocTypeInvoiceOrRetail OrElse IsDocTypeMtRetToSup Then
                If mIsEnableVAT Then CHK_VAT.IsChecked = .VAT
            End If

            ' Complectation takes the income account from the material's SyntAcc; expense
            ' documents take the expense account from mDepartmentExpenseAcc.
            If mDocType = DocumentType.MTComplectationDoc Then
                DD_IncSyntAcc.Code = .SyntAcc
                DD_IncSyntAcc.DoValidate()
            ElseIf mDocType = DocumentType.MTExpenseDoc Then
                DD_ExpSyntAcc.Code = mDepartmentExpenseAcc
                DD_ExpSyntAcc.DoValidate()
            End If

            ' The order is: uncheck parties, zero the quantity, then rebuild
            ' MTCodeSelectedPartiesList from the grid.
            If IsSetQuantityToZero Then
                CleanSelectedPartiesList()
                CE_Quantity.EditValue = 0D
                MTCodeSelectedPartiesList = FillPartiesGrid()
            ElseIf Not .UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value) Then
                QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, .MTCode), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                CleanSelectedPartiesList()
                CE_Quantity.EditValue = 0D
                MTCodeSelectedPartiesList = FillPartiesGrid()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Looks up the item price for mDocDate, the item type, mCurrCode and the item ID, and derives
    ''' the sums. Price type is "2" outside invoices; for invoices it is "1" when mCurrCode equals
    ''' NCC(), else "3". Example: price 200, discount 10 and quantity 3 give discount price 180.0000
    ''' and sum 540.00.
    ''' </summary>
    Private Sub UpdateInvoiceSumm(ItemID As Integer)
        Dim PriceType As String
        If Not IsDocTypeInvoice Then 'Ապրանքային անդորրագիր ունեցող վավերագրերի համար
            PriceType = "2"
        Else
            PriceType = If(mCurrCode = Main.BOS.NCC(), "1", "3")
        End If
        CE_InitPrice.EditValue = Main.BOS.CS().GetItemPriceByDate(mDocDate, DD_ItemType.Code, PriceType, mCurrCode, ItemID)
        If mIsUseDiscount Then
            CE_DiscountPrice.EditValue = (CE_InitPrice.Value - (CE_InitPrice.Value * CE_DiscountPercent.Value / 100)).RoundAs(4)
            CE_Summa.EditValue = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
        Else
            CE_Summa.EditValue = (CE_InitPrice.Value * CE_Quantity.Value).RoundAs(2)
        End If
    End Sub

    ''' <summary>
    ''' Copies a service's name, unit, mask, income account and VAT flag into the editors. In
    ''' complectation documents it also sets the sum to price × quantity rounded to 2, using 0
    ''' without a price lookup when the quantity is 0.
    ''' </summary>
    Private Sub UpdateServiceData(ServiceDoc As Service)
        With ServiceDoc
            If IsDocTypeInvoiceOrRetail Then
                TE_ItemName.Text = If(String.IsNullOrWhiteSpace(.FullCaption), .Caption, .FullCaption)
            Else
                TE_ItemName.Text = .Caption
            End If
            TE_Unit.Text = .UnitBrief
            CE_Quantity.Mask = DecimalExtension.GetCurrencyFormat(CShort(If(.UnitFraction, 14, 9)), CShort(If(.UnitFraction, 4, 0)))
            If Not .UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value) Then
                QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.ServiceQntUnitHavntFractionalPart, .ServCode), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                ' Truncates rather than zeroing: 2.7 becomes 2 after the message.
                CE_Quantity.EditValue = Fix(CE_Quantity.Value)
            End If
            If mDocType = DocumentType.MTComplectationDoc Then
                If CE_Quantity.Value = 0 Then
                    CE_Summa.EditValue = 0D
                Else
                    CE_Summa.EditValue = (GetServicePriceByDate(.ServID) * CE_Quantity.Value).RoundAs(2)
                End If
            End If
            DD_IncSyntAcc.Code = .SyntAcc
            If IsDocTypeInvoiceOrRetail AndAlso mIsEnableVAT Then CHK_VAT.IsChecked = .VAT
            DD_IncSyntAcc.DoValidate()
        End With
        ' Services have no expense method; an empty value makes the next material compare as
        ' changed unless its own method is also empty.
        ExpMethod = ""
    End Sub

    ''' <summary>
    ''' Unchecks the party checkbox in editable mode when the current item type, or the optional
    ''' previous one, is material. Callers in this file pass no previous type.
    ''' </summary>
    Private Sub CleanSelectedPartiesList(Optional ByVal ItemTypeOldValue As String = "")
        Dim ItemType As String = GoodsItemType.Material
        If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc Then
            ItemType = DD_ItemType.Code
        End If
        If ItemType = GoodsItemType.Material OrElse ItemTypeOldValue = GoodsItemType.Material Then
            If IsEditableMode AndAlso CHK_Party.IsChecked Then CHK_Party.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' A new storage means a new set of parties. If parties exist and the positive quantity cannot
    ''' be split among them by CanDivideByParties, the quantity and every party's ExpQty are zeroed.
    ''' </summary>
    Private Sub DD_Storage_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Storage.EditValueChanged
        If IsEditableMode Then
            CleanSelectedPartiesList()
            MTCodeSelectedPartiesList = FillPartiesGrid()
            If MTCodeSelectedPartiesList.Count > 0 AndAlso CE_Quantity.Value > 0 AndAlso Not CanDivideByParties(CE_Quantity.Value) Then SetQuantityToZero()
        End If
    End Sub

    ''' <summary>
    ''' Zeroes the quantity editor and each party row's ExpQty, then refreshes the grid so the rows
    ''' show the change; a Nothing list skips the row loop.
    ''' </summary>
    Private Sub SetQuantityToZero()
        CE_Quantity.EditValue = 0D
        CE_Quantity.DoValidate()
        If MTCodeSelectedPartiesList IsNot Nothing Then
            For Each Row As PartyRow In MTCodeSelectedPartiesList
                Row.ExpQty = 0
            Next
        End If
        PartiesGrid.Grid.RefreshData()
    End Sub

    ''' <summary>
    ''' Quantity handler; it skips null values and non-editable mode. When IsChangedQuantityFromGrid
    ''' is set, the grid is the source of the change, so party checks are skipped and only the sum
    ''' is recalculated.
    ''' </summary>
    Private Sub CE_Quantity_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_Quantity.EditValueChanged
        If e.NewValue Is Nothing OrElse Not IsEditableMode Then Exit Sub
        Dim ItemType As String = GoodsItemType.Material
        If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc Then
            ItemType = DD_ItemType.Code
        End If
        If Not IsChangedQuantityFromGrid Then
            If ItemType = GoodsItemType.Material Then
                ' CDec of an old value of Nothing gives 0. So a first entry, e.g. 0 → 3, keeps the
                ' party selection, while 5 → 3 with parties checked shows the message and unchecks
                ' them. An invalid value unchecks them silently.
                If (CDec(e.OldValue) <> CDec(e.NewValue) AndAlso CDec(e.OldValue) <> 0) OrElse Not CE_Quantity.DoValidate() Then
                    If CHK_Party.IsChecked Then
                        If CE_Quantity.DoValidate Then QuataVik.Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ForRowSelectedParties, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        CHK_Party.IsChecked = False
                    End If
                End If
                ' An invalid quantity, or one that cannot be divided among the selected parties,
                ' is forced to 0 together with every party row.
                If Not CE_Quantity.DoValidate OrElse Not CanDivideByParties(CE_Quantity.Value) Then
                    e.Handled = True
                    CE_Quantity.Value = 0
                    SetQuantityToZero()
                End If
            Else
                If Not CE_Quantity.DoValidate Then
                    e.Handled = True
                    CE_Quantity.Value = 0
                    SetQuantityToZero()
                End If
            End If
        End If
        ' IsEditableMode is switched off around the write to CE_Summa so that guarded handlers
        ' reached from it do not react. Complectation services instead price through
        ' GetServicePriceByDate, which re-reads the service from DD_ItemCode.
        If IsDocTypeInvoiceOrRetail OrElse IsDocTypeMtRetToSup Then
            IsEditableMode = False
            If mIsUseDiscount Then
                CE_Summa.EditValue = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
            Else
                CE_Summa.EditValue = (CE_InitPrice.Value * CE_Quantity.Value).RoundAs(2)
            End If
            CE_Summa.DoValidate()
            IsEditableMode = True
        ElseIf mDocType = DocumentType.MTComplectationDoc AndAlso ItemType = GoodsItemType.OtherService Then
            CE_Summa.EditValue = (GetServicePriceByDate() * CE_Quantity.Value).RoundAs(2)
            CE_Summa.DoValidate()
        End If
    End Sub

    ''' <summary>
    ''' Without an ID, resolves the service from DD_ItemCode. A failed lookup is swallowed, leaving
    ''' -1 and a price of 0. The price request uses fixed arguments "2" and "1" with mCurrCode and
    ''' mDocDate.
    ''' </summary>
    Private Function GetServicePriceByDate(Optional ServID As Integer = -1) As Decimal
        Dim ServicePrice As Decimal = 0
        If ServID = -1 AndAlso DD_ItemCode.DoValidate Then
            Try
                ServID = New Service(Main.BOS, DD_ItemCode.Code, False, True).ServID
            Catch ex As Exception
            End Try
        End If
        If ServID <> -1 Then
            ServicePrice = Main.BOS.CS().GetItemPriceByDate(mDocDate, "2", "1", mCurrCode, ServID)
        End If
        Return ServicePrice
    End Function

    ''' <summary>
    ''' With a discount, a price of 99.99 at 15% gives a discount price of 99.99 − 14.9985 =
    ''' 84.9915; quantity 2 then gives a sum of 169.983, rounded to 169.98. Without a discount the
    ''' sum is price × quantity.
    ''' </summary>
    Private Sub CE_InitPrice_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_InitPrice.EditValueChanged
        If e.NewValue Is Nothing OrElse Not IsEditableMode Then Exit Sub
        IsEditableMode = False
        If mIsUseDiscount Then
            CE_DiscountPrice.EditValue = ((CDec(e.NewValue) - ((CDec(e.NewValue) * CE_DiscountPercent.Value) / 100)).RoundAs(4))
            CE_DiscountPrice.DoValidate()
            CE_Summa.EditValue = ((CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2))
        Else
            CE_Summa.EditValue = ((CE_InitPrice.Value * CE_Quantity.Value).RoundAs(2))
        End If
        CE_Summa.DoValidate()
        CE_InitPrice.DoValidate()
        IsEditableMode = True
    End Sub

    ''' <summary>
    ''' Accepts percentages from -999.99 to 100 inclusive. A negative value raises the price: -20%
    ''' on 50 gives 60. At 100% the discount price and sum become 0.
    ''' </summary>
    Private Sub CE_DiscountPercent_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_DiscountPercent.EditValueChanged
        If e.NewValue Is Nothing OrElse Not IsEditableMode Then Exit Sub
        IsEditableMode = False
        If CDec(e.NewValue) < -999.99D OrElse CDec(e.NewValue) > 100 Then
            QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.ValidatePercent, CStr(-999.99D), CStr(100D)), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Error)
            e.Handled = True
            ' Reverts to the previous percentage. IsEditableMode is still off here, so if the
            ' revert raises this event again, the handler exits at its guard.
            CE_DiscountPercent.EditValue = CDec(e.OldValue)
            CE_DiscountPercent.DoValidate()
        Else
            CE_DiscountPrice.EditValue = (CE_InitPrice.Value - (CE_InitPrice.Value * CDec(e.NewValue) / 100)).RoundAs(4)
            CE_DiscountPrice.DoValidate()
            CE_Summa.EditValue = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
            CE_Summa.DoValidate()
        End If
        IsEditableMode = True
    End Sub
End Class
