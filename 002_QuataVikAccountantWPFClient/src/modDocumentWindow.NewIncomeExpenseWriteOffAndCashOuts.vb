' Builds new documents from an existing base document and opens them in editor windows. A
' stock-taking surplus becomes a materials income. Fixed assets counted as missing become a
' write-off list. A materials move or a stock-taking deficit becomes a materials expense. A
' payroll payment list becomes one cash-out order per employee. The builders read the base rows,
' look up materials, employees, partners and cash desks through BOS.Cache, and number accepted
' rows with a running counter that ends up in MaxRowId. Most builders then show the unsaved
' document through GetDocumentWindow, linked to the active journal panel. The cash-out builder
' instead stores its documents in one transaction and then lists the child documents.
Option Strict On

Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Core.UI.GE
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories

Partial Module modDocumentWindow

#Region "Documents Actions"

    ''' <summary>
    ''' Движение ТМЦ
    ''' </summary>
    ''' <param name="baseDocument"> Документ-основание</param>
    ''' <remarks></remarks>
    Friend Sub CreateNewMTIncomeDocCommon(ByVal baseDocument As Document)
        ' A missing base document raises an error here, while the write-off and cash-out builders
        ' just return.
        If baseDocument Is Nothing Then Throw New ASException(QuataVik.Core.Resources.BaseDocNotExist)

        Dim MTIncome As New MTIncomeGE(BOS)
        With MTIncome
            ' Only a stock-taking base fills the income. For any other DocType nothing matches,
            ' and an empty income is opened.
            Select Case baseDocument.DocType
                Case DocumentType.MTStockTakingDoc
                    Dim MTStockTaking As MTStockTaking = DirectCast(baseDocument, MTStockTaking)
                    Dim LinePos As Integer = 0
                    For Each stsRow In MTStockTaking.MTList
                        ' Only surplus rows pass, where actual exceeds accounted. Equal and
                        ' shortage rows are skipped here; shortages are what
                        ' CreateNewMTExpenseDocCommon picks up.
                        If stsRow.ActualQuantity - stsRow.AccQuantity > 0 Then
                            Dim MTIncomeSpec As New MTIncome.MTIncomeSpecificationRow(MTIncome)
                            With MTIncomeSpec
                                .MTCode = stsRow.MTCode
                                .MTID = stsRow.MTID
                                .MTName = stsRow.MTName
                                .UnitBrief = stsRow.UnitBrief
                                .UnitFraction = stsRow.UnitFraction
                                ' Example: actual 12 and accounted 10 give Quantity 2. Actual sum
                                ' 130.50 and accounted 100.00 give Summa 30.50 and Cost 15.25. The
                                ' filter keeps Quantity positive, so the division cannot be by
                                ' zero. Cost is rounded to 4 places, so Cost times Quantity may
                                ' differ slightly from Summa.
                                .Quantity = stsRow.ActualQuantity - stsRow.AccQuantity
                                .Summa = (stsRow.ActualSumma - stsRow.AccSumma).RoundAs(2)
                                .Cost = (.Summa / .Quantity).RoundAs(4)
                                .InitialCost = .Cost
                                ' A material absent from the cache stops the whole build with an
                                ' error naming its ID. No partial document is shown.
                                Dim material As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByID(.MTID, True)
                                If (material Is Nothing) Then Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialIDNotExist, .MTID))
                                .SyntAcc = material.SyntAcc
                                ' RowID counts only accepted rows from 0, so ids stay contiguous.
                                ' After the loop LinePos equals the row count and becomes
                                ' MaxRowId.
                                .RowID = LinePos
                                LinePos += 1
                            End With
                            MTIncome.MTList.Add(MTIncomeSpec)
                        End If
                    Next

                    ' A stock-taking with no surplus produces no window, only this error.
                    If MTIncome.MTList.Count = 0 Then Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.DoesntExistSurPlus)
                    .MaxRowId = LinePos

                    ' The income type and VAT type are fixed literals for every surplus-based
                    ' income, independent of the stock-taking contents.
                    MTIncome.MTIncomeType = "4"
                    MTIncome.VATType = ""

                    .Storage = MTStockTaking.Storage
                    .Comment = MTStockTaking.Comment
                    ' The partner and prepayment accounts come from global parameters, since the
                    ' stock-taking supplies none.
                    .PartnerSyntAcc = BOS.Params().CreditForMTAcc
                    .PrePaymentSyntAcc = BOS.Params().DepositMTAcc

            End Select
        End With

        ' The window is cast to MTIncomeGEWindow. dvpID links it to the current panel only when
        ' that panel shows a documents journal.
        With DirectCast(GetDocumentWindow(MTIncome), MTIncomeGEWindow)
            If Not CurrentViewPanel Is Nothing AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.DocumentsJournalDataView Then
                .dvpID = CurrentViewPanel.Id
            End If
            .Show(False)
        End With
    End Sub

    ''' <summary>
    ''' Ведомость выдачи документов на списание
    ''' </summary>
    ''' <param name="baseDocument">Документ-основание</param>
    ''' <remarks></remarks>
    Friend Sub CreateNewFAOFFWriteOffDocCommon(ByVal baseDocument As Document)
        ' Returns silently on a missing base document, so nothing is opened.
        If baseDocument Is Nothing Then Exit Sub

        Dim FAOFF_WriteOff As New FAOFF_WriteOff(BOS)

        With FAOFF_WriteOff
            ' DocDate starts at the host's current date and can only move later in the loop.
            ' DepartmentOut and Responsible default to empty.
            Dim DepartmentOut As String = "", DocDate As Date = UI.Settings.HostingEnvironment().CurrentDate,
                Responsible As String = ""

            ' The base must be an FAStockTaking; any other Document subtype fails the DirectCast.
            Dim FAStockTaking As FAStockTaking = DirectCast(baseDocument, FAStockTaking)
            DepartmentOut = FAStockTaking.FADepartment
            Dim EmplIDRespIn As Integer = FAStockTaking.EmplIDRespIn
            ' If the employee is not in the cache, Responsible stays empty and the write-off gets
            ' no responsible-person code.
            Dim employee As EmployeesCacheRow = BOS.Cache.Employees().GetEmployeeByID(EmplIDRespIn, True)
            If (employee IsNot Nothing) Then
                Responsible = employee.EmployeeCode
            End If
            For Each stsRow In FAStockTaking.FAStockTakingList
                ' Only items counted with zero actual quantity are write-off candidates.
                If stsRow.ActualQuantity = 0 Then
                    ' Each item's latest recorded state decides eligibility; items whose state is
                    ' "4" are skipped.
                    Dim FAInvNumState As FAInvNumState = BOS.CS().GetFAInvNumLastState(stsRow.InvNumID)
                    If FAInvNumState.State <> "4" Then
                        'МестонахождениеOUT
                        If DepartmentOut.Trim() = FAInvNumState.Department.Trim() Then
                            ' EmplIDRespIn of -1 turns off the responsible-person filter.
                            ' Otherwise only items held by that employee are included.
                            If EmplIDRespIn = -1 OrElse EmplIDRespIn = FAInvNumState.EmplIDResp Then
                                Dim FAMoveSpecificationRow As New FAMOV_Movement.FAMoveSpecificationRow(FAOFF_WriteOff)
                                FAMoveSpecificationRow.InvNumID = FAInvNumState.InvNumID
                                FAMoveSpecificationRow.InvNumCode = FAInvNumState.InvNumCode
                                FAMoveSpecificationRow.InvNumCaption = FAInvNumState.InvNumCaption
                                FAMoveSpecificationRow.BalSyntAccount = FAInvNumState.BalSyntAccount
                                FAMoveSpecificationRow.DepSyntAccount = FAInvNumState.DepSyntAccount
                                FAMoveSpecificationRow.ExpSyntAccount = FAInvNumState.ExpSyntAccount
                                FAOFF_WriteOff.FAMoveList.Add(FAMoveSpecificationRow)

                                ' DocDate is raised to the latest AMTLastDate among the included
                                ' items. For example, if today is day 10 and the items' last dates
                                ' fall on day 5 and day 20, DocDate becomes day 20.
                                If DocDate < FAInvNumState.AMTLastDate Then
                                    DocDate = FAInvNumState.AMTLastDate
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Unlike the materials builders, an empty FAMoveList raises no error; the window opens
            ' with an empty list.
            .DepartmentOut = DepartmentOut
            .DocDate = DocDate
            .ResponsePersonOutCode = Responsible
            .Comment = FAStockTaking.Comment
        End With

        With GetDocumentWindow(FAOFF_WriteOff)
            If Not CurrentViewPanel Is Nothing AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.DocumentsJournalDataView Then
                .dvpID = CurrentViewPanel.Id
            End If
            .Show(False)
        End With

    End Sub

    ''' <summary>
    ''' Меновой расход
    ''' </summary>
    ''' <param name="baseDocument">Документ-основание</param>
    ''' <remarks></remarks>
    Friend Sub CreateNewMTExpenseDocCommon(ByVal baseDocument As Document)
        ' A missing base document is an error here, as in the income builder.
        If baseDocument Is Nothing Then Throw New ASException(QuataVik.Core.Resources.BaseDocNotExist)

        Dim MTExp As MTExpense = Nothing

        Select Case baseDocument.DocType
            Case DocumentType.MTMoveDoc
                ' A base of type MTMoveDoc is cast to MTIncome and copied row by row.
                MTExp = FillMTExpenseFromMTIncome(DirectCast(baseDocument, MTIncome))
            Case DocumentType.MTStockTakingDoc
                MTExp = New MTExpense(BOS)
                With MTExp
                    Dim MTStockTaking As MTStockTaking = DirectCast(baseDocument, MTStockTaking)
                    Dim LinePos As Integer = 0
                    .Storage = MTStockTaking.Storage
                    .Chief = BOS.Params().ChiefAccountantName
                    ' Allower is looked up only for a non-blank storage code, otherwise it stays
                    ' unset.
                    If (Not String.IsNullOrWhiteSpace(.Storage)) Then
                        .Allower = GetResponseByStorageCode(.Storage)
                    End If
                    .Comment = MTStockTaking.Comment

                    For Each stsRow In MTStockTaking.MTList
                        ' Only shortage rows, where actual is below accounted, become expense
                        ' rows.
                        If stsRow.ActualQuantity - stsRow.AccQuantity < 0 Then 'Недостача

                            Dim MTExpSpec As New MTExpense.MTExpenseSpecificationRow(MTExp)
                            With MTExpSpec
                                ' The party method is automatic. Summa is left at zero rather than
                                ' taken from the stock-taking sums.
                                .PartyMethod = QuataVik.Core.Resources.AutoSelection
                                .MTID = stsRow.MTID
                                .MTCode = stsRow.MTCode
                                .MTName = stsRow.MTName
                                .UnitBrief = stsRow.UnitBrief
                                .UnitFraction = stsRow.UnitFraction
                                ' Abs turns the negative difference into a positive quantity:
                                ' accounted 10 and actual 7 give 3.
                                .Quantity = Math.Abs(stsRow.ActualQuantity - stsRow.AccQuantity)
                                .Summa = 0
                                Dim material As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByID(.MTID, True)
                                If (material Is Nothing) Then Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialIDNotExist, .MTID))
                                .ExpenseMethod = material.ExpenseMethod
                                .RowId = LinePos
                                LinePos += 1
                            End With
                            MTExp.MTList.Add(MTExpSpec)
                        End If
                    Next

                    ' A stock-taking with no shortage produces no expense, only this error.
                    If MTExp.MTList.Count = 0 Then Throw New ASException(QuataVik.Core.Resources.DoesntExistDificit)

                    .MaxRowId = LinePos
                End With
        End Select

        With GetDocumentWindow(MTExp)
            If Not CurrentViewPanel Is Nothing AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.DocumentsJournalDataView Then
                .dvpID = CurrentViewPanel.Id
            End If
            .Show(False)
        End With
    End Sub

    ''' <summary>
    ''' Copies the header fields and every income row into a new expense, whatever the row
    ''' quantities. Each row gets Summa 0, the automatic party method and the material's expense
    ''' method. RowIds run 0 to n-1 and MaxRowId is n. An income with no rows gives an empty expense
    ''' without any error.
    ''' </summary>
    Private Function FillMTExpenseFromMTIncome(ByVal income As QuataVik.Accountant.BusinessObjects.MTIncome) As MTExpense
        Dim mtExp As New MTExpense(BOS)
        Dim expenseRow As MTExpense.MTExpenseSpecificationRow = Nothing, material As MaterialsCacheRow
        Dim LinePos As Integer = 0
        With mtExp

            .Storage = income.Storage
            .Chief = income.Chief
            .Machine = income.Machine
            .Mediator = income.Mediator
            .Trust = income.Trust


            If (Not String.IsNullOrWhiteSpace(.Storage)) Then
                .Allower = GetResponseByStorageCode(.Storage)
            End If

            .Comment = income.Comment
            .AnalyticGroup1 = income.AnalyticGroup1
            .AnalyticGroup2 = income.AnalyticGroup2

            For Each row As MTIncome.MTIncomeSpecificationRow In income.MTList
                expenseRow = New MTExpense.MTExpenseSpecificationRow(mtExp)
                With expenseRow
                    .PartyMethod = QuataVik.Core.Resources.AutoSelection
                    .MTID = row.MTID
                    .MTCode = row.MTCode
                    .MTName = row.MTName
                    .UnitBrief = row.UnitBrief
                    .UnitFraction = row.UnitFraction
                    .Quantity = row.Quantity
                    .Summa = 0
                    ' The lookup uses row.MTID; .MTID in the error message holds the same value,
                    ' set a few lines earlier.
                    material = BOS.Cache.Materials().GetMaterialByID(row.MTID, True)
                    If (material Is Nothing) Then Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialIDNotExist, .MTID))
                    .ExpenseMethod = material.ExpenseMethod
                    .RowId = LinePos
                    LinePos += 1
                End With
                mtExp.MTList.Add(expenseRow)
            Next
            .MaxRowId = LinePos
        End With

        Return mtExp
    End Function

    ''' <summary>
    ''' Ведомость выдачи хозяйственных расходов
    ''' </summary>
    ''' <param name="baseDocument">Документ-основание</param>
    ''' <remarks></remarks>
    Friend Sub CreateNewCashOutDocsByEmplCommon(ByVal baseDocument As Document)
        ' Returns silently on a missing base document.
        If baseDocument Is Nothing Then Exit Sub

        ' If documents based on this ISN already exist, the user is asked first. The default is
        ' No, and any answer but Yes aborts before the dialog.
        If BOS.CS().ExistsDocByBaseISN(baseDocument.ISN, baseDocument.ISN, False) Then
            If UI.MessageBox.Show(QuataVik.Core.Resources.AlreadyDocBased,
                                  CommonConst.ProgramName(),
                                  MessageBoxButton.YesNo,
                                  MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return
        End If

        Dim WG_Payments As WG_Payments = DirectCast(baseDocument, WG_Payments)

        ' The dialog collects values shared by every cash-out: date, cash desk, fallback account,
        ' aim, base text and appendix. Each control name is the key later read back through
        ' .Value.
        With New UI.DialogWindow(Nothing)

            .Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.CashOutDocsByEmpl
            .Name = "CashOutDocsByEmpl"

            Dim group As DevExpress.Xpf.LayoutControl.LayoutGroup = .AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            .AddStoreValuesButton(group)
            Dim DocDate As DateEditControl = .AddDateControl(group, "DocDate", QuataVik.Core.Resources.DateWord, False, True, True)
            DocDate.EditValue = Settings.HostingEnvironment().CurrentDate
            .AddSpecialDateButton(group, DocDate, Nothing)

            Dim Cash As DropDownControl = .AddDropDownControl("Cash", QuataVik.Core.Resources.Cash,
                                                              New Directories.CashesDataView(""), True, False, True, True, -1)
            ' A default cash desk, when one exists, is preselected.
            Dim defaultCashDesk As CashesRow = GetDefaultCashDeskRow("")
            If Not defaultCashDesk Is Nothing Then
                Cash.Code = defaultCashDesk.Code
            End If

            .AddDropDownControl("CorrAcc", QuataVik.Core.Resources.CorrAcc,
                                New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True),
                                False, False, True, True, -1)

            .AddStringControl("AimPass", QuataVik.Accountant.BusinessObjects.Resources.Resources.AimPass, 50, False, True)
            ' The base text is prefilled from the payroll list's number and its date in short
            ' format.
            .AddStringControl("Base", QuataVik.Core.Resources.Base, 255, False, True).Text =
                QuataVik.Accountant.BusinessObjects.Resources.Resources.AccordingToWGPayList & WG_Payments.DocNum & ", " & QuataVik.Core.Resources.DateShort & WG_Payments.DocDate.FormatDDMMYY
            .AddStringControl("Appendix", QuataVik.Accountant.BusinessObjects.Resources.Resources.Appendix, 50, False, True)

            ' A cancelled dialog creates nothing.
            If .ShowDialog() Then
                Try
                    Mouse.OverrideCursor = Cursors.Wait
                    ' All cash-outs and counter updates share one transaction. A failure for any
                    ' employee rolls back every one, resets the cursor and passes the error to the
                    ' handler.
                    BOS.BeginTrans()

                    ' partnerID is declared once before the loop and passed to
                    ' GetWEntriesAccAndPartIDForPayments for each employee before the partner
                    ' lookup uses it.
                    Dim partnerID As Integer
                    Dim DocCurr As Decimal, DocNCCCurr As Decimal
                    ' One CashOut document is created per employee row of the payroll list.
                    For Each row In WG_Payments.EmplList
                        Dim CO As New CashOut(BOS)
                        CO.CashDesk = DirectCast(.Value("Cash"), String)
                        Dim cashDesk As CashesRow = BOS.Cache.Cashes().GetCashByCode(CO.CashDesk)
                        ' Currency and number come from the cash desk. An unknown desk gives the
                        ' national currency and an empty DocNum.
                        CO.CurrCode = If(cashDesk Is Nothing, BOS.NCC(), cashDesk.Curr)
                        CO.DocDate = DirectCast(.Value("DocDate"), Date)
                        CO.DocNum = If(cashDesk Is Nothing, "", cashDesk.NextNumOut)
                        ' The correspondent account comes from the payroll's entries for this
                        ' employee. A blank result falls back to the account chosen in the dialog.
                        CO.CorrSyntAcc = BOS.CS().GetWEntriesAccAndPartIDForPayments(baseDocument.ISN, row.EmplID, partnerID)
                        If String.IsNullOrWhiteSpace(CO.CorrSyntAcc) Then
                            CO.CorrSyntAcc = DirectCast(.Value("CorrAcc"), String)
                        End If
                        ' Analytic groups are copied only when analytics are enabled in the
                        ' parameters.
                        If BOS.Params().AnalyticsCount <> 0 Then
                            CO.AnalyticGroup1 = WG_Payments.AnalyticGroup1
                            CO.AnalyticGroup2 = WG_Payments.AnalyticGroup2
                        End If
                        CO.Summ = row.SummaR
                        ' Foreign amounts are converted with the rates for the cash-out date. For
                        ' example, Summ 1000 with DocCurr 2.5 and DocNCCCurr 1 gives SummNCC
                        ' 2500.00.
                        If CO.CurrCode = BOS.NCC() Then
                            CO.SummNCC = CO.Summ
                        Else
                            BOS.CS().GetExchangeRates(CO.CurrCode, CO.DocDate, DocCurr, DocNCCCurr, Date.MinValue)
                            CO.SummNCC = (CO.Summ * DocCurr / DocNCCCurr).RoundAs(2)
                        End If
                        ' An unknown partner leaves PartnerCode empty.
                        Dim partner As PartnersCacheRow = BOS.Cache.Partners().GetPartnerByID(partnerID, True)
                        CO.PartnerCode = If(partner Is Nothing, "", partner.PartCode)
                        Dim employee As EmployeesCacheRow = BOS.Cache.Employees().GetEmployeeByID(row.EmplID, True)
                        If Not employee Is Nothing Then
                            CO.ReceiverName = employee.Caption
                            ' The passport text is built only when a passport number exists. It is
                            ' the label and number, then the issue date, then the issuer, each
                            ' added only if present and joined by commas.
                            If Not String.IsNullOrWhiteSpace(employee.Passport) Then
                                CO.NPassport = QuataVik.Core.Resources.Passport & " " & employee.Passport
                                If employee.GiveDate.HasValue Then
                                    CO.NPassport &= ", " & employee.GiveDate.Value.FormatDDMMYY
                                End If
                                If Not String.IsNullOrWhiteSpace(employee.GivenBy) Then
                                    CO.NPassport &= ", " & employee.GivenBy
                                End If
                            End If
                        End If
                        CO.Aim = DirectCast(.Value("AimPass"), String)
                        CO.Base = DirectCast(.Value("Base"), String)
                        CO.Appendix = DirectCast(.Value("Appendix"), String)

                        CO.BaseISN = baseDocument.ISN
                        ' The cash-out is linked to the payroll through BaseISN and stored with
                        ' its entries regenerated.
                        CO.Store(New StoreRequest() With {.RegenerateEntries = True})

                        ' The cash desk is re-read after Store. The counter advances only if the
                        ' number just used still equals the desk's next number, so a number
                        ' changed elsewhere is not overwritten. With no desk, DocNum is empty and
                        ' the check is skipped.
                        cashDesk = BOS.Cache.Cashes().GetCashByCode(CO.CashDesk)
                        Dim nextNumOut As String = If(cashDesk Is Nothing, CO.DocNum, cashDesk.NextNumOut)

                        If Not String.IsNullOrWhiteSpace(CO.DocNum) AndAlso CO.DocNum.Trim() = nextNumOut.Trim() Then
                            ' The next number is derived from the used one at the standard
                            ' document-number length and saved for the desk.
                            nextNumOut = nextNumOut.NextDocNum(CommonConst.gLenDocNum)
                            BOS.CS().UpdateNextNumberForCashOut(CO.CashDesk, nextNumOut)
                        End If

                    Next
                    ' Only after the commit are the documents based on the payroll listed.
                    BOS.CommitTrans()
                    Dim dv As New Reports.ChildDocsDataView(baseDocument.ISN)
                    dv.Show(False, True)
                    Mouse.OverrideCursor = Nothing
                Catch ex As Exception
                    BOS.RollBackTrans()
                    Mouse.OverrideCursor = Nothing
                    Settings.ErrorHandler(ex)
                End Try
            End If

        End With

    End Sub

#End Region

End Module
