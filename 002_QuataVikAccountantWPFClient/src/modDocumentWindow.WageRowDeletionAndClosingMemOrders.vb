' Removes one employee's row from a wage document, or deletes the whole document when that
' employee is its only row or its single responsible employee. Supplies default cash desk,
' settlement account and storage responsible values through BOS, and builds memorial orders that
' close non-zero account, partner or analytic balances against a correspondent account picked in a
' dialog. Each closing routine re-reads every balance as of the closing date and keeps rows with a
' non-zero currency balance, split into debit and credit parts. It then asks for the correspondent
' account, adds one entry per kept row and opens the unsaved order in MemOrderWindow. Partial row
' deletion runs inside a BOS transaction under exclusive document and employee application locks,
' then reloads and stores the document with a log comment. The netting routine only builds a
' dialog and leaves the work to its validation handler.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.AccountingBase
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.LayoutControl
Imports Microsoft.VisualBasic
Imports ASDocs = QuataVik.Accountant.BusinessObjects
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources

Partial Module modDocumentWindow
#Region "WG"
    ''' <summary>
    ''' Returns True when either the employee's row or the whole document was removed.
    ''' Whole-document deletions return the result of DeleteDoc. A document type outside the three
    ''' handled groups falls through every branch and returns False without raising. An ASException
    ''' is raised for a deleted document, an unknown employee ID, or an employee absent from the
    ''' document.
    ''' </summary>
    Friend Function DeleteOneRecordFromWGDocument(ByVal DocISN As Guid, EmplID As Integer) As Boolean
        Dim bFoundEmplProp As Boolean = False
        Dim IsDeleted As Boolean = False
        Dim d As QuataVik.Accountant.BusinessObjects.Document
        Dim doc1 As QuataVik.Accountant.BusinessObjects.WG_ConstFeeHold
        Dim doc3 As QuataVik.Accountant.BusinessObjects.WG_Absences
        Dim doc4 As QuataVik.Accountant.BusinessObjects.WG_VacationCalc
        Dim EmplCode As String = ""

        d = BOS.CS.LoadDocument(DocISN, False)

        Dim emplRow As QuataVik.Accountant.BusinessObjects.Directories.EmployeesCacheRow
        ' The cache lookup runs before the checks, but the deleted-document check comes first, so
        ' a deleted document reports DocIsDeleted even when the employee ID is also unknown.
        emplRow = BOS.Cache.Employees.GetEmployeeByID(EmplID, True)
        If d.IsDeleted Then
            Throw New ASException(QuataVik.Core.Resources.DocIsDeleted)
        End If
        If emplRow Is Nothing Then
            Throw New ASException(String.Format(Resources.EmployeeIDNotExist, CStr(EmplID)))
        Else
            EmplCode = emplRow.EmployeeCode
        End If

        ' Both messages use the employee code rather than the numeric ID. LockErrMsg is passed to
        ' the employee lock below, and DeleteOneRecordMsg becomes the document log comment when
        ' the shortened document is stored.
        Dim LockErrMsg As String = String.Format(Resources.EmployeeResourceLocked, EmplCode)
        Dim DeleteOneRecordMsg As String = String.Format(Resources.EmployeeDeleteOneRecordFromList, EmplCode)

        ' These four document types share the WG_ConstFeeHold specification rows, so one branch
        ' serves them all after ConvertCorrespondingFeeHoldDoc casts the document to that common
        ' type.
        If d.DocType = DocumentType.WG_ConstFeeHoldDoc OrElse d.DocType = DocumentType.WG_AutoFeeHoldDoc OrElse
           d.DocType = DocumentType.WG_PaymentDoc OrElse d.DocType = DocumentType.WG_PaymentsFromAccDoc Then
            doc1 = ConvertCorrespondingFeeHoldDoc(d)

            Dim lst As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow) = doc1.EmplList
            ' A single-row list whose row belongs to another employee raises an error instead of
            ' leaving the document untouched.
            If lst.Count = 1 Then 'Удаляем документ целиком
                If lst.Item(0).EmplID = EmplID Then
                    IsDeleted = DeleteDoc(d, "", False, False)
                Else
                    Throw New ASException(String.Format(Resources.EmplTabNumIsMissingFromList, EmplCode))
                End If
            Else
                ' The transaction is opened before the search, so the locks below, requested with
                ' the "Transaction" argument, are taken inside it and the store is committed
                ' together with them.
                BOS.BeginTrans()
                Dim eprop As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
                ' Only presence matters, so the scan stops at the first row with this employee ID,
                ' and duplicate rows for the same employee do not change the outcome.
                For Each eprop In lst
                    If eprop.EmplID = EmplID Then
                        bFoundEmplProp = True
                        Exit For
                    End If
                Next

                If Not bFoundEmplProp Then
                    Throw New ASException(String.Format(Resources.EmplTabNumIsMissingFromList, EmplCode))
                Else
                    ' The document is locked before the employee, in the same order as the
                    ' absences branch, so both kinds of deletion request the two locks in a
                    ' consistent order.
                    BOS.AppLock("Document", d.ISN.ToString(), QuataVik.Core.Resources.DocChanged, "Exclusive", "Transaction", 0, "public")
                    BOS.AppLock("Employee", EmplID.ToString(), LockErrMsg, "Exclusive", "Transaction", 0, "public")

                    ' DeleteOneRecord removes the employee's row. The document is then reloaded
                    ' and stored, rather than storing the object loaded at the start.
                    doc1.DeleteOneRecord(EmplID)

                    ' Reloading makes the store below work on the document as it stands after
                    ' DeleteOneRecord, not on the state read before the row was removed.
                    d = BOS.CS.LoadDocument(DocISN, False)
                    doc1 = ConvertCorrespondingFeeHoldDoc(d)
                    ' MakeDraft repeats the document's current draft flag, so a posted document
                    ' stays posted and a draft stays a draft. IsDataChanged is False, and the log
                    ' receives DeleteOneRecordMsg.
                    doc1.Store(New StoreRequest() With {.MakeDraft = doc1.IsDraft, .DocLogComment = DeleteOneRecordMsg, .IsDataChanged = False})
                    BOS.CommitTrans()

                    IsDeleted = True
                End If
            End If
        ElseIf d.DocType = DocumentType.WG_AbsencesDoc Then
            ' The absences branch repeats the fee-hold logic with its own row type: single-row
            ' documents are deleted whole, otherwise the row is removed under transaction and
            ' locks. A change to one branch usually needs the same change in the other.
            doc3 = CType(d, QuataVik.Accountant.BusinessObjects.WG_Absences)
            Dim lst As List(Of WG_Absences.WGAbsencesSpecificationRow) = doc3.EmplList
            If lst.Count = 1 Then
                If lst.Item(0).EmplID = EmplID Then
                    IsDeleted = DeleteDoc(d, "", False, False)
                Else
                    Throw New ASException(String.Format(Resources.EmplTabNumIsMissingFromList, EmplCode))
                End If
            Else
                BOS.BeginTrans()
                Dim eprop As WG_Absences.WGAbsencesSpecificationRow
                For Each eprop In lst
                    If eprop.EmplID = EmplID Then
                        bFoundEmplProp = True
                        Exit For
                    End If
                Next

                If Not bFoundEmplProp Then
                    Throw New ASException(String.Format(Resources.EmplTabNumIsMissingFromList, EmplCode))
                Else
                    BOS.AppLock("Document", d.ISN.ToString(), QuataVik.Core.Resources.DocChanged, "Exclusive", "Transaction", 0, "public")
                    BOS.AppLock("Employee", EmplID.ToString(), LockErrMsg, "Exclusive", "Transaction", 0, "public")

                    doc3.DeleteOneRecord(EmplID)

                    d = BOS.CS.LoadDocument(DocISN, False)
                    doc3 = CType(d, QuataVik.Accountant.BusinessObjects.WG_Absences)
                    doc3.Store(New StoreRequest() With {.MakeDraft = doc3.IsDraft, .DocLogComment = DeleteOneRecordMsg, .IsDataChanged = False})
                    BOS.CommitTrans()

                    IsDeleted = True
                End If
            End If
        ElseIf d.DocType = DocumentType.WG_VacationCalcDoc OrElse d.DocType = DocumentType.WG_VacCompensationDoc _
           OrElse d.DocType = DocumentType.WG_SocBenefitCalcDoc Then
            ' These three calculation types carry one responsible employee in EmplIDRespIn instead
            ' of a row list, so there is no partial deletion. The enclosing ElseIf already limits
            ' DocType to the three handled cases.
            Select Case d.DocType
                Case DocumentType.WG_VacationCalcDoc
                    doc4 = CType(d, QuataVik.Accountant.BusinessObjects.WG_VacationCalc)
                Case DocumentType.WG_VacCompensationDoc
                    doc4 = CType(d, QuataVik.Accountant.BusinessObjects.WG_VacCompensation)
                Case DocumentType.WG_SocBenefitCalcDoc
                    doc4 = CType(d, QuataVik.Accountant.BusinessObjects.WG_SocBenefitCalc)
                Case Else
                    Throw New ASException(QuataVik.Core.Resources.CBDocTypeNotSupported)
            End Select

            ' A match deletes the whole document. Any other employee ID raises the
            ' missing-from-list error.
            If doc4.EmplIDRespIn = EmplID Then
                IsDeleted = DeleteDoc(doc4, "", False, False)
            Else
                Throw New ASException(String.Format(Resources.EmplTabNumIsMissingFromList, EmplCode))
            End If
        End If

        ' False here means either DeleteDoc reported failure or the document type matched no
        ' branch.
        Return IsDeleted
    End Function

    ''' <summary>
    ''' Casts any document of the five fixed-asset movement types to the shared FAMOV_Movement type.
    ''' Any other type raises CBDocTypeNotSupported.
    ''' </summary>
    Private Function ConvertCorrespondingMoveDoc(ByVal document As Document) As FAMOV_Movement
        Dim doc As FAMOV_Movement
        Select Case document.DocType
            Case DocumentType.FAPIO_PuttingIntoOperationDoc
                doc = CType(document, FAPIO_PuttingIntoOperation)
            Case DocumentType.FAMOV_MovementDoc
                doc = CType(document, FAMOV_Movement)
            Case DocumentType.FARIO_ReturnInOperationDoc
                doc = CType(document, FARIO_ReturnInOperation)
            Case DocumentType.FATMP_TemporaryDemountingDoc
                doc = CType(document, FATMP_TemporaryDemounting)
            Case DocumentType.FAOFF_WriteOffDoc
                doc = CType(document, FAOFF_WriteOff)
            Case Else
                Throw New ASException(QuataVik.Core.Resources.CBDocTypeNotSupported)
        End Select
        Return doc
    End Function

    ''' <summary>
    ''' Casts the four fee, hold and payment document types to the shared WG_ConstFeeHold type, so
    ''' callers can use EmplList and DeleteOneRecord uniformly. Any other type raises
    ''' CBDocTypeNotSupported.
    ''' </summary>
    Private Function ConvertCorrespondingFeeHoldDoc(ByVal document As Document) As WG_ConstFeeHold
        Dim doc As WG_ConstFeeHold
        Select Case document.DocType
            Case DocumentType.WG_ConstFeeHoldDoc
                doc = CType(document, QuataVik.Accountant.BusinessObjects.WG_ConstFeeHold)
            Case DocumentType.WG_AutoFeeHoldDoc
                doc = CType(document, QuataVik.Accountant.BusinessObjects.WG_AutoFeeHold)
            Case DocumentType.WG_PaymentDoc
                doc = CType(document, QuataVik.Accountant.BusinessObjects.WG_Payments)
            Case DocumentType.WG_PaymentsFromAccDoc
                doc = CType(document, QuataVik.Accountant.BusinessObjects.WG_PaymentsFromAccount)
            Case Else
                Throw New ASException(QuataVik.Core.Resources.CBDocTypeNotSupported)
        End Select
        Return doc
    End Function

