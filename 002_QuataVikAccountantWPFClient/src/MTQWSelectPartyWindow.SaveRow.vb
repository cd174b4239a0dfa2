' Writes the values entered in this dialog into one specification row of the document being
' edited, with mDocType choosing the document and row type. In new mode a fresh row is created and
' appended to that document's row list. In other modes the source row given to the window is
' overwritten in place. Item ids, codes, unit fractions and expense methods come from a Material
' or Service looked up by the chosen code, while names, units and quantities come from the
' editors. Unless an existing row is edited while IsStoreInDbAndAlsoNotIsDraft is True, the
' window's working party list is rebuilt for this row and copied into the document's own list,
' after which a new row is announced to the grid and the grid totals are refreshed.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Utils
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors.Settings.Extension
Imports DevExpress.Xpf.Editors.Validation

Partial Public Class MTQWSelectPartyWindow
    Inherits DXWindow

#Region " Private Methods "


    ''' <summary>
    ''' Reads only the editors and the window's fields, so the mode, the document fields and the
    ''' source rows must already be set when it runs.
    ''' </summary>
    Private Sub Save()
        ' Position of a newly appended row in its document's list, passed to the grid as rowNumber
        ' at the end; in edit mode no grid row is added and the value is not used.
        Dim MTExpenseSpecIndex As Integer = 0
        ' Each case fills the row type of its own document; for a document type with no case, no
        ' row is written.
        Select Case mDocType
            Case DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc
                Dim MTInvoiceSpecification As MTInvoiceRetail.MTInvoiceSpecificationRow = Nothing
                ' The row goes in as Nothing and the With block reads it straight after, so
                ' InnerSaveForIncoice must return the filled row (and, for a new row, its index);
                ' a Nothing row would make .ItemType raise a NullReferenceException.
                InnerSaveForIncoice(MTInvoiceSpecification, MTExpenseSpecIndex)
                With MTInvoiceSpecification
                    ' Party lists are rebuilt for new rows, or for edits when
                    ' IsStoreInDbAndAlsoNotIsDraft is False; an edit with that flag True leaves
                    ' both lists untouched.
                    If mMode <> DialogWindowMode.EditMode OrElse Not IsStoreInDbAndAlsoNotIsDraft Then
                        ' Only ItemType "1" rows get parties here; other item types skip the
                        ' rebuild.
                        If .ItemType = CStr(1) Then
                            ' Removes the entries FindGridRowInList matches before re-adding, so
                            ' saving the same row twice does not duplicate its parties; entries of
                            ' other rows stay in the list.
                            mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                            ' With the checkbox cleared nothing is re-added, so this row keeps no
                            ' parties in the working list.
                            If CHK_Party.IsChecked.GetValueOrDefault Then
                                For Each Party In MTCodeSelectedPartiesList
                                    ' Clones are stored, so later changes to objects in
                                    ' MTCodeSelectedPartiesList do not reach the working list.
                                    mMTExpDocSelectedPartiesList.Add(Party.Clone)
                                Next
                            End If
                            ' IsDocTypeInvoice picks which of the two document fields receives the
                            ' list; both are cast to MTInvoiceRetail to reach the same property.
                            If IsDocTypeInvoice Then
                                ' The document list is cleared and refilled from the whole working
                                ' list, which still holds the parties of every other row as well
                                ' as this one.
                                DirectCast(mMTInvoiceDoc, MTInvoiceRetail).MTExpDocSelectedPartiesList.Clear()
                                For Each Party In mMTExpDocSelectedPartiesList
                                    DirectCast(mMTInvoiceDoc, MTInvoiceRetail).MTExpDocSelectedPartiesList.Add(Party.Clone)
                                Next
                            Else
                                DirectCast(mMTInvoiceRetailDoc, MTInvoiceRetail).MTExpDocSelectedPartiesList.Clear()
                                For Each Party In mMTExpDocSelectedPartiesList
                                    DirectCast(mMTInvoiceRetailDoc, MTInvoiceRetail).MTExpDocSelectedPartiesList.Add(Party.Clone)
                                Next
                            End If
                        End If
                        ' For an edited row whose item type is not "1", any entries
                        ' FindGridRowInList matches are removed from the document list only; the
                        ' working list is not touched.
                        If mMode = DialogWindowMode.EditMode AndAlso .ItemType <> CStr(1) Then
                            If IsDocTypeInvoice Then
                                DirectCast(mMTInvoiceDoc, MTInvoiceRetail).MTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                            Else
                                DirectCast(mMTInvoiceRetailDoc, MTInvoiceRetail).MTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                            End If
                        End If
                    End If
                End With
            Case DocumentType.MTReturnToSupplierDoc
                Dim MTRetToSupSpecification As MTReturnToSupplierGE.MTRetToSupSpecificationRow
                ' New mode builds a row bound to mMTRetToSupDoc, appends it and records its index;
                ' other modes overwrite mMTRetToSupSourceRow in place.
                If mMode = DialogWindowMode.NewMode Then
                    MTRetToSupSpecification = New MTReturnToSupplierGE.MTRetToSupSpecificationRow(mMTRetToSupDoc)
                    mMTRetToSupList.Add(MTRetToSupSpecification)
                    MTExpenseSpecIndex = mMTRetToSupList.Count - 1
                Else
                    MTRetToSupSpecification = mMTRetToSupSourceRow
                End If
                With MTRetToSupSpecification
                    .Storage = DD_Storage.Code
                    .MTCode = DD_ItemCode.Code

                    ' The lookup by the chosen code supplies the id, unit fraction and expense
                    ' method, and its MTCode replaces the code assigned just above.
                    Dim Mt = New Material(Main.BOS, DD_ItemCode.Code, False, True)
                    .MTID = Mt.MTID
                    .MTCode = Mt.MTCode
                    .UnitFraction = Mt.UnitFraction
                    .ExpenseMethod = Mt.ExpenseMethod

                    .MTName = TE_ItemName.Text
                    .UnitBrief = TE_Unit.Text
                    ' VAT comes from the checkbox only when mIsEnableVAT is True; otherwise the
                    ' material's own VAT flag is copied.
                    If mIsEnableVAT Then
                        .VAT = CHK_VAT.IsChecked.Value
                    Else
                        .VAT = Mt.VAT
                    End If

                    ' Unlike the other document types, this row takes its price and sum straight
                    ' from the editors, not from a party total.
                    .Quantity = CE_Quantity.Value
                    .Price = CE_InitPrice.Value
                    .Summa = CE_Summa.Value
                    ' PartyMethod records whether parties were picked by hand (checkbox on) or
                    ' left to automatic selection.
                    .PartyMethod = If(CHK_Party.IsChecked.GetValueOrDefault, Core.Resources.PartySelected, Core.Resources.AutoSelection)
                    .RowID = mRowID
                    If mMode <> DialogWindowMode.EditMode OrElse Not IsStoreInDbAndAlsoNotIsDraft Then
                        mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                        ' The document list is emptied first and then refilled from the complete
                        ' rebuilt working list.
                        mMTRetToSupDoc.MTExpDocSelectedPartiesList.Clear()
                        If CHK_Party.IsChecked.GetValueOrDefault Then
                            For Each Party In MTCodeSelectedPartiesList
                                mMTExpDocSelectedPartiesList.Add(Party.Clone)
                            Next
                        End If
                        For Each Party In mMTExpDocSelectedPartiesList
                            mMTRetToSupDoc.MTExpDocSelectedPartiesList.Add(Party.Clone)
                        Next
                    End If
                End With
            Case DocumentType.MTExpenseDoc
                Dim MTExpenseSpecification As QuataVik.Accountant.BusinessObjects.MTExpense.MTExpenseSpecificationRow
                ' Same create-or-reuse step as above, bound to mMTExpenseDoc and mMTExpenseList.
                If mMode = DialogWindowMode.NewMode Then
                    MTExpenseSpecification = New Accountant.BusinessObjects.MTExpense.MTExpenseSpecificationRow(mMTExpenseDoc)
                    mMTExpenseList.Add(MTExpenseSpecification)
                    MTExpenseSpecIndex = mMTExpenseList.Count - 1
                Else
                    MTExpenseSpecification = mMTExpenseSourceRow
                End If
                With MTExpenseSpecification
                    .MTCode = DD_ItemCode.Code
                    ' The Material lookup overrides the MTCode set just above with its own code
                    ' and supplies the id, unit fraction and expense method.
                    Dim Mt = New Material(Main.BOS, DD_ItemCode.Code, False, True)

                    .MTID = Mt.MTID
                    .MTCode = Mt.MTCode
                    .UnitFraction = Mt.UnitFraction
                    .ExpenseMethod = Mt.ExpenseMethod

                    .MTName = TE_ItemName.Text
                    .UnitBrief = TE_Unit.Text
                    .Quantity = CE_Quantity.Value
                    .PartyMethod = If(CHK_Party.IsChecked.GetValueOrDefault, Core.Resources.PartySelected, Core.Resources.AutoSelection)
                    .RowId = mRowID
                    If mMode <> DialogWindowMode.EditMode OrElse Not IsStoreInDbAndAlsoNotIsDraft Then
                        mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                        ' AllSumma becomes the row's Summa as the value of the quantities taken
                        ' from the selected parties; with the checkbox off it stays 0.
                        Dim AllSumma As Decimal = 0
                        If CHK_Party.IsChecked.GetValueOrDefault Then
                            For Each Party In MTCodeSelectedPartiesList
                                mMTExpDocSelectedPartiesList.Add(Party.Clone)
                                ' Parties with no quantity taken add nothing.
                                If Party.ExpQty > 0 Then
                                    ' A party taken in full adds its stored Summa exactly, and a
                                    ' partial take adds Cost * ExpQty rounded to 2 places. With
                                    ' Qty 7, Summa 10.00 and Cost 1.43, ExpQty 7 adds 10.00 where
                                    ' 1.43 * 7 would give 10.01, and ExpQty 2 adds 2.86.
                                    AllSumma = AllSumma + If(Party.ExpQty = Party.Qty, Party.Summa, (Party.Cost * Party.ExpQty).RoundAs(2))
                                End If
                            Next
                        End If
                        ' Summa is set only inside this branch, so an edited row with
                        ' IsStoreInDbAndAlsoNotIsDraft True keeps its earlier Summa.
                        .Summa = AllSumma
                        mMTExpenseDoc.MTExpDocSelectedPartiesList.Clear()
                        For Each Party In mMTExpDocSelectedPartiesList
                            mMTExpenseDoc.MTExpDocSelectedPartiesList.Add(Party.Clone)
                        Next
                    End If
                End With
            Case DocumentType.MTMoveDoc
                Dim MTMoveSpecification As MTMove.MTMoveSpecificationRow = Nothing
                ' As with invoices, the row and its index come back from InnerSaveForMTMove, and
                ' only the party and Summa work is done here.
                InnerSaveForMTMove(MTMoveSpecification, MTExpenseSpecIndex)
                With MTMoveSpecification
                    If mMode <> DialogWindowMode.EditMode OrElse Not IsStoreInDbAndAlsoNotIsDraft Then
                        mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                        Dim AllSumma As Decimal = 0
                        If CHK_Party.IsChecked.GetValueOrDefault Then
                            For Each Party In MTCodeSelectedPartiesList
                                mMTExpDocSelectedPartiesList.Add(Party.Clone)
                                If Party.ExpQty > 0 Then
                                    AllSumma = AllSumma + If(Party.ExpQty = Party.Qty, Party.Summa, (Party.Cost * Party.ExpQty).RoundAs(2))
                                End If
                            Next
                        End If
                        .Summa = AllSumma
                        ' mMTMoveDoc is cast to MTMove to reach its party list.
                        DirectCast(mMTMoveDoc, MTMove).MTExpDocSelectedPartiesList.Clear()
                        For Each Party In mMTExpDocSelectedPartiesList
                            DirectCast(mMTMoveDoc, MTMove).MTExpDocSelectedPartiesList.Add(Party.Clone)
                        Next
                    End If
                End With
            Case DocumentType.QWExploitDoc
                Dim MTQWExploiteSpecification As QuataVik.Accountant.BusinessObjects.QWExploit.QWExploitSpecificationRow
                ' Same create-or-reuse step, bound to qwExploitDoc and qwExploitList.
                If mMode = DialogWindowMode.NewMode Then
                    MTQWExploiteSpecification = New Accountant.BusinessObjects.QWExploit.QWExploitSpecificationRow(qwExploitDoc)
                    qwExploitList.Add(MTQWExploiteSpecification)
                    MTExpenseSpecIndex = qwExploitList.Count - 1
                Else
                    MTQWExploiteSpecification = mQWExploitSourceRow
                End If
                With MTQWExploiteSpecification
                    .MTCode = DD_ItemCode.Code

                    Dim Mt = New Material(Main.BOS, DD_ItemCode.Code, False, True)
                    .MTID = Mt.MTID
                    .MTCode = Mt.MTCode
                    .UnitFraction = Mt.UnitFraction
                    .ExpenseMethod = Mt.ExpenseMethod

                    .MTName = TE_ItemName.Text
                    .UnitBrief = TE_Unit.Text
                    .Quantity = CE_Quantity.Value
                    ' Of the document types here, only this one records an expense account on the
                    ' row, taken from DD_ExpSyntAcc.
                    .ExpenseSyntAcc = DD_ExpSyntAcc.Code
                    .PartyMethod = If(CHK_Party.IsChecked.GetValueOrDefault, Core.Resources.PartySelected, Core.Resources.AutoSelection)
                    .RowID = mRowID
                    If mMode <> DialogWindowMode.EditMode OrElse Not IsStoreInDbAndAlsoNotIsDraft Then
                        mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                        Dim AllSumma As Decimal = 0
                        If CHK_Party.IsChecked.GetValueOrDefault Then
                            For Each Party In MTCodeSelectedPartiesList
                                mMTExpDocSelectedPartiesList.Add(Party.Clone)
                                If Party.ExpQty > 0 Then
                                    AllSumma = AllSumma + If(Party.ExpQty = Party.Qty, Party.Summa, (Party.Cost * Party.ExpQty).RoundAs(2))
                                End If
                            Next
                        End If
                        .Summa = AllSumma
                        ' The exploit document's party list is replaced by a copy of the working
                        ' list, the same as for the other document types.
                        qwExploitDoc.MTExpDocSelectedPartiesList.Clear()
                        For Each Party In mMTExpDocSelectedPartiesList
                            qwExploitDoc.MTExpDocSelectedPartiesList.Add(Party.Clone)
                        Next
                    End If
                End With
            Case DocumentType.MTComplectationDoc
                Dim RowSpecification As QuataVik.Accountant.BusinessObjects.MTComplectation.MTComplectationSpecificationRow
                If mMode = DialogWindowMode.NewMode Then
                    ' The new row is bound to mtComplectationDoc, and its index in
                    ' mtComplectationList is what the grid receives.
                    RowSpecification = New Accountant.BusinessObjects.MTComplectation.MTComplectationSpecificationRow(mtComplectationDoc)
                    mtComplectationList.Add(RowSpecification)
                    MTExpenseSpecIndex = mtComplectationList.Count - 1
                Else
                    RowSpecification = mMTComplectationSourceRow
                End If
                With RowSpecification
                    ' ItemType "1" marks a material and "2" a service. The chosen code is looked
                    ' up in the matching catalogue, and the found id goes into both ItemID and the
                    ' type-specific id field.
                    .ItemType = DD_ItemType.Code
                    .ItemCode = DD_ItemCode.Code
                    ' Any other ItemType value leaves the id, code, unit fraction and expense
                    ' method fields as they were.
                    Select Case .ItemType
                        Case CStr(1)
                            Dim Mt = New Material(Main.BOS, DD_ItemCode.Code, False, True)
                            .MTID = Mt.MTID
                            .ItemID = .MTID
                            .MTCode = .ItemCode
                            .UnitFraction = Mt.UnitFraction
                            .ExpenseMethod = Mt.ExpenseMethod
                        Case CStr(2)
                            Dim Srv = New Service(Main.BOS, DD_ItemCode.Code, False, True)
                            .ServID = Srv.ServID
                            .ItemID = .ServID
                            .ServCode = .ItemCode
                            .UnitFraction = Srv.UnitFraction
                            ' A service row gets an empty expense method.
                            .ExpenseMethod = ""
                    End Select

                    .ItemName = TE_ItemName.Text
                    .UnitBrief = TE_Unit.Text
                    .Quantity = CE_Quantity.Value
                    ' Material rows start at Summa 0 and take the party total below. If that
                    ' branch is skipped they stay at 0. Service rows keep the entered sum and
                    ' income account and have no party method.
                    If .ItemType = CStr(1) Then
                        .Summa = 0D
                        .SyntAcc = ""
                        .PartyMethod = If(CHK_Party.IsChecked.GetValueOrDefault, Core.Resources.PartySelected, Core.Resources.AutoSelection)
                    Else
                        .Summa = CE_Summa.Value
                        .SyntAcc = DD_IncSyntAcc.Code
                        .PartyMethod = ""
                    End If
                    .RowID = mRowID
                    If mMode <> DialogWindowMode.EditMode OrElse Not IsStoreInDbAndAlsoNotIsDraft Then
                        ' Only material rows rebuild parties and total them; service rows have
                        ' none to pick.
                        If .ItemType = CStr(1) Then
                            mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                            Dim AllSumma As Decimal = 0
                            If CHK_Party.IsChecked.GetValueOrDefault Then
                                For Each Party In MTCodeSelectedPartiesList
                                    mMTExpDocSelectedPartiesList.Add(Party.Clone)
                                    If Party.ExpQty > 0 Then
                                        AllSumma = AllSumma + If(Party.ExpQty = Party.Qty, Party.Summa, (Party.Cost * Party.ExpQty).RoundAs(2))
                                    End If
                                Next
                            End If
                            .Summa = AllSumma
                            mtComplectationDoc.MTExpDocSelectedPartiesList.Clear()
                            For Each Party In mMTExpDocSelectedPartiesList
                                mtComplectationDoc.MTExpDocSelectedPartiesList.Add(Party.Clone)
                            Next
                        End If
                        ' In edit mode a service row's entries matched by FindGridRowInList are
                        ' removed from the document list only; the working list keeps them.
                        If mMode = DialogWindowMode.EditMode AndAlso .ItemType <> CStr(1) Then
                            mtComplectationDoc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                        End If
                    End If
                End With
            Case DocumentType.QWMoveDoc
                Dim QWMoveSpecification As QuataVik.Accountant.BusinessObjects.QWMove.QWMoveSpecificationRow
                If mMode = DialogWindowMode.NewMode Then
                    ' Same create-or-reuse step, bound to mQWMoveDoc and mQWMoveList.
                    QWMoveSpecification = New Accountant.BusinessObjects.QWMove.QWMoveSpecificationRow(mQWMoveDoc)
                    mQWMoveList.Add(QWMoveSpecification)
                    MTExpenseSpecIndex = mQWMoveList.Count - 1
                Else
                    QWMoveSpecification = mQWMoveSourceRow
                End If
                With QWMoveSpecification
                    .MTCode = DD_ItemCode.Code

                    Dim Mt = New Material(Main.BOS, DD_ItemCode.Code, False, True)
                    .MTID = Mt.MTID
                    .MTCode = Mt.MTCode
                    .UnitFraction = Mt.UnitFraction
                    .ExpenseMethod = Mt.ExpenseMethod

                    .MTName = TE_ItemName.Text
                    .UnitBrief = TE_Unit.Text
                    .Quantity = CE_Quantity.Value

                    .PartyMethod = If(CHK_Party.IsChecked.GetValueOrDefault, Core.Resources.PartySelected, Core.Resources.AutoSelection)
                    .RowID = mRowID
                    If mMode <> DialogWindowMode.EditMode OrElse Not IsStoreInDbAndAlsoNotIsDraft Then
                        mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                        Dim AllSumma As Decimal = 0
                        If CHK_Party.IsChecked.GetValueOrDefault Then
                            For Each Party In MTCodeSelectedPartiesList
                                mMTExpDocSelectedPartiesList.Add(Party.Clone)
                                If Party.ExpQty > 0 Then
                                    AllSumma = AllSumma + If(Party.ExpQty = Party.Qty, Party.Summa, (Party.Cost * Party.ExpQty).RoundAs(2))
                                End If
                            Next
                        End If
                        .Summa = AllSumma
                        ' QW documents keep their parties in QWExpDocSelectedPartiesList, which is
                        ' refilled here from the same working list.
                        mQWMoveDoc.QWExpDocSelectedPartiesList.Clear()
                        For Each Party In mMTExpDocSelectedPartiesList
                            mQWMoveDoc.QWExpDocSelectedPartiesList.Add(Party.Clone)
                        Next
                    End If
                End With
            Case DocumentType.QWOffDoc
                Dim QWOffSpecification As QuataVik.Accountant.BusinessObjects.QWOff.QWOffSpecificationRow
                If mMode = DialogWindowMode.NewMode Then
                    ' Same flow as the QW move case, writing to mQWOffDoc and mQWOffList.
                    QWOffSpecification = New Accountant.BusinessObjects.QWOff.QWOffSpecificationRow(mQWOffDoc)
                    mQWOffList.Add(QWOffSpecification)
                    MTExpenseSpecIndex = mQWOffList.Count - 1
                Else
                    QWOffSpecification = mQWOffSourceRow
                End If
                With QWOffSpecification
                    .MTCode = DD_ItemCode.Code

                    Dim Mt = New Material(Main.BOS, DD_ItemCode.Code, False, True)
                    .MTID = Mt.MTID
                    .MTCode = Mt.MTCode
                    .UnitFraction = Mt.UnitFraction
                    .ExpenseMethod = Mt.ExpenseMethod

                    .MTName = TE_ItemName.Text
                    .UnitBrief = TE_Unit.Text
                    .Quantity = CE_Quantity.Value

                    .PartyMethod = If(CHK_Party.IsChecked.GetValueOrDefault, Core.Resources.PartySelected, Core.Resources.AutoSelection)
                    .RowID = mRowID
                    If mMode <> DialogWindowMode.EditMode OrElse Not IsStoreInDbAndAlsoNotIsDraft Then
                        mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
                        Dim AllSumma As Decimal = 0
                        If CHK_Party.IsChecked.GetValueOrDefault Then
                            For Each Party In MTCodeSelectedPartiesList
                                mMTExpDocSelectedPartiesList.Add(Party.Clone)
                                If Party.ExpQty > 0 Then
                                    AllSumma = AllSumma + If(Party.ExpQty = Party.Qty, Party.Summa, (Party.Cost * Party.ExpQty).RoundAs(2))
                                End If
                            Next
                        End If
                        .Summa = AllSumma
                        mQWOffDoc.QWExpDocSelectedPartiesList.Clear()
                        For Each Party In mMTExpDocSelectedPartiesList
                            mQWOffDoc.QWExpDocSelectedPartiesList.Add(Party.Clone)
                        Next
                    End If
                End With
            Case DocumentType.MTExpenseDoc, DocumentType.MTComplectationDoc, DocumentType.QWOffDoc, DocumentType.MTReturnToSupplierDoc, DocumentType.QWExploitDoc, DocumentType.QWMoveDoc
        End Select

        ' Only a newly created row is reported to the grid; an edit has already changed an
        ' existing row object in place.
        If mMode = DialogWindowMode.NewMode Then
            Dim GridAddRowEventArgs As New DocumentGridAddingRowEventArgs(mMTDocGrid)
            ' mMaxRowId and AddedRows go up for every added row, whatever document type was saved.
            mMaxRowId += 1
            AddedRows += 1
            ' rowNumber tells the grid which list position holds the row appended above.
            GridAddRowEventArgs.rowNumber = MTExpenseSpecIndex
            mMTDocGrid.InnerAddRow(GridAddRowEventArgs)
        End If

        ' Totals are recomputed for both new and edited rows, and then any pending cell edit in
        ' the view is committed.
        mMTDocGrid.Grid.UpdateTotalSummary()
        mMTDocGrid.View.CommitEditing()
    End Sub


#End Region

End Class
