''' <summary>
''' Numbers the navigation bar commands as Short values. Each value is set explicitly, so
''' declaration order carries no meaning and moving a line changes nothing. Values 7 to 62 are
''' area-level entries such as AccDocuments or WGReports. Values from 100 into the 400s are single
''' documents, journals, reports and directories, and 2000 to 2042 are inner directories and wage
''' assistant steps. These numbers are independent of DocumentType even where the names match.
''' </summary>
Public Enum NavigationBarCommands As Short

    ''' <summary>
    ''' As 0 it is also the value of any unassigned variable of this type, so it stands for no
    ''' command chosen.
    ''' </summary>
    None = 0

    ''' <summary>
    ''' AccAnalyticsReports is 56 though it is listed with 7 to 12; a member's number comes only
    ''' from its own assignment, so adding a line never shifts the others.
    ''' </summary>
    AccDocuments = 7
    AccDocRevaluations = 8
    AccJournals = 9
    AccOperations = 10
    AccReports = 11
    AccPartnersReports = 12
    AccAnalyticsReports = 56

    AccInstallTime = 13

    AccDirectories = 14

    FinacialReports = 15
    AnalysisReports = 16

    MTDocuments = 17
    MTSubDocuments = 39
    MTJournals = 18
    MTOperations = 19
    MTReports = 20
    MTDirectories = 21

    QWDocuments = 22
    QWJournals = 23
    QWReports = 24
    QWDirectories = 25

    WGDocuments = 26
    WGJournals = 27
    WGOperations = 28
    WGReports = 29
    WGDirectories = 30
    ''' <summary>
    ''' WGHRDocuments and HRReports take 60 and 61, not the next number after WGDirectories at 30.
    ''' </summary>
    WGHRDocuments = 60
    HRReports = 61

    ''' <summary>
    ''' Fixed-asset area values 31 to 35 continue the run after the wage area's 26 to 30.
    ''' </summary>
    FADocuments = 31
    FAJournals = 32
    FAOperations = 33
    FAReports = 34
    FADirectories = 35

    ' Bank
    BankJournals = 36
    BankOperations = 37
    BankDirectories = 38

    ' Administrator
    Users = 40
    Backups = 41
    Databases = 42
    Templates = 43
    CheckIntegrity = 44
    DatabaseConnections = 45
    Archive = 46
    ImportBKDB = 47
    ExportReports = 48
    ImportData = 49
    ExportData = 50
    DebugCalls = 51
    ImportDataFromASTrade = 52
    DeletedDocumentsJournal = 55
    DocLogs = 59
    DatabaseLog = 62

    ' Extensions
    Extensions = 420
    ImportExtensions = 421
    DocumentsExtensions = 422
    DataViewsExtensions = 423
    TreesDefinitions = 424
    UserScriptsDefinitions = 465
    MakeAssemblyFromExtensions = 425
    b2bJournals = 57
    b2bDirectories = 58

    'EBNavigators'
    MemorialOrder = 100
    BoughtServices = 252
    PaymentOrder = 193
    CashInputOrder = 194
    CashOutputOrder = 195
    CurrencyConversion = 196
    ReconcilationStatementDoc = 419
    SyntAccRevaluation = 102
    PartnerRevaluation = 103
    SyntAccGroupRevaluation = 306
    PartnersGroupRevaluation = 307
    AnalyticGroupRevaluation = 410
    AccountsNetting = 258
    CloseAccountsBalances = 261
    ClosingOfPartners = 262
    ClosingOfAnalytics = 408
    AssignTaxInvNums = 270
    ImportTaxInvoice = 271
    ImportWayBills = 326
    ImportReceivedWayBills = 328
    ImportReceivedInvoices = 354

    Like4_1DocumentsJournal = 109
    WrittenOffInvoicesJournal = 267
    WrittenOffInvoicesForPay = 355
    PurchaseDocumentsJournal = 318
    AllDocumentsJournal = 311
    PurchaseOrdersDocsJournal = 352
    PriceList = 464

    OrganizationData = 340
    SyntheticAccountsRemains = 106
    SyntheticAccountsTurnOvers = 107
    TAccount = 105
    TransactionsJournal = 108
    DraftEntriesJournal = 303
    RepTemplates = 101

    RecServOrMTIncomeJournal = 338

    PartnersRemains = 118
    PartnersTurnOvers = 119
    PartnerTAccount = 117
    PartnersTransactionsJournal = 120
    PartnersDraftEntriesJournal = 302

    ''' <summary>
    ''' Analytic remains and turnovers use 404 to 407, and their TAccount entries use 428 and 429.
    ''' </summary>
    Analytic1TAccount = 428
    Analytic1Remains = 404
    Analytic1TurnOvers = 405
    Analytic2TAccount = 429
    Analytic2Remains = 406
    Analytic2TurnOvers = 407

    BalancePrintForm = 121
    FinForm02 = 122
    FinForm03 = 123
    FinForm04 = 124
    FinForm05 = 125
    AAHPrintForm = 126
    FinInvList = 244
    BudgetRep_H4 = 127
    BudgetRep_H2 = 132
    DashBoardWindow1 = 331
    SalesAnalysisReport1 = 332
    SalesAnalysisBestSellersReport = 333
    AnalysisDebtorsCreditorsRems = 334
    CashBankAnalysisReport = 335

    '------------------------------------
    SyntheticAccountsInitialRems = 115
    AnalyticsInitialRems = 116

    ''' <summary>
    ''' 150 is also the value of DirectoryType.COA, so the two agree when compared by number.
    ''' </summary>
    ChartOfAccounts = 150
    Partners = 151
    PartGroups = 162
    PartnerAccountsInBank = 265    ' EditPartnerBankAccounts'
    AnalyticGroups1 = 402
    AnalyticGroups2 = 403

    Services = 153
    ServPriceList = 301
    Currencies = 158
    ExchangeRates = 154
    Banks = 155
    AccountInBanks = 156
    Cashes = 308
    StandartComments = 157

    Patterns = 166
    Formulas = 167
    AccCorrs = 238

    Invoice = 200
    InvoiceRetail = 259
    MTReturnFromCustomer = 345
    MTReturnToSupplier = 346
    MTIncome = 197
    MTIncomeRem = 347
    MTOverheadExp = 198

    MTImportDeclaration = 426
    MTExpense = 199
    MTMove = 201
    MTRevaluation = 104
    MTComplectation = 251
    MTDecomplectation = 416
    MTStockTaking = 249
    InvoiceForPay = 411
    ''' <summary>
    ''' MTVATCorrectionDoc is 427 here but 81 in DocumentType: same name, different number.
    ''' </summary>
    MTVATCorrectionDoc = 427

    AssignAccDocInvNums = 327
    MTDocumentsJournal = 232
    TransportationDocumentsJournal = 325
    MTAvailability = 131
    MTTurnOvers = 130
    MTTAccount = 129
    MTOperationsJournal = 128
    MTAnalyticSyntheticCheck = 256

    SalesJournal = 310
    MTCostCalculation = 324
    MTStockTakingRep = 278
    Materials = 152
    ImportFromUnitedProducts = 436
    MaterGrps = 161
    CPAClassifications = 350
    MTPriceList = 304
    MTComplectsParts = 250
    PartnersMT = 344
    Complects = 305
    Storages = 159

    QWIncome = 202
    QWIncomeRem = 348
    QWExploit = 203
    QWMove = 204
    QWOff = 205

    FAStructDepartmentsQW = 163

    QWDocumentsJournal = 137
    QWOperationsJournal = 134
    QWTurnOvers = 135
    QWAvailability = 136

    ''' <summary>
    ''' Wage document values are not consecutive: 222, 223, 253, 255, 225 and 229, with
    ''' WG_CalcSalary taking 224 further down.
    ''' </summary>
    WG_ConstFeeHold = 222
    WG_AutoFeeHold = 223
    WG_InsBenefit = 253
    WG_Absences = 255
    WG_Payments = 225
    WG_SyntEntries = 229

    WG_InitialData = 320
    WG_PaymentsFromAcc = 321

    'HR_Orders
    HR_InOrder = 430
    HR_TransferOrder = 431
    HR_OffOrder = 432
    WG_OperAffirmWages = 220    ' " Doc:Affirm Wages"
    ''' <summary>
    ''' WG_AffirmWages is 433 here and WG_OperAffirmWages is 220, while DocumentType.WG_AffirmWages
    ''' is 50, so none of the three numbers match.
    ''' </summary>
    WG_AffirmWages = 433
    HR_OperationsJournal = 435

    WG_CalcSalary = 224
    WG_CalcDate = 322
    WG_CalcWGTaxByPayments = 330
    WGDocumentsJournal = 317
    WGHRDocumentsJournal = 191
    WGEmployeeListOper = 221
    WGRepEmployList = 139
    WG_CalculationSheet = 140
    WG_TotalReport = 141
    WGChess = 143
    WGEntries = 144

    WgIncomeTax = 273
    WgSocialTax = 274

    Calendar = 276
    EmployeeTimeSheet = 247
    EmployeePersonalPaper = 275
    AveragWGReport = 277

    WG_OrdersList = 339

    Positions = 171
    Professions = 245
    Fees = 175
    Holds = 176
    SysFeesHolds = 177
    Tabels = 174
    IncomeTaxScale = 272

    ''' <summary>
    ''' FAPUR_Purchase, followed by FAPIO_PuttingIntoOperation through FAOFF_WriteOff, take 206 to
    ''' 215 in a row. FAPPP_PurchasePutting is 312 and FASTR_StartDate is 313, while DocumentType's
    ''' FA block uses 31 to 42.
    ''' </summary>
    FAPUR_Purchase = 206
    FAPPP_PurchasePutting = 312
    FAPIO_PuttingIntoOperation = 207
    FAAMT_Amortisation = 208
    FAMOV_Movement = 209
    FATMP_TemporaryDemounting = 210
    FARIO_ReturnInOperation = 211
    FAREC_Reconstruction = 212
    FARVL_Revaluation = 213
    FAPRT_PartialLiquidation = 214
    FAOFF_WriteOff = 215
    FASTR_StartDate = 313
    FAStockTaking = 248
    FAGroupPurchase = 329

    FADocumentsJournal = 183
    FACardsFolderALL = 314     '" Ansharjakan teghekanqneri tetr "
    FACardsFolderPUR = 216
    FACardsFolderPIO = 217
    FACardsFolderTMP = 218     '" Ansharjakan teghekanqneri tetr (chi ashxatum) "
    FACardsFolderOFF = 219
    FAReportCard = 148
    FATurnByOper = 149
    FAAmortReport = 145
    FAByDepAndResPersReport = 146
    FAByOperReport = 147
    FANewDepCalcReport = 343
    FADepReport = 349
    FAFixedAssets = 178
    FATypes = 179
    FAGroups = 341
    FAInitValues = 342
    FAStructDepartments = 180
    QntUnits = 160
    Employees = 169
    Departments = 170
    EditInvoice = 269

    IBImportTransactions = 257
    CBAImportExchangeRates = 316
    ImportTransactionsFromFile = 336
    ImportedFromFileTransactions = 337

    PaymentOrdersJournal = 309
    IBImportedTransactions = 315
    WgOperPaymentsFromAccJournal = 323

    '==>  GE  similar + different directories
    SyntheticAccountsTypesInnerDir = 2000
    SyntheticAccountsBalanceTypesInnerDir = 2001
    ReportCurrsInnerDir = 2002
    ManagerPositionsInnerDir = 2003
    ChiefAccPositionsInnerDir = 2004
    CBImportedDocTypesInnerDir = 2005
    BankingModesInnerDir = 2006
    '==> GE unique inner directories (no dependencies)
    DocumentStatesTypesInnerDir = 2007
    DocumentTypesInnerDir = 2008
    OnlyMaterialDocumentTypesInnerDir = 2009
    MTOperationsInnerDir = 2010
    MTExpenseMethodsInnerDir = 2011
    InvoiceRowTypesInnerDir = 2012
    InvoiceRetailRowTypesInnerDir = 2013
    VATTypesInnerDir = 2014
    VATShortTypesInnerDir = 2015
    VATShortTypesRetailInnerDir = 2016
    MTIncomeTypesInnerDir = 2017
    OverheadExpTypesInnerDir = 2018
    QWInputTypesInnerDir = 2019
    ServiceIncomeTypesInnerDir = 2020
    ComplectPartTypesInnerDir = 2021
    PriceListTypesInnerDir = 2022
    TaxInvExportFormsInnerDir = 2023
    TaxInvoiceTypesInnerDir = 2024
    SexTypesInnerDir = 2025
    MonthsInnerDir = 2026
    BenefitTypesInnerDir = 2027
    AbsenceTypesInnerDir = 2028
    EmployeeStatusInnerDir = 2029
    WgContractInnerDir = 2030
    FeeHoldAvgModeInnerDir = 2031
    FADocTypeInnerDir = 2032
    FACalculationsInnerDir = 2033
    FAGroupByListInnerDir = 2034
    FAStatesInnerDir = 2035
    FAWordTemplateTypesInnerDir = 2036
    FAStockTakingWordTemplatesInnerDir = 2037

    ' Wage GE
    WGAssistant_CashOut = 2038
    WGAssistant_CashOutDocsByEmployees = 2039
    WGAssistant_PayOrdersByEmployees = 2040
    WGAssistant_ExportToInternetBank = 2041
    ''' <summary>
    ''' The wages assistant's first step: the combined list of earnings and deductions.
    ''' </summary>
    WgAssistCost = 2042

    ''' <summary>
    ''' RSUsersManagment at 394 and the debug entries below share the 390s to 470s with other
    ''' screens, so a new value there has to be checked against the whole enum.
    ''' </summary>
    RSUsersManagment = 394

    ''' <summary>
    ''' Debug values are 395 to 399, 401, 417, 418 and 472, with 400 left unused.
    ''' </summary>
    DebugDialogTest = 395
    DebugReportTest = 396
    DebugCreateStoredProcedures = 397
    DebugTransactionsControl = 398
    DebugFinalizeTracer = 399
    DebugAppTokenViewer = 472
    DebugExpPrintSubstitutions = 401
    DebugChangeDBVersion = 417
    DebugExportMetadata = 418

End Enum