#End Region

#Region "Заполнение переменных"
    ''' <summary>
    ''' Passes CurrCode unchanged to the BOS.CS lookup and returns its row.
    ''' </summary>
    Friend Function GetDefaultCashDeskRow(Optional ByVal CurrCode As String = "") As QuataVik.Accountant.BusinessObjects.Directories.CashesRow
        Return BOS.CS.GetDefaultCashDeskRow(CurrCode)
    End Function

    ''' <summary>
    ''' Passes CurrCode unchanged to the BOS.CS lookup and returns its account code.
    ''' </summary>
    Friend Function GetDefaultSettlementAccount(Optional ByVal CurrCode As String = "") As String
        Return BOS.CS.GetDefaultSettlementAccount(CurrCode)
    End Function

    ''' <summary>
    ''' Returns the Response value of the storage with this code from the storages cache, or an
    ''' empty string when the cache has no such storage.
    ''' </summary>
    Friend Function GetResponseByStorageCode(ByVal StorageCode As String) As String
        Dim StorageRow As QuataVik.Accountant.BusinessObjects.Directories.StoragesRow = BOS.Cache.Storages.GetStorageByCode(StorageCode, True)
        If StorageRow IsNot Nothing Then
            Return StorageRow.Response
        Else
            Return ""
        End If
    End Function
