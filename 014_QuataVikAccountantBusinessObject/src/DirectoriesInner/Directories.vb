' Builds in-memory lookup lists of coded document types and related items for the business-object
' layer, with each provider overriding FillData and pushing rows through its base class's AddRow.
' DocumentTypesDataProvider chooses which two-digit document codes appear from two inputs: a
' report-type string fixed at construction, and per-user access checks on the server object. The
' same user can therefore see different lists for different reports.
' PrintTemplatesTypesDataProvider lists a fixed set of document codes followed by print-template
' kinds, and can look up a code by its numeric type. VATTypesDataProvider fills four fixed
' code/caption pairs whose captions come from core resources.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
Public Class DocumentTypesDataProvider
    Inherits DocumentTypesPairsDataProvider
    ''' <summary>
    ''' Set from bShowShortName; only its inverse reaches DecodeDocType when rows are built.
    ''' </summary>
    Private MybShowShortName As Boolean
    ''' <summary>
    ''' Selects which blocks of FillData run, by exact string comparison. A value not named anywhere
    ''' in FillData falls into the generic invoice branch and gets 06, 71, 07 and 77, subject to
    ''' access.
    ''' </summary>
    Private mReportType As String
    ''' <summary>
    ''' Consulted only for INVOICES. When set, the invoice codes are suppressed entirely. When
    ''' clear, 07 and 72 are brought in from the INVOICES block.
    ''' </summary>
    Private mIsReceivedTaxInvoice As Boolean
    ''' <summary>
    ''' Consulted only for WGPAYMENTS, where it allows code 58 to be listed.
    ''' </summary>
    Private mIncludeWGPaymentsFromAcc As Boolean

    ''' <summary>
    ''' The optional Booleans default to Nothing, which for Boolean is False, and the report type
    ''' defaults to DOCUMENT. So New(BOS) alone yields the DOCUMENT list with every flag False.
    ''' </summary>
    Friend Sub New(BOS As BusinessObjectsServer, _
    Optional bShowShortName As Boolean = Nothing, _
    Optional sReportType As String = "DOCUMENT", _
    Optional IsReceivedTaxInvoice As Boolean = Nothing, _
    Optional IncludeWGPaymentsFromAcc As Boolean = Nothing)
        MyBase.New(Bos)
        Me.MybShowShortName = bShowShortName
        mReportType = sReportType
        mIsReceivedTaxInvoice = IsReceivedTaxInvoice
        mIncludeWGPaymentsFromAcc = IncludeWGPaymentsFromAcc
    End Sub

    ''' <summary>
    ''' Rows are added in the order the checks run, so the list follows this code rather than the
    ''' numeric order of the codes; for example, 72 precedes 08 in the all-documents block.
    ''' PURCHASEDOC and IBCORRECPONDENT take their own branches. Every other report type passes
    ''' through a series of independent If blocks, each of which adds its group when the type
    ''' matches and UserAccess grants the given source and item. INVOICES with the
    ''' received-tax-invoice flag set matches none of them and gets an empty list.
    ''' </summary>
    Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS As Byte())
        Dim UserAccessSourceId As Short
        ' True for DOCUMENT, MTDOCUMENT and the two check-access types. It drives the full
        ' materials block below. It also keeps 07 out of the generic invoice block, so for these
        ' types 07 is added only once.
        Dim bIsReportTypeAllDocs As Boolean = mReportType.Inlist("ALLDOCUMENT", "DELETEDDOCUMENT", _
                                                                 "DOCUMENT", "MTDOCUMENT")
        ' Set only for ALLDOCUMENT and DELETEDDOCUMENT. Throughout FillData it makes a block run
        ' as if the type were DOCUMENT, FADOCUMENT, WGDOCUMENT or HRDOCUMENT. These two types
        ' therefore collect the union of those groups, including the fixed-asset, wage and HR
        ' codes that DOCUMENT itself never gets.
        Dim bCheckAccess As Boolean = mReportType.Inlist("ALLDOCUMENT", "DELETEDDOCUMENT")

        ' PURCHASEDOC collects codes from sources 1, 3, 4 and 5, each behind its own item. None of
        ' the later blocks run for it. Codes 31 and 32 are added here without the (3, 183) gate
        ' that the fixed-asset block applies.
        If mReportType = "PURCHASEDOC" Then
            If bos.UserAccess(1, 252) Then  'PURXXX92
                AddRowInDocumentTypes("02", DocumentType.ReceivedServiceDoc)
            End If
            If bos.UserAccess(4, 197) Then  'MTXXX08
                AddRowInDocumentTypes("08", DocumentType.MTIncomeDoc)
            End If
            If bos.UserAccess(4, 198) Then  'MTXXX09
                AddRowInDocumentTypes("09", DocumentType.MTOverheadExpDoc)
            End If
            If bos.UserAccess(4, 426) Then 'MTXXX80
                AddRowInDocumentTypes("80", DocumentType.MTImportDeclarationDoc)
            End If
            If bos.UserAccess(4, 345) Then  'MTXXX72
                AddRowInDocumentTypes("72", DocumentType.MTReturnFromCustomerDoc)
            End If
            If bos.UserAccess(5, 202) Then  'QWXXX16
                AddRowInDocumentTypes("16", DocumentType.QWIncomeDoc)
            End If
            If bos.UserAccess(4, 347) Then  'MTXXX25
                AddRowInDocumentTypes("25", DocumentType.MTIncomeRemDoc)
            End If
            If bos.UserAccess(3, 206) Then
                AddRowInDocumentTypes("31", DocumentType.FAPUR_PurchaseDoc)
            End If
            If bos.UserAccess(3, 312) Then
                AddRowInDocumentTypes("32", DocumentType.FAPPP_PurchasePuttingDoc)
            End If
        ElseIf mReportType = "IBCORRECPONDENT" Then
            ' The correspondent list is added with no UserAccess check at all. Unlike the DOCUMENT
            ' path, it includes 58.
            AddRowInDocumentTypes("01", DocumentType.MemOrderDoc)
            AddRowInDocumentTypes("03", DocumentType.PayOrdDoc)
            AddRowInDocumentTypes("04", DocumentType.CashInDoc)
            AddRowInDocumentTypes("05", DocumentType.CashOutDoc)
            AddRowInDocumentTypes("15", DocumentType.CurrencyConversionDoc)
            AddRowInDocumentTypes("58", DocumentType.WG_PaymentsFromAccDoc)
        Else
            ' Codes 01 to 05 go to DOCUMENT and the two check-access types, each behind its own
            ' source-1 item.
            If mReportType = "DOCUMENT" OrElse bCheckAccess Then
                If bos.UserAccess(1, 100) Then  'MEMORDER1
                    AddRowInDocumentTypes("01", DocumentType.MemOrderDoc)
                End If
                If bos.UserAccess(1, 252) Then  'PUR92
                    AddRowInDocumentTypes("02", DocumentType.ReceivedServiceDoc)
                End If
                If bos.UserAccess(1, 193) Then  'CASHBOOKIN1
                    AddRowInDocumentTypes("03", DocumentType.PayOrdDoc)
                End If
                If bos.UserAccess(1, 194) Then  'CASHBOOKIN2
                    AddRowInDocumentTypes("04", DocumentType.CashInDoc)
                End If
                If bos.UserAccess(1, 195) Then  'CASHBOOKOUT
                    AddRowInDocumentTypes("05", DocumentType.CashOutDoc)
                End If
            ElseIf mReportType = "SENTINVOICESFORPAYMENT" Then
                ' Code 77 passes if either source 1 or source 4 grants item 411.
                ' SENTINVOICESFORPAYMENT gets nothing else, because the generic invoice branch
                ' excludes it at its inner step.
                If bos.UserAccess(1, 411) OrElse bos.UserAccess(4, 411) Then
                    AddRowInDocumentTypes("77", DocumentType.InvoiceForPayDoc) 'InvoiceForPay
                End If
            End If
            ' MTBASEDOCS, CASHINDOCS and CASHOUTDOCS each get exactly one code, with no access
            ' check. The final ElseIf sends every other type, apart from the excluded fixed-asset,
            ' QW, HR and wage types, into the invoice logic.
            If mReportType = "MTBASEDOCS" Then
                AddRowInDocumentTypes("08", DocumentType.MTIncomeDoc)   'MTXXX08
            ElseIf mReportType = "CASHINDOCS" Then
                AddRowInDocumentTypes("04", DocumentType.CashInDoc)
            ElseIf mReportType = "CASHOUTDOCS" Then
                AddRowInDocumentTypes("05", DocumentType.CashOutDoc)
            ElseIf mReportType <> "FADOCUMENT" AndAlso _
            mReportType <> "FASYSAMORTDOCUMENT" AndAlso _
            mReportType <> "QWDOCUMENT" AndAlso _
            mReportType <> "HRDOCUMENT" AndAlso _
            mReportType <> "WGDOCUMENT" AndAlso _
            mReportType <> "WGPAYMENTS" Then
                ' Fails only for INVOICES with the received-tax-invoice flag set; every other type
                ' that reaches this point passes.
                If Not mIsReceivedTaxInvoice OrElse mReportType <> "INVOICES" Then
                    ' TRANSPORTATIONDOCS gets only 11 from this branch.
                    If mReportType = "TRANSPORTATIONDOCS" Then
                        If bos.UserAccess(4, 201) Then 'MTXXX11
                            AddRowInDocumentTypes("11", DocumentType.MTMoveDoc)
                        End If
                    ElseIf mReportType = "ONLYINVOICES" Then
                        ' ONLYINVOICES checks source 4 for both 06 and 07, and unlike the generic
                        ' branch adds neither 71 nor 77.
                        UserAccessSourceId = 4
                        If bos.UserAccess(UserAccessSourceId, 200) Then 'MTXXX06
                            AddRowInDocumentTypes("06", DocumentType.MTInvoiceDoc)
                        End If
                        If bos.UserAccess(UserAccessSourceId, 259) Then 'TRAD_RETAILXXX07
                            AddRowInDocumentTypes("07", DocumentType.MTInvoiceRetailDoc)
                        End If
                    ElseIf mReportType <> "PURCHASEORDERS" AndAlso _
                    mReportType <> "SENTINVOICESFORPAYMENT" AndAlso _
                    mReportType <> "RECONCILIATIONSTATEMENTS" AndAlso _
                    mReportType <> "RECEIVEDTAXINVOICES" Then
                        ' 06 and 71 share one check, so they always appear together.
                        If bos.UserAccess(1, 200) OrElse bos.UserAccess(4, 200) Then 'MTXXX06
                            AddRowInDocumentTypes("06", DocumentType.MTInvoiceDoc)
                            AddRowInDocumentTypes("71", DocumentType.MTInvoiceUnitGEDoc)
                        End If
                        ' Worked case: for INVOICES without the flag, this outer test passes but
                        ' the inner one fails, leaving 07 to the INVOICES block further down. For
                        ' DOCUMENT the outer test fails and the all-documents block adds 07
                        ' instead. Either way 07 is listed once. For any other type reaching here,
                        ' 07 is added now.
                        If Not bIsReportTypeAllDocs Then
                            If mReportType <> "INVOICES" OrElse mIsReceivedTaxInvoice Then
                                If bos.UserAccess(4, 259) Then
                                    AddRowInDocumentTypes("07", DocumentType.MTInvoiceRetailDoc)
                                End If
                            End If
                        End If
                        ' INVOICES gets no 77. Other types reaching this point, including DOCUMENT
                        ' and MTDOCUMENT, get it when source 1 or 4 grants item 411.
                        If mReportType <> "INVOICES" Then
                            If bos.UserAccess(1, 411) OrElse bos.UserAccess(4, 411) Then
                                AddRowInDocumentTypes("77", DocumentType.InvoiceForPayDoc)
                            End If
                        End If
                    End If
                End If
            End If

            ' Materials codes for the four broad types, each behind its own source-4 item.
            ' MTDOCUMENT reaches this block, the generic invoice block, the code-17 block and the
            ' code-25 block, but none of the blocks keyed on DOCUMENT.
            If bIsReportTypeAllDocs Then
                If bos.UserAccess(4, 259) Then  'TRAD_RETAILXXX07
                    AddRowInDocumentTypes("07", DocumentType.MTInvoiceRetailDoc)
                End If
                If bos.UserAccess(4, 345) Then  'MTXXX72
                    AddRowInDocumentTypes("72", DocumentType.MTReturnFromCustomerDoc)
                End If
                If bos.UserAccess(4, 197) Then  'MTXXX08
                    AddRowInDocumentTypes("08", DocumentType.MTIncomeDoc)
                End If
                If bos.UserAccess(4, 346) Then  'MTXXX73
                    AddRowInDocumentTypes("73", DocumentType.MTReturnToSupplierDoc)
                End If
                If bos.UserAccess(4, 198) Then  'MTXXX09
                    AddRowInDocumentTypes("09", DocumentType.MTOverheadExpDoc)
                End If
                If bos.UserAccess(4, 426) Then 'MTXXX80
                    AddRowInDocumentTypes("80", DocumentType.MTImportDeclarationDoc)
                End If
                If bos.UserAccess(4, 199) Then  'MTXXX10
                    AddRowInDocumentTypes("10", DocumentType.MTExpenseDoc)
                End If
                If bos.UserAccess(4, 201) Then  'MTXXX11
                    AddRowInDocumentTypes("11", DocumentType.MTMoveDoc)
                End If
                If bos.UserAccess(4, 251) Then  'MTXXX12
                    AddRowInDocumentTypes("12", DocumentType.MTComplectationDoc)
                End If
                If bos.UserAccess(4, 416) Then  'MTXXX78
                    AddRowInDocumentTypes("78", DocumentType.MTDeComplectationDoc)
                End If
                If bos.UserAccess(4, 249) Then  'MTXXX13
                    AddRowInDocumentTypes("13", DocumentType.MTStockTakingDoc)
                End If
                If bos.UserAccess(4, 104) Then  'MTXXX14
                    AddRowInDocumentTypes("14", DocumentType.MTRevaluationDoc)
                End If
                If bos.UserAccess(4, 427) Then  'MTXXX81
                    AddRowInDocumentTypes("81", DocumentType.MTVATCorrectionDoc)
                End If
            End If
            ' Taken by DOCUMENT and the two check-access types, but not by MTDOCUMENT.
            If mReportType = "DOCUMENT" OrElse bCheckAccess Then
                If bos.UserAccess(1, 196) Then  'CURRENCYCONVERT
                    AddRowInDocumentTypes("15", DocumentType.CurrencyConversionDoc)
                End If
                If bos.UserAccess(1, 419) Then
                    AddRowInDocumentTypes("79", DocumentType.ReconciliationDoc)
                End If
            End If
            ' QWDOCUMENT shares the 16, 18, 19 and 26 checks with DOCUMENT, all against source 5.
            If mReportType = "DOCUMENT" OrElse bCheckAccess OrElse mReportType = "QWDOCUMENT" Then
                If bos.UserAccess(5, 202) Then  'QWXXX16
                    AddRowInDocumentTypes("16", DocumentType.QWIncomeDoc)
                End If
            End If
            ' Code 17 is checked as item 203 in source 5 for DOCUMENT, QWDOCUMENT and the
            ' check-access types. For MTDOCUMENT, source 4 is used instead, so the test becomes
            ' (4, 203).
            If bIsReportTypeAllDocs OrElse mReportType = "QWDOCUMENT" Then
                UserAccessSourceId = 5
                ' Only MTDOCUMENT switches the source; every other type reaching this block keeps
                ' source 5.
                If mReportType = "MTDOCUMENT" Then
                    UserAccessSourceId = 4
                End If
                If bos.UserAccess(UserAccessSourceId, 203) Then    'QWXXX17
                    AddRowInDocumentTypes("17", DocumentType.QWExploitDoc)
                End If
            End If
            If mReportType = "DOCUMENT" OrElse bCheckAccess OrElse mReportType = "QWDOCUMENT" Then
                If bos.UserAccess(5, 204) Then  'QWXXX18
                    AddRowInDocumentTypes("18", DocumentType.QWMoveDoc)
                End If
                If bos.UserAccess(5, 205) Then  'QWXXX19
                    AddRowInDocumentTypes("19", DocumentType.QWOffDoc)
                End If
            End If
            If mReportType = "DOCUMENT" OrElse bCheckAccess Then
                If bos.UserAccess(1, 102) Then  'XXXRECALC1
                    AddRowInDocumentTypes("22", DocumentType.SyntAccRevaluationDoc)
                End If
                If bos.UserAccess(1, 103) Then  'XXXRECALC2
                    AddRowInDocumentTypes("23", DocumentType.PartnerRevaluationDoc)
                End If
                If bos.UserAccess(1, 306) Then  'XXXRECALC4
                    AddRowInDocumentTypes("24", DocumentType.SyntAccPartGroupRevaluationDoc)
                End If
            End If
            ' 25 goes to the four broad types, but from its own block after the revaluation codes.
            ' It therefore lands later in the list than the other materials codes.
            If bIsReportTypeAllDocs Then
                If bos.UserAccess(4, 347) Then  'MTXXX25
                    AddRowInDocumentTypes("25", DocumentType.MTIncomeRemDoc)
                End If
            End If
            If mReportType = "DOCUMENT" OrElse bCheckAccess OrElse mReportType = "QWDOCUMENT" Then
                If bos.UserAccess(5, 348) Then  'QWXXX26
                    AddRowInDocumentTypes("26", DocumentType.QWIncomeRemDoc)
                End If
            End If
            ' Completes the INVOICES case without the flag: subject to access, it ends with 06 and
            ' 71 from the generic branch, then 07 and 72 from here.
            If mReportType = "INVOICES" AndAlso Not mIsReceivedTaxInvoice Then
                If bos.UserAccess(4, 259) Then  'TRAD_RETAILXXX07
                    AddRowInDocumentTypes("07", DocumentType.MTInvoiceRetailDoc)
                End If
                If bos.UserAccess(4, 345) Then  'MTXXX72
                    AddRowInDocumentTypes("72", DocumentType.MTReturnFromCustomerDoc)
                End If
            End If
            ' Received tax invoices list 08 before 02, each behind its own check. No other block
            ' adds anything for this type, because the generic invoice branch excludes it.
            If mReportType = "RECEIVEDTAXINVOICES" Then
                If bos.UserAccess(4, 197) Then 'MTXXX08
                    AddRowInDocumentTypes("08", DocumentType.MTIncomeDoc)
                End If
                If bos.UserAccess(1, 252) Then 'PURXXX92
                    AddRowInDocumentTypes("02", DocumentType.ReceivedServiceDoc)
                End If
            End If
            ' FADOCUMENT and the two check-access types share this block.
            If mReportType = "FADOCUMENT" OrElse bCheckAccess Then
                ' (3, 183) gates the whole fixed-asset group. Without it, none of 31 to 43 appear,
                ' even when the individual items are granted.
                If bos.UserAccess(3, 183) Then
                    If bos.UserAccess(3, 206) Then
                        AddRowInDocumentTypes("31", DocumentType.FAPUR_PurchaseDoc)
                    End If
                    If bos.UserAccess(3, 312) Then
                        AddRowInDocumentTypes("32", DocumentType.FAPPP_PurchasePuttingDoc)
                    End If
                    If bos.UserAccess(3, 207) Then
                        AddRowInDocumentTypes("33", DocumentType.FAPIO_PuttingIntoOperationDoc)
                    End If
                    If bos.UserAccess(3, 208) Then
                        AddRowInDocumentTypes("34", DocumentType.FAAMT_AmortisationDoc)
                    End If
                    If bos.UserAccess(3, 209) Then
                        AddRowInDocumentTypes("35", DocumentType.FAMOV_MovementDoc)
                    End If
                    If bos.UserAccess(3, 210) Then
                        AddRowInDocumentTypes("36", DocumentType.FATMP_TemporaryDemountingDoc)
                    End If
                    If bos.UserAccess(3, 211) Then
                        AddRowInDocumentTypes("37", DocumentType.FARIO_ReturnInOperationDoc)
                    End If
                    If bos.UserAccess(3, 212) Then
                        AddRowInDocumentTypes("38", DocumentType.FAREC_ReconstructionDoc)
                    End If
                    If bos.UserAccess(3, 213) Then
                        AddRowInDocumentTypes("39", DocumentType.FARVL_RevaluationDoc)
                    End If
                    If bos.UserAccess(3, 214) Then
                        AddRowInDocumentTypes("40", DocumentType.FAPRT_PartialLiquidationDoc)
                    End If
                    If bos.UserAccess(3, 313) Then
                        AddRowInDocumentTypes("41", DocumentType.FASTR_StartDateDoc)
                    End If
                    If bos.UserAccess(3, 215) Then
                        AddRowInDocumentTypes("42", DocumentType.FAOFF_WriteOffDoc)
                    End If
                    If bos.UserAccess(3, 248) Then
                        AddRowInDocumentTypes("43", DocumentType.FAStockTakingDoc)
                    End If
                End If
            End If
            ' WGDOCUMENT and the two check-access types share this block.
            If mReportType = "WGDOCUMENT" OrElse bCheckAccess Then
                ' Same pattern as the fixed-asset group: (2, 317) must pass before any individual
                ' wage item is tried.
                If bos.UserAccess(2, 317) Then
                    If bos.UserAccess(2, 222) Then
                        AddRowInDocumentTypes("51", DocumentType.WG_ConstFeeHoldDoc)
                    End If
                    If bos.UserAccess(2, 223) Then
                        AddRowInDocumentTypes("52", DocumentType.WG_AutoFeeHoldDoc)
                    End If
                    If bos.UserAccess(2, 253) Then
                        AddRowInDocumentTypes("54", DocumentType.WG_SocBenefitCalcDoc)
                    End If
                    If bos.UserAccess(2, 255) Then
                        AddRowInDocumentTypes("56", DocumentType.WG_AbsencesDoc)
                    End If
                    If bos.UserAccess(2, 225) Then
                        AddRowInDocumentTypes("57", DocumentType.WG_PaymentDoc)
                    End If
                    If bos.UserAccess(2, 321) Then
                        AddRowInDocumentTypes("58", DocumentType.WG_PaymentsFromAccDoc)
                    End If
                    If bos.UserAccess(2, 229) Then
                        AddRowInDocumentTypes("59", DocumentType.WG_SyntEntriesDoc)
                    End If
                End If
            End If
            ' WGPAYMENTS lists 57, and 58 only when the constructor flag is set, both behind the
            ' same (2, 317) gate.
            If mReportType = "WGPAYMENTS" Then
                If bos.UserAccess(2, 317) Then
                    If bos.UserAccess(2, 225) Then
                        AddRowInDocumentTypes("57", DocumentType.WG_PaymentDoc) 'expense
                    End If

                    If mIncludeWGPaymentsFromAcc AndAlso bos.UserAccess(2, 321) Then
                        AddRowInDocumentTypes("58", DocumentType.WG_PaymentsFromAccDoc)  'income
                    End If
                End If
            End If
            ' A single item, (2, 430), unlocks 50, 90, 91 and 92 together.
            If bCheckAccess OrElse mReportType = "HRDOCUMENT" Then
                If bos.UserAccess(2, 430) Then
                    AddRowInDocumentTypes("50", DocumentType.WG_AffirmWages)
                    AddRowInDocumentTypes("90", DocumentType.HR_InOrderDoc)
                    AddRowInDocumentTypes("91", DocumentType.HR_TransferOrderDoc)
                    AddRowInDocumentTypes("92", DocumentType.HR_OffOrderDoc)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one row per code. The description comes from DecodeDocType with the inverse of the
    ''' short-name flag, so bShowShortName True passes False, and False passes True.
    ''' </summary>
    Private Sub AddRowInDocumentTypes(TypeCode As String, DocType As DocumentType)
        Dim r As New DocumentTypesRow
        r.fCode = TypeCode
        r.fType = DocType
        r.fComment = DecodeDocType(DocType, Not MybShowShortName)
        AddRow(r)
    End Sub
End Class


''' <summary>
''' Lists every document code with no access check, then appends print-template kinds to the same
''' Rows. GetTemplateTypeCode searches those Rows.
''' </summary>
Public Class PrintTemplatesTypesDataProvider
    Inherits PrintTemplatesDataProvider
    Friend Sub New(BOS As BusinessObjectsServer)
        MyBase.New(bos)
    End Sub

    Protected Overrides Sub FillData(callback As RowProcessedCallback,
                                     ByRef TS As Byte())

        ' Document rows go in first, in this fixed order, so they precede every template row in
        ' Rows.
        AddRowInDocumentTypes("01", DocumentType.MemOrderDoc)
        AddRowInDocumentTypes("02", DocumentType.ReceivedServiceDoc)
        AddRowInDocumentTypes("03", DocumentType.PayOrdDoc)
        AddRowInDocumentTypes("04", DocumentType.CashInDoc)
        AddRowInDocumentTypes("05", DocumentType.CashOutDoc)
        AddRowInDocumentTypes("06", DocumentType.MTInvoiceDoc)
        AddRowInDocumentTypes("07", DocumentType.MTInvoiceRetailDoc)
        AddRowInDocumentTypes("71", DocumentType.MTInvoiceUnitGEDoc)
        AddRowInDocumentTypes("72", DocumentType.MTReturnFromCustomerDoc)
        AddRowInDocumentTypes("73", DocumentType.MTReturnToSupplierDoc)
        AddRowInDocumentTypes("77", DocumentType.InvoiceForPayDoc)
        AddRowInDocumentTypes("08", DocumentType.MTIncomeDoc)
        AddRowInDocumentTypes("09", DocumentType.MTOverheadExpDoc)
        AddRowInDocumentTypes("10", DocumentType.MTExpenseDoc)
        AddRowInDocumentTypes("11", DocumentType.MTMoveDoc)
        AddRowInDocumentTypes("12", DocumentType.MTComplectationDoc)
        AddRowInDocumentTypes("78", DocumentType.MTDeComplectationDoc)
        AddRowInDocumentTypes("13", DocumentType.MTStockTakingDoc)
        AddRowInDocumentTypes("14", DocumentType.MTRevaluationDoc)
        AddRowInDocumentTypes("81", DocumentType.MTVATCorrectionDoc)
        AddRowInDocumentTypes("15", DocumentType.CurrencyConversionDoc)
        AddRowInDocumentTypes("16", DocumentType.QWIncomeDoc)
        AddRowInDocumentTypes("17", DocumentType.QWExploitDoc)
        AddRowInDocumentTypes("18", DocumentType.QWMoveDoc)
        AddRowInDocumentTypes("19", DocumentType.QWOffDoc)
        AddRowInDocumentTypes("22", DocumentType.SyntAccRevaluationDoc)
        AddRowInDocumentTypes("23", DocumentType.PartnerRevaluationDoc)
        AddRowInDocumentTypes("24", DocumentType.SyntAccPartGroupRevaluationDoc)
        AddRowInDocumentTypes("79", DocumentType.ReconciliationDoc)
        AddRowInDocumentTypes("31", DocumentType.FAPUR_PurchaseDoc)
        AddRowInDocumentTypes("32", DocumentType.FAPPP_PurchasePuttingDoc)
        AddRowInDocumentTypes("33", DocumentType.FAPIO_PuttingIntoOperationDoc)
        AddRowInDocumentTypes("34", DocumentType.FAAMT_AmortisationDoc)
        AddRowInDocumentTypes("35", DocumentType.FAMOV_MovementDoc)
        AddRowInDocumentTypes("36", DocumentType.FATMP_TemporaryDemountingDoc)
        AddRowInDocumentTypes("37", DocumentType.FARIO_ReturnInOperationDoc)
        AddRowInDocumentTypes("38", DocumentType.FAREC_ReconstructionDoc)
        AddRowInDocumentTypes("39", DocumentType.FARVL_RevaluationDoc)
        AddRowInDocumentTypes("40", DocumentType.FAPRT_PartialLiquidationDoc)
        AddRowInDocumentTypes("41", DocumentType.FASTR_StartDateDoc)
        AddRowInDocumentTypes("42", DocumentType.FAOFF_WriteOffDoc)
        AddRowInDocumentTypes("43", DocumentType.FAStockTakingDoc)
        AddRowInDocumentTypes("54", DocumentType.WG_SocBenefitCalcDoc)
        AddRowInDocumentTypes("57", DocumentType.WG_PaymentDoc)
        AddRowInDocumentTypes("58", DocumentType.WG_PaymentsFromAccDoc)
        AddRowInDocumentTypes("52", DocumentType.WG_AutoFeeHoldDoc)
        AddRowInDocumentTypes("90", DocumentType.HR_InOrderDoc)
        AddRowInDocumentTypes("91", DocumentType.HR_TransferOrderDoc)
        AddRowInDocumentTypes("92", DocumentType.HR_OffOrderDoc)

        'templates types
        AddRowInTemplatesTypes(CStr(CByte(105)), 105, QuataVik.Accountant.BusinessObjects.Resources.Resources.ShowTemplatesCaption5)
        ' Each template code is the decimal text of its byte, so CStr(CByte(122)) gives "122" with
        ' type 122. The template rows are added in the order 105, 122, 124, 123, 100, 126, 140.
        AddRowInTemplatesTypes(CStr(CByte(122)), 122, QuataVik.Accountant.BusinessObjects.Resources.Resources.Form02)
        AddRowInTemplatesTypes(CStr(CByte(124)), 124, QuataVik.Accountant.BusinessObjects.Resources.Resources.Form04)
        AddRowInTemplatesTypes(CStr(CByte(123)), 123, QuataVik.Accountant.BusinessObjects.Resources.Resources.Form03)
        AddRowInTemplatesTypes(CStr(CByte(100)), 100, QuataVik.Accountant.BusinessObjects.Resources.Resources.FinacialReport1)
        AddRowInTemplatesTypes(CStr(CByte(126)), 126, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgIncomeTaxReport)

        'Տվյալ պահին միայն 1 ձև կա նման տեղա դրարձված - մարդործիքպաշարի սոցաջակցարար վճարի կազմման անհատական թերթիկը
        'Տակի AddRowInTemplatesTypes-ը ավելացված է եթե ուրիշ ձևեր ավելցվեն նոր տեսակի սրա տակ` կարգավորելու համար
        AddRowInTemplatesTypes(CStr(CByte(140)), 140, QuataVik.Accountant.BusinessObjects.Resources.Resources.EmplPersonalPaper)

    End Sub

    Private Sub AddRowInDocumentTypes(TypeCode As String, DocType As DocumentType)
        Dim r As New PrintTemplatesTypesRow
        r.fCode = TypeCode
        r.fType = DocType
        ' Always passes True to DecodeDocType, whereas the other provider's argument depends on
        ' its flag.
        r.fComment = DecodeDocType(DocType, True)
        AddRow(r)
    End Sub

    ''' <summary>
    ''' The caption is stored exactly as given from resources, not decoded. The byte type goes into
    ''' the same fType field that document rows fill with a DocumentType.
    ''' </summary>
    Private Sub AddRowInTemplatesTypes(TypeCode As String, TemplateType As Byte, Comment As String)
        Dim r As New PrintTemplatesTypesRow
        r.fCode = TypeCode
        r.fType = TemplateType
        r.fComment = Comment
        AddRow(r)
    End Sub

    ''' <summary>
    ''' Returns the code of the first row, in fill order, whose fType equals Type, or an empty
    ''' string when no row matches.
    ''' </summary>
    Public Function GetTemplateTypeCode(Type As Byte) As String
        ' Scans every row, document rows first. A document row whose numeric fType equals Type
        ' would therefore be returned ahead of a template row.
        Dim row = From row_l In Rows
                  Where row_l.fType = Type
                  Select row_l.fCode

        ' Count is an Integer used as a Boolean, so any match counts as True. Count and row(0)
        ' each run the query again, and row(0) yields its first element.
        If row.Count Then
            Return row(0)
        Else
            Return ""
        End If
    End Function
End Class

''' <summary>
''' Four fixed entries, coded "1" to "4" in that order, with captions from the core resources and no
''' access checks.
''' </summary>
Public Class VATTypesDataProvider
    Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider
    Friend Sub New(BOS As BusinessObjectsServer)
        MyBase.New(bos)
    End Sub

    ''' <summary>
    ''' r is reassigned to a new row before each entry, so the four AddRow calls receive four
    ''' separate objects.
    ''' </summary>
    Protected Overrides Sub FillData(callback As RowProcessedCallback,
                                     ByRef TS As Byte())
        Dim r As New QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow
        r.Code = "1"
        r.Caption = QuataVik.Core.Resources.CostWithVAT
        AddRow(r)

        r = New QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow
        r.Code = "2"
        r.Caption = QuataVik.Core.Resources.CostWithInVAT
        AddRow(r)

        r = New QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow
        r.Code = "3"
        r.Caption = QuataVik.Core.Resources.CostWithoutVAT
        AddRow(r)
        r = New QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow
        r.Code = "4"
        r.Caption = QuataVik.Core.Resources.CostZeroVAT
        AddRow(r)
    End Sub

End Class


End Namespace
