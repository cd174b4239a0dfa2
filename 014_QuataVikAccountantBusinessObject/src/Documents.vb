''' <summary>
''' Numbers document types, document states, a directory kind and a description mode. DocumentType
''' is a Byte whose values are set one by one and do not follow declaration order:
''' MTInvoiceRetailDoc is 20, while MTReturnFromCustomerDoc two lines below it is 72. A new member
''' therefore needs an unused value within 0 to 255.
''' </summary>
Public Enum DocumentType As Byte
    ' AC
    MemOrderDoc = 1
    PayOrdDoc = 2
    CashInDoc = 3
    CashOutDoc = 4

    ' MT
    MTInvoiceDoc = 5
    MTInvoiceRetailDoc = 20
    MTReturnFromCustomerDoc = 72
    MTReturnToSupplierDoc = 73
    MTIncomeDoc = 6
    MTIncomeRemDoc = 74
    MTImportDeclarationDoc = 80
    MTExpenseDoc = 7
    MTMoveDoc = 8
    CurrencyConversionDoc = 9
    QWIncomeDoc = 10
    QWIncomeRemDoc = 75
    QWExploitDoc = 11
    QWMoveDoc = 12
    QWOffDoc = 13
    MTRevaluationDoc = 14
    MTVATCorrectionDoc = 81
    MTOverheadExpDoc = 15
    MTStockTakingDoc = 16
    MTComplectationDoc = 17
    MTDeComplectationDoc = 78
    FAStockTakingDoc = 18
    ReceivedServiceDoc = 19

    ' AC
    SyntAccRevaluationDoc = 23
    PartnerRevaluationDoc = 24
    SyntAccPartGroupRevaluationDoc = 25
    ReconciliationDoc = 79
    InvoiceForPayDoc = 77

    ' FA
    FAPUR_PurchaseDoc = 31
    FAPPP_PurchasePuttingDoc = 32
    FAPIO_PuttingIntoOperationDoc = 33
    FAAMT_AmortisationDoc = 34
    FAMOV_MovementDoc = 35
    FATMP_TemporaryDemountingDoc = 36
    FARIO_ReturnInOperationDoc = 37
    FAREC_ReconstructionDoc = 38
    FARVL_RevaluationDoc = 39
    FAPRT_PartialLiquidationDoc = 40
    FASTR_StartDateDoc = 41
    FAOFF_WriteOffDoc = 42

    ' WG
    WG_ConstFeeHoldDoc = 51
    WG_AutoFeeHoldDoc = 52
    WG_VacationCalcDoc = 53
    WG_SocBenefitCalcDoc = 54
    WG_VacCompensationDoc = 55
    WG_AbsencesDoc = 56
    WG_PaymentDoc = 57
    WG_PaymentsFromAccDoc = 58
    WG_SyntEntriesDoc = 59

    MTInvoiceUnitGEDoc = 71

    ' HR
    HR_InOrderDoc = 90
    HR_TransferOrderDoc = 91
    HR_OffOrderDoc = 92
    ''' <summary>
    ''' Listed under HR but numbered 50, just below the WG block that starts at 51.
    ''' </summary>
    WG_AffirmWages = 50    ' " Doc:Affirm Wages"

End Enum

''' <summary>
''' The fDOCSTATE of a stored document: 1 draft, 2 saved, 99 deleted (the numbers of QuataVik.Core.DocumentStates).
''' </summary>
Public Enum DocumentState As Byte
    Draft = 1
    Saved = 2
    Deleted = 99
End Enum

''' <summary>
''' COA's 150 equals NavigationBarCommands.ChartOfAccounts.
''' </summary>
Public Enum DirectoryType As Byte
    COA = 150
End Enum

''' <summary>
''' With Flags the values act as bits, so ChangeDayOrderNumber (3) is TypeDateNum (1) Or DateNum
''' (2). TypeNum is 0, the empty combination, so a HasFlag test for TypeNum is true for every value.
''' </summary>
<Flags()>
Public Enum DocumentDescriptionMode
    TypeNum = 0
    TypeDateNum = 1
    DateNum = 2
    ChangeDayOrderNumber = 3
End Enum