#End Region

#Region "Функции"
    ''' <summary>
    ''' When IsPartnerClosing is True, balances are read per account, partner and currency.
    ''' Otherwise they are read per account and currency, and partner IDs are dropped. No document
    ''' is saved here: the built order is only shown in a window for the user to review.
    ''' </summary>
    Friend Sub CreateMemOrderDocForClosingAccounts(ByVal RemainsRowsList As List(Of PartnersRemainsDataProvider.DataRow), ByVal ClosingDate As Date, ByVal IsPartnerClosing As Boolean)
        Dim DocComment As String = If(IsPartnerClosing, Resources.ClosingOfPartners, Resources.CloseAccountsBalances)

        Dim RemainsRowsListForClosing As New List(Of PartnersRemainsDataProvider.DataRow)
        Dim NewRowForClosing As PartnersRemainsDataProvider.DataRow
        Dim RemForDate As Decimal = 0
        Dim RemCompForDate As Decimal = 0

        ' Each selected row's balance is read again as of ClosingDate. RemForDate receives the
        ' amount in the row's currency and RemCompForDate the national-currency equivalent, so
        ' stale grid values are not used.
        For Each currrowforclosing As PartnersRemainsDataProvider.DataRow In RemainsRowsList
            If IsPartnerClosing Then
                BOS.CS.GetRemByPartner(currrowforclosing.AccountCode, currrowforclosing.PartID, currrowforclosing.CurrCode, ClosingDate, RemForDate, RemCompForDate)
            Else
                BOS.CS.GetRemByAccount(currrowforclosing.AccountCode, currrowforclosing.CurrCode, ClosingDate, RemForDate, RemCompForDate)
            End If
            ' Only the currency balance decides whether a row is kept. For example, RemForDate =
            ' -150 and RemCompForDate = -60000 give RemCrCurr 150 and RemCrNCC 60000, with both
            ' debit fields 0.
            If RemForDate <> 0 Then
                NewRowForClosing = New PartnersRemainsDataProvider.DataRow(Nothing)
                NewRowForClosing.AccountCode = currrowforclosing.AccountCode
                NewRowForClosing.PartCode = currrowforclosing.PartCode
                ' Account closing keeps the partner code but sets the ID to -1, so its entries do
                ' not carry a partner ID on the closed side.
                NewRowForClosing.PartID = If(IsPartnerClosing, currrowforclosing.PartID, -1)
                NewRowForClosing.CurrCode = currrowforclosing.CurrCode

                NewRowForClosing.RemDbCurr = If(RemForDate > 0, RemForDate, 0)
                NewRowForClosing.RemDbNCC = If(RemCompForDate > 0, RemCompForDate, 0)
                NewRowForClosing.RemCrCurr = If(RemForDate < 0, Math.Abs(RemForDate), 0)
                NewRowForClosing.RemCrNCC = If(RemCompForDate < 0, Math.Abs(RemCompForDate), 0)
                RemainsRowsListForClosing.Add(NewRowForClosing)
            End If
        Next currrowforclosing

        ' If every balance is zero, a single selected row gets a specific message with its
        ' currency and account, plus the partner code in parentheses for partner closing. Several
        ' rows get a generic message.
        If RemainsRowsListForClosing.Count = 0 Then
            If RemainsRowsList.Count = 1 Then
                Throw New ASException(String.Format(Resources.AccRemineZero,
                                                     RemainsRowsList.Item(0).CurrCode, RemainsRowsList.Item(0).AccountCode.Trim &
                                                     If(IsPartnerClosing, "(" & RemainsRowsList.Item(0).PartCode.Trim & ")", "")))
            Else
                Throw New ASException(Resources.AllAccReminesZero)
            End If
        End If

        Dim DlgWindow As New DialogWindow(Nothing)
        DlgWindow.Caption = DocComment
        DlgWindow.HelpId = If(IsPartnerClosing, "Accounting_Operations_PartnerRemainsClosing", "Accounting_Operations_AccountsRemainsClosing")
        ' The correspondent account list is limited to partner-identified accounts for partner
        ' closing and to all other accounts for account closing. BOS.NCC is passed to the list
        ' view.
        DlgWindow.AddDropDownControl("SyntCorrAccount", QuataVik.Core.Resources.CorrAcc, New ChartOfAccountsListDataView(True, QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsNodeType.All, If(IsPartnerClosing, QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", BOS.NCC, False, True), True, False, False, True, -1)

        ' If the dialog is cancelled, the method ends without creating anything.
        If DlgWindow.ShowDialog Then
            Dim CurrSyntAcc As String = DirectCast(DlgWindow.Value("SyntCorrAccount"), String)

            Dim CurrSumm As Decimal = 0
            Dim memOrder As New ASDocs.MemOrder(BOS)
            Dim bAccIsSynthetically As Boolean = False

            If IsPartnerClosing Then
                ' For partner closing, the chosen account's Ident flag decides whether the
                ' correspondent side of each entry carries the partner. For account closing
                ' bAccIsSynthetically stays False, so the correspondent side never carries one.
                Dim accRow As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(CurrSyntAcc, True)

                If accRow Is Nothing Then
                    Throw New ASException(String.Format(Resources.AccNotExist, CurrSyntAcc))
                Else
                    bAccIsSynthetically = accRow.Ident
                End If
            End If

            With memOrder
                For Each currrowforclosing As PartnersRemainsDataProvider.DataRow In RemainsRowsListForClosing
                    ' Rows on the same account as the correspondent are skipped, because their
                    ' entry would debit and credit one account.
                    If CurrSyntAcc.Trim <> currrowforclosing.AccountCode.Trim Then
                        ' A debit balance is closed by debiting the correspondent account in
                        ' national currency and crediting the row's account in its own currency.
                        ' For example, a USD debit of 100 worth 40000 gives SummCurr 100 and
                        ' SummNCC 40000, and adds 40000 to CurrSumm.
                        If currrowforclosing.RemDbCurr > 0 Then
                            CurrSumm += currrowforclosing.RemDbNCC
                            .AddNewEntry(New EntriesRow(memOrder) With {
                                                        .SyntAccountCodeDb = CurrSyntAcc,
                                                        .PartCodeDb = If(bAccIsSynthetically, currrowforclosing.PartCode, ""),
                                                        .PartDbID = If(bAccIsSynthetically, currrowforclosing.PartID, -1),
                                                        .CurrCodeDb = BOS.NCC,
                                                        .SyntAccountCodeCr = currrowforclosing.AccountCode,
                                                        .PartCodeCr = currrowforclosing.PartCode,
                                                        .PartCrID = currrowforclosing.PartID,
                                                        .CurrCodeCr = currrowforclosing.CurrCode,
                                                        .SummNCC = currrowforclosing.RemDbNCC,
                                                        .SummCurr = currrowforclosing.RemDbCurr,
                                                        .Comment = DocComment})
                        Else
                            ' A credit balance is closed by the mirror entry: the row's account is
                            ' debited in its currency, and the correspondent account is credited
                            ' in national currency.
                            CurrSumm += currrowforclosing.RemCrNCC
                            .AddNewEntry(New EntriesRow(memOrder) With {
                                                        .SyntAccountCodeDb = currrowforclosing.AccountCode,
                                                        .PartCodeDb = currrowforclosing.PartCode,
                                                        .PartDbID = If(IsPartnerClosing, currrowforclosing.PartID, -1),
                                                        .CurrCodeDb = currrowforclosing.CurrCode,
                                                        .SyntAccountCodeCr = CurrSyntAcc,
                                                        .PartCodeCr = If(bAccIsSynthetically, currrowforclosing.PartCode, ""),
                                                        .PartCrID = If(bAccIsSynthetically, currrowforclosing.PartID, -1),
                                                        .CurrCodeCr = BOS.NCC,
                                                        .SummNCC = currrowforclosing.RemCrNCC,
                                                        .SummCurr = currrowforclosing.RemCrCurr,
                                                        .Comment = DocComment})
                        End If
                    End If
                Next
                .DocDate = ClosingDate
                .Comment = DocComment
                ' The document total is the sum of the national-currency amounts of all entries
                ' added above.
                .Summ = CurrSumm
            End With

            ' A zero total means no entry added any amount. With one kept row, the message asks
            ' for a different correspondent account, because that row is skipped when its account
            ' matches the choice.
            If CurrSumm = 0 Then
                If RemainsRowsListForClosing.Count = 1 Then
                    Throw New ASException(Resources.AccClosingAccMustBeDifferent)
                Else
                    Throw New ASException(Resources.AllAccReminesZero)
                End If
            End If

            ' IsSetCurrentDateWhenNewCreating is cleared before the document is attached, so the
            ' order keeps ClosingDate as its date.
            Dim MemOrdWindow As New MemOrderWindow
            MemOrdWindow.IsSetCurrentDateWhenNewCreating = False
            MemOrdWindow.Doc = memOrder

            MemOrdWindow.Show(False)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same flow as account closing, but balances are keyed by account, partner and two
    ''' analytic codes. The correspondent account is always looked up and must be
    ''' partner-identified. Partner and analytic codes are copied to the correspondent side only for
    ''' features that account has.
    ''' </summary>
    Friend Sub CreateMemOrderDocForClosingAnalytics(ByVal RemainsRowsList As List(Of AccRemByAnalyticsRow), ByVal ClosingDate As Date)
        Dim DocComment As String = Resources.ClosingOfAnalytics

        Dim RemainsRowsListForClosing As New List(Of AccRemByAnalyticsRow)
        Dim NewRowForClosing As AccRemByAnalyticsRow
        Dim RemForDate As Decimal = 0
        Dim RemCompForDate As Decimal = 0

        For Each currrowforclosing As AccRemByAnalyticsRow In RemainsRowsList
            ' RemForDate and RemCompForDate receive the currency and national-currency balance of
            ' this exact account, partner and analytics combination as of ClosingDate.
            BOS.CS.GetRemByPartAndAnalytics(currrowforclosing.SyntAcc, currrowforclosing.PartID, currrowforclosing.Analytic1Code, currrowforclosing.Analytic2Code,
                                                currrowforclosing.CurrCode, ClosingDate, RemForDate, RemCompForDate)

            ' As in account closing, a zero currency balance drops the row even if its
            ' national-currency balance is not zero.
            If RemForDate <> 0 Then
                NewRowForClosing = New AccRemByAnalyticsRow()
                NewRowForClosing.SyntAcc = currrowforclosing.SyntAcc
                NewRowForClosing.PartCode = currrowforclosing.PartCode
                NewRowForClosing.PartID = currrowforclosing.PartID
                NewRowForClosing.CurrCode = currrowforclosing.CurrCode

                NewRowForClosing.CurrRemDb = If(RemForDate > 0, RemForDate, 0)
                NewRowForClosing.NCCRemDb = If(RemCompForDate > 0, RemCompForDate, 0)
                NewRowForClosing.CurrRemCr = If(RemForDate < 0, Math.Abs(RemForDate), 0)
                NewRowForClosing.NCCRemCr = If(RemCompForDate < 0, Math.Abs(RemCompForDate), 0)

                NewRowForClosing.Analytic1Code = currrowforclosing.Analytic1Code
                NewRowForClosing.Analytic2Code = currrowforclosing.Analytic2Code
                RemainsRowsListForClosing.Add(NewRowForClosing)
            End If
        Next currrowforclosing

        If RemainsRowsListForClosing.Count = 0 Then
            ' Here the row's own Ident flag decides whether the partner code is appended to the
            ' single-row error message.
            If RemainsRowsList.Count = 1 Then
                Throw New ASException(String.Format(Resources.AccRemineZero,
                                                     RemainsRowsList.Item(0).CurrCode, RemainsRowsList.Item(0).SyntAcc.Trim &
                                                     If(RemainsRowsList.Item(0).Ident, "(" & RemainsRowsList.Item(0).PartCode.Trim & ")", "")))
            Else
                Throw New ASException(Resources.AllAccReminesZero)
            End If
        End If

        Dim DlgWindow As New DialogWindow(Nothing)
        DlgWindow.Caption = DocComment
        DlgWindow.HelpId = "Accounting_Operations_AnalyticalAccountsRemainsClosing"
        DlgWindow.AddDropDownControl("SyntCorrAccount", QuataVik.Core.Resources.CorrAcc, New ChartOfAccountsListDataView(True, QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsNodeType.All, QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, "", BOS.NCC, False, True), True, False, False, True, -1)

        If DlgWindow.ShowDialog Then
            Dim CurrSyntAcc As String = DirectCast(DlgWindow.Value("SyntCorrAccount"), String)

            Dim CurrSumm As Decimal = 0
            Dim memOrder As New ASDocs.MemOrder(BOS)
            Dim bAccIsSynthetically As Boolean = False
            Dim bAccIsAnalytic1 As Boolean = False
            Dim bAccIsAnalytic2 As Boolean = False

            ' Unlike account closing, the lookup runs unconditionally, because the analytic flags
            ' are needed in every case.
            Dim accRow As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(CurrSyntAcc, True)

            If accRow Is Nothing Then
                Throw New ASException(String.Format(Resources.AccNotExist, CurrSyntAcc))
            Else
                bAccIsSynthetically = accRow.Ident
                bAccIsAnalytic1 = accRow.Analytic1
                bAccIsAnalytic2 = accRow.Analytic2

            End If

            With memOrder
                For Each currrowforclosing As AccRemByAnalyticsRow In RemainsRowsListForClosing
                    If CurrSyntAcc.Trim <> currrowforclosing.SyntAcc.Trim Then
                        ' Debit balances debit the correspondent account in national currency.
                        ' Analytic1 and Analytic2 codes are copied to the correspondent side only
                        ' when the account's Analytic1 or Analytic2 flag is set; otherwise an
                        ' empty string is used.
                        If currrowforclosing.CurrRemDb > 0 Then
                            CurrSumm += currrowforclosing.NCCRemDb
                            .AddNewEntry(New EntriesRow(memOrder) With {
                                                        .SyntAccountCodeDb = CurrSyntAcc,
                                                        .PartCodeDb = If(bAccIsSynthetically, currrowforclosing.PartCode, ""),
                                                        .PartDbID = If(bAccIsSynthetically, currrowforclosing.PartID, -1),
                                                        .Analytic1CodeDb = If(bAccIsAnalytic1, currrowforclosing.Analytic1Code, ""),
                                                        .Analytic2CodeDb = If(bAccIsAnalytic2, currrowforclosing.Analytic2Code, ""),
                                                        .CurrCodeDb = BOS.NCC,
                                                        .SyntAccountCodeCr = currrowforclosing.SyntAcc,
                                                        .PartCodeCr = currrowforclosing.PartCode,
                                                        .PartCrID = currrowforclosing.PartID,
                                                        .Analytic1CodeCr = currrowforclosing.Analytic1Code,
                                                        .Analytic2CodeCr = currrowforclosing.Analytic2Code,
                                                        .CurrCodeCr = currrowforclosing.CurrCode,
                                                        .SummNCC = currrowforclosing.NCCRemDb,
                                                        .SummCurr = currrowforclosing.CurrRemDb,
                                                        .Comment = DocComment
                                                        })
                        Else
                            ' Credit balances use the mirror entry, keeping the closed row's full
                            ' partner and analytic keys on the debit side.
                            CurrSumm += currrowforclosing.NCCRemCr
                            .AddNewEntry(New EntriesRow(memOrder) With {
                                                        .SyntAccountCodeDb = currrowforclosing.SyntAcc,
                                                        .PartCodeDb = currrowforclosing.PartCode,
                                                        .PartDbID = currrowforclosing.PartID,
                                                        .Analytic1CodeDb = currrowforclosing.Analytic1Code,
                                                        .Analytic2CodeDb = currrowforclosing.Analytic2Code,
                                                        .CurrCodeDb = currrowforclosing.CurrCode,
                                                        .SyntAccountCodeCr = CurrSyntAcc,
                                                        .PartCodeCr = If(bAccIsSynthetically, currrowforclosing.PartCode, ""),
                                                        .PartCrID = If(bAccIsSynthetically, currrowforclosing.PartID, -1),
                                                        .Analytic1CodeCr = If(bAccIsAnalytic1, currrowforclosing.Analytic1Code, ""),
                                                        .Analytic2CodeCr = If(bAccIsAnalytic2, currrowforclosing.Analytic2Code, ""),
                                                        .CurrCodeCr = BOS.NCC,
                                                        .SummNCC = currrowforclosing.NCCRemCr,
                                                        .SummCurr = currrowforclosing.CurrRemCr,
                                                        .Comment = DocComment
                                                        })
                        End If
                    End If
                Next
                .DocDate = ClosingDate
                .Comment = DocComment
                .Summ = CurrSumm
            End With

            ' The same zero-total rule applies as in account closing: a single kept row means it
            ' matched the chosen correspondent account.
            If CurrSumm = 0 Then
                If RemainsRowsListForClosing.Count = 1 Then
                    Throw New ASException(Resources.AccClosingAccMustBeDifferent)
                Else
                    Throw New ASException(Resources.AllAccReminesZero)
                End If
            End If

            Dim MemOrdWindow As New MemOrderWindow
            MemOrdWindow.IsSetCurrentDateWhenNewCreating = False
            MemOrdWindow.Doc = memOrder

            MemOrdWindow.Show(False)
        End If
    End Sub

    ''' <summary>
    ''' Builds the accounts netting dialog: a store-values button, a date defaulting to the hosting
    ''' environment's current date with a special-date button, and two partner-identified account
    ''' drop-downs. The ShowDialog result is not used here; the netting itself depends on
    ''' AccountsNettingDialoqValidation.
    ''' </summary>
    Friend Sub ShowDialogForCreateMemOrderDocForAccountsNetting()
        Dim CommandWindow As New DialogWindow(Nothing)
        CommandWindow.Caption = Resources.AccountsNetting
        CommandWindow.Name = "AccountsNetting"
        CommandWindow.HelpId = "Accounting_Operations_AccountsNetting"

        ' The store-values button, date editor and special-date button are placed in one
        ' horizontal group, while the two account drop-downs are added to the window itself.
        Dim HLayoutGroup As LayoutGroup = CommandWindow.AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")

        CommandWindow.AddStoreValuesButton(HLayoutGroup)

        Dim dateControl As DateEditControl = CommandWindow.AddDateControl(HLayoutGroup, "Date", QuataVik.Core.Resources.DateWord, False, True, True)
        dateControl.EditValue = QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate
        CommandWindow.AddSpecialDateButton(HLayoutGroup, dateControl, Nothing)

        ' Both account lists are built the same way, limited to partner-identified accounts, with
        ' empty strings where the correspondent list passes BOS.NCC.
        CommandWindow.AddDropDownControl("SyntAccount1", QuataVik.Core.Resources.Account & " 1",
                                         New ChartOfAccountsListDataView(True, QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsNodeType.All,
                                                                         QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, "", "", False, True), True, False, True, True, -1)

        CommandWindow.AddDropDownControl("SyntAccount2", QuataVik.Core.Resources.Account & " 2",
                                         New ChartOfAccountsListDataView(True, QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsNodeType.All,
                                                                         QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, "", "", False, True), True, False, True, True, -1)

        ' The handler is attached before ShowDialog, so the dialog's WindowValidation event
        ' reaches it while the dialog is open.
        AddHandler CommandWindow.WindowValidation, AddressOf AccountsNettingDialoqValidation
        CommandWindow.ShowDialog()
    End Sub
#End Region

End Module
