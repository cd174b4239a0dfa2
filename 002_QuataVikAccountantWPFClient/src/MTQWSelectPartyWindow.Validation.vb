' Checks the item-entry dialog before it accepts a specification line. InnerValidate runs the
' field checks chosen by mDocType, in screen order, and stops at the first failure by focusing
' that control and returning False. It then looks for the item code in the specification list that
' belongs to the document type, and asks the user whether to keep a duplicate. Finally, for
' material lines, it throws if the quantity column's grid total is zero. The checks share
' mDocType, mMode, mRowID and mOldItemCode with the rest of the window, plus one row list per
' document type.
Imports System.ComponentModel
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources
Imports MessageBox = QuataVik.Core.UI.MessageBox
Partial Public Class MTQWSelectPartyWindow
    Inherits DXWindow

    'Main document controls
#Region "Private Members"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns True only when every applicable check passes. It returns False after a control is
    ''' invalid or the user rejects a duplicate. A zero quantity total is reported by an
    ''' ASException, not by False, so callers must handle both outcomes. The checks run in a fixed
    ''' order, so the first invalid control is the one that gets focus.
    ''' </summary>
    Private Function InnerValidate() As Boolean


        ' Only invoice, retail and complectation documents have an item type. The type code "1"
        ' switches on the material-only checks further down.
        If (IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc) Then
            If Not DD_ItemType.DoValidate Then
                DD_ItemType.InnerCodeEdit.Focus()
                Return False
            End If

            ' Storage is required only for invoice or retail lines whose item type code is "1".
            ' Other types, and complectation documents, skip it.
            If IsDocTypeInvoiceOrRetail AndAlso DD_ItemType.Code = CStr(1) AndAlso Not DD_Storage.DoValidate Then
                DD_Storage.InnerCodeEdit.Focus()
                Return False
            End If
        End If

        If Not DD_ItemCode.DoValidate Then
            DD_ItemCode.InnerCodeEdit.Focus()
            Return False
        End If

        If Not TE_ItemName.DoValidate Then
            TE_ItemName.Focus()
            Return False
        End If

        If Not TE_Unit.DoValidate Then
            TE_Unit.Focus()
            Return False
        End If

        If Not CE_Quantity.DoValidate Then
            CE_Quantity.Focus()
            Return False
        End If

        ' The VAT checkbox is validated only when VAT is enabled for invoice, retail or
        ' return-to-supplier documents. Its result is not tested, so it never stops validation
        ' here.
        If IsDocTypeInvoiceOrRetail OrElse IsDocTypeMtRetToSup Then
            If mIsEnableVAT Then
                CHK_VAT.DoValidate()
            End If
        End If


        ' Invoice and retail documents need the price, the sum and both synthetic accounts. The
        ' discount price is needed only when discounts are in use.
        If IsDocTypeInvoiceOrRetail Then
            If Not CE_InitPrice.DoValidate Then 'Price 
                CE_InitPrice.Focus()
                Return False
            End If

            If mIsUseDiscount AndAlso Not CE_DiscountPrice.DoValidate Then
                CE_DiscountPrice.Focus()
                Return False
            End If

            If Not CE_Summa.DoValidate Then
                CE_Summa.Focus()
                Return False
            End If

            If Not DD_ExpSyntAcc.DoValidate Then
                DD_ExpSyntAcc.InnerCodeEdit.Focus()
                Return False
            End If

            If Not DD_IncSyntAcc.DoValidate Then
                DD_IncSyntAcc.InnerCodeEdit.Focus()
                Return False
            End If
            ' For material lines, pending edits in the parties grid are committed before the
            ' quantity total is read near the end of this method.
            If DD_ItemType.Code = CStr(1) Then

                PartiesTableView.CommitEditing()


            End If
        Else
            ' Move and complectation documents both need the income account, and complectation
            ' also needs the sum. Of the remaining types, only exploitation documents need the
            ' expense account.
            If mDocType.Inlist(DocumentType.MTMoveDoc, DocumentType.MTComplectationDoc) Then
                If mDocType = DocumentType.MTComplectationDoc Then
                    If Not CE_Summa.DoValidate Then
                        CE_Summa.Focus()
                        Return False
                    End If
                End If
                If Not DD_IncSyntAcc.DoValidate Then
                    DD_IncSyntAcc.InnerCodeEdit.Focus()
                    Return False
                End If
            Else
                If mDocType = DocumentType.QWExploitDoc Then
                    If Not DD_ExpSyntAcc.DoValidate Then
                        DD_ExpSyntAcc.InnerCodeEdit.Focus()
                        Return False
                    End If
                End If
            End If
            ' Every non-invoice type commits the parties grid, whatever its type-specific checks
            ' were.
            PartiesTableView.CommitEditing()
        End If

        ' The party checkbox result is ignored and never blocks acceptance.
        CHK_Party.DoValidate()

        ' Duplicate check by document type. A row with the same code triggers a prompt in NewMode.
        ' In EditMode it prompts only for a different row when the code was changed. Example:
        ' editing row 5 and keeping "A100" never prompts, even if row 7 also holds "A100".
        ' Changing row 5 from "B200" to "A100" prompts.
        Select Case mDocType

            Case DocumentType.MTInvoiceRetailDoc, DocumentType.MTInvoiceDoc

                If Not InnerCheckRepeatedInList() Then
                    Return False
                End If

            Case DocumentType.MTExpenseDoc

                For Each row As MTExpense.MTExpenseSpecificationRow In mMTExpenseList
                    ' RTrim makes trailing spaces irrelevant, so "A100  " matches "A100".
                    If RTrim(DD_ItemCode.Code) = RTrim(row.MTCode) Then
                        If (row.RowId <> mRowID AndAlso mMode = DialogWindowMode.EditMode AndAlso RTrim(DD_ItemCode.Code) <> RTrim(mOldItemCode)) OrElse mMode = DialogWindowMode.NewMode Then
                            ' Yes is the default button. Answering Yes leaves the loop, so only
                            ' the first matching row is asked about.
                            If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, DD_ItemCode.Code), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                DD_ItemCode.InnerCodeEdit.Focus()
                                Return False
                            Else
                                Exit For
                            End If
                        End If
                    End If
                Next

            Case DocumentType.MTMoveDoc

                If Not InnerCheckRepeatedInMTMoveList() Then
                    Return False
                End If

            Case DocumentType.QWExploitDoc

                For Each row As QWExploit.QWExploitSpecificationRow In qwExploitList
                    If RTrim(DD_ItemCode.Code) = RTrim(row.MTCode) Then
                        If (row.RowID <> mRowID AndAlso mMode = DialogWindowMode.EditMode AndAlso RTrim(DD_ItemCode.Code) <> RTrim(mOldItemCode)) OrElse mMode = DialogWindowMode.NewMode Then
                            If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, DD_ItemCode.Code), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                DD_ItemCode.InnerCodeEdit.Focus()
                                Return False
                            Else
                                Exit For
                            End If
                        End If
                    End If
                Next

            Case DocumentType.MTComplectationDoc

                For Each row As MTComplectation.MTComplectationSpecificationRow In mtComplectationList
                    ' Complectation rows must also match the item type. The same code used once as
                    ' material and once as a service is therefore not a duplicate.
                    If RTrim(DD_ItemCode.Code) = RTrim(row.ItemCode) AndAlso row.ItemType = DD_ItemType.Code Then
                        If (row.RowID <> mRowID AndAlso mMode = DialogWindowMode.EditMode AndAlso RTrim(DD_ItemCode.Code) <> RTrim(mOldItemCode)) OrElse mMode = DialogWindowMode.NewMode Then
                            Dim msg As String
                            ' Type "1" uses the material message; any other type uses the service
                            ' message.
                            If DD_ItemType.Code = "1" Then
                                msg = BusinessObjects.Resources.Resources.MTCodeRepeatedInList
                            Else
                                msg = BusinessObjects.Resources.Resources.ServCodeRepeatedInList
                            End If

                            If MessageBox.Show(String.Format(msg, DD_ItemCode.Code), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                DD_ItemCode.InnerCodeEdit.Focus()
                                Return False
                            Else
                                Exit For
                            End If
                        End If
                    End If
                Next

            Case DocumentType.QWMoveDoc

                For Each row As QWMove.QWMoveSpecificationRow In mQWMoveList
                    If RTrim(DD_ItemCode.Code) = RTrim(row.MTCode) Then
                        If (row.RowID <> mRowID AndAlso mMode = DialogWindowMode.EditMode AndAlso RTrim(DD_ItemCode.Code) <> RTrim(mOldItemCode)) OrElse mMode = DialogWindowMode.NewMode Then
                            If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, DD_ItemCode.Code), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                DD_ItemCode.InnerCodeEdit.Focus()
                                Return False
                            Else
                                Exit For
                            End If
                        End If
                    End If
                Next
            Case DocumentType.QWOffDoc

                For Each row As QWOff.QWOffSpecificationRow In mQWOffList
                    If RTrim(DD_ItemCode.Code) = RTrim(row.MTCode) Then
                        If (row.RowID <> mRowID AndAlso mMode = DialogWindowMode.EditMode AndAlso RTrim(DD_ItemCode.Code) <> RTrim(mOldItemCode)) OrElse mMode = DialogWindowMode.NewMode Then
                            If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, DD_ItemCode.Code), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                DD_ItemCode.InnerCodeEdit.Focus()
                                Return False
                            Else
                                Exit For
                            End If
                        End If
                    End If
                Next


            ' These types get no duplicate check. QWOffDoc is also named in the earlier Case, and
            ' Select Case runs only the first matching branch, so that earlier branch handles it.
            Case DocumentType.FAPIO_PuttingIntoOperationDoc, DocumentType.FARIO_ReturnInOperationDoc, DocumentType.QWOffDoc, DocumentType.MTRevaluationDoc


            Case DocumentType.MTReturnToSupplierDoc

                For Each row As MTReturnToSupplierGE.MTRetToSupSpecificationRow In mMTRetToSupList
                    If RTrim(DD_ItemCode.Code) = RTrim(row.MTCode) Then
                        If (row.RowID <> mRowID AndAlso mMode = DialogWindowMode.EditMode AndAlso RTrim(DD_ItemCode.Code) <> RTrim(mOldItemCode)) OrElse mMode = DialogWindowMode.NewMode Then
                            If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, DD_ItemCode.Code), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                DD_ItemCode.InnerCodeEdit.Focus()
                                Return False
                            Else
                                Exit For
                            End If
                        End If
                    End If
                Next

        End Select

        ' Non-material lines in invoice, retail or complectation documents are accepted here
        ' without the quantity total check.
        If (IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc) AndAlso DD_ItemType.Code <> CStr(1) Then Return True


        ' This reads the first total summary of the quantity column. CDec turns a Nothing value
        ' into 0, so a missing total also throws.
        If CDec(ExpQuantityCol.TotalSummaries(0).Value) = 0 Then

            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldValueGraterZero, QuataVik.Core.Resources.Quantity))
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Invoice and retail duplicate check. A match needs both the item code and the item type. The
    ''' message depends on the type: "1" is material, "2" is service, and any other code uses the
    ''' inventory-number message.
    ''' </summary>
    Private Function InnerCheckRepeatedInList() As Boolean

        For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In mMTInvoicesList
            If RTrim(DD_ItemCode.Code) = RTrim(row.ItemCode) AndAlso row.ItemType = DD_ItemType.Code Then
                ' This uses the same NewMode and EditMode rule as InnerValidate, based on mRowID
                ' and mOldItemCode.
                If (row.RowID <> mRowID AndAlso mMode = DialogWindowMode.EditMode AndAlso RTrim(DD_ItemCode.Code) <> RTrim(mOldItemCode)) OrElse mMode = DialogWindowMode.NewMode Then

                    Dim msg As String
                    If DD_ItemType.Code = CStr(1) Then
                        msg = BusinessObjects.Resources.Resources.MTCodeRepeatedInList
                    ElseIf DD_ItemType.Code = CStr(2) Then
                        msg = BusinessObjects.Resources.Resources.ServCodeRepeatedInList
                    Else
                        msg = BusinessObjects.Resources.Resources.InvNumCodeRepeatedInList

                    End If
                    ' Answering No refocuses the code editor and fails validation. Answering Yes
                    ' accepts the duplicate without checking further rows.
                    If MessageBox.Show(String.Format(msg, DD_ItemCode.Code), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                        DD_ItemCode.InnerCodeEdit.Focus()
                        Return False
                    Else
                        Exit For
                    End If
                End If
            End If
        Next
        ' Reached when no row matched, or when the user accepted the duplicate.
        Return True

    End Function

    ''' <summary>
    ''' Move-document duplicate check. It compares only the trimmed item code, not the item type,
    ''' and uses the material message.
    ''' </summary>
    Private Function InnerCheckRepeatedInMTMoveList() As Boolean

        For Each row As MTMove.MTMoveSpecificationRow In mMTMoveList
            If RTrim(DD_ItemCode.Code) = RTrim(row.MTCode) Then
                If (row.RowID <> mRowID AndAlso mMode = DialogWindowMode.EditMode AndAlso RTrim(DD_ItemCode.Code) <> RTrim(mOldItemCode)) OrElse mMode = DialogWindowMode.NewMode Then
                    If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, DD_ItemCode.Code), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                        DD_ItemCode.InnerCodeEdit.Focus()
                        Return False
                    Else
                        Exit For
                    End If
                End If
            End If
        Next
        ' Reached when the code is unique in the move list, or when the user chose to keep it.
        Return True

    End Function

#End Region

End Class
