' Builds payment orders for employee salary payouts from a payroll document, fills sales invoices
' from stock-taking shortages or fixed-asset write-offs, and opens payment-order journals limited
' to the current wage calculation month. CreatePaymentOrdersByEmployees lets the user pick a
' payroll document and passes it to CreateNewPaymentOrdersByEmplCommon. That method writes one
' payment order per employee row inside a single BOS transaction. Both invoice fillers first add
' specification rows and then call CalcSummAndSummVAT to total them. All members read the shared
' BOS session, its Params and its Cache for accounts, numbering, partners and storages.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient._WEB.AccountantService
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Ribbon
Imports System.Windows.Input
Imports Res = QuataVik.Core.Resources
Imports AccRes = QuataVik.Accountant.BusinessObjects.Resources.Resources

Partial Module modDocumentWindow

#Region "JO"

    ''' <summary>
    ''' Asks for date, debit account and payment purpose, then stores one payment order per employee
    ''' row of the base payroll document. A Nothing document does nothing.
    ''' </summary>
    Friend Sub CreateNewPaymentOrdersByEmplCommon(ByVal baseDocument As Document)
        If baseDocument IsNot Nothing Then
            ' A payroll document that already has documents based on it is processed again only if
            ' the user answers Yes; the default answer is No.
            If Not BOS.CS().ExistsDocByBaseISN(baseDocument.ISN, baseDocument.ISN, False) OrElse
            MessageBox.Show(Res.AlreadyDocBased, CommonConst.ProgramName(), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                ' DirectCast throws for any document that is not a WG_ConstFeeHold, so callers
                ' must pass a payroll document of that family.
                Dim constFeeHold As WG_ConstFeeHold = DirectCast(baseDocument, WG_ConstFeeHold)
                Dim psp As New DialogWindow(Nothing)
                With psp
                    .Caption = AccRes.PaymentOrdersByEmpl
                    .Name = "PaymentOrdersByEmpl"
                    Dim paramGr As LayoutGroup = .AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
                    .AddStoreValuesButton(paramGr)
                    Dim dt As DateEditControl = .AddDateControl(paramGr, "DocDate", Res.DateWord, False, True, True)
                    dt.EditValue = Settings.HostingEnvironment().CurrentDate
                    .AddSpecialDateButton(paramGr, dt, Nothing)

                    Dim cmbAccount As DropDownControl = .AddDropDownControl("PayerSettlAcc", String.Concat(Res.Debit, " ", AccRes.AccountN), New AccountInBanksDataView("", ""), True, False, True, True, -1)
                    ' A payments-from-account document already names its account, so that account
                    ' becomes the default; other payroll documents fall back to the default
                    ' settlement account.
                    If constFeeHold.DocType = DocumentType.WG_PaymentsFromAccDoc Then
                        Dim pd As WG_PaymentsFromAccount = CType(constFeeHold, WG_PaymentsFromAccount)
                        cmbAccount.Code = pd.SettlementAccount
                        pd = Nothing
                    Else
                        cmbAccount.Code = GetDefaultSettlementAccount("")
                    End If
                    Dim strMonth$ = "", strYear$ = ""
                    ' Month and year text come from the payroll calculation date, not the chosen
                    ' document date, so the default purpose names the month being paid.
                    BOS.CS().GetStringMonthYear(constFeeHold.CalcDate.Value, False, strMonth, strYear)
                    Dim txtBase As DevExpress.Xpf.Editors.TextEditBase = .AddStringControl("PaymentAim", Res.PaymentAim, 255, False, True)
                    txtBase.Text = String.Concat(AccRes.SalaryPayment, " ", strMonth, " ", strYear)
                    ' Nothing below runs if the dialog is cancelled; the values are read back
                    ' through psp.Value by control name.
                    If psp.ShowDialog Then

                        Try
                            Mouse.OverrideCursor = Cursors.Wait
                            ' All orders for the document share one transaction, so a failure on
                            ' any employee rolls back every order created so far.
                            BOS.BeginTrans()
                            For Each rw As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In constFeeHold.EmplList
                                Dim po As New PayOrd(BOS)
                                po.PayerSettlAcc = DirectCast(psp.Value("PayerSettlAcc"), String)
                                ' The currency follows the chosen bank account, falling back to
                                ' national currency (NCC) when the account is not in the cache.
                                Dim aics As AccountInBanksRow = BOS.Cache.AccountInBanks().GetAccountInBankBySettlementAccount(po.PayerSettlAcc, BOS.NCC())
                                po.CurrCode = If(aics Is Nothing, BOS.NCC(), aics.Curr)
                                po.DocDate = DirectCast(psp.Value("DocDate"), Date)
                                po.TransDate = po.DocDate
                                po.PayerName = BOS.CoreParams().CompanyName
                                po.PayerTaxCode = BOS.Params().TaxAreaCode & BOS.Params().TaxCode
                                Dim newDocNum$ = ""
                                ' Numbering uses the account's own counter when it has one,
                                ' otherwise the global payment-order counter; newDocNum stays
                                ' empty in the global case, which decides which counter is
                                ' advanced after Store.
                                If aics Is Nothing OrElse String.IsNullOrWhiteSpace(aics.NextNum) Then
                                    po.DocNum = BOS.Params().PayOrdNumber
                                Else
                                    po.DocNum = aics.NextNum
                                    newDocNum = po.DocNum
                                End If

                                Dim CorrespodingPartnerID As Integer
                                ' Returns the correspondent account and, through the ByRef
                                ' argument, the partner ID tied to this employee's entries in the
                                ' base document.
                                po.CorrSyntAcc = BOS.CS().GetWEntriesAccAndPartIDForPayments(baseDocument.ISN, rw.EmplID, CorrespodingPartnerID)
                                ' Analytic groups are copied only when analytics are enabled.
                                If BOS.Params().AnalyticsCount <> 0 Then
                                    po.AnalyticGroup1 = constFeeHold.AnalyticGroup1
                                    po.AnalyticGroup2 = constFeeHold.AnalyticGroup2
                                End If
                                po.Summ = rw.SummaR
                                If po.CurrCode = BOS.NCC() Then
                                    po.SummNCC = po.Summ
                                Else
                                    ' For foreign currency the national amount is Summ multiplied
                                    ' by the first rate and divided by the second, rounded to 2
                                    ' places; for example Summ 100 with rates 2.7 and 1 gives
                                    ' SummNCC 270.00.
                                    Dim i As Decimal, i2 As Decimal
                                    BOS.CS().GetExchangeRates(po.CurrCode, po.DocDate, i, i2, Date.MinValue)
                                    po.SummNCC = (po.Summ * i / i2).RoundAs(2)
                                End If

                                ' The partner and employee lookups may return Nothing; the
                                ' matching receiver fields are then left unset.
                                Dim prt As PartnersCacheRow = BOS.Cache.Partners().GetPartnerByID(CorrespodingPartnerID, True)
                                If prt IsNot Nothing Then
                                    po.PartnerCode = prt.PartCode
                                    po.ReceiverTaxCode = prt.TaxCode
                                End If
                                Dim empl As EmployeesCacheRow = BOS.Cache.Employees().GetEmployeeByID(rw.EmplID, True)
                                If empl IsNot Nothing Then
                                    po.ReceiverName = empl.Caption
                                    po.ReceiverSettlAcc = empl.DepositAcc
                                End If
                                po.PaymentAim = DirectCast(psp.Value("PaymentAim"), String)
                                po.BaseISN = baseDocument.ISN
                                ' Store runs with RegenerateEntries so the order's accounting
                                ' entries are rebuilt from the fields set above.
                                po.Store(New StoreRequest() With {.RegenerateEntries = True})
                                ' The counter is advanced only if the stored number still equals
                                ' the one assigned; the account counter is used when it supplied
                                ' the number, otherwise the global counter when it matches.
                                If Not String.IsNullOrWhiteSpace(newDocNum) AndAlso
                            po.DocNum.Trim = newDocNum.Trim Then
                                    newDocNum = newDocNum.NextDocNum(CommonConst.gLenDocNum)
                                    BOS.CS().UpdateNextNumberForSettlAccount(po.PayerSettlAcc, po.CurrCode, newDocNum)
                                ElseIf BOS.Params().PayOrdNumber.Trim = po.DocNum.Trim Then
                                    BOS.Params().PayOrdNumber = po.DocNum.NextDocNum(CommonConst.gLenDocNum)
                                End If
                                po = Nothing
                            Next
                            ' After commit the base document's child documents are shown,
                            ' including the orders just created.
                            BOS.CommitTrans()
                            Dim view As New ChildDocsDataView(baseDocument.ISN)
                            view.Show(False, True)
                            Mouse.OverrideCursor = Nothing
                        Catch ex As Exception
                            ' The cursor is reset on both paths so an error does not leave the
                            ' wait cursor in place.
                            BOS.RollBackTrans()
                            Mouse.OverrideCursor = Nothing
                            Settings.ErrorHandler(ex)
                        End Try
                    End If

                End With
            End If
        End If
    End Sub


    ''' <summary>
    ''' Adds each row's Summa to the document's Summ and recomputes SummVAT. Summ is added to, not
    ''' reset, so it must hold the pre-row amount on entry.
    ''' </summary>
    Friend Sub CalcSummAndSummVAT(ByVal mDocMTInvoiceRetail As MTInvoiceRetail, Optional ByVal IsDocMTInvoiceRetail As Boolean = False)
        Dim sumvat As Decimal = 0.0D
        With mDocMTInvoiceRetail
            For Each rw As MTInvoiceRetail.MTInvoiceSpecificationRow In .MTList
                .Summ += rw.Summa
                ' Only rows with a nonzero amount and the VAT flag contribute; retail documents
                ' always use VAT type "5", others use the document's own VATType.
                If rw.Summa <> 0.0D AndAlso rw.VAT Then
                    sumvat += BOS.CS().CalcVATAmountByType(rw.Summa, If(IsDocMTInvoiceRetail, "5", .VATType), 2)
                End If
            Next
            .SummVAT = sumvat
            ' Only for non-retail documents of VAT type "1" is VAT added on top; for example rows
            ' of 100 and 50 give Summ 150 plus the computed SummVAT.
            If IsDocMTInvoiceRetail = False AndAlso .VATType = "1" Then
                .Summ += .SummVAT
            End If
        End With
    End Sub


    ''' <summary>
    ''' Fills an invoice with one row per material that is short in the stock-taking, then sets the
    ''' totals and the buyer, supplier and storage details. The flag selects retail accounts, prices
    ''' and the subtype used in the casts below.
    ''' </summary>
    Private Sub CreateInvoiceFromMTStockTakingInner(ByVal baseMTStockTaking As MTStockTaking, ByVal mDocMTInvoiceRetail As MTInvoiceRetail, Optional ByVal IsDocMTInvoiceRetail As Boolean = False)
        Dim exAcc As String = BOS.Params().MTSaleExpenseAcc
        Dim incAcc As String = If(IsDocMTInvoiceRetail = True, BOS.Params().MTRetailSaleIncomeAcc, BOS.Params().MTSaleIncomeAcc)

        With mDocMTInvoiceRetail
            Dim rwCnt As Integer = 0
            For Each rw As MTStockTaking.MTStockTakingSpecificationRow In baseMTStockTaking.MTList
                ' Only shortages are invoiced: accounted 10 and actual 7 gives -3, so a row with
                ' quantity 3 is added; surpluses and exact matches are skipped.
                If rw.ActualQuantity - rw.AccQuantity < 0 Then
                    Dim rowNew As New MTInvoiceRetail.MTInvoiceSpecificationRow(mDocMTInvoiceRetail)
                    With rowNew
                        .Storage = baseMTStockTaking.Storage
                        .PartyMethod = Res.AutoSelection
                        .ItemType = 1
                        .ItemID = rw.MTID
                        .ItemCode = rw.MTCode
                        .ItemName = rw.MTName
                        .MTID = rw.MTID
                        .MTCode = rw.MTCode
                        .UnitBrief = rw.UnitBrief
                        .UnitFraction = rw.UnitFraction
                        .Quantity = Math.Abs(rw.ActualQuantity - rw.AccQuantity)
                        Dim mtc As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByID(.MTID, True)
                        ' Without a cached material the row gets VAT, expense method "1" and the
                        ' general parameter accounts; with one, its own accounts win unless they
                        ' are blank.
                        If mtc Is Nothing Then
                            .VAT = True
                            .ExpenseSyntAcc = exAcc
                            .IncomeSyntAcc = incAcc
                            .ExpenseMethod = "1"
                        Else

                            .ExpenseSyntAcc = If(String.IsNullOrWhiteSpace(mtc.MTSaleExpenseAcc), exAcc, mtc.MTSaleExpenseAcc)

                            .IncomeSyntAcc = If(IsDocMTInvoiceRetail = True,
                            If(String.IsNullOrWhiteSpace(mtc.MTRetailSaleIncomeAcc), incAcc, mtc.MTRetailSaleIncomeAcc),
                                If(String.IsNullOrWhiteSpace(mtc.MTSaleIncomeAcc), incAcc, mtc.MTSaleIncomeAcc))

                            .VAT = mtc.VAT
                            .ExpenseMethod = mtc.ExpenseMethod
                        End If
                        ' Price type "2" is used for retail and "1" otherwise, read in national
                        ' currency for the current date.
                        .InitPrice =
                            BOS.CS().GetItemPriceByDate(
                                    Settings.HostingEnvironment().CurrentDate, .ItemType,
                                    If(IsDocMTInvoiceRetail, "2", "1"), BOS.NCC(), .ItemID)
                        .Price = .InitPrice
                        .Summa = (.Price * .Quantity).RoundAs(2)
                        ' Row IDs run 0, 1, 2 and so on, and MaxRowId is set to the count, so the
                        ' next added row gets the next ID.
                        .RowID = rwCnt
                        rwCnt += 1
                    End With
                    .MTList.Add(rowNew)
                End If
            Next
            ' No shortage means no rows, and the invoice is refused with an exception instead of
            ' being left empty.
            If .MTList.Count = 0 Then
                Throw New ASException(Res.DoesntExistDificit)
            End If
            .MaxRowId = rwCnt
            CalcSummAndSummVAT(mDocMTInvoiceRetail, IsDocMTInvoiceRetail)
            .BuyerSyntAcc = BOS.Params().SaleDbAccount

            ' For retail the buyer is the user's default buyer, and partner details are copied
            ' only when that code is not blank.
            If IsDocMTInvoiceRetail = True Then
                .BuyerCode = BOS.Params().DefaultBuyer(BOS.UserId)
                If Not String.IsNullOrWhiteSpace(.BuyerCode) Then
                    Dim p As New Partner(BOS, .BuyerCode, True)
                    .BuyerName = p.Caption
                    .BuyerLegalAddress = p.Address
                    .BuyerBusinessAddress = p.BusinessAddress
                    .BuyerSettlAcc = p.DefaultSettlementAccount
                    .BuyerTaxCode = p.TaxCode
                    .BuyerMngPost = p.ManagerPost
                    .BuyerMngName = p.ManagerFIO
                    .BuyerChiefAccPost = p.ChiefaccPost
                    .BuyerChiefAccName = p.ChiefaccFIO
                End If
            End If

            .Storage = baseMTStockTaking.Storage.Trim
            ' The document must really be an MTInvoiceGE when the flag is False and an
            ' MTInvoiceRetailGE when it is True, or DirectCast throws.
            If IsDocMTInvoiceRetail = False Then
                With DirectCast(mDocMTInvoiceRetail, MTInvoiceGE)
                    .PrePaymentSyntAcc = BOS.Params().GetDepositAcc
                    .SupplierBusinessAddress = BOS.Params().CompanyBusAddr.Trim
                    Dim storRw As StoragesRow = BOS.Cache.Storages().GetStorageByCode(.Storage, True)
                    If storRw IsNot Nothing Then
                        ' The company business address is the default; a non-blank storage address
                        ' replaces it, and that result also becomes the shipping start address.
                        If Not String.IsNullOrWhiteSpace(storRw.Address) Then
                            .SupplierBusinessAddress = storRw.Address
                        End If
                        If Not String.IsNullOrWhiteSpace(storRw.Response) Then
                            .SubmittPerson = storRw.Response
                        End If
                    End If
                    .ShippingAddressStart = .SupplierBusinessAddress
                End With
            Else
                With DirectCast(mDocMTInvoiceRetail, MTInvoiceRetailGE)
                    .SupplierBusinessAddress = BOS.Params().CompanyBusAddr.Trim
                    Dim storRw As StoragesRow = BOS.Cache.Storages().GetStorageByCode(.Storage, True)
                    If storRw IsNot Nothing Then
                        If Not String.IsNullOrWhiteSpace(storRw.Address) Then
                            .SupplierBusinessAddress = storRw.Address
                        End If
                        If Not String.IsNullOrWhiteSpace(storRw.Response) Then
                            .SubmittPerson = storRw.Response
                        End If
                    End If
                    .ShippingAddressStart = .SupplierBusinessAddress
                End With
            End If
            .VATSyntAcc = BOS.Params().CrVATAccount
            ' The supplier account is chosen by the invoice's own currency.
            .SupplierSettlAcc = GetDefaultSettlementAccount(.CurrCode)
            .SupplierChiefAccName = BOS.Params().ChiefAccountantName
            .SupplierChiefAccPost = BOS.Params().ChiefAccountantPost

            .SupplierMngName = BOS.Params().ManagerName
            .SupplierMngPost = BOS.Params().ManagerPost

            .Comment = baseMTStockTaking.Comment
        End With

    End Sub

    ''' <summary>
    ''' Fills an invoice with one row per fixed asset in the write-off and sets the same totals and
    ''' supplier details as the stock-taking version. Assets are rows of item type 3 with quantity
    ''' 1.
    ''' </summary>
    Private Sub CreateInvoiceFromFAOFF_WriteOffInner(ByVal baseFAOFF_WriteOff As FAOFF_WriteOff, ByVal mDocMTInvoice As MTInvoiceGE)
        With DirectCast(mDocMTInvoice, MTInvoiceRetail)
            Dim rwCnt As Integer = 0
            ' The write-off is read through its FAMOV_Movement base to reach the asset list.
            For Each rw As FAMOV_Movement.FAMoveSpecificationRow In DirectCast(baseFAOFF_WriteOff, FAMOV_Movement).FAMoveList
                Dim rowNew As New MTInvoiceRetail.MTInvoiceSpecificationRow(mDocMTInvoice)
                With rowNew

                    .PartyMethod = Res.AutoSelection
                    .ItemType = 3
                    .ItemID = rw.InvNumID
                    .ItemCode = rw.InvNumCode
                    .ItemName = rw.InvNumCaption
                    .InvNumID = rw.InvNumID
                    .InvNumCode = rw.InvNumCode
                    .UnitBrief = "ცა"
                    .UnitFraction = False
                    .Quantity = 1

                    .VAT = True
                    .ExpenseMethod = "1"
                    ' Every asset row books income to the fixed-asset sale profit account instead
                    ' of a per-item account.
                    .IncomeSyntAcc = BOS.Params().ProfitsAccFromFASale
                    ' Price is not assigned in this method, so Summa is the row's existing Price
                    ' times 1.
                    .Summa = (.Price * .Quantity).RoundAs(2)


                    .RowID = rwCnt
                    rwCnt += 1
                End With
                .MTList.Add(rowNew)
            Next
            ' A write-off with no assets throws the same exception as an empty stock-taking.
            If .MTList.Count = 0 Then Throw New ASException(Res.DoesntExistDificit)
            .MaxRowId = rwCnt
            ' Totals are computed in non-retail mode, so with VAT type "1" the VAT is added to
            ' Summ.
            CalcSummAndSummVAT(mDocMTInvoice, False)
            .BuyerSyntAcc = BOS.Params().SaleDbAccount
        End With

        With DirectCast(mDocMTInvoice, MTInvoiceGE)
            .PrePaymentSyntAcc = BOS.Params().GetDepositAcc
            .SupplierBusinessAddress = BOS.Params().CompanyBusAddr.Trim
            ' The storage lookup uses whatever Storage the invoice holds, since this method does
            ' not copy one from the write-off.
            Dim storRw As StoragesRow = BOS.Cache.Storages().GetStorageByCode(.Storage, True)
            If storRw IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(storRw.Address) Then
                    .SupplierBusinessAddress = storRw.Address
                End If
                If Not String.IsNullOrWhiteSpace(storRw.Response) Then
                    .SubmittPerson = storRw.Response
                End If
            End If
            .ShippingAddressStart = .SupplierBusinessAddress
        End With



        With mDocMTInvoice
            .VATSyntAcc = BOS.Params().CrVATAccount
            .SupplierSettlAcc = GetDefaultSettlementAccount(.CurrCode)
            .SupplierChiefAccName = BOS.Params().ChiefAccountantName
            .SupplierChiefAccPost = BOS.Params().ChiefAccountantPost

            .SupplierMngName = BOS.Params().ManagerName
            .SupplierMngPost = BOS.Params().ManagerPost

            ' Analytic groups come from the write-off unconditionally.
            .AnalyticGroup1 = baseFAOFF_WriteOff.AnalyticGroup1
            .AnalyticGroup2 = baseFAOFF_WriteOff.AnalyticGroup2

            .Comment = baseFAOFF_WriteOff.Comment
        End With

    End Sub


    ''' <summary>
    ''' Opens the payment-order journal for the wage calculation month. Access denied throws before
    ''' anything is shown.
    ''' </summary>
    Friend Sub ShowPayOrdersForCalcMonth()

        If Not BOS.UserAccess(SubSystemTypes.BankSS, NavigationBarCommands.PaymentOrdersJournal, True) Then
            Throw New ASException(Res.AccessDenied)
        End If
        Dim CalcDate As Date = BOS.Params().WgCalcDate.Value
        ' The range runs from the 1st of the calculation month to the 15th of the following month.
        ' For month 12, Month + 1 gives 13, which DateSerial rolls into January of the next year.
        With New PayOrdJournalDataView() With {
            .DateBegin = DateSerial(CalcDate.Year, CalcDate.Month, 1),
            .DateEnd = DateSerial(CalcDate.Year, CalcDate.Month + 1, 15),
            .AllowOperation = BOS.UserAccess(SubSystemTypes.BankSS, NavigationBarCommands.PaymentOrdersJournal, False)
        }
            .Show(True, False)
        End With

    End Sub

    Friend Sub CreateCashOutDocGeneral()
        ' Passes False to the shared cash-out routine, while the by-employees variant below passes
        ' True.
        CreateCashOutDocsInner(False)
    End Sub

    Friend Sub CreateCashOutDocsByEmployees()
        CreateCashOutDocsInner(True)
    End Sub

    ''' <summary>
    ''' Lets the user pick a payroll payments document in the calculation-month window and generates
    ''' payment orders from it. Both the salary journal and payment-order rights are required.
    ''' </summary>
    Friend Sub CreatePaymentOrdersByEmployees()
        Try
            If Not BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WGDocumentsJournal, True) OrElse
            Not BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PaymentOrder, False) Then
                Throw New ASException(Res.AccessDenied)
            End If
            Dim CalcDate As Date = BOS.Params().WgCalcDate.Value
            Dim view As DocumentsJournalDataView = New DocumentsJournalDataView("WGPAYMENTS", "", CommonConst.TaxInvoiceTypes.ReturnBase, True)
            view.DateBegin = DateSerial(CalcDate.Year, CalcDate.Month, 1)
            view.DateEnd = DateSerial(CalcDate.Year, CalcDate.Month + 1, 15)
            view.DialogOwnerWindow = Settings.HostingEnvironment()
            Dim bv As IDataView = view
            ' The first dialog is the journal's own filter dialog; the browser opens only if it is
            ' confirmed.
            If bv.ShowDialog(True, True) Then
                Dim bws As ModalBrowser = New ModalBrowser(view, False)
                bws.Owner = Settings.HostingEnvironment
                bws.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
                If bws.Show(False) Then
                    Dim DocID As Guid = CType(bv.KeyMember(bws.SelectedRowIndex), Guid)
                    ' An empty key means no real document was selected, so nothing is created.
                    If DocID <> Guid.Empty Then
                        CreateNewPaymentOrdersByEmplCommon(BOS.CS().LoadDocument(DocID, False))
                    End If
                End If
            End If
        Catch ex As Exception
            UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

#End Region

End Module
