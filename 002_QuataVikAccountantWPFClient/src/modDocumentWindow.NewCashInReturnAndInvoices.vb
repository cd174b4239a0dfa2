' Builds new, unsaved documents from an existing base document and opens each one in its editing
' window. Cash-in receipts are seeded from wholesale or retail invoices, customer returns only
' record the base document's ISN, and material invoices are filled from incomes, stock takings,
' write-offs or invoices for payment. Every routine throws ASException when the base is Nothing.
' Otherwise it fills the new document from the shared BOS object and shows the window with
' Show(False), passing the current panel's Id as dvpID when that panel's grid is bound to a
' DocumentsJournalDataView. The wholesale invoice routine passes income-based requests to the
' retail routine with isRetail False.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Partial Module modDocumentWindow
    ''' <summary>
    ''' Zero in SummCurr or SummNCC means "not supplied", so the amount is taken or converted from
    ''' the invoice and an explicit zero cannot be forced. A blank or whitespace base means the Base
    ''' text is generated from the invoice number and date.
    ''' </summary>
    Friend Sub CreateNewCashInDocCommon(baseDocument As Document, Optional SummCurr As Decimal = 0, Optional SummNCC As Decimal = 0, Optional base As String = "")
        If Not baseDocument Is Nothing Then
            Dim doc As CashIn = New CashIn(BOS)
            Dim curr As String = ""
            With doc
                .DocDate = HostingEnvironment.CurrentDate
                ' Only the two invoice types are filled; for any other type the receipt keeps just
                ' its date, and curr stays "" for the cash desk lookup below.
                Select Case baseDocument.DocType
                    Case DocumentType.MTInvoiceDoc
                        ' The base is read through several casts here, so it must be compatible
                        ' with each cast type, or an InvalidCastException is raised.
                        curr = CType(baseDocument, MTInvoiceGE).CurrCode
                        If SummCurr = 0 Then
                            .Summ = CType(baseDocument, MTInvoiceGE).Summ
                        Else
                            .Summ = SummCurr
                        End If
                        If SummNCC = 0 Then
                            If curr = BOS.NCC Then
                                SummNCC = .Summ
                            Else
                                ' Foreign currency is converted as Summ * rate / base and rounded
                                ' to 2 places by RoundAs; for example, Summ 100 with rate 27 per
                                ' base 10 gives 270.00.
                                SummNCC = DecimalExtension.RoundAs((.Summ * CType(baseDocument, MTInvoiceRetail).CurrExChngRate) / CType(baseDocument, MTInvoiceRetail).CurrExChngBase, 2)
                            End If
                        End If
                        ' A nonzero SummNCC from the caller is kept as given, even when Summ
                        ' itself was taken from the invoice.
                        .SummNCC = SummNCC
                        .PartnerCode = CType(baseDocument, MTInvoiceRetail).BuyerCode
                        .CorrSyntAcc = CType(baseDocument, MTInvoiceRetail).BuyerSyntAcc
                        .PayerName = CType(baseDocument, MTInvoiceRetail).BuyerName
                        If String.IsNullOrWhiteSpace(base) Then
                            ' Base is built in two steps: first the trimmed number, such as " N
                            ' 15, ", then the realization prefix in front and the short-date label
                            ' with the invoice date after it.
                            .Base = " N " & CType(baseDocument, MTInvoiceGE).DocNum.Trim & ", "
                            .Base = BusinessObjects.Resources.Resources.MatOperRealization & .Base & Core.Resources.DateShort & " " & CType(baseDocument, MTInvoiceGE).DocDate.FormatDDMMYY
                        Else
                            .Base = base
                        End If
                    Case DocumentType.MTInvoiceRetailDoc
                        ' The cash part of a retail sale is the total minus the payment-card part;
                        ' for example, 500 with 200 paid by card gives 300. SummCurr and SummNCC
                        ' are ignored in this branch.
                        .Summ = CType(baseDocument, MTInvoiceRetailGE).Summ - CType(baseDocument, MTInvoiceRetail).SummPlCard
                        ' Retail receipts are always in national currency, so SummNCC equals Summ.
                        curr = BOS.NCC
                        .SummNCC = .Summ
                        .PartnerCode = CType(baseDocument, MTInvoiceRetail).BuyerCode
                        .CorrSyntAcc = CType(baseDocument, MTInvoiceRetail).BuyerSyntAcc
                        .PayerName = CType(baseDocument, MTInvoiceRetail).BuyerName
                        If String.IsNullOrWhiteSpace(base) Then
                            .Base = Core.Resources.DocInvoiceRetailShort & " N " & CType(baseDocument, MTInvoiceRetailGE).DocNum.Trim & ", " & Core.Resources.DateShort & " " & CType(baseDocument, MTInvoiceRetailGE).DocDate.FormatDDMMYY
                        Else
                            .Base = base
                        End If
                End Select

                ' When a default cash desk exists for the currency, its currency overrides curr.
                ' When none exists, CashDesk is left unset and curr is used as it is.
                Dim cashDeskRow As CashesRow = GetDefaultCashDeskRow(curr)
                If Not cashDeskRow Is Nothing Then
                    .CashDesk = cashDeskRow.Code
                    .CurrCode = cashDeskRow.Curr
                Else
                    .CurrCode = curr
                End If
            End With
            Dim win As IDocumentWindow = GetDocumentWindow(doc)
            ' dvpID is set only when the active panel is showing a documents journal. The same
            ' check is made in each routine of this module.
            If Not CurrentViewPanel Is Nothing AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is DocumentsJournalDataView Then
                win.dvpID = CurrentViewPanel.Id
            End If
            win.Show(False)
            ' Clearing win only drops this local reference; the shown window stays open.
            win = Nothing
        Else
            Throw New ASException(Core.Resources.BaseDocNotExist)
        End If
    End Sub
    ''' <summary>
    ''' The return is linked to its source only by BaseISN. Its window is created directly instead
    ''' of through GetDocumentWindow, and FillAccountsFromParams is switched off before Doc is
    ''' assigned.
    ''' </summary>
    Friend Sub CreateNewMTReturnFromCustomerDocCommon(baseDocument As Document)
        If Not baseDocument Is Nothing Then
            Dim doc As New MTReturnFromCustomer(BOS)
            Dim win As New MTReturnFromCustomerWindow
            doc.BaseISN = baseDocument.ISN
            With win
                .FillAccountsFromParams = False
                .Doc = doc
                If Not CurrentViewPanel Is Nothing AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is DocumentsJournalDataView Then
                    .dvpID = CurrentViewPanel.Id
                End If
                .Show(False)
            End With
        Else
            Throw New ASException(Core.Resources.BaseDocNotExist)
        End If
    End Sub
    ''' <summary>
    ''' The new invoice is filled according to the base type. Base types not listed in the Select
    ''' Case still open an empty wholesale invoice.
    ''' </summary>
    Friend Sub CreateNewMTInvoiceDocCommon(baseDocument As Document)
        If Not baseDocument Is Nothing Then
            Dim doc As New MTInvoiceGE(BOS)
            With doc
                Select Case baseDocument.DocType
                    Case DocumentType.MTIncomeDoc
                        ' The retail routine builds and shows its own wholesale invoice. Exit Sub
                        ' keeps the unused doc made above from opening in a second window.
                        CreateNewMTInvoiceRetailDocCommon(baseDocument, False)
                        Exit Sub
                    Case DocumentType.MTStockTakingDoc
                        ' False selects the wholesale form of the stock-taking conversion; the
                        ' retail routine passes True.
                        CreateInvoiceFromMTStockTakingInner(CType(baseDocument, MTStockTaking), doc, False)
                    Case DocumentType.FAOFF_WriteOffDoc
                        CreateInvoiceFromFAOFF_WriteOffInner(CType(baseDocument, FAOFF_WriteOff), doc)
                    Case DocumentType.InvoiceForPayDoc
                        ' Parameter accounts are read once and serve as the fallbacks for every
                        ' row below.
                        Dim mtExpense As String = BOS.Params.MTSaleExpenseAcc
                        Dim mtIncome As String = BOS.Params.MTSaleIncomeAcc
                        Dim fAIncome As String = BOS.Params.ProfitsAccFromFASale
                        Dim sourceInvoice As InvoiceForPay = CType(baseDocument, InvoiceForPay)
                        Dim rowId As Integer = 0
                        .Storage = sourceInvoice.Storage
                        .Discount = sourceInvoice.Discount
                        .VATType = sourceInvoice.VATType
                        .Contract = sourceInvoice.Contract
                        .ContractDate = sourceInvoice.ContractDate
                        .Comment = sourceInvoice.Comment
                        ' Each source row is copied into a new row owned by doc. ItemType "1" is
                        ' handled as a material and "2" as a service, and any other value gets the
                        ' ProfitsAccFromFASale income account.
                        For Each srcRow As MTInvoiceRetail.MTInvoiceSpecificationRow In sourceInvoice.MTList
                            Dim curRow As New MTInvoiceRetail.MTInvoiceSpecificationRow(doc)
                            With curRow
                                .Storage = srcRow.Storage

                                .ItemType = srcRow.ItemType
                                .ItemID = srcRow.ItemID
                                .ItemCode = srcRow.ItemCode
                                .ItemName = srcRow.ItemName
                                .MTID = srcRow.MTID
                                .MTCode = srcRow.MTCode
                                .UnitBrief = srcRow.UnitBrief
                                .UnitFraction = srcRow.UnitFraction
                                .Quantity = srcRow.Quantity
                                If .ItemType = "1" Then
                                    .PartyMethod = Core.Resources.AutoSelection
                                End If
                                .VAT = srcRow.VAT
                                .InitPrice = srcRow.InitPrice
                                .Price = srcRow.Price
                                .Discount = srcRow.Discount
                                .Summa = srcRow.Summa
                                If .ItemType = "1" Then
                                    ' A material missing from the cache gets ExpenseMethod "1" and
                                    ' the parameter accounts. A cached one uses its own accounts,
                                    ' falling back to the parameters when they are blank.
                                    Dim mtRow As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(.ItemID, True)
                                    If mtRow Is Nothing Then
                                        .ExpenseMethod = "1"
                                        .ExpenseSyntAcc = mtExpense
                                        .IncomeSyntAcc = mtIncome
                                    Else
                                        .ExpenseSyntAcc = If(String.IsNullOrWhiteSpace(mtRow.MTSaleExpenseAcc), mtExpense, mtRow.MTSaleExpenseAcc)
                                        .IncomeSyntAcc = If(String.IsNullOrWhiteSpace(mtRow.MTSaleIncomeAcc), mtIncome, mtRow.MTSaleIncomeAcc)
                                        .ExpenseMethod = mtRow.ExpenseMethod
                                    End If
                                    .PartyMethod = Core.Resources.AutoSelection
                                ElseIf .ItemType = "2" Then
                                    ' Services carry no expense side. The income account comes
                                    ' from the cached service and stays unset when the service is
                                    ' not found.
                                    Dim srvRow As ServicesCacheRow = BOS.Cache.Services.GetServiceByID(.ItemID, True)
                                    .ExpenseMethod = ""
                                    .ExpenseSyntAcc = ""
                                    If Not srvRow Is Nothing Then
                                        .IncomeSyntAcc = srvRow.SyntAcc
                                    End If
                                Else
                                    .ExpenseMethod = ""
                                    .IncomeSyntAcc = fAIncome
                                End If
                                ' Rows are renumbered from 0 in source order, and MaxRowId ends as
                                ' the row count; for example, three rows get RowIDs 0, 1 and 2 and
                                ' MaxRowId 3.
                                .RowID = rowId
                                rowId += 1
                            End With
                            .MTList.Add(curRow)
                        Next
                        ' An empty source list raises ASException here, before any window is
                        ' opened.
                        If .MTList.Count = 0 Then
                            Throw New ASException(Core.Resources.DoesntExistDificit)
                        Else
                            .MaxRowId = rowId
                        End If
                        ' Totals are calculated only after every row is in MTList, so they reflect
                        ' the copied Summa values.
                        CalcSummAndSummVAT(doc, False)
                        .BuyerSyntAcc = BOS.Params.SaleDbAccount
                        .PrePaymentSyntAcc = BOS.Params.GetDepositAcc
                        .VATSyntAcc = BOS.Params.CrVATAccount
                        ' The supplier settlement account is looked up for whatever CurrCode the
                        ' invoice holds at this point.
                        .SupplierSettlAcc = GetDefaultSettlementAccount(.CurrCode)
                        .SupplierChiefAccName = BOS.Params.ChiefAccountantName
                        .SupplierChiefAccPost = BOS.Params.ChiefAccountantPost
                        .SupplierMngName = BOS.Params.ManagerName
                        .SupplierMngPost = BOS.Params.ManagerPost

                        doc.SupplierBusinessAddress = sourceInvoice.SupplierBusinessAddress
                        ' PartnerID and BuyerCode come from the partner cache, but the other buyer
                        ' details are copied from the source invoice. If the code is not cached,
                        ' all buyer fields stay unfilled.
                        Dim curBuyer As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(sourceInvoice.BuyerCode, True)
                        If Not curBuyer Is Nothing Then
                            .PartnerID = curBuyer.PartID
                            .BuyerCode = curBuyer.PartCode
                            .BuyerTaxCode = sourceInvoice.BuyerTaxCode
                            .BuyerLegalAddress = sourceInvoice.BuyerLegalAddress
                            .BuyerBusinessAddress = sourceInvoice.BuyerBusinessAddress
                            .BuyerPassport = sourceInvoice.BuyerPassport
                            .BuyerSettlAcc = sourceInvoice.BuyerSettlAcc
                            .BuyerStateRegNum = sourceInvoice.BuyerStateRegNum
                            .BuyerName = sourceInvoice.BuyerName
                            .BuyerMngPost = sourceInvoice.BuyerMngPost
                            .BuyerMngName = sourceInvoice.BuyerMngName
                            .BuyerChiefAccPost = sourceInvoice.BuyerChiefAccPost
                            .BuyerChiefAccName = sourceInvoice.BuyerChiefAccName
                        End If
                        ' The shipping addresses are taken after the supplier and buyer addresses
                        ' are assigned above, so moving these lines earlier would copy unfilled
                        ' values.
                        .ShippingAddressStart = .SupplierBusinessAddress
                        .ShippingAddressEnd = doc.BuyerBusinessAddress
                        .Comment = doc.Comment
                End Select
            End With
            Dim win As IDocumentWindow = GetDocumentWindow(doc)
            If Not CurrentViewPanel Is Nothing AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is DocumentsJournalDataView Then
                win.dvpID = CurrentViewPanel.Id
            End If
            win.Show(False)
            win = Nothing
        Else
            Throw New ASException(Core.Resources.BaseDocNotExist)
        End If
    End Sub

    ''' <summary>
    ''' isRetail chooses both the class and the accounts. doc is typed as MTInvoiceRetailGE so that
    ''' an MTInvoiceGE can be held in it when isRetail is False.
    ''' </summary>
    Friend Sub CreateNewMTInvoiceRetailDocCommon(baseDocument As Document, Optional isRetail As Boolean = True)
        If Not baseDocument Is Nothing Then
            Dim doc As MTInvoiceRetailGE = If(isRetail, New MTInvoiceRetailGE(BOS), New MTInvoiceGE(BOS))
            With doc
                Select Case baseDocument.DocType
                    Case DocumentType.MTIncomeDoc
                        Dim mtExpense As String = BOS.Params.MTSaleExpenseAcc
                        ' Retail uses MTRetailSaleIncomeAcc as the default income account and
                        ' wholesale uses MTSaleIncomeAcc; expense and ProfitsAccFromFASale
                        ' accounts are the same for both.
                        Dim mtIncome As String = If(isRetail, BOS.Params.MTRetailSaleIncomeAcc, BOS.Params.MTSaleIncomeAcc)
                        Dim fAIncome As String = BOS.Params.ProfitsAccFromFASale
                        Dim income As MTIncome = CType(baseDocument, MTIncome)
                        Dim rowId As Integer = 0
                        .Storage = income.Storage
                        .Discount = income.Discount
                        ' VATType is fixed at "1" whatever the income document holds.
                        .VATType = "1"
                        ' Every income row becomes a material row, with ItemID taken from the
                        ' row's MTID.
                        For Each srcRow As MTIncome.MTIncomeSpecificationRow In income.MTList
                            Dim curRow As New MTInvoiceRetail.MTInvoiceSpecificationRow(doc)
                            With curRow
                                .Storage = income.Storage
                                .ItemType = 1
                                .ItemID = srcRow.MTID
                                .ItemCode = srcRow.MTCode
                                .ItemName = srcRow.MTName
                                .MTID = srcRow.MTID
                                .MTCode = srcRow.MTCode
                                .UnitBrief = srcRow.UnitBrief
                                .UnitFraction = srcRow.UnitFraction
                                .Quantity = srcRow.Quantity
                                .PartyMethod = Core.Resources.AutoSelection
                                ' An uncached material gets price 0 and keeps its default VAT. A
                                ' cached one supplies VAT and either its retail price or its
                                ' wholesale price.
                                Dim mtRow As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(.ItemID, True)
                                If mtRow Is Nothing Then
                                    .InitPrice = 0
                                    .ExpenseSyntAcc = mtExpense
                                    .IncomeSyntAcc = mtIncome
                                    .ExpenseMethod = "1"
                                Else
                                    .VAT = mtRow.VAT
                                    .InitPrice = If(isRetail, mtRow.RetailPrice, mtRow.Price)
                                    .ExpenseSyntAcc = If(String.IsNullOrWhiteSpace(mtRow.MTSaleExpenseAcc), mtExpense, mtRow.MTSaleExpenseAcc)
                                    ' Retail takes the material's MTRetailSaleIncomeAcc, wholesale
                                    ' its MTSaleIncomeAcc, and a blank one falls back to the parameter.
                                    Dim mtIncomeAcc As String = If(isRetail, mtRow.MTRetailSaleIncomeAcc, mtRow.MTSaleIncomeAcc)
                                    .IncomeSyntAcc = If(String.IsNullOrWhiteSpace(mtIncomeAcc), mtIncome, mtIncomeAcc)
                                    .ExpenseMethod = mtRow.ExpenseMethod
                                End If
                                ' No discount is applied to a row, so Price equals InitPrice and
                                ' Summa is Quantity times Price rounded to 2 places; for example,
                                ' 3 × 4.20 gives 12.60.
                                .Price = .InitPrice
                                .Summa = DecimalExtension.RoundAs(.Quantity * .Price, 2)
                                .RowID = rowId
                                rowId += 1
                            End With
                            .MTList.Add(curRow)
                        Next
                        If .MTList.Count = 0 Then
                            Throw New ASException(Core.Resources.DoesntExistDificit)
                        Else
                            .MaxRowId = rowId
                        End If
                        CalcSummAndSummVAT(doc, False)
                        .PrePaymentSyntAcc = BOS.Params.GetDepositAcc
                        .VATSyntAcc = BOS.Params.CrVATAccount
                        .SupplierSettlAcc = GetDefaultSettlementAccount(.CurrCode)
                        .SupplierChiefAccName = BOS.Params.ChiefAccountantName
                        .SupplierChiefAccPost = BOS.Params.ChiefAccountantPost
                        .SupplierMngName = BOS.Params.ManagerName
                        .SupplierMngPost = BOS.Params.ManagerPost
                        ' The debtor account follows the mode: RetailSaleDbAcc for retail and
                        ' SaleDbAccount for wholesale.
                        .BuyerSyntAcc = If(isRetail, BOS.Params.RetailSaleDbAcc, BOS.Params.SaleDbAccount)
                        If isRetail Then
                            ' Only retail invoices get a buyer, the current user's default buyer.
                            ' Its details are loaded from a Partner object only when that code is
                            ' not blank, and wholesale invoices from an income leave the buyer
                            ' empty.
                            .BuyerCode = BOS.Params.DefaultBuyer(BOS.UserId)
                            If Not String.IsNullOrWhiteSpace(.BuyerCode) Then
                                Dim buyer As New Partner(BOS, .BuyerCode, True)
                                .BuyerName = buyer.Caption
                                .BuyerLegalAddress = buyer.Address
                                .BuyerBusinessAddress = buyer.BusinessAddress
                                .BuyerSettlAcc = buyer.DefaultSettlementAccount
                                .BuyerTaxCode = buyer.TaxCode
                                .BuyerMngPost = buyer.ManagerPost
                                .BuyerMngName = buyer.ManagerFIO
                                .BuyerChiefAccPost = buyer.ChiefaccPost
                                .BuyerChiefAccName = buyer.ChiefaccFIO
                            End If
                        End If
                        .ShippingAddressStart = .SupplierBusinessAddress
                        .ShippingAddressEnd = .BuyerBusinessAddress
                        ' The default cash is taken per user, and the comment is cleared instead
                        ' of copied from the income.
                        .Cash = BOS.Params.DefaultCash(BOS.UserId)
                        .Comment = ""
                        ' The cast to MTInvoiceGE holds because doc was created as MTInvoiceGE
                        ' whenever isRetail is False.
                        If Not isRetail Then
                            CType(doc, MTInvoiceGE).SupplierBusinessAddress = BOS.Params.CompanyBusAddr
                        End If
                    Case DocumentType.MTStockTakingDoc
                        ' True is passed here whatever isRetail is.
                        CreateInvoiceFromMTStockTakingInner(CType(baseDocument, MTStockTaking), doc, True)
                End Select
            End With
            Dim win As IDocumentWindow = GetDocumentWindow(doc)
            If Not CurrentViewPanel Is Nothing AndAlso TypeOf CurrentViewPanel.xView.Grid.DataContext Is DocumentsJournalDataView Then
                win.dvpID = CurrentViewPanel.Id
            End If
            win.Show(False)
            win = Nothing
        Else
            Throw New ASException(Core.Resources.BaseDocNotExist)
        End If
    End Sub

End Module
