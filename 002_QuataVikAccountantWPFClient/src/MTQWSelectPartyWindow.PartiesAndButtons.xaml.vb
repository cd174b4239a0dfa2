' Edits one document line's item, quantity, prices and batches, and decides which stock batches
' ("parties") the quantity is taken from. The price, discount and sum handlers recompute each
' other, with IsEditableMode switched off while they write so the editors they set do not fire
' their own handlers again. The item code, the storage or the department and employee, ExpMethod
' and the document date set which batches are loaded into PartiesGrid and
' MTCodeSelectedPartiesList. In automatic mode CanDivideByParties spreads the quantity over those
' batches, and the Next and OK buttons validate and save before the form is reset or closed.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Core
Imports QuataVik.Core.UI

Partial Class MTQWSelectPartyWindow
    Inherits DevExpress.Xpf.Core.DXWindow

#Region "Fields"

    ''' <summary>
    ''' Passed unchanged to both batch queries in FillPartiesGrid together with the document date.
    ''' </summary>
    Private ExpMethod$

    ''' <summary>
    ''' Key compared by FindRowInListBySyntAcc, so these three must be assigned before that
    ''' predicate is used.
    ''' </summary>
    Private mPartyBase As Guid, mPartyRow As Integer, mSyntAcc$

    ''' <summary>
    ''' Default storage for batch lookup, used only when the document type does not take the storage
    ''' from DD_Storage.
    ''' </summary>
    Private mStorage$
    ''' <summary>
    ''' Used with mEmployee only for QW document types to query batches instead of a storage.
    ''' </summary>
    Private mFADep$
    Private mEmployee$
    Private mMaxRowId%
    ''' <summary>
    ''' Stamped on every loaded batch as GridRow so batches can be matched to the line being edited,
    ''' and moved to mMaxRowId when Next starts a new line.
    ''' </summary>
    Private mRowID%

#End Region

    Private Sub CE_DiscountPrice_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_DiscountPrice.EditValueChanged
        ' A cleared editor sends Nothing, and the handler ignores it rather than recompute from an
        ' empty value.
        If e.NewValue Is Nothing Then Exit Sub
        If Not IsEditableMode Then Exit Sub
        IsEditableMode = False

        If CE_InitPrice.Value = 0 Then
            ' With no initial price, it is back-computed from the discounted price. For
            ' example, 90 at 10 percent gives 90 * 100 / 90 = 100.0000. At 100 percent the
            ' percent is reset to 0 instead, so both prices are equal.
            If CE_DiscountPercent.Value = 100 Then CE_DiscountPercent.EditValue = 0D
            CE_InitPrice.EditValue = (CDec(e.NewValue) * 100 / (100 - CE_DiscountPercent.Value)).RoundAs(4)
            CE_InitPrice.DoValidate()
        Else
            Dim DisPerc As Decimal = 0
            ' Percent is the share the discounted price lies below the initial one, e.g. initial
            ' 100 and discounted 90 give 100 * 10 / 100 = 10.00.
            DisPerc = ((100 * (CE_InitPrice.Value - CDec(e.NewValue))) / CE_InitPrice.Value).RoundAs(2)
            ' A discounted price above the initial one gives a negative percent, e.g. 100 and 1200
            ' give -1100, which is out of range, so the old price is restored.
            If DisPerc < -999.99D OrElse DisPerc > 100 Then
                CE_DiscountPrice.EditValue = CDec(e.OldValue) 'Если вдруг фигня, то возвращаем старое значение
                CE_DiscountPrice.DoValidate()
            Else
                CE_DiscountPercent.EditValue = DisPerc 'Пробуем получить процент скидки
                CE_DiscountPercent.DoValidate()
            End If

            CE_DiscountPercent.DoValidate()

        End If
        ' Sum always follows the discounted price, e.g. 90 * 3 = 270.00.
        CE_Summa.EditValue = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
        CE_Summa.DoValidate()
        IsEditableMode = True
    End Sub

    Private Sub CE_Summa_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_Summa.EditValueChanged
        ' Sum can drive prices only for invoice, retail and return-to-supplier documents.
        If Not IsDocTypeInvoiceOrRetail AndAlso Not IsDocTypeMtRetToSup Then Exit Sub
        If e.NewValue Is Nothing Then Exit Sub
        If Not IsEditableMode Then Exit Sub
        ' Zero or negative quantity would make the per-unit division meaningless, so the prices
        ' are left alone.
        If CE_Quantity.Value <= 0 Then Exit Sub

        IsEditableMode = False
        If mIsUseDiscount Then
            ' Unit price is the sum spread over the quantity, e.g. 270 / 3 = 90.0000, and then the
            ' initial price or the percent is derived as in the discounted-price handler.
            CE_DiscountPrice.EditValue = (CDec(e.NewValue) / CE_Quantity.Value).RoundAs(4)
            CE_DiscountPrice.DoValidate()

            If CE_InitPrice.Value = 0 Then
                If CE_DiscountPercent.Value = 100 Then CE_DiscountPercent.EditValue = 0D
                CE_InitPrice.EditValue = CDec(CE_DiscountPrice.Value * 100 / (100 - CE_DiscountPercent.Value)).RoundAs(4)
                CE_InitPrice.DoValidate()
            Else
                CE_DiscountPercent.EditValue = CDec(100 * (CE_InitPrice.Value - CE_DiscountPrice.Value) / CE_InitPrice.Value).RoundAs(2)
                CE_DiscountPercent.DoValidate()
            End If
        Else
            ' Without discounts the sum sets the initial price directly.
            CE_InitPrice.EditValue = (CDec(e.NewValue) / CE_Quantity.Value).RoundAs(4)
            CE_InitPrice.DoValidate()
        End If
        IsEditableMode = True
    End Sub

