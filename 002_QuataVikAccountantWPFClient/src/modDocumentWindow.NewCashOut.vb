' Builds a new cash-out document prefilled from an existing base document and opens it in a
' document window. The routine first applies the default cash desk's code, currency and the
' current date. It then branches on the base document's type to copy the amount, partner,
' correspondent account and a "base" text, converting the amount to national currency where
' needed. For payroll payment lists it also builds one entry row per employee, compacts the rows
' and attaches them. Shared steps then fill receiver details, link the base ISN and clear the cash
' desk and currency when they differ from the base document's currency, before the window is
' shown.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports CoreResources = QuataVik.Core.Resources
Imports BOResources = QuataVik.Accountant.BusinessObjects.Resources.Resources
Imports ASMessageBox = QuataVik.Core.UI.MessageBox
Partial Module modDocumentWindow

#Region "Create New Common Doc"

    ''' <summary>
    ''' A zero summCurr or summNCC means "not supplied", so the value is derived from the base
    ''' document. Only the MTIncome, ReceivedService and MTOverheadExp branches use summCurr,
    ''' summNCC and a non-blank base. currCode is applied only when there is no default cash desk.
    ''' </summary>
    Friend Sub CreateNewCashOutDocCommon(baseDocument As Document, Optional currCode As String = "", Optional summCurr As Decimal = 0, Optional summNCC As Decimal = 0, Optional base As String = "")
        ' The check runs before anything is created, so a missing base document never opens a
        ' window.
        If baseDocument Is Nothing Then Throw New ASException(CoreResources.BaseDocNotExist)

        Dim newCashOutDoc As New CashOut(Main.BOS)

        With newCashOutDoc
            ' When no default cash desk exists, CashDesk, CurrCode and DocDate stay unset. The
            ' WG_PaymentDoc branch then looks up rates with those empty values, and the credit
            ' account of its entries becomes "".
            Dim DefaultCashDeskRow = GetDefaultCashDeskRow("")
            If DefaultCashDeskRow IsNot Nothing Then
                .CashDesk = DefaultCashDeskRow.Code
                .CurrCode = DefaultCashDeskRow.Curr
                .DocDate = UI.Settings.HostingEnvironment().CurrentDate
            End If

            Select Case baseDocument.DocType
                Case DocumentType.MTIncomeDoc
                    Dim mtIncomeDoc As MTIncomeGE = baseDocument
                    ' VATType "1" adds the stored VAT on top of the net sum. For example, Summ 100
                    ' with SummVAT 20 gives 120. A non-zero summCurr replaces this calculation
                    ' entirely.
                    If summCurr = 0 Then
                        .Summ = mtIncomeDoc.Summ
                        If mtIncomeDoc.VATType = "1" Then .Summ += mtIncomeDoc.SummVAT
                    Else
                        .Summ = summCurr
                    End If
                    .PartnerCode = mtIncomeDoc.PartnerCode
                    .CorrSyntAcc = mtIncomeDoc.PartnerSyntAcc
                    If String.IsNullOrWhiteSpace(base) Then
                        .Base = String.Format(CoreResources.AccordanceWithInvoice, mtIncomeDoc.InvoiceNumber)
                        If mtIncomeDoc.InvoiceDate IsNot Nothing Then
                            .Base += ", " + CoreResources.DateShort + " " + mtIncomeDoc.InvoiceDate.FormatDDMMYY
                        End If
                    Else
                        .Base = base
                    End If
                    ' Foreign amounts are converted as Summ × rate ÷ rate base, rounded to 2
                    ' places. For example, 120 at rate 42.3 per base 100 gives 50.76. A
                    ' base-document currency equal to the national currency copies Summ unchanged.
                    If summNCC = 0 Then
                        If mtIncomeDoc.CurrCode = Main.BOS.NCC Then
                            summNCC = .Summ
                        Else
                            summNCC = (.Summ * mtIncomeDoc.CurrExChngRate / mtIncomeDoc.CurrExChngBase).RoundAs(2)
                        End If
                    End If
                    .SummNCC = summNCC
                ' Follows the same amount, base-text and conversion rules as the MTIncomeDoc
                ' branch.
                Case DocumentType.ReceivedServiceDoc
                    Dim dbReceivedServiceDoc As ReceivedService = baseDocument
                    If summCurr = 0 Then
                        .Summ = dbReceivedServiceDoc.Summ
                        If dbReceivedServiceDoc.VATType = "1" Then .Summ += dbReceivedServiceDoc.SummVAT
                    Else
                        .Summ = summCurr
                    End If
                    .PartnerCode = dbReceivedServiceDoc.PartnerCode
                    .CorrSyntAcc = dbReceivedServiceDoc.PartnerSyntAcc
                    If String.IsNullOrWhiteSpace(base) Then
                        .Base = String.Format(CoreResources.AccordanceWithInvoice, dbReceivedServiceDoc.InvoiceNumber)
                        If dbReceivedServiceDoc.InvoiceDate IsNot Nothing Then
                            .Base += ", " + CoreResources.DateShort + " " + dbReceivedServiceDoc.InvoiceDate.FormatDDMMYY
                        End If
                    Else
                        .Base = base
                    End If
                    If summNCC = 0 Then
                        If dbReceivedServiceDoc.CurrCode = Main.BOS.NCC Then
                            summNCC = .Summ
                        Else
                            summNCC = (.Summ * dbReceivedServiceDoc.CurrExChngRate / dbReceivedServiceDoc.CurrExChngBase).RoundAs(2)
                        End If
                    End If
                    .SummNCC = summNCC
                ' Same rules as above, except that the partner and account come from the supplier
                ' fields.
                Case DocumentType.MTOverheadExpDoc
                    Dim dbOverHeadsExpDoc As MTOverheadExp = baseDocument
                    If summCurr = 0 Then
                        .Summ = dbOverHeadsExpDoc.Summ
                        If dbOverHeadsExpDoc.VATType = "1" Then .Summ += dbOverHeadsExpDoc.SummVAT
                    Else
                        .Summ = summCurr
                    End If
                    .PartnerCode = dbOverHeadsExpDoc.SupplierCode
                    .CorrSyntAcc = dbOverHeadsExpDoc.SupplierSyntAcc
                    If String.IsNullOrWhiteSpace(base) Then
                        .Base = String.Format(CoreResources.AccordanceWithInvoice, dbOverHeadsExpDoc.InvoiceNumber)
                        If dbOverHeadsExpDoc.InvoiceDate IsNot Nothing Then
                            .Base += ", " + CoreResources.DateShort + " " + dbOverHeadsExpDoc.InvoiceDate.FormatDDMMYY
                        End If
                    Else
                        .Base = base
                    End If
                    If summNCC = 0 Then
                        If dbOverHeadsExpDoc.CurrCode = Main.BOS.NCC Then
                            summNCC = .Summ
                        Else
                            summNCC = (.Summ * dbOverHeadsExpDoc.CurrExChngRate / dbOverHeadsExpDoc.CurrExChngBase).RoundAs(2)
                        End If
                    End If
                    .SummNCC = summNCC
                ' This branch always uses the base document's own sum, currency and invoice text.
                ' It ignores the summCurr, summNCC and base arguments, and replaces the cash desk
                ' currency with the return's currency.
                Case DocumentType.MTReturnFromCustomerDoc
                    Dim returnFromCustomerDoc As MTReturnFromCustomer = baseDocument
                    .Summ = returnFromCustomerDoc.Summ
                    .CurrCode = returnFromCustomerDoc.CurrCode
                    If .CurrCode = Main.BOS.NCC Then
                        .SummNCC = .Summ
                    Else
                        .SummNCC = (.Summ * returnFromCustomerDoc.CurrExChngRate / returnFromCustomerDoc.CurrExChngBase).RoundAs(2)
                    End If
                    .PartnerCode = returnFromCustomerDoc.BuyerCode
                    .CorrSyntAcc = returnFromCustomerDoc.BuyerSyntAcc
                    .Base = String.Format(CoreResources.AccordanceWithInvoice, returnFromCustomerDoc.InvoiceNumber)
                    If returnFromCustomerDoc.InvoiceDate IsNot Nothing Then
                        .Base += ", " + CoreResources.DateShort + " " + returnFromCustomerDoc.InvoiceDate.FormatDDMMYY
                    End If
                Case DocumentType.WG_PaymentDoc
                    ' If another document already refers to this payment list, the user must
                    ' confirm. Any answer other than Yes leaves the sub before a window is
                    ' created.
                    If Main.BOS.CS.ExistsDocByBaseISN(baseDocument.ISN, baseDocument.ISN, False) Then
                        Dim message = CoreResources.AlreadyDocBased
                        If ASMessageBox.Show(message, CommonConst.ProgramName(), MessageBoxButton.YesNo,
                                             MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then
                            Exit Sub
                        End If
                    End If
                    Dim WG_Payments As WG_Payments = baseDocument
                    ' A value of -1 means "no partner". Its value after each
                    ' GetWEntriesAccAndPartIDForPayments call decides whether partner codes are
                    ' looked up, and it is reused across loop iterations.
                    Dim PartnerID = -1
                    Dim AllCorrSyntAccEquals = True
                    Dim CompactEntries As New List(Of EntriesRow)
                    Dim PatnerRow As PartnersCacheRow
                    Dim summCurrAccCashCurr As Decimal
                    Dim RateCurrAccCashCurr As Decimal
                    .Summ = WG_Payments.Summ
                    ' .CurrCode here is the default cash desk's currency, not the payment list's.
                    ' The rate is fetched for that currency on the new document's date.
                    If .CurrCode = Main.BOS.NCC Then
                        .SummNCC = .Summ
                    Else
                        Main.BOS.CS.GetExchangeRates(.CurrCode, .DocDate, summCurrAccCashCurr, RateCurrAccCashCurr, Nothing)
                        .SummNCC = (.Summ * summCurrAccCashCurr / RateCurrAccCashCurr).RoundAs(2)
                    End If
                    .Base = BOResources.AccordingToWGPayList + WG_Payments.DocNum & ", " + CoreResources.DateShort + WG_Payments.DocDate.FormatDDMMYY
                    Dim EmployeeRow As EmployeesCacheRow = Nothing
                    ' The document-level correspondent account is taken from the first employee on
                    ' the list. The loop below compares every employee against it.
                    If WG_Payments.EmplList.Count > 0 Then
                        EmployeeRow = Main.BOS.Cache.Employees.GetEmployeeByID(WG_Payments.EmplList(0).EmplID, True)
                        If EmployeeRow IsNot Nothing Then
                            .CorrSyntAcc = Main.BOS.CS.GetWEntriesAccAndPartIDForPayments(baseDocument.ISN, EmployeeRow.EmployeeID, PartnerID)
                        End If
                    End If
                    ' Only a single-employee list gets a named receiver, partner and passport
                    ' text. A list with several employees gets the placeholder receiver ".".
                    If WG_Payments.EmplList.Count = 1 Then
                        If EmployeeRow IsNot Nothing Then
                            If PartnerID <> -1 Then
                                PatnerRow = Main.BOS.Cache.Partners.GetPartnerByID(PartnerID, True)
                                .PartnerCode = If(PatnerRow Is Nothing, "", PatnerRow.PartCode)
                            End If
                            .ReceiverName = EmployeeRow.Caption
                            If Not String.IsNullOrWhiteSpace(EmployeeRow.Passport) Then
                                .NPassport = CoreResources.Passport + " " + EmployeeRow.Passport
                                ' The passport text accumulates in order as "Passport number,
                                ' issue date, issuer". The date and issuer are appended only when
                                ' present.
                                If EmployeeRow.GiveDate IsNot Nothing Then .NPassport += ", " + EmployeeRow.GiveDate.Value.FormatDDMMYY
                                If Not String.IsNullOrWhiteSpace(EmployeeRow.GivenBy) Then .NPassport += ", " + EmployeeRow.GivenBy
                            End If
                        End If
                    Else
                        .ReceiverName = "."
                    End If
                    ' Analytic groups are copied only when analytics are enabled, meaning the
                    ' count is non-zero.
                    If Main.BOS.Params.AnalyticsCount <> 0 Then
                        .AnalyticGroup1 = WG_Payments.AnalyticGroup1
                        .AnalyticGroup2 = WG_Payments.AnalyticGroup2
                    End If
                    ' This account is looked up once, outside the loop. Rows that fall back to the
                    ' document-level account use its Ident flag to decide whether a partner code
                    ' is needed.
                    Dim CorrSyntAccAccount As AccountsCacheRow = Nothing
                    If Not String.IsNullOrWhiteSpace(newCashOutDoc.CorrSyntAcc) Then
                        CorrSyntAccAccount = Main.BOS.Cache.Accounts.GetAccountByCode(newCashOutDoc.CorrSyntAcc, True)
                    End If
                    For i As Integer = 0 To WG_Payments.EmplList.Count - 1
                        PatnerRow = Nothing
                        Dim DbSyntAcc = Main.BOS.CS.GetWEntriesAccAndPartIDForPayments(baseDocument.ISN, WG_Payments.EmplList(i).EmplID, PartnerID)
                        ' A single employee whose account differs from the first employee's is
                        ' enough to blank the document's CorrSyntAcc after the loop.
                        If DbSyntAcc <> .CorrSyntAcc Then
                            AllCorrSyntAccEquals = False
                        End If
                        ' In the public sector no entry rows are built. The account comparison
                        ' above still runs, so CorrSyntAcc can still be cleared.
                        If Not SettingsHelper.IsPublicSector Then
                            Dim NewEntriesRow As New EntriesRow(newCashOutDoc)
                            With NewEntriesRow
                                ' The debit side uses the employee's own account when it is
                                ' non-empty and differs from the document account. Otherwise it
                                ' uses the document account. A partner code is filled only when
                                ' the chosen account has Ident set and a partner ID was returned.
                                If Not String.IsNullOrWhiteSpace(DbSyntAcc) AndAlso DbSyntAcc <> newCashOutDoc.CorrSyntAcc Then
                                    .SyntAccountCodeDb = DbSyntAcc
                                    Dim DbAccount = Main.BOS.Cache.Accounts.GetAccountByCode(DbSyntAcc, True)
                                    If DbAccount IsNot Nothing AndAlso DbAccount.Ident AndAlso PartnerID <> -1 Then
                                        PatnerRow = Main.BOS.Cache.Partners.GetPartnerByID(PartnerID, True)
                                        .PartCodeDb = If(PatnerRow Is Nothing, "", PatnerRow.PartCode)
                                    Else
                                        .PartCodeDb = ""
                                    End If
                                Else
                                    .SyntAccountCodeDb = newCashOutDoc.CorrSyntAcc
                                    If CorrSyntAccAccount IsNot Nothing AndAlso CorrSyntAccAccount.Ident AndAlso PartnerID <> -1 Then
                                        PatnerRow = Main.BOS.Cache.Partners.GetPartnerByID(PartnerID, True)
                                        .PartCodeDb = If(PatnerRow Is Nothing, "", PatnerRow.PartCode)
                                    Else
                                        .PartCodeDb = ""
                                    End If
                                End If
                                .CurrCodeDb = newCashOutDoc.CurrCode
                                ' The credit side is always the default cash desk's synthetic
                                ' account, or "" without one. Both sides use the new document's
                                ' currency.
                                .SyntAccountCodeCr = If(DefaultCashDeskRow Is Nothing, "", DefaultCashDeskRow.SyntAcc)
                                .PartCodeCr = ""
                                .CurrCodeCr = newCashOutDoc.CurrCode
                                ' The employee's SummaR is used as both the national and the
                                ' currency amount of the row, with no rate applied.
                                .SummNCC = WG_Payments.EmplList(i).SummaR
                                .SummCurr = .SummNCC
                                .Comment = newCashOutDoc.Base
                                ' Rows are marked with operation "M" and as not system-generated.
                                .Op = "M"
                                .IsSystemGenerated = False
                            End With
                            CompactEntries.Add(NewEntriesRow)
                        End If
                    Next
                    ' The rows pass through CompactEntries before being attached. Whatever the
                    ' list holds afterward is added to the document in list order.
                    Main.BOS.CS.CompactEntries(CompactEntries)
                    For Each TmpNewEntryRow In CompactEntries
                        .AddNewEntry(TmpNewEntryRow)
                    Next
                    If Not AllCorrSyntAccEquals Then .CorrSyntAcc = ""
                ' Here VAT is recalculated from Summ with CalcVATAmountByType, rather than taken
                ' from a stored VAT field. SummNCC is set equal to Summ without conversion, and
                ' the summCurr and summNCC arguments are not used.
                Case DocumentType.FAPUR_PurchaseDoc, DocumentType.MTInvoiceDoc
                    Dim invNumDoc As InvNum = baseDocument
                    .Summ = invNumDoc.Summ
                    If invNumDoc.VATType = "1" Then
                        .Summ += Main.BOS.CS.CalcVATAmountByType(.Summ, invNumDoc.VATType, 2)
                    End If
                    Dim p As PartnersCacheRow = Main.BOS.Cache.Partners.GetPartnerByID(invNumDoc.PartnerID, True)
                    If p IsNot Nothing Then .PartnerCode = p.PartCode
                    .SummNCC = .Summ
                    .CorrSyntAcc = invNumDoc.PartnerSyntAcc
                    If String.IsNullOrWhiteSpace(base) Then
                        .Base = String.Format(CoreResources.AccordanceWithInvoice, invNumDoc.InvoiceNumber)
                        If invNumDoc.InvoiceDate IsNot Nothing Then
                            .Base += ", " + CoreResources.DateShort + " " + invNumDoc.InvoiceDate.FormatDDMMYY
                        End If
                    End If
                ' This branch adds the stored VAT and sets SummNCC equal to Summ, with no currency
                ' conversion.
                Case DocumentType.QWIncomeDoc
                    Dim qwIncomeDoc As QWIncome = baseDocument
                    .Summ = qwIncomeDoc.Summ
                    If qwIncomeDoc.VATType = "1" Then .Summ += qwIncomeDoc.SummVAT
                    .PartnerCode = qwIncomeDoc.PartnerCode
                    .SummNCC = .Summ
                    .CorrSyntAcc = qwIncomeDoc.PartnerSyntAcc
                    If String.IsNullOrWhiteSpace(base) Then
                        .Base = String.Format(CoreResources.AccordanceWithInvoice, qwIncomeDoc.InvoiceNumber)
                        If qwIncomeDoc.InvoiceDate IsNot Nothing Then
                            .Base += ", " + CoreResources.DateShort + " " + qwIncomeDoc.InvoiceDate.FormatDDMMYY
                        End If
                    End If
            End Select

            ' Payroll documents keep the receiver set from the employee above. For other types,
            ' receiver name and passport come from the partner record loaded by code, overwriting
            ' any earlier value.
            If baseDocument.DocType <> DocumentType.WG_PaymentDoc Then
                If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                    Dim p As New Partner(Main.BOS, .PartnerCode, True)
                    .ReceiverName = p.Caption
                    .NPassport = p.Passport
                End If
            End If

            ' MTIncomeDoc is the only type whose ISN is not recorded as the new document's
            ' BaseISN.
            If baseDocument.DocType <> DocumentType.MTIncomeDoc Then .BaseISN = baseDocument.ISN

            If DefaultCashDeskRow Is Nothing AndAlso Not String.IsNullOrWhiteSpace(currCode) Then .CurrCode = currCode
            ' A currency mismatch with the base document blanks the cash desk and currency and
            ' makes SummNCC equal Summ. For example, with no default cash desk and no currCode, ""
            ' differs from the base currency, so the fields are cleared.
            If .CurrCode <> baseDocument.CurrCode Then
                .CashDesk = ""
                .CurrCode = ""
                .SummNCC = .Summ
            End If

        End With

        Dim wnd = GetDocumentWindow(newCashOutDoc)

        ' The current panel's Id is stored on the window only when that panel's grid is bound to a
        ' DocumentsJournalDataView.
        If Main.CurrentViewPanel IsNot Nothing AndAlso TypeOf Main.CurrentViewPanel.InnerGrid().DataContext _
            Is DocumentsJournalDataView Then wnd.dvpID = Main.CurrentViewPanel.Id
        wnd.Show(False)

    End Sub

#End Region

End Module
