' Builds a new document prefilled from an existing base document and opens it in its document
' window. The new document is a payment order, an overhead expense, an import declaration, a
' return to supplier or a stock move. Each routine rejects a missing base document and creates the
' new business object on BOS. It then copies partner, currency, amounts, specification rows,
' default accounts and analytics from the base and from BOS.Params. Only after that does it ask
' GetDocumentWindow for a window. Foreign currency amounts become national currency as amount
' times rate divided by base, passed through RoundAs(2). Before Show(False), the window gets the
' current view panel's Id only when that panel shows a matching journal.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core.Resources

Partial Module modDocumentWindow

    ''' <summary>
    ''' Reads partner, currency and amount from the base document, derives the national currency
    ''' amount, and opens the order in a PayOrdWindow. Zero or empty arguments mean "derive from the
    ''' base". A non-zero SummCurr is kept only by the materials income, overhead expense and
    ''' received service cases, while the other cases always take the amount from the document.
    ''' </summary>
    Friend Sub CreateNewPayOrdDocCommon(ByVal baseDocument As Document, _
            Optional ByVal SummCurr As Decimal = 0, _
            Optional ByVal SummNCC As Decimal = 0, _
            Optional ByVal PaymentAim As String = "")

        If baseDocument Is Nothing Then Throw New ASException(BaseDocNotExist)

        Dim PartnerCode As String = ""
        Dim CurrCode As String = ""
        ' Stays zero for the import declaration and asset purchase cases, which set no exchange
        ' data, so their national amount equals the order amount.
        Dim CurrExChngBase As Decimal
        Dim CurrExChngRate As Decimal
        Dim CorrSyntAcc As String = ""
        ' Nullable so that types without an invoice date leave it empty, and the payment aim then
        ' gets no date suffix.
        Dim InvoiceDate As DateTime?

        ' A document type matching no case leaves partner, currency and account empty and SummCurr
        ' as passed.
        Select Case baseDocument.DocType
            Case BusinessObjects.DocumentType.MTIncomeDoc
                Dim doc As MTIncomeGE = DirectCast(baseDocument, MTIncomeGE)
                PartnerCode = doc.PartnerCode
                CurrCode = doc.CurrCode
                CurrExChngBase = doc.CurrExChngBase
                CurrExChngRate = doc.CurrExChngRate
                If SummCurr = 0 Then
                    SummCurr = doc.Summ
                    ' VAT type "1" adds the separately held SummVAT on top of Summ, e.g. Summ 1000
                    ' and SummVAT 180 give 1180.
                    If doc.VATType = "1" Then SummCurr += doc.SummVAT
                End If
                CorrSyntAcc = doc.PartnerSyntAcc

            Case BusinessObjects.DocumentType.QWIncomeDoc
                Dim doc As QWIncome = DirectCast(baseDocument, QWIncome)
                PartnerCode = doc.PartnerCode
                CurrCode = doc.CurrCode
                CurrExChngBase = doc.CurrExChngBase
                CurrExChngRate = doc.CurrExChngRate
                ' Unlike the materials income case, the amount here is taken from the document
                ' whatever SummCurr was passed.
                SummCurr = doc.Summ
                If doc.VATType = "1" Then SummCurr += doc.SummVAT
                CorrSyntAcc = doc.PartnerSyntAcc
                InvoiceDate = doc.InvoiceDate


            Case BusinessObjects.DocumentType.MTOverheadExpDoc
                Dim doc As MTOverheadExp = DirectCast(baseDocument, MTOverheadExp)
                PartnerCode = doc.SupplierCode
                CurrCode = doc.CurrCode
                CurrExChngBase = doc.CurrExChngBase
                CurrExChngRate = doc.CurrExChngRate
                If SummCurr = 0 Then
                    SummCurr = doc.Summ
                    If doc.VATType = "1" Then SummCurr += doc.SummVAT
                End If
                CorrSyntAcc = doc.SupplierSyntAcc
                InvoiceDate = doc.InvoiceDate
            Case BusinessObjects.DocumentType.MTImportDeclarationDoc
                Dim doc As MTImportDeclaration = DirectCast(baseDocument, MTImportDeclaration)
                PartnerCode = doc.CustomsCode
                ' Always national currency, with both exchange fields left at zero.
                CurrCode = BOS.NCC
                SummCurr = doc.Summ
                ' Any PaymentAim passed by the caller is replaced here, so the invoice based
                ' default further down never applies to this type.
                PaymentAim = MatOperCustomsClearance
                ' The unqualified DeclarationNumber is a text placed before the number and is
                ' distinct from doc.DeclarationNumber. A blank number leaves only the clearance
                ' text.
                If Not String.IsNullOrWhiteSpace(doc.DeclarationNumber) Then PaymentAim += ", " & DeclarationNumber & " " & doc.DeclarationNumber


            Case BusinessObjects.DocumentType.ReceivedServiceDoc
                Dim doc As ReceivedService = DirectCast(baseDocument, ReceivedService)
                PartnerCode = doc.PartnerCode
                CurrCode = doc.CurrCode
                CurrExChngBase = doc.CurrExChngBase
                CurrExChngRate = doc.CurrExChngRate
                If SummCurr = 0 Then
                    SummCurr = doc.Summ
                    If doc.VATType = "1" Then SummCurr += doc.SummVAT
                End If
                CorrSyntAcc = doc.PartnerSyntAcc
                InvoiceDate = doc.InvoiceDate

            Case BusinessObjects.DocumentType.MTReturnFromCustomerDoc
                Dim doc As MTReturnFromCustomer = DirectCast(baseDocument, MTReturnFromCustomer)
                PartnerCode = doc.BuyerCode
                CurrCode = doc.CurrCode
                CurrExChngBase = doc.CurrExChngBase
                CurrExChngRate = doc.CurrExChngRate
                ' The amount comes from the document whatever SummCurr was passed.
                SummCurr = doc.Summ
                If doc.VATType = "1" Then SummCurr += doc.SummVAT
                CorrSyntAcc = doc.BuyerSyntAcc
                InvoiceDate = doc.InvoiceDate

            Case BusinessObjects.DocumentType.FAPUR_PurchaseDoc, BusinessObjects.DocumentType.FAPPP_PurchasePuttingDoc
                Dim doc As InvNum = DirectCast(baseDocument, InvNum)
                PartnerCode = doc.PartnerCode
                CurrCode = BOS.NCC
                ' FinBalSum is the base amount, and its VAT is computed by CalcVATAmountByType
                ' rather than read from the document.
                SummCurr = doc.FinBalSum
                If doc.VATType = "1" Then _
                    SummCurr += BOS.CS.CalcVATAmountByType(SummCurr, doc.VATType, 2)
                CorrSyntAcc = doc.PartnerSyntAcc

        End Select

        Dim PayOrdDoc As New PayOrd(BOS)

        With PayOrdDoc
            ' The order is dated with the hosting environment's current date, not the base
            ' document's date.
            .DocDate = Core.UI.Settings.HostingEnvironment.CurrentDate
            .PayerName = BOS.CoreParams.CompanyName
            .PayerTaxCode = BOS.Params.TaxAreaCode & BOS.Params.TaxCode

            .PartnerCode = PartnerCode
            If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                ' Loads the partner by code. The receiver name prefers FullCaption and falls back
                ' to Caption when FullCaption is blank.
                Dim Partner As New Partner(BOS, .PartnerCode, True)
                .ReceiverName = If(String.IsNullOrWhiteSpace(Partner.FullCaption), Partner.Caption, Partner.FullCaption)
                .ReceiverSettlAcc = Partner.DefaultSettlementAccount
                .ReceiverTaxCode = Partner.TaxCode
            End If
            ' Looked up by the source currency. When no account is found, the order's CurrCode
            ' stays unset, and the national amount test below depends on that.
            .PayerSettlAcc = GetDefaultSettlementAccount(CurrCode)
            If Not String.IsNullOrWhiteSpace(.PayerSettlAcc) Then .CurrCode = CurrCode
            .Summ = SummCurr
            If SummNCC = 0 Then
                ' This compares the order's own currency, which is set only when a payer account
                ' exists for that currency. It does not compare the local CurrCode. With no exchange
                ' base the amount is taken as already in national currency.
                If .CurrCode = BOS.NCC OrElse CurrExChngBase = 0 Then
                    SummNCC = .Summ

                Else
                    ' Example: Summ 100 with rate 265 and base 100 gives 265.00. Summ 100 with
                    ' rate 2.7 and base 1 gives 270.00.
                    SummNCC = ((.Summ * CurrExChngRate) / CurrExChngBase).RoundAs(2)

                End If

            End If
            .SummNCC = SummNCC
            .CorrSyntAcc = CorrSyntAcc
            ' AnalyticsCount is used as a truth value, so any non-zero count copies both analytic
            ' groups.
            If BOS.Params.AnalyticsCount Then
                .AnalyticGroup1 = baseDocument.AnalyticGroup1
                .AnalyticGroup2 = baseDocument.AnalyticGroup2
            End If
            If String.IsNullOrWhiteSpace(PaymentAim) Then
                ' The default aim fills AccordanceWithInvoice with the base invoice number. The
                ' date, formatted by FormatDDMMYY, is appended only when the case above set one.
                .PaymentAim = String.Format(AccordanceWithInvoice, baseDocument.InvoiceNumber)
                If InvoiceDate.HasValue Then
                    .PaymentAim += ", " & DateShort & " " & InvoiceDate.FormatDDMMYY
                End If

            Else
                .PaymentAim = PaymentAim

            End If

        End With

        ' DirectCast assumes GetDocumentWindow returns a PayOrdWindow for a PayOrd; any other
        ' window type raises InvalidCastException.
        With DirectCast(GetDocumentWindow(PayOrdDoc), PayOrdWindow)
            ' The panel Id is handed over only when the panel shows the general documents journal
            ' or the payment order journal.
            If CurrentViewPanel IsNot Nothing _
                    AndAlso (TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.DocumentsJournalDataView _
                    OrElse TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.PayOrdJournalDataView) _
                    Then .dvpID = CurrentViewPanel.Id
            ' Turned off before Show, because the payer account has already been chosen above from
            ' the source currency.
            .AssignDefaultSettlAccount = False
            .Show(False)
        End With

    End Sub


    ''' <summary>
    ''' Rows are copied only from a materials income base. Any other base type gives a document with
    ''' just the accounts, analytics, dates and base link filled.
    ''' </summary>
    Friend Sub CreateNewMTOverHeadExpDocCommon(ByVal baseDocument As Document)
        If baseDocument Is Nothing Then Throw New ASException(BaseDocNotExist)

        Dim mtOverheadExpDoc As New MTOverheadExp(BOS)

        ' Declared outside the loop and overwritten for each row.
        Dim MTCacheRow As MaterialsCacheRow = Nothing
        With mtOverheadExpDoc
            If baseDocument.DocType = BusinessObjects.DocumentType.MTIncomeDoc Then

                Dim doc As MTIncomeGE = CType(baseDocument, MTIncomeGE)

                For Each mtl As MTIncome.MTIncomeSpecificationRow In CType(doc, MTIncome).MTList

                    Dim mtOverHeadExpSpecRow = New MTOverheadExp.MTOverheadExpSpecificationRow(mtOverheadExpDoc)
                    'Заполнение строки спецификации Списание из аналитического учета на расходы
                    With mtOverHeadExpSpecRow
                        .MTCode = mtl.MTCode
                        .MTID = mtl.MTID
                        .MTName = mtl.MTName
                        .UnitBrief = mtl.UnitBrief
                        .Quantity = mtl.Quantity

                        ' VAT type "2" on a VAT-marked row strips the VAT part before conversion.
                        ' Example: Summa 118 whose VAT part computes to 18, with rate 2 and base
                        ' 1, gives 200.00, while an unmarked row gives 236.00. A zero
                        ' CurrExChngBase raises DivideByZeroException.
                        If doc.VATType = "2" AndAlso mtl.VAT Then .Summa = ((mtl.Summa - BOS.CS.CalcVATAmountByType(mtl.Summa, "2", 2)) * CType(doc, MTIncome).CurrExChngRate / CType(doc, MTIncome).CurrExChngBase).RoundAs(2) _
                        Else .Summa = ((mtl.Summa * CType(doc, MTIncome).CurrExChngRate) / CType(doc, MTIncome).CurrExChngBase).RoundAs(2)

                        .UnitFraction = mtl.UnitFraction
                        .SyntAcc = mtl.SyntAcc
                        ' The income row's RowID is carried over unchanged instead of renumbering.
                        .RowID = mtl.RowID
                        .Include = True

                        ' A material missing from the cache only leaves Coeff at its default,
                        ' whereas the stock move routine throws in that case.
                        MTCacheRow = BOS.Cache.Materials.GetMaterialByID(mtl.MTID, True)
                        If MTCacheRow IsNot Nothing Then .Coeff = MTCacheRow.Coeff
                    End With
                    mtOverheadExpDoc.MTList.Add(mtOverHeadExpSpecRow)
                Next
            End If
            ' These accounts come from the parameters whatever the base document type.
            .SupplierSyntAcc = BOS.Params.CreditForServAcc
            .PrePaymentSyntAcc = BOS.Params.DepositServAcc
            .VATSyntAcc = BOS.Params.DbVATAccount
            If BOS.Params.AnalyticsCount Then
                .AnalyticGroup1 = baseDocument.AnalyticGroup1
                .AnalyticGroup2 = baseDocument.AnalyticGroup2
            End If
            ' The invoice date is today, the expense date is the base document's date, and BaseISN
            ' records the base document.
            .InvoiceDate = Core.UI.Settings.HostingEnvironment.CurrentDate
            .OverheadExpDate = baseDocument.DocDate
            .BaseISN = baseDocument.ISN
        End With

        Dim docWin As IDocumentWindow = GetDocumentWindow(mtOverheadExpDoc)

        ' The panel Id is passed only when the panel shows the general documents journal.
        If Not CurrentViewPanel Is Nothing _
                AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.DocumentsJournalDataView _
                Then docWin.dvpID = CurrentViewPanel.Id
        docWin.Show(False)
    End Sub

    ''' <summary>
    ''' Converts each materials income row into a declaration row in national currency. It also
    ''' collects one customs total row per commodity code.
    ''' </summary>
    Friend Sub CreateNewMTImportDeclarationDocCommon(ByVal baseDocument As Document)
        If baseDocument Is Nothing Then
            Throw New ASException(BaseDocNotExist)
        End If

        Dim Doc As New MTImportDeclaration(BOS)
        With Doc
            If baseDocument.DocType = BusinessObjects.DocumentType.MTIncomeDoc Then

                Dim BaseIncomeDoc As MTIncomeGE = CType(baseDocument, MTIncomeGE)
                ' Rows are numbered from 0 in list order.
                Dim RowID As Integer = 0

                Dim VAT As Decimal = BOS.Params.VAT
                ' Every new totals row starts with a 5 percent customs duty and the VAT rate from
                ' the parameters.
                Dim CustomsDutyPercent As Decimal = 5

                For Each MTRow As MTIncome.MTIncomeSpecificationRow In CType(BaseIncomeDoc, MTIncome).MTList
                    Dim SpecRow As New MTImportDeclaration.MTImportDeclarationSpecificationRow(Doc)
                    With SpecRow
                        .MTCode = MTRow.MTCode
                        .MTID = MTRow.MTID
                        .MTName = MTRow.MTName
                        ' The code is taken from the material's CPA code only when that classifier
                        ' entry has type "1"; otherwise the field keeps its value.
                        If String.IsNullOrWhiteSpace(.CNFEACode) Then
                            Dim MT As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(MTRow.MTID, True)
                            If MT IsNot Nothing Then
                                Dim CPA As CPAClassifierRow = BOS.Cache.CPACodes.GetCPAByCode(MT.CPACode)
                                If CPA IsNot Nothing AndAlso CPA.Type = "1" Then .CNFEACode = MT.CPACode.Trim
                            End If
                        End If
                        .UnitBrief = MTRow.UnitBrief
                        .UnitFraction = MTRow.UnitFraction
                        .Quantity = MTRow.Quantity
                        .SyntAcc = MTRow.SyntAcc
                        .BaseISN = baseDocument.ISN
                        .BaseRowID = MTRow.RowID

                        ' Same conversion as in the overhead expense routine, including the VAT
                        ' stripping and the non-zero base requirement.
                        If BaseIncomeDoc.VATType = "2" AndAlso MTRow.VAT Then _
                            .Summa = ((MTRow.Summa - BOS.CS.CalcVATAmountByType(MTRow.Summa, "2", 2)) * CType(BaseIncomeDoc, MTIncome).CurrExChngRate / CType(BaseIncomeDoc, MTIncome).CurrExChngBase).RoundAs(2) _
                        Else .Summa = ((MTRow.Summa * CType(BaseIncomeDoc, MTIncome).CurrExChngRate) / CType(BaseIncomeDoc, MTIncome).CurrExChngBase).RoundAs(2)

                        .IncomeStorage = CType(BaseIncomeDoc, MTIncome).Storage
                        .IncomeDate = BaseIncomeDoc.DocDate
                        ' E.g. the short income label followed by " N 15" when DocNum is "15", or
                        ' the label alone when DocNum is blank.
                        .IncomeDoc = DocMTIncomeShort & (If(String.IsNullOrWhiteSpace(BaseIncomeDoc.DocNum), "", " N " & BaseIncomeDoc.DocNum))
                        .RowID = RowID
                        RowID += 1
                    End With

                    ' Set on each pass, so after the loop it equals the number of rows added.
                    .MaxRowId = RowID
                    .MTList.Add(SpecRow)
                    ' Keeps one totals row per distinct code. Codes A, A, B give two rows: the
                    ' first A row creates one entry, and the second finds it.
                    Dim TotalRow As MTImportDeclaration.MTImportDeclarationSummsRow = .SummsList.Find(Function(row) row.CNFEACode = SpecRow.CNFEACode)
                    If TotalRow Is Nothing Then
                        TotalRow = New MTImportDeclaration.MTImportDeclarationSummsRow With {.CNFEACode = SpecRow.CNFEACode.Trim, .TotalCustomsDutyPercent = CustomsDutyPercent, .TotalVATPercent = VAT}
                        .SummsList.Add(TotalRow)
                    End If


                Next
            End If
            ' Customs, customs value and import VAT accounts come from the parameters for every
            ' base type.
            .CustomsFeeSyntAcc = BOS.Params.CustomsFeeSyntAccount
            .CustomsDutySyntAcc = BOS.Params.CustomsDutySyntAccount
            .CustomsValueSyntAcc = BOS.Params.CustomsValueSyntAccount

            .DbVATSyntAcc = BOS.Params.DbImportVATAccount
            .CrVATSyntAcc = BOS.Params.CrImportVATAccount
            If BOS.Params.AnalyticsCount Then
                .AnalyticGroup1 = baseDocument.AnalyticGroup1
                .AnalyticGroup2 = baseDocument.AnalyticGroup2
            End If

        End With


        With GetDocumentWindow(Doc)

            If Not CurrentViewPanel Is Nothing _
              AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.DocumentsJournalDataView Then _
                .dvpID = CurrentViewPanel.Id
            .Show(False)
        End With
    End Sub

    ''' <summary>
    ''' For a materials income base only the row counter and BaseISN are set, and no rows are copied
    ''' here. Other base types open an empty document.
    ''' </summary>
    Friend Sub CreateNewMTReturnToSupplierDocCommon(ByVal baseDocument As Document)
        If baseDocument Is Nothing Then Throw New ASException(BaseDocNotExist)

        Dim newDoc As New MTReturnToSupplierGE(BOS)
        Select Case baseDocument.DocType
            Case BusinessObjects.DocumentType.MTIncomeDoc
                newDoc.MaxRowID = 0
                newDoc.BaseISN = baseDocument.ISN
        End Select

        ' CType assumes the window built for this document is an MTReturnToSupplierGEWindow.
        With CType(GetDocumentWindow(newDoc), MTReturnToSupplierGEWindow)
            If Not CurrentViewPanel Is Nothing _
                  AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.DocumentsJournalDataView _
                  Then .dvpID = CurrentViewPanel.Id
            .Show(False)
        End With
    End Sub

    ''' <summary>
    ''' The base is cast to MTIncomeGE without checking DocType, so any other document type raises
    ''' InvalidCastException.
    ''' </summary>
    Friend Sub CreateNewMTMoveDocCommon(ByVal baseDocument As Document)
        If baseDocument Is Nothing Then
            Throw New ASException(BaseDocNotExist)
        End If

        Dim DocMTMoveGE As New MTMoveGE(BOS)

        With DocMTMoveGE
            Dim RowID As Integer = 0
            Dim BaseIncomeDoc As MTIncomeGE = CType(baseDocument, MTIncomeGE)
            For Each MTRow As MTIncome.MTIncomeSpecificationRow In CType(BaseIncomeDoc, MTIncome).MTList
                Dim SpecRow As New MTMove.MTMoveSpecificationRow(DocMTMoveGE)
                With SpecRow
                    .MTCode = MTRow.MTCode
                    .MTID = MTRow.MTID
                    .MTName = MTRow.MTName
                    .UnitBrief = MTRow.UnitBrief
                    .UnitFraction = MTRow.UnitFraction
                    .Quantity = MTRow.Quantity
                    .IncomeSyntAcc = MTRow.SyntAcc
                    ' Every row starts with automatic party selection.
                    .PartyMethod = AutoSelection

                    Dim MTCacheRow As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
                    ' A material missing from the cache aborts the whole routine before any window
                    ' opens, and the partly built document is dropped.
                    If MTCacheRow Is Nothing Then Throw New ASException(String.Format(MaterialIDNotExist, .MTID))
                    .ExpenseMethod = MTCacheRow.ExpenseMethod

                    .RowID = RowID
                    RowID += 1
                End With
                .MTList.Add(SpecRow)
            Next
            ' Three rows get RowIDs 0, 1 and 2, and MaxRowId becomes 3.
            .MaxRowId = RowID
            ' The expense storage is the storage recorded on the base income document.
            .StorageExpense = CType(BaseIncomeDoc, MTIncome).Storage
            .Chief = BOS.Params.ChiefAccountantName
        End With

        With GetDocumentWindow(DocMTMoveGE)
            If Not CurrentViewPanel Is Nothing _
                AndAlso TypeOf CurrentViewPanel.InnerGrid.DataContext Is Reports.DocumentsJournalDataView _
                Then .dvpID = CurrentViewPanel.Id
            .Show(False)
        End With
    End Sub


End Module