#Region "CleanAllField"

    ''' <summary>
    ''' Очищает все поля после ввода строки (кроме склада),
    ''' в случае переключения типа номенклатуры очищаются все поля, включая склад
    ''' </summary>
    ''' <param name="IsCleanItemCodeField">Очищать или не очищать номенклатуру (при переключении типа номенклатуры - true)</param>
    Private Sub CleanAllFieldExceptStorage(Optional IsCleanItemCodeField As Boolean = True)
        ' With False the item code, name and unit stay, so the next line can reuse the same item.
        If IsCleanItemCodeField Then
            DD_ItemCode.Code = ""
            TE_ItemName.Text = ""
            TE_Unit.Text = "" '«Очистка кода номенклатуры подразумевает очистку единицы
        End If
        CE_Quantity.EditValue = 0D
        If IsDocTypeInvoiceOrRetail Then
            CE_InitPrice.EditValue = 0D
            If mIsUseDiscount Then
                CE_DiscountPrice.EditValue = 0D
            End If
            CE_Summa.EditValue = 0D
            ' Default accounts are filled only when empty, so a user-chosen account survives the
            ' reset, and for non-material items both accounts are cleared.
            If DD_ItemType.Code = GoodsItemType.Material Then
                If String.IsNullOrWhiteSpace(DD_ExpSyntAcc.Code) Then DD_ExpSyntAcc.Code = BOS.Params.MTSaleExpenseAcc
                If String.IsNullOrWhiteSpace(DD_IncSyntAcc.Code) Then DD_IncSyntAcc.Code = If(IsDocTypeInvoice, BOS.Params.MTSaleIncomeAcc, BOS.Params.MTRetailSaleIncomeAcc)
            Else
                DD_ExpSyntAcc.Code = ""
                DD_IncSyntAcc.Code = ""
            End If
        ElseIf mDocType = DocumentType.MTExpenseDoc Then
            'В документе акты внутреннего потребления счет расхода должен подставляться всегда
            DD_ExpSyntAcc.Code = mDepartmentExpenseAcc
        ElseIf mDocType = DocumentType.MTMoveDoc OrElse mDocType = DocumentType.MTComplectationDoc Then
            DD_IncSyntAcc.Code = ""
            If mDocType = DocumentType.MTComplectationDoc Then
                CE_Summa.EditValue = 0D
            End If
        End If

        ' CHK_Party_Changed is called explicitly so the label, column editing and grid are updated
        ' for automatic mode.
        CHK_Party.IsChecked = False
        CHK_Party_Changed()
        ' Reloads batches for the item still selected, which is the only refill when the caller
        ' has switched IsEditableMode off.
        MTCodeSelectedPartiesList = FillPartiesGrid()
    End Sub

#End Region

#Region "CHK_Party_Changed"

    Private Sub CHK_Party_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CHK_Party.EditValueChanged
        CHK_Party_Changed()
    End Sub

    Private Sub CHK_Party_Changed()
        ' Document types outside invoice, retail and complectation are always treated as material.
        Dim LocalItemType As String = GoodsItemType.Material

        If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc Then
            LocalItemType = DD_ItemType.Code
        End If

        If LocalItemType = GoodsItemType.Material Then
            If CHK_Party.IsChecked.GetValueOrDefault() Then ' Если партия выбрана вручную
                ' Manual batch quantities stay locked in view mode or when the document is stored
                ' in the database and is not a draft.
                ExpQuantityCol.AllowEditing = If(IsStoreInDbAndAlsoNotIsDraft OrElse mMode = DialogWindowMode.ViewMode, DevExpress.Utils.DefaultBoolean.False, DevExpress.Utils.DefaultBoolean.Default)
                LI_CHK_Party.Label = QuataVik.Core.Resources.PartySelected
                ' Focus is moved to the quantity column only in editable mode, so programmatic
                ' changes do not open the editor.
                If IsEditableMode Then
                    PartiesTableView.Grid.CurrentColumn = ExpQuantityCol
                    PartiesTableView.ShowEditor()
                End If
            Else ' Если партия не выбрана
                LI_CHK_Party.Label = QuataVik.Core.Resources.AutoSelection
                ExpQuantityCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False

                If IsEditableMode Then
                    ' Auto mode discards manual choices, reloads batches and redistributes the
                    ' quantity, and if the batches cannot cover it the quantity is set to zero.
                    CleanParties()
                    MTCodeSelectedPartiesList = FillPartiesGrid()
                    If Not CanDivideByParties(CE_Quantity.Value) Then
                        SetQuantityToZero()
                    End If
                End If
            End If
        Else
            LI_CHK_Party.Label = ""
        End If

        ' Keeps the label's read-only state matching the checkbox.
        LI_CHK_Party.IsReadOnly = CHK_Party.IsReadOnly
    End Sub

#End Region

    ''' <summary>
    ''' Empties only the grid, and MTCodeSelectedPartiesList keeps its previous list until it is
    ''' refilled.
    ''' </summary>
    Private Sub CleanParties()
        Dim blankList As New List(Of PartyRow)
        PartiesGrid.ItemsSource = blankList
    End Sub

#Region "Заполнение таблицы партий"

    ''' <summary>
    ''' Заполняет грид партий в окне
    ''' </summary>
    Private Function FillPartiesGrid() As List(Of PartyRow)
        Dim PartiesList As New List(Of PartyRow)
        If IsDocTypeQW Then
            ' Lookup needs a non-blank item code that passes validation, and otherwise the grid is
            ' shown empty and an empty list is returned.
            If Not String.IsNullOrWhiteSpace(DD_ItemCode.Code) AndAlso DD_ItemCode.DoValidate Then
                PartiesList = BOS.CS.GetQWParties(mFADep, mEmployee, DD_ItemCode.Code, ExpMethod, mDocDate)
                For Each Party In PartiesList
                    Party.GridRow = mRowID
                Next
            End If
        Else
            Dim LocalStorage As String = mStorage
            ' These document types pick the storage on the form, while the rest use mStorage.
            If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc OrElse IsDocTypeMtRetToSup Then
                LocalStorage = DD_Storage.Code
            End If
            If Not String.IsNullOrWhiteSpace(LocalStorage) AndAlso Not String.IsNullOrWhiteSpace(DD_ItemCode.Code) AndAlso DD_ItemCode.DoValidate Then
                PartiesList = BOS.CS.GetParties(LocalStorage, DD_ItemCode.Code, ExpMethod, mDocDate)
                For Each Party In PartiesList
                    Party.GridRow = mRowID
                Next
            End If
        End If
        PartiesGrid.ItemsSource = PartiesList
        Return PartiesList
    End Function

