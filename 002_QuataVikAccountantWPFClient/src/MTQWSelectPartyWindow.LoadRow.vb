' Fills the party-selection dialog's controls from the specification row being edited, or sets
' defaults for a new row when there is no source row. For a row, the document type picks which
' source-row field to read. Each branch copies the item code, name, unit and quantity, cuts a
' fractional quantity when the unit allows no fraction, sets the quantity mask, and takes the
' row's party and expense methods. When the item part type is 1, the parties grid is then filled
' and the quantity is matched against the available or already selected party quantities, with a
' warning when it has to change. IsEditableMode stays False for the whole load and is set True
' only as the last step.
#Region "Imports"

Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.UI
Imports AccountantGE.BusinessObjects
Imports QuataVik.Core
Imports DevExpress.Xpf.Editors
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core.Exceptions
Imports QuataVik.Accountant.BusinessObjects.EngineUpdateOption
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core.UI.GE
Imports DevExpress.Xpf.Grid
Imports QuataVik.Core.UI.BusinessObjects.Authentication
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core.UI.BusinessObjects.Security

#End Region

Partial Public Class MTQWSelectPartyWindow

#Region "Private Methods"

    ''' <summary>
    ''' Works in one pass: the source-row branch, then party-grid reconciliation, then read-only
    ''' handling; the no-row branch only sets defaults. The expense-account default at the end runs
    ''' in both cases.
    ''' </summary>
    Private Sub Load()

        Dim partyMethod As String
        Dim expQty As Decimal
        ' Starts at 1 so the party logic after the Select runs unless a branch changes it. Here
        ' only the complectation branch overwrites it, from DD_ItemType; the invoice helper
        ' receives it as an argument.
        Dim itemPartType As String = 1

        ' Held False until the final line, so the whole load, including the CHK_Party_Changed
        ' calls, happens with IsEditableMode False.
        IsEditableMode = False
        ' With no source row, the Else branch prepares an empty new row instead.
        If Not IsNothingSourceRow = True Then
            ' Stays empty if a branch never sets it, which leaves CHK_Party unchecked in the
            ' type-1 block below.
            partyMethod = ""
            Select Case mDocType

                Case DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc
                    InnerLoadForInvoice(itemPartType, partyMethod)

                Case DocumentType.MTExpenseDoc
                    Dim QWSourceRow As MTExpense.MTExpenseSpecificationRow = mMTExpenseSourceRow
                    ' A new row takes mMaxRowId as its id. An edited row keeps its own RowId, and
                    ' mOldItemCode records the item code it had before editing.
                    If mMode = DialogWindowMode.NewMode Then
                        mRowID = mMaxRowId
                    Else
                        mRowID = QWSourceRow.RowId
                        mOldItemCode = QWSourceRow.MTCode
                    End If
                    DD_ItemCode.Code = QWSourceRow.MTCode
                    TE_ItemName.Text = QWSourceRow.MTName
                    TE_Unit.Text = QWSourceRow.UnitBrief
                    CE_Quantity.Value = QWSourceRow.Quantity
                    ' The quantity is cut only when the dialog is not in view mode, the document
                    ' is not stored-and-not-draft, the unit is not fractional and the value has a
                    ' fractional part. For example, 2.5 for a whole-unit item shows the message
                    ' and becomes 2; Fix truncates toward zero, so -2.5 becomes -2.
                    If (mMode <> DialogWindowMode.ViewMode AndAlso Not IsStoreInDbAndAlsoNotIsDraft AndAlso Not QWSourceRow.UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value)) Then
                        MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, QWSourceRow.MTCode), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        CE_Quantity.Value = Fix(CE_Quantity.Value)
                    End If
                    ' Fractional units pass 14 and 4 to GetCurrencyFormat, and whole units pass 9
                    ' and 0, so the editor mask follows the unit's fraction flag.
                    CE_Quantity.Mask = GetCurrencyFormat(CShort(If(QWSourceRow.UnitFraction, 14, 9)), CShort(If(QWSourceRow.UnitFraction, 4, 0)))
                    partyMethod = QWSourceRow.PartyMethod
                    ' A new row never starts as PartySelected: the method is switched to
                    ' AutoSelection, so CHK_Party ends unchecked and the grid is filled fresh
                    ' instead of reusing another row's party choice.
                    If mMode = DialogWindowMode.NewMode AndAlso partyMethod = Core.Resources.PartySelected Then
                        partyMethod = Core.Resources.AutoSelection
                    End If
                    ' Only recorded here; this method does not read ExpMethod again.
                    ExpMethod = QWSourceRow.ExpenseMethod
                    QWSourceRow = Nothing

                Case DocumentType.MTMoveDoc
                    ' The move-document fields, including the party method, are loaded by
                    ' InnerLoadForMTMove through partyMethod.
                    InnerLoadForMTMove(partyMethod)

                Case DocumentType.MTExpenseDoc
                    Dim QWSourceRow As QWExploit.QWExploitSpecificationRow = mQWExploitSourceRow
                    If mMode = DialogWindowMode.NewMode Then
                        mRowID = mMaxRowId
                    Else
                        mRowID = QWSourceRow.RowID
                        mOldItemCode = QWSourceRow.MTCode
                    End If
                    DD_ItemCode.Code = QWSourceRow.MTCode
                    TE_ItemName.Text = QWSourceRow.MTName
                    TE_Unit.Text = QWSourceRow.UnitBrief
                    CE_Quantity.Value = QWSourceRow.Quantity
                    If (mMode <> DialogWindowMode.ViewMode AndAlso Not IsStoreInDbAndAlsoNotIsDraft AndAlso Not QWSourceRow.UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value)) Then
                        MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, QWSourceRow.MTCode), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        CE_Quantity.Value = Fix(CE_Quantity.Value)
                    End If
                    CE_Quantity.Mask = GetCurrencyFormat(CShort(If(QWSourceRow.UnitFraction, 14, 9)), CShort(If(QWSourceRow.UnitFraction, 4, 0)))
                    DD_ExpSyntAcc.Code = QWSourceRow.ExpenseSyntAcc
                    partyMethod = QWSourceRow.PartyMethod
                    If mMode = DialogWindowMode.NewMode AndAlso partyMethod = Core.Resources.PartySelected Then
                        partyMethod = Core.Resources.AutoSelection
                    End If
                    ExpMethod = QWSourceRow.ExpenseMethod
                    QWSourceRow = Nothing

                Case DocumentType.MTComplectationDoc
                    Dim QWSourceRow As MTComplectation.MTComplectationSpecificationRow = mMTComplectationSourceRow
                    If mMode = DialogWindowMode.NewMode Then
                        mRowID = mMaxRowId
                    Else
                        mRowID = QWSourceRow.RowID
                        mOldItemCode = QWSourceRow.ItemCode
                    End If
                    ' The item type is set first because the later Summa copy, the message choice
                    ' and the AutoSelection reset all test DD_ItemType.Code.
                    DD_ItemType.Code = QWSourceRow.ItemType
                    DD_ItemCode.Code = QWSourceRow.ItemCode
                    TE_ItemName.Text = QWSourceRow.ItemName
                    TE_Unit.Text = QWSourceRow.UnitBrief
                    CE_Quantity.Value = QWSourceRow.Quantity
                    ' Summa is copied only for item types other than "1"; for type "1" CE_Summa
                    ' keeps whatever value it already has.
                    If (DD_ItemType.Code <> CStr(1)) Then
                        CE_Summa.Value = QWSourceRow.Summa
                    End If
                    If (mMode <> DialogWindowMode.ViewMode AndAlso Not IsStoreInDbAndAlsoNotIsDraft AndAlso Not QWSourceRow.UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value)) Then
                        ' Type "1" gets the material message text; any other type gets the service
                        ' message text.
                        MessageBox.Show(String.Format(If(DD_ItemType.Code = CStr(1), BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, BusinessObjects.Resources.Resources.ServiceQntUnitHavntFractionalPart), QWSourceRow.ItemCode), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        CE_Quantity.Value = Fix(CE_Quantity.Value)

                        ' After truncation, a type-2 row with a nonzero sum is repriced from
                        ' GetServicePriceByDate times the new quantity, rounded to 2 places. For
                        ' example, a price of 12.50 and a quantity of 3.7 truncated to 3 give
                        ' 37.50.
                        If DD_ItemType.Code = CStr(2) AndAlso CE_Summa.Value <> 0 Then
                            CE_Summa.Value = (GetServicePriceByDate(QWSourceRow.ItemID) * CE_Quantity.Value).RoundAs(2)
                        End If
                    End If
                    CE_Quantity.Mask = GetCurrencyFormat(CShort(If(QWSourceRow.UnitFraction, 14, 9)), CShort(If(QWSourceRow.UnitFraction, 4, 0)))
                    DD_IncSyntAcc.Code = QWSourceRow.SyntAcc
                    ' Carries the complectation item type into the party block, so only type "1"
                    ' rows get a parties grid.
                    itemPartType = DD_ItemType.Code
                    partyMethod = QWSourceRow.PartyMethod
                    ' Unlike the other branches, the PartySelected-to-AutoSelection reset is
                    ' limited to item type "1".
                    If mMode = DialogWindowMode.NewMode AndAlso itemPartType = CStr(1) AndAlso partyMethod = Core.Resources.PartySelected Then
                        partyMethod = Core.Resources.AutoSelection
                    End If
                    ExpMethod = QWSourceRow.ExpenseMethod
                    QWSourceRow = Nothing

                Case DocumentType.QWMoveDoc

                    Dim QWSourceRow As QWMove.QWMoveSpecificationRow = mQWMoveSourceRow
                    If mMode = DialogWindowMode.NewMode Then
                        mRowID = mMaxRowId
                    Else
                        mRowID = QWSourceRow.RowID
                        mOldItemCode = QWSourceRow.MTCode
                    End If
                    DD_ItemCode.Code = QWSourceRow.MTCode
                    TE_ItemName.Text = QWSourceRow.MTName
                    TE_Unit.Text = QWSourceRow.UnitBrief
                    CE_Quantity.Value = QWSourceRow.Quantity
                    If (mMode <> DialogWindowMode.ViewMode AndAlso Not IsStoreInDbAndAlsoNotIsDraft AndAlso Not QWSourceRow.UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value)) Then
                        MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, QWSourceRow.MTCode), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        CE_Quantity.Value = Fix(CE_Quantity.Value)
                    End If
                    CE_Quantity.Mask = GetCurrencyFormat(CShort(If(QWSourceRow.UnitFraction, 14, 9)), CShort(If(QWSourceRow.UnitFraction, 4, 0)))
                    partyMethod = QWSourceRow.PartyMethod
                    If mMode = DialogWindowMode.NewMode AndAlso partyMethod = Core.Resources.PartySelected Then
                        partyMethod = Core.Resources.AutoSelection
                    End If
                    ExpMethod = QWSourceRow.ExpenseMethod
                    QWSourceRow = Nothing

                Case DocumentType.QWOffDoc
                    Dim QWSourceRow As QWOff.QWOffSpecificationRow = mQWOffSourceRow
                    If mMode = DialogWindowMode.NewMode Then
                        mRowID = mMaxRowId
                    Else
                        mRowID = QWSourceRow.RowID
                        mOldItemCode = QWSourceRow.MTCode
                    End If
                    DD_ItemCode.Code = QWSourceRow.MTCode
                    TE_ItemName.Text = QWSourceRow.MTName
                    TE_Unit.Text = QWSourceRow.UnitBrief
                    CE_Quantity.Value = QWSourceRow.Quantity
                    If (mMode <> DialogWindowMode.ViewMode AndAlso Not IsStoreInDbAndAlsoNotIsDraft AndAlso Not QWSourceRow.UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value)) Then

                        MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, QWSourceRow.MTCode), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        CE_Quantity.Value = Fix(CE_Quantity.Value)
                    End If
                    CE_Quantity.Mask = GetCurrencyFormat(CShort(If(QWSourceRow.UnitFraction, 14, 9)), CShort(If(QWSourceRow.UnitFraction, 4, 0)))
                    partyMethod = QWSourceRow.PartyMethod
                    If mMode = DialogWindowMode.NewMode AndAlso partyMethod = Core.Resources.PartySelected Then
                        partyMethod = Core.Resources.AutoSelection
                    End If
                    ExpMethod = QWSourceRow.ExpenseMethod
                    QWSourceRow = Nothing

                Case DocumentType.MTReturnToSupplierDoc
                    Dim mtSourceRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow = mMTRetToSupSourceRow
                    If mMode = DialogWindowMode.NewMode Then
                        mRowID = mMaxRowId
                    Else
                        mRowID = mtSourceRow.RowID
                        mOldItemCode = mtSourceRow.MTCode
                    End If
                    ' The return-to-supplier row also brings back its storage, price and sum. VAT
                    ' is copied only when VAT is enabled for the document.
                    DD_Storage.Code = mtSourceRow.Storage
                    DD_ItemCode.Code = mtSourceRow.MTCode
                    TE_ItemName.Text = mtSourceRow.MTName
                    TE_Unit.Text = mtSourceRow.UnitBrief
                    CE_InitPrice.Value = mtSourceRow.Price
                    CE_Summa.Value = mtSourceRow.Summa
                    CE_Quantity.Value = mtSourceRow.Quantity
                    If mIsEnableVAT Then CHK_VAT.IsChecked = mtSourceRow.VAT
                    If (mMode <> DialogWindowMode.ViewMode AndAlso Not IsStoreInDbAndAlsoNotIsDraft AndAlso Not mtSourceRow.UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value)) Then

                        MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, mtSourceRow.MTCode), CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                        CE_Quantity.Value = Fix(CE_Quantity.Value)
                    End If
                    CE_Quantity.Mask = GetCurrencyFormat(CShort(If(mtSourceRow.UnitFraction, 14, 9)), CShort(If(mtSourceRow.UnitFraction, 4, 0)))
                    partyMethod = mtSourceRow.PartyMethod
                    If mMode = DialogWindowMode.NewMode AndAlso partyMethod = Core.Resources.PartySelected Then
                        partyMethod = Core.Resources.AutoSelection
                    End If
                    ExpMethod = mtSourceRow.ExpenseMethod
                    mtSourceRow = Nothing


            End Select

            ' Party selection applies only to part type 1; rows of other types skip grid filling
            ' and quantity reconciliation.
            If itemPartType = CStr(1) Then

                ' The box is checked exactly when the row's method equals PartySelected, after any
                ' AutoSelection reset above.
                CHK_Party.IsChecked = partyMethod = Core.Resources.PartySelected
                ' A stored non-draft document, or a view of a row with chosen parties, only shows
                ' the parties already picked for this row, filtered from
                ' mMTExpDocSelectedPartiesList by FindGridRowInList, with no quantity checks.
                If IsStoreInDbAndAlsoNotIsDraft OrElse (mMode = DialogWindowMode.ViewMode AndAlso CHK_Party.IsChecked) Then
                    MTCodeSelectedPartiesList = mMTExpDocSelectedPartiesList.FindAll(AddressOf FindGridRowInList)
                    If MTCodeSelectedPartiesList Is Nothing Then MTCodeSelectedPartiesList = New List(Of MTEngine.PartyRow)
                    PartiesGrid.ItemsSource = MTCodeSelectedPartiesList
                Else

                    ' Otherwise the grid is rebuilt from FillPartiesGrid, and the row's quantity
                    ' is checked against it.
                    MTCodeSelectedPartiesList = FillPartiesGrid()
                    If Not CHK_Party.IsChecked Then

                        ' Under automatic selection, a quantity that CanDivideByParties rejects is
                        ' lowered to the total available quantity, except in view mode.
                        If Not CanDivideByParties(CE_Quantity.Value) AndAlso mMode <> DialogWindowMode.ViewMode Then

                            ' Reads the first total summary of the available-quantity column,
                            ' which is the sum the quantity is capped to.
                            expQty = AvailableQuantityCol.TotalSummaries(0).Value
                            ' QW documents name the department and employee in the warning; the
                            ' other documents name the storage.
                            If IsDocTypeQW Then

                                ' The first format argument is the shortfall. For example, 8
                                ' available and 10 entered show -2, and the quantity becomes 8.
                                MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.QWEngineInvalidNegativeQTY, expQty - CE_Quantity.Value,
                                                String.Format("{0},  {1}", mFADep, mEmployee),
                                                DD_ItemCode.Code, mDocDate),
                                                CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Warning)
                            Else
                                MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTEgineInavidNegativeQTY, expQty - CE_Quantity.Value,
                                                DD_Storage.Code, DD_ItemCode.Code, mDocDate),
                                                CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Warning)
                            End If
                            CE_Quantity.Value = expQty
                            ' Only invoice and retail rows recompute the sum from the new
                            ' quantity, using the discount price when discounts are used and the
                            ' initial price otherwise, rounded to 2 places.
                            If IsDocTypeInvoiceOrRetail Then
                                If mIsUseDiscount Then
                                    CE_Summa.Value = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
                                Else
                                    CE_Summa.Value = (CE_InitPrice.Value * CE_Quantity.Value).RoundAs(2)
                                End If
                            End If
                        End If
                        Me.PartiesGrid.ItemsSource = MTCodeSelectedPartiesList
                    Else
                        ' Under manual selection, the parties chosen earlier for this row are
                        ' carried into the freshly filled list; when there are none, the grid's
                        ' data is not assigned here.
                        Dim lst = mMTExpDocSelectedPartiesList.FindAll(AddressOf FindGridRowInList)
                        If lst.Count > 0 Then

                            For Each row In lst
                                Dim r As MTEngine.PartyRow
                                ' Assigned for each row just before Find, which calls
                                ' FindRowInListBySyntAcc with only each candidate row. Keep these
                                ' assignments ahead of the Find.
                                mPartyBase = row.Base
                                mPartyRow = row.Row
                                mSyntAcc = row.SyntAcc
                                r = MTCodeSelectedPartiesList.Find(AddressOf FindRowInListBySyntAcc)
                                If Not r Is Nothing Then
                                    ' A previously chosen quantity is capped at what the party now
                                    ' has. For example, 5 chosen against 3 available becomes 3; a
                                    ' party no longer in the list is skipped.
                                    If r.Qty >= row.ExpQty Then
                                        r.ExpQty = row.ExpQty
                                    Else
                                        r.ExpQty = r.Qty
                                    End If
                                End If
                            Next
                            ' Refreshed so the expense-quantity total read on the next line
                            ' includes the ExpQty values just changed.
                            PartiesGrid.Grid.RefreshData()
                            expQty = ExpQuantityCol.TotalSummaries(0).Value

                            ' If the capped party quantities no longer add up to the row quantity,
                            ' the row quantity follows them. For example, 10 entered against 7
                            ' still selectable shows -3 and sets the quantity to 7.
                            If CE_Quantity.Value <> expQty Then
                                If IsDocTypeQW Then

                                    MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.QWEngineInvalidNegativeQTY, expQty - CE_Quantity.Value,
                                                    String.Format("{0},  {1}", mFADep, mEmployee),
                                                    DD_ItemCode.Code, mDocDate),
                                                    CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Warning)
                                Else
                                    MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTEgineInavidNegativeQTY, expQty - CE_Quantity.Value,
                                                                                DD_Storage.Code, DD_ItemCode.Code, mDocDate),
                                                                                CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Warning)
                                End If
                                CE_Quantity.Value = expQty
                                If IsDocTypeInvoiceOrRetail Then
                                    If mIsUseDiscount Then
                                        CE_Summa.Value = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
                                    Else
                                        CE_Summa.Value = (CE_InitPrice.Value * CE_Quantity.Value).RoundAs(2)
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If

            End If
            ' Invoice, retail and complectation rows are left out here; for the other documents an
            ' unchecked box gets an explicit CHK_Party_Changed call.
            If Not IsDocTypeInvoiceOrRetail AndAlso mDocType <> DocumentType.MTComplectationDoc Then
                If Not CHK_Party.IsChecked Then
                    CHK_Party_Changed()
                End If
            End If


            ' Makes the dialog read-only when IsAllowAddRowAndNotViewMode is False.
            If Not IsAllowAddRowAndNotViewMode Then
                SetReadOnly()
            End If

        Else
            ' A row created without a source takes mMaxRowId as its id.
            mRowID = mMaxRowId
            ' Invoice, retail and complectation rows without an item type default to type 1.
            If (IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc) AndAlso String.IsNullOrWhiteSpace(DD_ItemType.Code) Then
                DD_ItemType.Code = 1
                If IsDocTypeInvoiceOrRetail OrElse IsDocTypeMtRetToSup Then
                    ' VAT starts checked for new rows, but only when VAT is enabled.
                    If mIsEnableVAT Then CHK_VAT.IsChecked = True
                End If
                ' New invoice or retail rows start with the document's discount percent when
                ' discounts are used.
                If IsDocTypeInvoiceOrRetail AndAlso mIsUseDiscount Then CE_DiscountPercent.EditValue = mDiscountPercent
            Else
                ' For a return to supplier, the storage is editable and required because the new
                ' row has no storage yet.
                If IsDocTypeMtRetToSup Then
                    DD_Storage.IsReadOnly = False
                    DD_Storage.IsRequired = True
                    If mIsEnableVAT Then CHK_VAT.IsChecked = True
                End If

                ' Other new rows start under automatic selection, and CHK_Party_Changed is called
                ' directly to apply it.
                CHK_Party.IsChecked = False
                CHK_Party_Changed()
            End If

        End If

        ' Runs after either branch: a new expense-document row with no expense account falls back
        ' to mDepartmentExpenseAcc.
        If mMode = DialogWindowMode.NewMode AndAlso mDocType = DocumentType.MTExpenseDoc AndAlso String.IsNullOrWhiteSpace(DD_ExpSyntAcc.Code) Then
            DD_ExpSyntAcc.Code = mDepartmentExpenseAcc
        End If

        ' Set only after all controls are filled.
        IsEditableMode = True

    End Sub

#End Region

End Class