#End Region

#Region "Подбор партий"

    ''' <summary>
    ''' Fills ExpQty greedily in list order, e.g. batches of 5, 3 and 4 with quantity 7 get 5, 2 and
    ''' 0, while batches with Qty of zero or less keep their ExpQty.
    ''' </summary>
    Private Function CanDivideByParties(Quantity As Decimal) As Boolean
        Dim TmpQuantity As Decimal = Quantity

        ' Without a loaded list, division is reported as impossible and the grid is left
        ' untouched.
        If MTCodeSelectedPartiesList Is Nothing Then
            Return False
        End If
        For Each Party As PartyRow In MTCodeSelectedPartiesList
            If Party.Qty > 0 Then
                If TmpQuantity >= Party.Qty Then
                    Party.ExpQty = Party.Qty
                    TmpQuantity -= Party.Qty
                Else
                    Party.ExpQty = TmpQuantity
                    TmpQuantity = 0
                End If
            End If
        Next

        PartiesGrid.ItemsSource = MTCodeSelectedPartiesList
        ' Refresh is needed before reading the footer total, which must reflect the current
        ' batches.
        PartiesGrid.Grid.RefreshData()

        ' Success depends on the first total summary of the available-quantity column covering the
        ' requested quantity, not on whether the greedy loop used up all of it.
        If CDec(AvailableQuantityCol.TotalSummaries(0).Value) < Quantity Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    ''' <summary>
    ''' Predicate that selects the batches stamped with the current line's mRowID.
    ''' </summary>
    Private Function FindGridRowInList(xRow As PartyRow) As Boolean
        Return (xRow.GridRow = mRowID)
    End Function

    Private Function FindRowInListBySyntAcc(xRow As PartyRow) As Boolean
        Return (xRow.Base = mPartyBase AndAlso xRow.Row = mPartyRow AndAlso xRow.SyntAcc = mSyntAcc)
    End Function

    Private Sub NextButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles NextButton.Click
        If Validate() Then
            Save()
            ' Editable mode is off during the reset so the cleared editors do not trigger
            ' recalculation or auto batch selection.
            IsEditableMode = False
            ' Later batch loads are stamped with the new row id, so batches from the saved line do
            ' not match the new one.
            mRowID = mMaxRowId
            CleanAllFieldExceptStorage(False)
            DD_ItemCode.InnerCodeEdit.Focus() 'устанавливаем фокус на подбор номенклатуры
            IsEditableMode = True
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OkButton.Click
        If Validate() Then
            Save()
            ' Setting DialogResult on a modal window already closes it, and Close covers the case
            ' where it was not shown modally.
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Function Validate() As Boolean
        ' Exceptions from InnerValidate are passed to Settings.ErrorHandler and treated as failed
        ' validation, so Save is skipped.
        Try
            If Not InnerValidate() Then Return False
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            Return False
        End Try
        Return True
    End Function

End Class
