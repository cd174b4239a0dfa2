Imports System.Data.SqlClient
Imports QuataVik.Core
''' <summary>
''' Typed wrapper over the PARAMS table. Each property pairs one id constant with the Get/Set helper
''' of its own type from ParamManagerBase. The constants act as stored fPARID keys, so changing a
''' value points the property at a different row. Two properties sharing an id would read and write
''' the same row.
''' </summary>
Public Class ParamManager
	Inherits ParamManagerBase

#Region "Params ENUM"
	''' <summary>
	''' Ձեռնարկության տեղակայման ամսաթիվ
	''' </summary>
	Private Const InstallDateID As Short = 3S
	''' <summary>
	''' Օպերացիաներ մեկ փոխանցումով
	''' </summary>
	''' <remarks>1 - մեկ փոխանցումով, 0 - բազմաթիվ փոխանցումներ</remarks>
	Private Const EntriesTransID As Short = 1S
	''' <summary>
	''' Թիվ կլորացման արժեք
	''' </summary>
	''' <remarks>0,1,2,3,4 արժեքներ</remarks>
	Private Const RoundTransID As Short = 6S
	''' <summary>
	''' Ձեռնարկության ԱԱՀ-ի տոկոսադրույքը ($10) - ունի պատմություն
	''' </summary>
	Private Const VATID As Short = 10S
	''' <summary>
	''' Օգտվողի կազմակերպության սկիզբը պարբերաշրջանում
	''' </summary>
	Public Const DateBeginID As Short = 13S
	''' <summary>
	''' Օգտվողի կազմակերպության վերջը պարբերաշրջանում
	''' </summary>
	Public Const DateEndID As Short = 14S
	''' <summary>
	''' Ծրագրի սերիաի համարը
	''' </summary>
	Private Const SerialID As Short = 17S
	''' <summary>
	''' Ձեռնարկության տարածքային ծածկագիրը
	''' </summary>
	Private Const TaxAreaCodeID As Short = 20S
	''' <summary>
	''' Ձեռնարկության էլեկտրոնային փոստի հասցեն
	''' </summary>
	Private Const EmailID As Short = 21S
	''' <summary>
	''' Զտել գործընկերոջ հաշվի միջոցով
	''' </summary>
	''' <remarks>True - զտելը օգտագործվում է FilterOnAccPart-ում, False - այն օգտագործվում է ForEntriesTrans-ի կառուցվածքի համար</remarks>
	Public Const FilterOnAccPartID As Short = 28S
	''' <summary>
	''' Թույլ չտալ կատարել գործողությունները առանց գումարի (ArmAccountant)
	''' </summary>
	''' <remarks>True - զրոյական գործարքները կմերժվեն միայն սահմանափակված ELSE-ում, False - կթույլատրեն գործողությունների որևէ տեսակ</remarks>
	Public Const IgnoreEntrSumZeroID As Short = 29S
	''' <summary>
	''' Ուղարկումները կատարվում են ըստ օրերի շաբաթ և կիրակի օրերին
	''' </summary>
	Private Const RemByDayOnRedID As Short = 30S
	''' <summary>
	''' Ընթացիկ հաշվի հաշվառման հաշիվ
	''' </summary>
	''' <remarks>FK հաշվետու տողի անգործուականի -> Accounts</remarks>
	Public Const SettlAccountID As Short = 31S
	''' <summary>
	''' Տարանցիկ դրամարկղի հաշվառման հաշիվ
	''' </summary>
	''' <remarks>FK հաշվետու տողի անգործունակի -> Accounts</remarks>
	Public Const TransitAccountID As Short = 32S
	''' <summary>
	''' Տնտեսական գործունեության արդյունքում ստացվող միջոցների մուտքերի հաշհտ
	''' </summary>
	''' <remarks>Հաշվետության տեսակի հաշիվների խմբեր</remarks>
	Public Const IncomeAccountID As Short = 33S
	''' <summary>
	''' Տնտեսական գործունեության առաջացրած տարբեր ծախսի հաշվառման հաշիվ
	''' </summary>
	''' <remarks>Հաշվետության տեսակի հաշվետու տողերի խմբեր</remarks>
	Public Const ExpensesAccountID As Short = 34S
	''' <summary>
	''' Փոխանցվող ԱԱՀ հաշվառումը ելքի դեպքում
	''' </summary>
	''' <remarks>FK հաշվետու տողի անգործուական -> Accounts</remarks>
	Public Const CrVATAccountID As Short = 36S
	''' <summary>
	''' Փոխանցվող ԱԱՀ վերադարձի հաշվառումը ելքի դեպքում
	''' </summary>
	''' <remarks>FK հաշվետու տողի անգործուական -> Accounts</remarks>
	Public Const DbVATAccountID As Short = 37S
	''' <summary>
	''' Վաճառքի բիզնեսի հաշվառում (բաժանորդական վճարների հաշվառում) - MT
	''' </summary>
	Public Const MTSaleIncomeAccID As Short = 39S
	''' <summary>
	''' Կանխիկ վաճառքի բիզնես - MT
	''' </summary>
	Public Const MTRetailSaleIncomeAccID As Short = 40S
	''' <summary>
	''' Վաճառքների դեպքում նյութերի սեփականաշնորհման ծախսերի հաշիվներ - MT
	''' </summary>
	Public Const MTSaleExpenseAccID As Short = 41S
	''' <summary>
	''' Փոխարժեքի լրացուցիչ արդյունքների հաշվառման կարգավիճակ (եկամուտ) - DOC_VAL
	''' </summary>
	Public Const ConversionIncAccID As Short = 125S
	''' <summary>
	''' Փոխարժեքի լրացուցիչ արդյունքների հաշվառման կարգավիճակ (ծախս) - DOC_VAL
	''' </summary>
	Public Const ConversionExpAccID As Short = 126S
	''' <summary>
	''' Պահուստային հիմնական միջոցների վաճառքից ստացվող շահույթը - FA
	''' </summary>
	Public Const ProfitsAccFromFASaleID As Short = 128S
	''' <summary>
	''' Սպասարկմանը վարկ հաշվարկվողի բալանսների ձևումը - DOC_VAL
	''' </summary>
	Public Const CreditForServAccID As Short = 152S
	''' <summary>
	''' Սպասարկմանը տրվող դեպոզիտի բալանսների ձևումը - DOC_VAL
	''' </summary>
	Public Const DepositServAccID As Short = 153S
	''' <summary>
	''' Ապրանքային գործողությունների գծով վարկ հաշվարկվողի բալանսների ձևումը - DOC_VAL
	''' </summary>
	Public Const CreditForMTAccID As Short = 154S
	''' <summary>
	''' Ապրանքային գործողությունների գծով ստանում ենք դեպոզիտի բալանսների ձևումը - DOC_VAL
	''' </summary>
	Public Const DepositMTAccID As Short = 155S
	''' <summary>
	''' Դեբիտորական պարտքի դեպքում պահպանված հաշիվ - MT
	''' </summary>
	Public Const SaleDbAccountID As Short = 156S
	''' <summary>
	''' Հաշվի ստացում ինքնագին - MT
	''' </summary>
	Public Const GetDepositAccID As Short = 157S
	''' <summary>
	''' Կանխիկ վաճառքի բիզնես - MT
	''' </summary>
	Public Const RetailSaleDbAccID As Short = 158S
#End Region

#Region "Non-User Params ENUM"
	''' <summary>
	''' Ձեռնարկության գտնվելու վայրը
	''' </summary>
	Private Const CompanyAddrID As Short = 51S
	''' <summary>
	''' Ղեկավարի պաշտոն
	''' </summary>
	''' <remarks>FK Staff (որոշ ձեռնարկությունների դեպքերում ղեկավարի թոթափման(կցվող նկարը) տարբերակը ներառում է նաև գործի պաշտոնը)</remarks>
	Private Const ManagerPostID As Short = 54S
	''' <summary>
	''' Ղեկավարի անուն
	''' </summary>
	''' <remarks>Տեղափոխված է մասերաշտեր</remarks>
	Private Const ManagerNameID As Short = 55S
	''' <summary>
	''' Գլխավոր հաշվապահի պաշտոն
	''' </summary>
	Private Const AcctntPostID As Short = 58S
	''' <summary>
	''' Գլխավոր հաշվապահի անունը
	''' </summary>
	''' <remarks>տեղափոխված է մասերաշտեր (այն գործի պաշտոնի դեպքում բերվում է ստացողացցրու օղակին)</remarks>
	Private Const AcctntNameID As Short = 59S
	''' <summary>
	''' Պետական գրանցումը Կազմակերպության պետական գրանցումների Միասնական պետական ​​ռեգիստրի համաձայն
	''' </summary>
	''' <remarks>Տեղափոխվել է մասնաշյուղի մեջ FK MainBook կամ StorageBook -> Journal</remarks>
	Private Const StateRegistrID As Short = 62S
	''' <summary>
	''' Ձեռնարկության հարկային ծածկագիր
	''' </summary>
	Private Const TaxCodeID As Short = 63S
	''' <summary>
	''' Պայմանական շահ-հաճախորդի անուն
	''' </summary>
	Private Const CashierNameID As Short = 65S
	''' <summary>
	''' Պետական վիճակագրության կազմակերպության ծածկագիրը
	''' </summary>
	Private Const SocCodeID As Short = 127S
	''' <summary>
	''' Ձեռնարկության կապի տվյալները
	''' </summary>
	Private Const PhoneID As Short = 133S
	''' <summary>
	''' Ձեռնարկության գործողության գտնվելու վայրը
	''' </summary>
	Private Const CompanyBusAddrID As Short = 144S

	''' <summary>
	''' Document-numbering values, read and written as strings. Nothing in this class increments
	''' them; a caller that reads, changes and writes one back owns the whole sequence.
	''' </summary>
	Public Const PayOrdNumberID As Short = 66S 'PayOrdNum - Պահպանվող համարակալում
	Public Const MTInvoiceNumberID As Short = 69S 'Պահպանվող համարակալում
	Public Const MTIncomeNumberID As Short = 70S 'Պահպանվող համարակալում
	Public Const MTIncomeRemNumberID As Short = 224S 'Պահպանվող համարակալում
	Public Const QWIncomeRemNumberID As Short = 225S 'Պահպանվող համարակալում
	Public Const MTExpenseNumberID As Short = 71S 'Պահպանվող համարակալում
	Public Const MTMoveNumberID As Short = 72S 'Պահպանվող համարակալում
	Public Const ConversNumberID As Short = 73S 'Պահպանվող համարակալում
	Public Const ComplectNumberID As Short = 132S 'Պահպանվող համարակալում
	Public Const MemOrderNumberID As Short = 134S 'Պահպանվող համարակալում
	Public Const ReceivedSerNumID As Short = 135S 'Պահպանվող համարակալում
	Public Const MTInventoryNumID As Short = 136S 'Պահպանվող համարակալում
	Public Const MTInvoiceRetailNumberID As Short = 138S 'Պահպանվող համարակալում
	Public Const MTPurchaseOrderNumberID As Short = 232S 'Պահպանվող համարակալում
	''' <summary>
	''' The id is private, but the VATIncluded property exposes it publicly as a Decimal.
	''' </summary>
	Private Const VATIncludedID As Short = 139S 'mandatory - լրացվում է import-ի դեպքում (1)
#End Region

#Region "Params(User) ENUM"
	''' <summary>
	''' Լռելյայն պահեստ
	''' </summary>
	Public Const DefaultStorageID As Short = 212S
	''' <summary>
	''' The default cash
	''' </summary>
	Public Const DefaultCashID As Short = 213S
	''' <summary>
	''' Համակարգային փաստաթղթի համարակալում - DOC_VAL
	''' </summary>
	Public Const SyntAccRevaluationNumberID As Short = 160S
	''' <summary>
	''' Գումարային տիպի հաշվի փաստաթղթի ստեղծում - DOC_VAL
	''' </summary>
	Public Const PartnerRevaluationNumberID As Short = 161S
	''' <summary>
	''' Գործընակերոջ տիպի հաշվետվության գործարքի փաստաթղթի ստեղծում - DOC_VAL
	''' </summary>
	Public Const SyntAccPartGroupRevaluationNumberID As Short = 162S
	''' <summary>
	''' Ստուգեք համակարգային ենթահաշվի կոդը - DOC_VAL
	''' </summary>
	Public Const CheckSyntheticSubAccountCodeID As Short = 163S
	''' <summary>
	''' From here the values are again read company-wide unless a property takes a UserId. The
	''' region title does not decide scope; the accessor's arguments do.
	''' </summary>
	Public Const CopyDocumentEntriesID As Short = 220S 'Պատճենի փաստաթղթի գործունեության մողեր
	Public Const ShowPartIdentAccountsID As Short = 221S 'Գործընկերոջ նույնականացման տիպի հաշիվների ցուցադրում
	Public Const DiscountUseID As Short = 222S 'Զեղչի կիրառում
	Public Const MTRevaluationNumberID As Short = 164S 'mandatory - Տնտեսական գործարքների արժեքի փոփոխության գործարքի փաստաթղթի ստեղծում
	Public Const MTInvoiceUnitNumberID As Short = 165S 'MTInvoiceUnitNumber - Ապրանքային կապի ներմուծման փաստաթղթի ստեղծում - (MT)
	Public Const MTAccountID As Short = 166S 'MTAccounts - Հաշվի գործառույթի կարգավորումներ - (MT)
	Public Const RSGEExportAsMaterialCodesID As Short = 184S 'ExportAsMaterialCodes
	Public Const RSGEExportAsMaterialNamesID As Short = 185S 'ExportAsMaterialNames
	Public Const ImportExchangeRatesID As Short = 219S 'Ներմուծման արժույթի դասընթացները
	Public Const FAPURNumberID As Short = 171S 'mandatory - Loan Document
	Public Const FAPPPNumberID As Short = 172S 'mandatory - Financing of expenses that affect the profit document
	Public Const FAPIONumberID As Short = 173S 'mandatory - Financing of the balance sheet object (PIO) ներմուծման փաստաթուղթ
	Public Const FAAMTNumberID As Short = 174S 'mandatory - Amortisation document
	Public Const FAMOVNumberID As Short = 175S 'mandatory - Փաստաթուղթ տեղափոխելու համար
	Public Const FATMPNumberID As Short = 176S 'mandatory - Եզրակացության բարելավման փաստաթուղթ
	Public Const FARIONumberID As Short = 177S 'mandatory - Merging Inventory Items (RIO) փաստաթուղթ
	Public Const FARECNumberID As Short = 178S 'mandatory - Փաստաթուղթ գործարքի փոխանցելու համար / Reserve Expense
	Public Const FARVLNumberID As Short = 179S 'mandatory - Փաստաթուղթ Other Income փոխարինող գործարքի համար
	Public Const FAPRTNumberID As Short = 180S 'mandatory - Printing VAT Invoice in Prof Programm փաստաթուղթ
	Public Const FASTRNumberID As Short = 181S 'mandatory - Recording Status փաստաթուղթ
	Public Const FAOFFNumberID As Short = 182S 'mandatory - Right off asset փաստաթուղթ
	Public Const FAStockTakingNumberID As Short = 183S 'mandatory - Stock Taking փաստաթուղթ
	Public Const FeeHoldNumberID As Short = 191S 'mandatory - Օժանդակ աշխատողների հաշվարկի փաստաթղթի համարակալում - WG
	Public Const AutoFeeHoldNumberID As Short = 192S 'mandatory - ԳՊԾ հաշվարկի ինքնագործարքի փաստաթղթի համարակալում - WG
	Public Const VacationCalcNumberID As Short = 193S 'mandatory - Սովորական արձակուրդների գործարքի փաստաթղթի համարակալում - WG
	Public Const SocBenefitCalcNumberID As Short = 194S 'mandatory - Սոցիալական նպաստների գործարքի փաստաթղթի համարակալում - WG
	Public Const VacCompensationNumberID As Short = 195S 'mandatory - Արձակուրդի փոխհատուցման գործարքի փաստաթղթի համարակալում - WG
	Public Const AbsencesNumberID As Short = 196S 'mandatory - Բացակայությունների գործարքի փաստաթղթի համարակալում - WG
	Public Const PaymentNumberID As Short = 197S 'mandatory - Wages and salaries for payment փաստաթղթի համարակալում - WG
	Public Const WGSyntEntriesNumberID As Short = 198S 'mandatory - Աշխատավարձի սինթետիկ գործարքների փաստաթղթի համարակալում - WG
	Public Const WGInitialDataNumberID As Short = 199S 'mandatory - Նախնական տվյալների տեղեկագիր - WG
	Public Const PaymentFromAccountNumberID As Short = 201S 'mandatory - Թափանցիկ հաշվից եկամտի փաստաթուղթ - WG
	Public Const WgInitDateID As Short = 200S 'mandatory - Աշխատավարձի սկզբի ամսաթիվը - WG
	Public Const WgCalcDateID As Short = 74S 'mandatory - Աշխատավարձի հաշվարկի մուտքագրման / դուրս գալու կանոնակարգ - WG
	Public Const WgRoundDegreeID As Short = 78S 'mandatory - CalcRoundDegree - Կլորացման չափանիշ ստանալու կանոն - WG
	Public Const WgCalcSalaryAtOnceID As Short = 90S 'mandatory - Bal հաշվարկի կանոնների մի քանի փուլերի կամ բոլորի սահմանումը dialog - WG
	Public Const WgIncomeTaxPercentID As Short = 208S 'mandatory - Եկամտային հարկի գործակից աշխատանքային կանոնի կանոնակարգի սահմանումը / Payments սահմանում - WG
	Public Const WgVacationMonthQTYID As Short = 93S 'mandatory - Արձակուրդի ժամկետի հաշվարկը սովորական երկարաժամկետ (ամիսներ) - WG
	Public Const WgAverageCoeffID As Short = 94S 'mandatory - միջին եկամտի կարգավորումները - WG
	Public Const MinimumWageID As Short = 129S 'MinimumWage - Նվազագույն աշխատավարձ - WG
	Public Const MinimumWageWithPensionID As Short = 168S 'MinimumWageWithPension - Նվազագույն աշխատավարձ կենսաթոշակային բաղադրիչների հաշվարկային աղյուսակի համար - WG
	Public Const WgAvgCoeffForWorkersCompensationID As Short = 130S
	Public Const WgAvgCoeffForMaternityBenefitID As Short = 169S
	Private Const WgNewBenefitAvgCaclDateID As Short = 170S
	Public Const WgMandatoryPercentID As Short = 202S
	Public Const WgBudgetMandatoryPercentID As Short = 203S
	Public Const WgBudgetMaxPaymentID As Short = 204S
	Public Const WgEmployerVolPercReduceID As Short = 205S
	Private Const WgDateOfPensionSystemID As Short = 206S
	Public Const WgInversCalcWithPensionID As Short = 207S 'mandatory - Բալանսների կարգավորումը դուրս գալուն կամ ներառելու կենսաթոշակը - Աշխատավարձի - WG "Utils"?
	Public Const DefaultBankAcquiringAccountID As Short = 231S 'Տերմինալի լռելյայն կազմակերպաing

	''' <summary>
	''' Read and written per user through the UserId overloads, so each user keeps a separate row.
	''' </summary>
	Private Const SaveDocBeforePrintECRCheckID As Short = 211S
	Private Const ECROperatorID As Short = 209S
	''' <summary>
	''' The stored value is ciphertext; see ECROperatorPassword for the blank-value rule.
	''' </summary>
	Private Const ECROperatorPasswordID As Short = 210S

	Private Const ASECRCheckItemNameID As Short = 214S
	Private Const ASECRCheckItemCodeID As Short = 215S
	''' <summary>
	''' Next-code counters held as strings. Any text stored here comes back unchanged, with no
	''' numeric parsing done in this class.
	''' </summary>
	Public Const NextInvNumID As Short = 80S
	Public Const FAPartnerAccPurID As Short = 83S
	Public Const FARECExpAccountID As Short = 102S
	Public Const FARVLBalAccountID As Short = 103S
	Public Const FAOFFPRTExpAccID As Short = 104S
	Private Const FANewDepCalcDateID As Short = 159S
	Private Const FAGroupMinSummID As Short = 167S

	''' <summary>
	''' Next-code counters for directories, stored as strings like NextInvNum.
	''' </summary>
	Private Const NextPartnerID As Short = 85S
	Private Const NextMaterialID As Short = 86S
	Private Const NextServiceID As Short = 87S
	Private Const NextEmployeeID As Short = 88S
	Private Const NextPartGroupID As Short = 217S
	Private Const NextMTGroupID As Short = 218S
	Private Const OrganDepCodeID As Short = 100S
	Public Const FromAdvanceHolder1ActID As Short = 105S
	Private Const FromAdvanceHolder2ActID As Short = 106S
	Public Const QWIncomeNumberID As Short = 107S
	Public Const QWExploitNumberID As Short = 108S
	Public Const QWMoveNumberID As Short = 109S
	Public Const QWOffNumberID As Short = 110S
	Public Const QWOffBalanceAccID As Short = 111S
	Public Const OffBalanceCorAccID As Short = 112S
	Private Const EditSalaryTaxID As Short = 113S
	Public Const CheckEntriesCorrID As Short = 118S
	Public Const MTOvExpNumberID As Short = 119S
	Public Const VarianceAccID As Short = 121S
	Public Const RvlAccID As Short = 122S
	Public Const DraftSelectedID As Short = 123S
	Public Const IBCreditAccountID As Short = 146S
	Public Const IBDebetAccountID As Short = 147S

	Private Const SupplierBookID As Short = 150S
	Private Const StateRegDateID As Short = 151S

#End Region

#Region "Doc Templates ENUM"
	Private Const MemOrderTemplateID As Short = 401S
	Private Const PayOrdDocTemplateID As Short = 402S
	Private Const CashInDocTemplateID As Short = 403S
	Private Const CashOutDocTemplateID As Short = 404S
	Private Const MTInvoiceDocTemplateID As Short = 405S
	Private Const MTIncomeDocTemplateID As Short = 406S
	Private Const MTExpenseDocTemplateID As Short = 407S
	Private Const MTMoveDocTemplateID As Short = 408S
	Private Const CurrencyConversionDocTemplateID As Short = 409S
	Private Const QWIncomeDocTemplateID As Short = 410S
	Private Const QWExploitDocTemplateID As Short = 411S
	Private Const QWMoveDocTemplateID As Short = 412S
	Private Const QWOffDocTemplateID As Short = 413S
	Private Const MTRevaluationDocTemplateID As Short = 414S
	Private Const MTOverheadExpTemplateID As Short = 415S
	Private Const MTStockTakingTemplateID As Short = 416S
	Private Const MTComplectationDocTemplateID As Short = 417S
	Private Const FAStockTakingTemplateID As Short = 418S
	Private Const ReceivedServiceDocTemplateID As Short = 419S
	Private Const MTInvoiceRetailDocTemplateID As Short = 420S
	Private Const ExpenseReportDocTemplateID As Short = 421S
#End Region

#Region "Accountants ENUM"
	''' <summary>
	''' Id 600 sits outside the other blocks. LoginQtyParam reads and writes it as a company-wide
	''' Int32.
	''' </summary>
	Private Const LoginQtyParamID As Short = 600S
#End Region

#Region "Analytics ENUM"
	''' <summary>
	''' Ids from here on sit above 10000. Because the constants are Short, any new id must stay at
	''' or below 32767.
	''' </summary>
	Private Const AccParamRangeStart As Short = 10000S
	Public Const NextAnalyticGroup1ID As Short = 10001S
	Public Const NextAnalyticGroup2ID As Short = 10002S
	Public Const AnalyticsCountID As Short = 10003S
	Public Const EntriesWithBandID As Short = 10004S 'Նախագծային document կատարումների բաժանում
	Public Const DeComplectNumberID As Short = 10005S
	''' <summary>
	''' These literals carry no S suffix; they are Integer constants narrowed to Short at compile
	''' time. That works only while the value fits in Short, and a literal above 32767 would not
	''' compile.
	''' </summary>
	Public Const ReturnFromCustomerIncAccID As Short = 10008
	Public Const MTReturnFromCustNumberID As Short = 10010 'MTReturnFromCustNumber - Ապրանքի ներքին անցումը` MT
	Public Const MTReturnToSupNumberID As Short = 10011 'MTReturnToSupNumber - Արտահանման ապրանքի ներքին տեղափոխումը - MT
	Public Const InvoiceForPayNumberID As Short = 10012 'Շարժ. փաստաթղթի թվարկում որոշ տեղափոխումների դեպքում (Պայմանագիր-պահանջագիր)
	Public Const ShowPartnerTaxCodeID As Short = 10015 'Show Counterparty Tax Code
	Public Const ReconcilationStatementNumberID As Short = 10019
	Public Const MTImportDeclarationNumberID As Short = 10023 'ImportDeclarationNumber - Ապրանքային արտաքին տնտեսական գործարքի կարգավորումների փաստաթղթի համարակալում - MT
	Public Const CustomsFeeSyntAccountID As Short = 10024
	Public Const CustomsDutySyntAccountID As Short = 10025
	Public Const WgUseHRSystemID As Short = 10026
	Public Const HRInOrderNumberID As Short = 10027
	Public Const HRTransferOrderNumberID As Short = 10028
	Public Const HROffOrderNumberID As Short = 10029
	Private Const WGAffirmWagesDocNumberID As Short = 10030
	Public Const CustomsValueSyntAccountID As Short = 10031
	''' <summary>
	''' Իսկ դա ճիշտ է, երբ գրանցում ենք e-truenet, դա ճիշտ կոդ է օգտագործում - մատակարարի միջոցով փաստաթուղթ մուտքագրելիս, ստեղծվելիս լռելյայն կարգը (կոդ), թե՞ մուտքագրելու անհատականացված կարգը (կոդ):
	''' </summary>
	Public Const AllowEditCodeOfDirectoriesID As Short = 10032
	Public Const MTVATCorrectionNumberID As Short = 10033
	Private Const DBParticipateInETLID As Short = 10034
	Private Const ForETLExportDefaultValueID As Short = 10035
	Public Const TransitAccForVacCalcID As Short = 10036
	Public Const NewMinimumWageWithPensionID As Short = 10037
	Public Const NewWgMandatoryPercentID As Short = 10038
	Public Const NewWgBudgetMandatoryPercentID As Short = 10039
	Public Const NewWgEmployeeMaxPaymentID As Short = 10040
	Private Const AllowGroupDeleteID As Short = 10041
	Public Const AllowDiscountInPurchaseID As Short = 10042

	Public Const WgEmployeeSocialTaxPercentID As Short = 10048
	Public Const WgEmployerSocialTaxPercentID As Short = 10049
	Public Const WgEmployerSocialTaxExpenseAccID As Short = 10050
	Public Const WgSocTaxBeginDateID As Short = 10051
	Private Const DefaultBuyerID As Short = 10052
	Public Const CrImportVATAccountID As Short = 10053
	Public Const DbImportVATAccountID As Short = 10054
	''' <summary>
	''' The calculation period of a document starts by default on the first day of its month
	''' </summary>
	Private Const DefDateCalcPeriodIsFirstDayID As Short = 10055
#End Region

#Region "Constructors"
	''' <summary>
	''' Built from the business-objects server. ECROperatorPassword and ChangeMinWagesParametr reach
	''' through myBOS rather than only through the connection.
	''' </summary>
	Friend Sub New(BOS As BusinessObjectsServer, IsEmergencyMode As Boolean)
		MyBase.New(BOS, IsEmergencyMode)
	End Sub
	''' <summary>
	''' Built from a bare connection. Members that go through myBOS (ECROperatorPassword,
	''' ChangeMinWagesParametr) depend on what the base class sets myBOS to on this path.
	''' </summary>
	Friend Sub New(connection As SqlClient.SqlConnection)
		MyBase.New(connection)
	End Sub
#End Region

#Region "Params Property"

#Region "Params()"
	''' <summary>
	''' Ձեռնարկության տեղակայման ամսաթիվ
	''' </summary>
	Public Property InstallDate As Date?
		Get
			' The property type is Date?, so callers must handle Nothing as well as a date.
			Return GetDateParam(InstallDateID)
		End Get
		Set(value As Date?)
			SetDateParam(InstallDateID, value)
		End Set
	End Property
	''' <summary>
	''' Օպերացիաներ մեկ փոխանցումով
	''' </summary>
	''' <remarks>1 - մեկ փոխանցումով, 0 - բազմաթիվ փոխանցումներ</remarks>
	Public Property EntriesTrans As Int32
		Get
			' Stored as an Int32 flag. The existing remark gives 1 for a single entry and 0 for
			' several; the setter passes any Int32 through.
			Return GetIntegerParam(EntriesTransID)
		End Get
		Set(value As Int32)
			SetIntegerParam(EntriesTransID, value)
		End Set
	End Property
	''' <summary>
	''' Թիվ կլորացման արժեք
	''' </summary>
	''' <remarks>0,1,2,3,4 արժեքներ</remarks>
	Public Property RoundTrans As Int32
		Get
			' The setter passes any Int32 through. Nothing in this class keeps the value within
			' the 0 to 4 listed in the remark.
			Return GetIntegerParam(RoundTransID)
		End Get
		Set(value As Int32)
			SetIntegerParam(RoundTransID, value)
		End Set
	End Property
	''' <summary>
	''' Ձեռնարկության ԱԱՀ-ի տոկոսադրույքը ($10) - ունի պատմություն
	''' </summary>
	Public Property VAT As Decimal
		Get
			' Reads and writes one Decimal under VATID. Any per-date history is not handled by
			' this property.
			Return GetDecimalParam(VATID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(VATID, value)
		End Set
	End Property


	''' <summary>
	''' Օգտվողի կազմակերպության սկիզբը պարբերաշրջանում
	''' </summary>
	Public Property DateBegin(Optional UserID As Short = -1S) As Date?
		Get
			' UserID defaults to -1S when omitted. The same UserID reaches both the getter and the
			' setter, so a read and a write with equal arguments use the same key.
			Return GetDateParam(DateBeginID, UserID)
		End Get
		Set(value As Date?)
			SetDateParam(DateBeginID, value, UserID)
		End Set
	End Property
	''' <summary>
	''' Օգտվողի կազմակերպության վերջը պարբերաշրջանում
	''' </summary>
	Public Property DateEnd(Optional UserID As Short = -1S) As Date?
		Get
			' Shares the UserID rule of DateBegin; pass the same UserID to both so a period's
			' begin and end stay paired.
			Return GetDateParam(DateEndID, UserID)
		End Get
		Set(value As Date?)
			SetDateParam(DateEndID, value, UserID)
		End Set
	End Property

	''' <summary>
	''' Ծրագրի սերիաի համարը
	''' </summary>
	Public Property Serial As String
		Get
			Return GetStringParam(SerialID)
		End Get
		Set(value As String)
			SetStringParam(SerialID, value)
		End Set
	End Property
	''' <summary>
	''' Ձեռնարկության տարածքային ծածկագիրը
	''' </summary>
	Public Property TaxAreaCode As String
		Get
			Return GetStringParam(TaxAreaCodeID)
		End Get
		Set(value As String)
			SetStringParam(TaxAreaCodeID, value)
		End Set
	End Property
	''' <summary>
	''' Ձեռնարկության էլեկտրոնային փոստի հասցեն
	''' </summary>
	Public Property Email As String
		Get
			Return GetStringParam(EmailID)
		End Get
		Set(value As String)
			SetStringParam(EmailID, value)
		End Set
	End Property
	''' <summary>
	''' Զտել գործընկերոջ հաշվի միջոցով
	''' </summary>
	''' <remarks>True - զտելը օգտագործվում է FilterOnAccPart-ում, False - այն օգտագործվում է ForEntriesTrans-ի կառուցվածքի համար</remarks>
	Public Property FilterOnAccPart As Boolean
		Get
			' ViceVersaAccConstFilterOffEAccPartParameter inverts this stored value behind the
			' setter's back. Code that cached the property must read it again after that call.
			Return GetBoolParam(FilterOnAccPartID)
		End Get
		Set(value As Boolean)
			SetBoolParam(FilterOnAccPartID, value)
		End Set
	End Property
	''' <summary>
	''' Թույլ չտալ կատարել գործողությունները առանց գումարի (ArmAccountant)
	''' </summary>
	''' <remarks>True - զրոյական գործարքները կմերժվեն միայն սահմանափակված ELSE-ում, False - կթույլատրեն գործողությունների որևէ տեսակ</remarks>
	Public Property IgnoreEntrSumZero As Boolean
		Get
			Return GetBoolParam(IgnoreEntrSumZeroID)
		End Get
		Set(value As Boolean)
			SetBoolParam(IgnoreEntrSumZeroID, value)
		End Set
	End Property
	''' <summary>
	''' Ուղարկումները կատարվում են ըստ օրերի շաբաթ և կիրակի օրերին
	''' </summary>
	Public Property RemByDayOnRed As Boolean
		Get
			' SwitchONAccConstRemByDayOnRedParameter can force this to true outside the setter.
			Return GetBoolParam(RemByDayOnRedID)
		End Get
		Set(value As Boolean)
			SetBoolParam(RemByDayOnRedID, value)
		End Set
	End Property
	''' <summary>
	''' Ընթացիկ հաշվի հաշվառման հաշիվ
	''' </summary>
	''' <remarks>FK հաշվետու տողի անգործուականի -> Accounts</remarks>
	Public Property SettlAccount As String
		Get
			' Account codes are kept as plain strings. Nothing here checks them against Accounts,
			' so an unknown or empty code is stored as given.
			Return GetStringParam(SettlAccountID)
		End Get
		Set(value As String)
			SetStringParam(SettlAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Տարանցիկ դրամարկղի հաշվառման հաշիվ
	''' </summary>
	''' <remarks>FK հաշվետու տողի անգործունակի -> Accounts</remarks>
	Public Property TransitAccount As String
		Get
			Return GetStringParam(TransitAccountID)
		End Get
		Set(value As String)
			SetStringParam(TransitAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Տնտեսական գործունեության արդյունքում ստացվող միջոցների մուտքերի հաշհտ
	''' </summary>
	''' <remarks>Հաշվետության տեսակի հաշիվների խմբեր</remarks>
	Public Property IncomeAccount As String
		Get
			Return GetStringParam(IncomeAccountID)
		End Get
		Set(value As String)
			SetStringParam(IncomeAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Տնտեսական գործունեության առաջացրած տարբեր ծախսի հաշվառման հաշիվ
	''' </summary>
	''' <remarks>Հաշվետության տեսակի հաշվետու տողերի խմբեր</remarks>
	Public Property ExpensesAccount As String
		Get
			Return GetStringParam(ExpensesAccountID)
		End Get
		Set(value As String)
			SetStringParam(ExpensesAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Փոխանցվող ԱԱՀ հաշվառումը ելքի դեպքում
	''' </summary>
	''' <remarks>FK հաշվետու տողի անգործուական -> Accounts</remarks>
	Public Property CrVATAccount As String
		Get
			Return GetStringParam(CrVATAccountID)
		End Get
		Set(value As String)
			SetStringParam(CrVATAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Kept under id 10053 in the upper block, independent of CrVATAccount. Setting one never
	''' changes the other.
	''' </summary>
	Public Property CrImportVATAccount As String
		Get
			Return GetStringParam(CrImportVATAccountID)
		End Get
		Set(value As String)
			SetStringParam(CrImportVATAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Փոխանցվող ԱԱՀ վերադարձի հաշվառումը ելքի դեպքում
	''' </summary>
	''' <remarks>FK հաշվետու տողի անգործուական -> Accounts</remarks>
	Public Property DbVATAccount As String
		Get
			Return GetStringParam(DbVATAccountID)
		End Get
		Set(value As String)
			SetStringParam(DbVATAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Kept under id 10054, independent of DbVATAccount.
	''' </summary>
	Public Property DbImportVATAccount As String
		Get
			Return GetStringParam(DbImportVATAccountID)
		End Get
		Set(value As String)
			SetStringParam(DbImportVATAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Վաճառքի բիզնեսի հաշվառում (բաժանորդական վճարների հաշվառում) - MT
	''' </summary>
	Public Property MTSaleIncomeAcc As String
		Get
			Return GetStringParam(MTSaleIncomeAccID)
		End Get
		Set(value As String)
			SetStringParam(MTSaleIncomeAccID, value)
		End Set
	End Property
	''' <summary>
	''' Կանխիկ վաճառքի բիզնես - MT
	''' </summary>
	Public Property MTRetailSaleIncomeAcc As String
		Get
			Return GetStringParam(MTRetailSaleIncomeAccID)
		End Get
		Set(value As String)
			SetStringParam(MTRetailSaleIncomeAccID, value)
		End Set
	End Property
	''' <summary>
	''' Վաճառքների դեպքում նյութերի սեփականաշնորհման ծախսերի հաշիվներ - MT
	''' </summary>
	Public Property MTSaleExpenseAcc As String
		Get
			Return GetStringParam(MTSaleExpenseAccID)
		End Get
		Set(value As String)
			SetStringParam(MTSaleExpenseAccID, value)
		End Set
	End Property
	''' <summary>
	''' Փոխարժեքի լրացուցիչ արդյունքների հաշվառման կարգավիճակ (եկամուտ) - DOC_VAL
	''' </summary>
	Public Property ConversionIncAcc As String
		Get
			Return GetStringParam(ConversionIncAccID)
		End Get
		Set(value As String)
			SetStringParam(ConversionIncAccID, value)
		End Set
	End Property
	''' <summary>
	''' Փոխարժեքի լրացուցիչ արդյունքների հաշվառման կարգավիճակ (ծախս) - DOC_VAL
	''' </summary>
	Public Property ConversionExpAcc As String
		Get
			Return GetStringParam(ConversionExpAccID)
		End Get
		Set(value As String)
			SetStringParam(ConversionExpAccID, value)
		End Set
	End Property
	''' <summary>
	''' Պահուստային հիմնական միջոցների վաճառքից ստացվող շահույթը - FA
	''' </summary>
	Public Property ProfitsAccFromFASale As String
		Get
			Return GetStringParam(ProfitsAccFromFASaleID)
		End Get
		Set(value As String)
			SetStringParam(ProfitsAccFromFASaleID, value)
		End Set
	End Property
	''' <summary>
	''' Սպասարկմանը վարկ հաշվարկվողի բալանսների ձևումը - DOC_VAL
	''' </summary>
	Public Property CreditForServAcc As String
		Get
			Return GetStringParam(CreditForServAccID)
		End Get
		Set(value As String)
			SetStringParam(CreditForServAccID, value)
		End Set
	End Property
	''' <summary>
	''' Սպասարկմանը տրվող դեպոզիտի բալանսների ձևումը - DOC_VAL
	''' </summary>
	Public Property DepositServAcc As String
		Get
			Return GetStringParam(DepositServAccID)
		End Get
		Set(value As String)
			SetStringParam(DepositServAccID, value)
		End Set
	End Property
	''' <summary>
	''' Ապրանքային գործողությունների գծով վարկ հաշվարկվողի բալանսների ձևումը - DOC_VAL
	''' </summary>
	Public Property CreditForMTAcc As String
		Get
			Return GetStringParam(CreditForMTAccID)
		End Get
		Set(value As String)
			SetStringParam(CreditForMTAccID, value)
		End Set
	End Property
	''' <summary>
	''' Ապրանքային գործողությունների գծով ստանում ենք դեպոզիտի բալանսների ձևումը - DOC_VAL
	''' </summary>
	Public Property DepositMTAcc As String
		Get
			Return GetStringParam(DepositMTAccID)
		End Get
		Set(value As String)
			SetStringParam(DepositMTAccID, value)
		End Set
	End Property
	''' <summary>
	''' Դեբիտորական պարտքի դեպքում պահպանված հաշիվ - MT
	''' </summary>
	Public Property SaleDbAccount As String
		Get
			Return GetStringParam(SaleDbAccountID)
		End Get
		Set(value As String)
			SetStringParam(SaleDbAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Հաշվի ստացում ինքնագին - MT
	''' </summary>
	Public Property GetDepositAcc As String
		Get
			Return GetStringParam(GetDepositAccID)
		End Get
		Set(value As String)
			SetStringParam(GetDepositAccID, value)
		End Set
	End Property
	''' <summary>
	''' Կանխիկ վաճառքի բիզնես - MT
	''' </summary>
	Public Property RetailSaleDbAcc As String
		Get
			Return GetStringParam(RetailSaleDbAccID)
		End Get
		Set(value As String)
			SetStringParam(RetailSaleDbAccID, value)
		End Set
	End Property
#End Region

#Region "Non-User Params()"
	''' <summary>
	''' Լռելյայն պահեստ
	''' </summary>
	Public Property DefaultStorage(UserId As Short) As String
		Get
			' Per-user value with no default for UserId, so callers must always supply one. The
			' setter passes True as a fourth argument, which the ECR and directory per-user
			' setters do not.
			Return GetStringParam(DefaultStorageID, UserId)
		End Get
		Set(value As String)
			SetStringParam(DefaultStorageID, value, UserId, True)
		End Set
	End Property
	''' <summary>
	''' The default cash
	''' </summary>
	Public Property DefaultCash(UserId As Short) As String
		Get
			' Same per-user pattern as DefaultStorage, including the extra True on set.
			Return GetStringParam(DefaultCashID, UserId)
		End Get
		Set(value As String)
			SetStringParam(DefaultCashID, value, UserId, True)
		End Set
	End Property
	''' <summary>
	''' The default buyer
	''' </summary>
	Public Property DefaultBuyer(UserId As Short) As String
		Get
			' Same per-user pattern as DefaultStorage. Its id sits in the 10000 block even though
			' the property appears here.
			Return GetStringParam(DefaultBuyerID, UserId)
		End Get
		Set(value As String)
			SetStringParam(DefaultBuyerID, value, UserId, True)
		End Set
	End Property
#End Region

#End Region

#Region "Non-User Params Proper"
	''' <summary>
	''' Ձեռնարկության գտնվելու վայրը
	''' </summary>
	Public Property CompanyAddress As String
		Get
			Return GetStringParam(CompanyAddrID)
		End Get
		Set(value As String)
			SetStringParam(CompanyAddrID, value)
		End Set
	End Property
	''' <summary>
	''' Ղեկավարի պաշտոն
	''' </summary>
	''' <remarks>FK Staff (որոշ ձեռնարկությունների դեպքերում ղեկավարի թոթափման(կցվող նկարը) տարբերակը ներառում է նաև գործի պաշտոնը)</remarks>
	Public Property ManagerPost As String
		Get
			Return GetStringParam(ManagerPostID)
		End Get
		Set(value As String)
			SetStringParam(ManagerPostID, value)
		End Set
	End Property
	''' <summary>
	''' Ղեկավարի անուն
	''' </summary>
	''' <remarks>Տեղափոխված է մասերաշտեր</remarks>
	Public Property ManagerName As String
		Get
			Return GetStringParam(ManagerNameID)
		End Get
		Set(value As String)
			SetStringParam(ManagerNameID, value)
		End Set
	End Property
	''' <summary>
	''' Գլխավոր հաշվապահի պաշտոն
	''' </summary>
	Public Property ChiefAccountantPost As String
		Get
			Return GetStringParam(AcctntPostID)
		End Get
		Set(value As String)
			SetStringParam(AcctntPostID, value)
		End Set
	End Property
	''' <summary>
	''' Գլխավոր հաշվապահի անունը
	''' </summary>
	''' <remarks>տեղափոխված է մասերաշտեր (այն գործի պաշտոնի դեպքում բերվում է ստացողացցրու օղակին)</remarks>
	Public Property ChiefAccountantName As String
		Get
			Return GetStringParam(AcctntNameID)
		End Get
		Set(value As String)
			SetStringParam(AcctntNameID, value)
		End Set
	End Property
	''' <summary>
	''' Պետական գրանցումը Կազմակերպության պետական գրանցումների Միասնական պետական ​​ռեգիստրի համաձայն
	''' </summary>
	''' <remarks>Տեղափոխվել է մասնաշյուղի մեջ FK MainBook կամ StorageBook -> Journal</remarks>
	Public Property StateRegister As String
		Get
			Return GetStringParam(StateRegistrID)
		End Get
		Set(value As String)
			SetStringParam(StateRegistrID, value)
		End Set
	End Property
	''' <summary>
	''' Ձեռնարկության հարկային ծածկագիր
	''' </summary>
	Public Property TaxCode As String
		Get
			Return GetStringParam(TaxCodeID)
		End Get
		Set(value As String)
			SetStringParam(TaxCodeID, value)
		End Set
	End Property
	''' <summary>
	''' Պայմանական շահ-հաճախորդի անուն
	''' </summary>
	Public Property CashierName As String
		Get
			Return GetStringParam(CashierNameID)
		End Get
		Set(value As String)
			SetStringParam(CashierNameID, value)
		End Set
	End Property
	''' <summary>
	''' Պետական վիճակագրության կազմակերպության ծածկագիրը
	''' </summary>
	Public Property SocCode As String
		Get
			Return GetStringParam(SocCodeID)
		End Get
		Set(value As String)
			SetStringParam(SocCodeID, value)
		End Set
	End Property
	''' <summary>
	''' Ձեռնարկության կապի տվյալները
	''' </summary>
	Public Property Phone As String
		Get
			Return GetStringParam(PhoneID)
		End Get
		Set(value As String)
			SetStringParam(PhoneID, value)
		End Set
	End Property
	''' <summary>
	''' Ձեռնարկության գործողության գտնվելու վայրը
	''' </summary>
	Public Property CompanyBusAddr As String
		Get
			Return GetStringParam(CompanyBusAddrID)
		End Get
		Set(value As String)
			SetStringParam(CompanyBusAddrID, value)
		End Set
	End Property


	''' <summary>
	''' Numbering text, returned exactly as stored.
	''' </summary>
	Public Property PayOrdNumber As String
		Get
			Return GetStringParam(PayOrdNumberID)
		End Get
		Set(value As String)
			SetStringParam(PayOrdNumberID, value)
		End Set
	End Property

	Public Property MTInvoiceNumber As String
		Get
			Return GetStringParam(MTInvoiceNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTInvoiceNumberID, value)
		End Set
	End Property

	Public Property MTIncomeNumber As String
		Get
			Return GetStringParam(MTIncomeNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTIncomeNumberID, value)
		End Set
	End Property
	Public Property MTIncomeRemNumber As String
		Get
			Return GetStringParam(MTIncomeRemNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTIncomeRemNumberID, value)
		End Set
	End Property

	Public Property QWIncomeRemNumber As String
		Get
			Return GetStringParam(QWIncomeRemNumberID)
		End Get
		Set(value As String)
			SetStringParam(QWIncomeRemNumberID, value)
		End Set
	End Property

	Public Property MTExpenseNumber As String
		Get
			Return GetStringParam(MTExpenseNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTExpenseNumberID, value)
		End Set
	End Property

	Public Property MTMoveNumber As String
		Get
			Return GetStringParam(MTMoveNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTMoveNumberID, value)
		End Set
	End Property

	Public Property ConversNumber As String
		Get
			Return GetStringParam(ConversNumberID)
		End Get
		Set(value As String)
			SetStringParam(ConversNumberID, value)
		End Set
	End Property

	Public Property ComplectNumber As String
		Get
			Return GetStringParam(ComplectNumberID)
		End Get
		Set(value As String)
			SetStringParam(ComplectNumberID, value)
		End Set
	End Property

	''' <summary>
	''' Its id, 10005, comes from the analytics block, yet it is numbered like ComplectNumber. The
	''' two keep separate rows.
	''' </summary>
	Public Property DeComplectNumber As String
		Get
			Return GetStringParam(DeComplectNumberID)
		End Get
		Set(value As String)
			SetStringParam(DeComplectNumberID, value)
		End Set
	End Property

	Public Property MemOrderNumber As String
		Get
			Return GetStringParam(MemOrderNumberID)
		End Get
		Set(value As String)
			SetStringParam(MemOrderNumberID, value)
		End Set
	End Property

	Public Property ReceivedSerNum As String
		Get
			Return GetStringParam(ReceivedSerNumID)
		End Get
		Set(value As String)
			SetStringParam(ReceivedSerNumID, value)
		End Set
	End Property

	Public Property MTInventoryNum As String
		Get
			Return GetStringParam(MTInventoryNumID)
		End Get
		Set(value As String)
			SetStringParam(MTInventoryNumID, value)
		End Set
	End Property

	Public Property MTInvoiceRetailNumber As String
		Get
			Return GetStringParam(MTInvoiceRetailNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTInvoiceRetailNumberID, value)
		End Set
	End Property

	Public Property MTPurchaseOrderNumber As String
		Get
			Return GetStringParam(MTPurchaseOrderNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTPurchaseOrderNumberID, value)
		End Set
	End Property

	''' <summary>
	''' mandatory - լրացվում է import-ի դեպքում
	''' </summary>
	Public Property VATIncluded As Decimal
		Get
			' Decimal for a value documented as filled on import. A missing row comes back as
			' whatever GetDecimalParam yields for a missing Decimal.
			Return GetDecimalParam(VATIncludedID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(VATIncludedID, value)
		End Set
	End Property

	Public Property ReturnFromCustomerIncAcc As String
		Get
			Return GetStringParam(ReturnFromCustomerIncAccID)
		End Get
		Set(value As String)
			SetStringParam(ReturnFromCustomerIncAccID, value)
		End Set
	End Property

	''' <summary>
	''' Տնտեսական գործարքների արժեքի փոփոխության գործարքի փաստաթղթի ստեղծում
	''' </summary>
	Public Property SyntAccRevaluationNumber As String
		Get
			Return GetStringParam(SyntAccRevaluationNumberID)
		End Get
		Set(value As String)
			SetStringParam(SyntAccRevaluationNumberID, value)
		End Set
	End Property

	Public Property PartnerRevaluationNumber As String
		Get
			Return GetStringParam(PartnerRevaluationNumberID)
		End Get
		Set(value As String)
			SetStringParam(PartnerRevaluationNumberID, value)
		End Set
	End Property

	Public Property SyntAccPartGroupRevaluationNumber As String
		Get
			Return GetStringParam(SyntAccPartGroupRevaluationNumberID)
		End Get
		Set(value As String)
			SetStringParam(SyntAccPartGroupRevaluationNumberID, value)
		End Set
	End Property

	''' <summary>
	''' Flags read through GetBoolParam. The maintenance methods above show that the stored text may
	''' be '1'/'0' or 'True'/'False'.
	''' </summary>
	Public Property CheckSyntheticSubAccountCode As Boolean
		Get
			Return GetBoolParam(CheckSyntheticSubAccountCodeID)
		End Get
		Set(value As Boolean)
			SetBoolParam(CheckSyntheticSubAccountCodeID, value)
		End Set
	End Property

	Public Property CopyDocumentEntries As Boolean
		Get
			Return GetBoolParam(CopyDocumentEntriesID)
		End Get
		Set(value As Boolean)
			SetBoolParam(CopyDocumentEntriesID, value)
		End Set
	End Property

	Public Property ShowPartIdentAccounts As Boolean
		Get
			Return GetBoolParam(ShowPartIdentAccountsID)
		End Get
		Set(value As Boolean)
			SetBoolParam(ShowPartIdentAccountsID, value)
		End Set
	End Property

	Public Property DiscountUse As Boolean
		Get
			Return GetBoolParam(DiscountUseID)
		End Get
		Set(value As Boolean)
			SetBoolParam(DiscountUseID, value)
		End Set
	End Property

	Public Property MTRevaluationNumber As String
		Get
			Return GetStringParam(MTRevaluationNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTRevaluationNumberID, value)
		End Set
	End Property

	Public Property DraftSelected As Boolean
		Get
			Return GetBoolParam(DraftSelectedID)
		End Get
		Set(value As Boolean)
			SetBoolParam(DraftSelectedID, value)
		End Set
	End Property

	Public Property MTReturnFromCustNumber As String
		Get
			Return GetStringParam(MTReturnFromCustNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTReturnFromCustNumberID, value)
		End Set
	End Property

	Public Property MTReturnToSupNumber As String
		Get
			Return GetStringParam(MTReturnToSupNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTReturnToSupNumberID, value)
		End Set
	End Property

	Public Property ImportExchangeRates As Boolean
		Get
			Return GetBoolParam(ImportExchangeRatesID)
		End Get
		Set(value As Boolean)
			SetBoolParam(ImportExchangeRatesID, value)
		End Set
	End Property

	Public Property InvoiceForPayNumber As String
		Get
			Return GetStringParam(InvoiceForPayNumberID)
		End Get
		Set(value As String)
			SetStringParam(InvoiceForPayNumberID, value)
		End Set
	End Property
	Public Property ReconcilationStatementNumber As String
		Get
			Return GetStringParam(ReconcilationStatementNumberID)
		End Get
		Set(value As String)
			SetStringParam(ReconcilationStatementNumberID, value)
		End Set
	End Property
	Public Property MTInvoiceUnitNumber As String
		Get
			Return GetStringParam(MTInvoiceUnitNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTInvoiceUnitNumberID, value)
		End Set
	End Property

	Public Property MTAccount As String
		Get
			Return GetStringParam(MTAccountID)
		End Get
		Set(value As String)
			SetStringParam(MTAccountID, value)
		End Set
	End Property

	Public Property RSGEExportAsMaterialCodes As String
		Get
			Return GetStringParam(RSGEExportAsMaterialCodesID)
		End Get
		Set(value As String)
			SetStringParam(RSGEExportAsMaterialCodesID, value)
		End Set
	End Property

	Public Property RSGEExportAsMaterialNames As String
		Get
			Return GetStringParam(RSGEExportAsMaterialNamesID)
		End Get
		Set(value As String)
			SetStringParam(RSGEExportAsMaterialNamesID, value)
		End Set
	End Property

	Public Property ShowPartnerTaxCode As Boolean
		Get
			Return GetBoolParam(ShowPartnerTaxCodeID)
		End Get
		Set(value As Boolean)
			SetBoolParam(ShowPartnerTaxCodeID, value)
		End Set
	End Property

	Public Property FAPURNumber As String
		Get
			Return GetStringParam(FAPURNumberID)
		End Get
		Set(value As String)
			SetStringParam(FAPURNumberID, value)
		End Set
	End Property

	Public Property FAPPPNumber As String
		Get
			Return GetStringParam(FAPPPNumberID)
		End Get
		Set(value As String)
			SetStringParam(FAPPPNumberID, value)
		End Set
	End Property

	Public Property FAPIONumber As String
		Get
			Return GetStringParam(FAPIONumberID)
		End Get
		Set(value As String)
			SetStringParam(FAPIONumberID, value)
		End Set
	End Property

	Public Property FAAMTNumber As String
		Get
			Return GetStringParam(FAAMTNumberID)
		End Get
		Set(value As String)
			SetStringParam(FAAMTNumberID, value)
		End Set
	End Property

	Public Property FAMOVNumber As String
		Get
			Return GetStringParam(FAMOVNumberID)
		End Get
		Set(value As String)
			SetStringParam(FAMOVNumberID, value)
		End Set
	End Property

	Public Property FATMPNumber As String
		Get
			Return GetStringParam(FATMPNumberID)
		End Get
		Set(value As String)
			SetStringParam(FATMPNumberID, value)
		End Set
	End Property

	Public Property FARIONumber As String
		Get
			Return GetStringParam(FARIONumberID)
		End Get
		Set(value As String)
			SetStringParam(FARIONumberID, value)
		End Set
	End Property

	Public Property FARECNumber As String
		Get
			Return GetStringParam(FARECNumberID)
		End Get
		Set(value As String)
			SetStringParam(FARECNumberID, value)
		End Set
	End Property

	Public Property FARVLNumber As String
		Get
			Return GetStringParam(FARVLNumberID)
		End Get
		Set(value As String)
			SetStringParam(FARVLNumberID, value)
		End Set
	End Property

	Public Property FAPRTNumber As String
		Get
			Return GetStringParam(FAPRTNumberID)
		End Get
		Set(value As String)
			SetStringParam(FAPRTNumberID, value)
		End Set
	End Property

	Public Property FASTRNumber As String
		Get
			Return GetStringParam(FASTRNumberID)
		End Get
		Set(value As String)
			SetStringParam(FASTRNumberID, value)
		End Set
	End Property

	Public Property FAOFFNumber As String
		Get
			Return GetStringParam(FAOFFNumberID)
		End Get
		Set(value As String)
			SetStringParam(FAOFFNumberID, value)
		End Set
	End Property

	Public Property FAStockTakingNumber As String
		Get
			Return GetStringParam(FAStockTakingNumberID)
		End Get
		Set(value As String)
			SetStringParam(FAStockTakingNumberID, value)
		End Set
	End Property
	Public Property FeeHoldNumber As String
		Get
			Return GetStringParam(FeeHoldNumberID)
		End Get
		Set(value As String)
			SetStringParam(FeeHoldNumberID, value)
		End Set
	End Property
	Public Property AutoFeeHoldNumber As String
		Get
			Return GetStringParam(AutoFeeHoldNumberID)
		End Get
		Set(value As String)
			SetStringParam(AutoFeeHoldNumberID, value)
		End Set
	End Property
	Public Property VacationCalcNumber As String
		Get
			Return GetStringParam(VacationCalcNumberID)
		End Get
		Set(value As String)
			SetStringParam(VacationCalcNumberID, value)
		End Set
	End Property
	Public Property SocBenefitCalcNumber As String
		Get
			Return GetStringParam(SocBenefitCalcNumberID)
		End Get
		Set(value As String)
			SetStringParam(SocBenefitCalcNumberID, value)
		End Set
	End Property
	Public Property VacCompensationNumber As String
		Get
			Return GetStringParam(VacCompensationNumberID)
		End Get
		Set(value As String)
			SetStringParam(VacCompensationNumberID, value)
		End Set
	End Property
	Public Property AbsencesNumber As String
		Get
			Return GetStringParam(AbsencesNumberID)
		End Get
		Set(value As String)
			SetStringParam(AbsencesNumberID, value)
		End Set
	End Property
	Public Property PaymentNumber As String
		Get
			Return GetStringParam(PaymentNumberID)
		End Get
		Set(value As String)
			SetStringParam(PaymentNumberID, value)
		End Set
	End Property
	Public Property WGSyntEntriesNumber As String
		Get
			Return GetStringParam(WGSyntEntriesNumberID)
		End Get
		Set(value As String)
			SetStringParam(WGSyntEntriesNumberID, value)
		End Set
	End Property
	Public Property WGInitialDataNumber As String
		Get
			Return GetStringParam(WGInitialDataNumberID)
		End Get
		Set(value As String)
			SetStringParam(WGInitialDataNumberID, value)
		End Set
	End Property
	Public Property PaymentFromAccountNumber As String
		Get
			Return GetStringParam(PaymentFromAccountNumberID)
		End Get
		Set(value As String)
			SetStringParam(PaymentFromAccountNumberID, value)
		End Set
	End Property
	''' <summary>
	''' Payroll start date. It is nullable, so callers must handle the unset case.
	''' </summary>
	Public Property WgInitDate As Date?
		Get
			Return GetDateParam(WgInitDateID)
		End Get
		Set(value As Date?)
			SetDateParam(WgInitDateID, value)
		End Set
	End Property
	Public Property WgCalcDate As Date?
		Get
			Return GetDateParam(WgCalcDateID)
		End Get
		Set(value As Date?)
			SetDateParam(WgCalcDateID, value)
		End Set
	End Property
	''' <summary>
	''' Integer rounding setting for payroll. The setter passes any Int32 through without a range
	''' check.
	''' </summary>
	Public Property WgRoundDegree As Int32
		Get
			Return GetIntegerParam(WgRoundDegreeID)
		End Get
		Set(value As Int32)
			SetIntegerParam(WgRoundDegreeID, value)
		End Set
	End Property
	Public Property WgCalcSalaryAtOnce As Boolean
		Get
			Return GetBoolParam(WgCalcSalaryAtOnceID)
		End Get
		Set(value As Boolean)
			SetBoolParam(WgCalcSalaryAtOnceID, value)
		End Set
	End Property

	''' <summary>
	''' Company-wide switch for the HR path; the HR order numbers below are stored independently of
	''' it.
	''' </summary>
	Public Property WgUseHRSystem As Boolean
		Get
			Return GetBoolParam(WgUseHRSystemID)
		End Get
		Set(value As Boolean)
			SetBoolParam(WgUseHRSystemID, value)
		End Set
	End Property

	Public Property HRInOrderNumber As String
		Get
			Return GetStringParam(HRInOrderNumberID)
		End Get
		Set(value As String)
			SetStringParam(HRInOrderNumberID, value)
		End Set
	End Property
	Public Property HRTransferOrderNumber As String
		Get
			Return GetStringParam(HRTransferOrderNumberID)
		End Get
		Set(value As String)
			SetStringParam(HRTransferOrderNumberID, value)
		End Set
	End Property
	Public Property HROffOrderNumber As String
		Get
			Return GetStringParam(HROffOrderNumberID)
		End Get
		Set(value As String)
			SetStringParam(HROffOrderNumberID, value)
		End Set
	End Property
	Public Property WGAffirmWagesDocNumber As String
		Get
			Return GetStringParam(WGAffirmWagesDocNumberID)
		End Get
		Set(value As String)
			SetStringParam(WGAffirmWagesDocNumberID, value)
		End Set
	End Property

	''' <summary>
	''' Decimal rate stored exactly as given. This class sets no unit and no range.
	''' </summary>
	Public Property WgIncomeTaxPercent As Decimal
		Get
			Return GetDecimalParam(WgIncomeTaxPercentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgIncomeTaxPercentID, value)
		End Set
	End Property


	''' <summary>
	''' Employee and employer social-tax rates use separate ids, so each must be set on its own.
	''' </summary>
	Public Property WgEmployeeSocialTaxPercent As Decimal
		Get
			Return GetDecimalParam(WgEmployeeSocialTaxPercentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgEmployeeSocialTaxPercentID, value)
		End Set
	End Property

	Public Property WgEmployerSocialTaxPercent As Decimal
		Get
			Return GetDecimalParam(WgEmployerSocialTaxPercentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgEmployerSocialTaxPercentID, value)
		End Set
	End Property
	Public Property WgEmployerSocialTaxExpenseAcc As String
		Get
			Return GetStringParam(WgEmployerSocialTaxExpenseAccID)
		End Get
		Set(value As String)
			SetStringParam(WgEmployerSocialTaxExpenseAccID, value)
		End Set
	End Property

	''' <summary>
	''' Nullable date; callers must handle Nothing before comparing it with payroll periods.
	''' </summary>
	Public Property WgSocTaxBeginDate As Date?
		Get
			Return GetDateParam(WgSocTaxBeginDateID)
		End Get
		Set(value As Date?)
			SetDateParam(WgSocTaxBeginDateID, value)
		End Set
	End Property


	Public Property WgVacationMonthQTY As Integer
		Get
			Return GetIntegerParam(WgVacationMonthQTYID)
		End Get
		Set(value As Integer)
			SetIntegerParam(WgVacationMonthQTYID, value)
		End Set
	End Property
	Public Property WgAverageCoeff As Decimal
		Get
			Return GetDecimalParam(WgAverageCoeffID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgAverageCoeffID, value)
		End Set
	End Property
	Public Property MinimumWage As Decimal
		Get
			Return GetDecimalParam(MinimumWageID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(MinimumWageID, value)
		End Set
	End Property
	''' <summary>
	''' The current and New* wage and percent values use distinct ids and coexist. Writing one
	''' leaves the other untouched, and choosing between them is left to callers.
	''' </summary>
	Public Property MinimumWageWithPension As Decimal
		Get
			Return GetDecimalParam(MinimumWageWithPensionID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(MinimumWageWithPensionID, value)
		End Set
	End Property
	''' <summary>
	''' Companion of MinimumWageWithPension under id 10037. ChangeMinWagesParametr does not update
	''' it.
	''' </summary>
	Public Property NewMinimumWageWithPension As Decimal
		Get
			Return GetDecimalParam(NewMinimumWageWithPensionID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(NewMinimumWageWithPensionID, value)
		End Set
	End Property

	Public Property WgAvgCoeffForWorkersCompensation As Decimal
		Get
			Return GetDecimalParam(WgAvgCoeffForWorkersCompensationID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgAvgCoeffForWorkersCompensationID, value)
		End Set
	End Property
	Public Property WgAvgCoeffForMaternityBenefit As Decimal
		Get
			Return GetDecimalParam(WgAvgCoeffForMaternityBenefitID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgAvgCoeffForMaternityBenefitID, value)
		End Set
	End Property
	Public Property WgNewBenefitAvgCaclDate As Date?
		Get
			Return GetDateParam(WgNewBenefitAvgCaclDateID)
		End Get
		Set(value As Date?)
			SetDateParam(WgNewBenefitAvgCaclDateID, value)
		End Set
	End Property

	Public Property WgMandatoryPercent As Decimal
		Get
			Return GetDecimalParam(WgMandatoryPercentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgMandatoryPercentID, value)
		End Set
	End Property
	''' <summary>
	''' Companion of WgMandatoryPercent under id 10038; each value is stored separately.
	''' </summary>
	Public Property NewWgMandatoryPercent As Decimal
		Get
			Return GetDecimalParam(NewWgMandatoryPercentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(NewWgMandatoryPercentID, value)
		End Set
	End Property
	Public Property WgBudgetMandatoryPercent As Decimal
		Get
			Return GetDecimalParam(WgBudgetMandatoryPercentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgBudgetMandatoryPercentID, value)
		End Set
	End Property

	''' <summary>
	''' Companion of WgBudgetMandatoryPercent under id 10039.
	''' </summary>
	Public Property NewWgBudgetMandatoryPercent As Decimal
		Get
			Return GetDecimalParam(NewWgBudgetMandatoryPercentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(NewWgBudgetMandatoryPercentID, value)
		End Set
	End Property
	Public Property WgBudgetMaxPayment As Decimal
		Get
			Return GetDecimalParam(WgBudgetMaxPaymentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgBudgetMaxPaymentID, value)
		End Set
	End Property
	''' <summary>
	''' Pairs by name with WgBudgetMaxPayment, but it is stored under its own id, 10040.
	''' </summary>
	Public Property NewWgEmployeeMaxPayment As Decimal
		Get
			Return GetDecimalParam(NewWgEmployeeMaxPaymentID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(NewWgEmployeeMaxPaymentID, value)
		End Set
	End Property
	Public Property WgEmployerVolPercReduce As Decimal
		Get
			Return GetDecimalParam(WgEmployerVolPercReduceID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(WgEmployerVolPercReduceID, value)
		End Set
	End Property
	''' <summary>
	''' Nullable date that marks a payroll cut-over; unset comes back as Nothing.
	''' </summary>
	Public Property WgDateOfPensionSystem As Date?
		Get
			Return GetDateParam(WgDateOfPensionSystemID)
		End Get
		Set(value As Date?)
			SetDateParam(WgDateOfPensionSystemID, value)
		End Set
	End Property
	Public Property WgInversCalcWithPension As Boolean
		Get
			Return GetBoolParam(WgInversCalcWithPensionID)
		End Get
		Set(value As Boolean)
			SetBoolParam(WgInversCalcWithPensionID, value)
		End Set
	End Property
	Public Property NextInvNum As String
		Get
			Return GetStringParam(NextInvNumID)
		End Get
		Set(value As String)
			SetStringParam(NextInvNumID, value)
		End Set
	End Property
	Public Property FAPartnerAccPur As String
		Get
			Return GetStringParam(FAPartnerAccPurID)
		End Get
		Set(value As String)
			SetStringParam(FAPartnerAccPurID, value)
		End Set
	End Property
	Public Property FARECExpAccount As String
		Get
			Return GetStringParam(FARECExpAccountID)
		End Get
		Set(value As String)
			SetStringParam(FARECExpAccountID, value)
		End Set
	End Property
	Public Property FARVLBalAccount As String
		Get
			Return GetStringParam(FARVLBalAccountID)
		End Get
		Set(value As String)
			SetStringParam(FARVLBalAccountID, value)
		End Set
	End Property
	Public Property FAOFFPRTExpAcc As String
		Get
			Return GetStringParam(FAOFFPRTExpAccID)
		End Get
		Set(value As String)
			SetStringParam(FAOFFPRTExpAccID, value)
		End Set
	End Property
	Public Property FANewDepCalcDate As Date?
		Get
			Return GetDateParam(FANewDepCalcDateID)
		End Get
		Set(value As Date?)
			SetDateParam(FANewDepCalcDateID, value)
		End Set
	End Property
	''' <summary>
	''' Decimal threshold stored as given; this class applies no sign or range check.
	''' </summary>
	Public Property FAGroupMinSumm As Decimal
		Get
			Return GetDecimalParam(FAGroupMinSummID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(FAGroupMinSummID, value)
		End Set
	End Property

	Public Property NextPartner As String
		Get
			Return GetStringParam(NextPartnerID)
		End Get
		Set(value As String)
			SetStringParam(NextPartnerID, value)
		End Set
	End Property

	Public Property NextMaterial As String
		Get
			Return GetStringParam(NextMaterialID)
		End Get
		Set(value As String)
			SetStringParam(NextMaterialID, value)
		End Set
	End Property

	Public Property NextService As String
		Get
			Return GetStringParam(NextServiceID)
		End Get
		Set(value As String)
			SetStringParam(NextServiceID, value)
		End Set
	End Property

	Public Property NextEmployee As String
		Get
			Return GetStringParam(NextEmployeeID)
		End Get
		Set(value As String)
			SetStringParam(NextEmployeeID, value)
		End Set
	End Property

	Public Property NextPartGroup As String
		Get
			Return GetStringParam(NextPartGroupID)
		End Get
		Set(value As String)
			SetStringParam(NextPartGroupID, value)
		End Set
	End Property

	Public Property NextMTGroup As String
		Get
			Return GetStringParam(NextMTGroupID)
		End Get
		Set(value As String)
			SetStringParam(NextMTGroupID, value)
		End Set
	End Property

	''' <summary>
	''' FromAdvanceHolder1Act and FromAdvanceHolder2Act are independent Decimals under ids 105 and
	''' 106.
	''' </summary>
	Public Property FromAdvanceHolder1Act As Decimal
		Get
			Return GetDecimalParam(FromAdvanceHolder1ActID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(FromAdvanceHolder1ActID, value)
		End Set
	End Property

	Public Property FromAdvanceHolder2Act As Decimal
		Get
			Return GetDecimalParam(FromAdvanceHolder2ActID)
		End Get
		Set(value As Decimal)
			SetDecimalParam(FromAdvanceHolder2ActID, value)
		End Set
	End Property


	Public Property QWIncomeNumber As String
		Get
			Return GetStringParam(QWIncomeNumberID)
		End Get
		Set(value As String)
			SetStringParam(QWIncomeNumberID, value)
		End Set
	End Property

	Public Property QWExploitNumber As String
		Get
			Return GetStringParam(QWExploitNumberID)
		End Get
		Set(value As String)
			SetStringParam(QWExploitNumberID, value)
		End Set
	End Property


	Public Property QWMoveNumber As String
		Get
			Return GetStringParam(QWMoveNumberID)
		End Get
		Set(value As String)
			SetStringParam(QWMoveNumberID, value)
		End Set
	End Property


	Public Property QWOffNumber As String
		Get
			Return GetStringParam(QWOffNumberID)
		End Get
		Set(value As String)
			SetStringParam(QWOffNumberID, value)
		End Set
	End Property


	Public Property QWOffBalanceAcc As String
		Get
			Return GetStringParam(QWOffBalanceAccID)
		End Get
		Set(value As String)
			SetStringParam(QWOffBalanceAccID, value)
		End Set
	End Property

	Public Property OffBalanceCorAcc As String
		Get
			Return GetStringParam(OffBalanceCorAccID)
		End Get
		Set(value As String)
			SetStringParam(OffBalanceCorAccID, value)
		End Set
	End Property
	Public Property EditSalaryTax As Boolean
		Get
			Return GetBoolParam(EditSalaryTaxID)
		End Get
		Set(value As Boolean)
			SetBoolParam(EditSalaryTaxID, value)
		End Set
	End Property

	Public Property CheckEntriesCorr As Boolean
		Get
			Return GetBoolParam(CheckEntriesCorrID)
		End Get
		Set(value As Boolean)
			SetBoolParam(CheckEntriesCorrID, value)
		End Set
	End Property

	Public Property MTOvExpNumber As String
		Get
			Return GetStringParam(MTOvExpNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTOvExpNumberID, value)
		End Set
	End Property

	Public Property VarianceAcc As String
		Get
			Return GetStringParam(VarianceAccID)
		End Get
		Set(value As String)
			SetStringParam(VarianceAccID, value)
		End Set
	End Property


	Public Property RvlAcc As String
		Get
			Return GetStringParam(RvlAccID)
		End Get
		Set(value As String)
			SetStringParam(RvlAccID, value)
		End Set
	End Property

	Public Property IBCreditAccount As String
		Get
			Return GetStringParam(IBCreditAccountID)
		End Get
		Set(value As String)
			SetStringParam(IBCreditAccountID, value)
		End Set
	End Property
	Public Property IBDebetAccount As String
		Get
			Return GetStringParam(IBDebetAccountID)
		End Get
		Set(value As String)
			SetStringParam(IBDebetAccountID, value)
		End Set
	End Property

	Public Property NextAnalyticGroup1 As String
		Get
			Return GetStringParam(NextAnalyticGroup1ID)
		End Get
		Set(value As String)
			SetStringParam(NextAnalyticGroup1ID, value)
		End Set
	End Property
	Public Property NextAnalyticGroup2 As String
		Get
			Return GetStringParam(NextAnalyticGroup2ID)
		End Get
		Set(value As String)
			SetStringParam(NextAnalyticGroup2ID, value)
		End Set
	End Property
	''' <summary>
	''' Վերլուծական խմբի քանակ
	''' </summary>
	Public Property AnalyticsCount As Int32
		Get
			' Int32 analytics count. The setter does not keep it in line with NextAnalyticGroup1
			' or NextAnalyticGroup2.
			Return GetIntegerParam(AnalyticsCountID)
		End Get
		Set(value As Int32)
			SetIntegerParam(AnalyticsCountID, value)
		End Set
	End Property

	Public Property EntriesWithBand As Boolean
		Get
			Return GetBoolParam(EntriesWithBandID)
		End Get
		Set(value As Boolean)
			SetBoolParam(EntriesWithBandID, value)
		End Set
	End Property

	''' <summary>
	''' Per-user flag keyed by UserId. The setter passes no fourth argument, unlike DefaultStorage.
	''' </summary>
	Public Property SaveDocBeforePrintECRCheck(UserId As Short) As Boolean
		Get
			Return GetBoolParam(SaveDocBeforePrintECRCheckID, UserId)
		End Get
		Set(value As Boolean)
			SetBoolParam(SaveDocBeforePrintECRCheckID, value, UserId)
		End Set
	End Property


	''' <summary>
	''' Per-user text. The code and name values for the check item have separate ids and must be set
	''' separately.
	''' </summary>
	Public Property ASECRCheckItemCode(UserId As Short) As String
		Get
			Return GetStringParam(ASECRCheckItemCodeID, UserId)
		End Get
		Set(value As String)
			SetStringParam(ASECRCheckItemCodeID, value, UserId)
		End Set
	End Property
	Public Property ASECRCheckItemName(UserId As Short) As String
		Get
			Return GetStringParam(ASECRCheckItemNameID, UserId)
		End Get
		Set(value As String)
			SetStringParam(ASECRCheckItemNameID, value, UserId)
		End Set
	End Property

	Public Property ECROperator(UserId As Short) As String
		Get
			Return GetStringParam(ECROperatorID, UserId)
		End Get
		Set(value As String)
			SetStringParam(ECROperatorID, value, UserId)
		End Set
	End Property

	''' <summary>
	''' Per-user ECR operator password. It is stored encrypted and handed back in clear text, with
	''' the cipher taken from myBOS.
	''' </summary>
	Public Property ECROperatorPassword(UserId As Short) As String
		Get
			Dim password = GetStringParam(ECROperatorPasswordID, UserId)
			' Blank or whitespace-only text is returned exactly as stored and never sent to
			' Decrypt. An unset password therefore comes back as stored text, not as an error.
			If Not String.IsNullOrWhiteSpace(password) Then
				' DirectCast throws InvalidCastException if myBOS holds a type other than
				' BusinessObjectsServer. The same cast is needed on both get and set.
				password = DirectCast(myBOS, BusinessObjectsServer).CS.Decrypt(password)
			End If
			Return password
		End Get
		Set(value As String)
			' This check mirrors the getter: blank input is written unencrypted, so the getter
			' reads it back without decrypting. Removing either check breaks the round trip for
			' empty passwords.
			If Not String.IsNullOrWhiteSpace(value) Then
				value = DirectCast(myBOS, BusinessObjectsServer).CS.Encrypt(value)
			End If
			' Only the ciphertext reaches PARAMS for non-blank input. Anything that reads
			' ECROperatorPasswordID directly, bypassing this property, sees encrypted text.
			SetStringParam(ECROperatorPasswordID, value, UserId)
		End Set
	End Property

	Public Property DefaultBankAcquiringAccount As String
		Get
			Return GetStringParam(DefaultBankAcquiringAccountID)
		End Get
		Set(value As String)
			SetStringParam(DefaultBankAcquiringAccountID, value)
		End Set
	End Property

	Public Property SupplierBook As String
		Get
			Return GetStringParam(SupplierBookID)
		End Get
		Set(value As String)
			SetStringParam(SupplierBookID, value)
		End Set
	End Property
	Public Property StateRegDate As Date?
		Get
			Return GetDateParam(StateRegDateID)
		End Get
		Set(value As Date?)
			SetDateParam(StateRegDateID, value)
		End Set
	End Property

	''' <summary>
	''' Company-wide Int32 under id 600. The setter passes any Int32 through without a limit.
	''' </summary>
	Public Property LoginQtyParam As Int32
		Get
			Return GetIntegerParam(LoginQtyParamID)
		End Get
		Set(value As Int32)
			SetIntegerParam(LoginQtyParamID, value)
		End Set
	End Property
	Public Property MTImportDeclarationNumber As String
		Get
			Return GetStringParam(MTImportDeclarationNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTImportDeclarationNumberID, value)
		End Set
	End Property

	Public Property CustomsFeeSyntAccount As String
		Get
			Return GetStringParam(CustomsFeeSyntAccountID)
		End Get
		Set(value As String)
			SetStringParam(CustomsFeeSyntAccountID, value)
		End Set
	End Property
	Public Property CustomsDutySyntAccount As String
		Get
			Return GetStringParam(CustomsDutySyntAccountID)
		End Get
		Set(value As String)
			SetStringParam(CustomsDutySyntAccountID, value)
		End Set
	End Property
	Public Property CustomsValueSyntAccount As String
		Get
			Return GetStringParam(CustomsValueSyntAccountID)
		End Get
		Set(value As String)
			SetStringParam(CustomsValueSyntAccountID, value)
		End Set
	End Property
	''' <summary>
	''' Per-user flag even though its id is Public. Callers must pass the UserId whose setting they
	''' mean.
	''' </summary>
	Public Property AllowEditCodeOfDirectories(UserId As Short) As Boolean
		Get
			Return GetBoolParam(AllowEditCodeOfDirectoriesID, UserId)
		End Get
		Set(value As Boolean)
			SetBoolParam(AllowEditCodeOfDirectoriesID, value, UserId)
		End Set
	End Property
	''' <summary>
	''' Per-user flag; one user's setting does not change another's.
	''' </summary>
	Public Property AllowGroupDelete(UserId As Short) As Boolean
		Get
			Return GetBoolParam(AllowGroupDeleteID, UserId)
		End Get
		Set(value As Boolean)
			SetBoolParam(AllowGroupDeleteID, value, UserId)
		End Set
	End Property
	Public Property MTVATCorrectionNumber As String
		Get
			Return GetStringParam(MTVATCorrectionNumberID)
		End Get
		Set(value As String)
			SetStringParam(MTVATCorrectionNumberID, value)
		End Set
	End Property
	''' <summary>
	''' Company-wide flag under id 10034, stored apart from the per-user ForETLExportDefaultValue.
	''' </summary>
	Public Property DBParticipateInETL As Boolean
		Get
			Return GetBoolParam(DBParticipateInETLID)
		End Get
		Set(value As Boolean)
			SetBoolParam(DBParticipateInETLID, value)
		End Set
	End Property
	''' <summary>
	''' Իսկ դա ճիշտ է `When`, երբ դուք գրանցվում եք `e-truenet, he` օգտագործում է կոդը (կոդը,
	''' երբ մատակարարի միջոցով փաստաթղթեր մուտքագրեք, այն ստեղծվում է
	''' լռելյայն օրինակի (կոդ) kamuserkagorcoghayin (կոդ) օրինակի անհատականացված կարգի:
	''' For ETL export default value
	''' </summary>
	Public Property ForETLExportDefaultValue(UserId As Short) As Boolean
		Get
			' Per-user default for ETL export, separate from the company-wide DBParticipateInETL
			' flag.
			Return GetBoolParam(ForETLExportDefaultValueID, UserId)
		End Get
		Set(value As Boolean)
			SetBoolParam(ForETLExportDefaultValueID, value, UserId)
		End Set
	End Property
	Public Property TransitAccForVacCalc As String
		Get
			Return GetStringParam(TransitAccForVacCalcID)
		End Get
		Set(value As String)
			SetStringParam(TransitAccForVacCalcID, value)
		End Set
	End Property
	Public Property AllowDiscountInPurchase As Boolean
		Get
			Return GetBoolParam(AllowDiscountInPurchaseID)
		End Get
		Set(value As Boolean)
			SetBoolParam(AllowDiscountInPurchaseID, value)
		End Set
	End Property
	''' <summary>
	''' A database that has no row for this id yet reads False, as in emergency mode.
	''' </summary>
	Public ReadOnly Property DefDateCalcPeriodIsFirstDay As Boolean
		Get
			If EmergencyMode OrElse GetParamValue(DefDateCalcPeriodIsFirstDayID) Is Nothing Then Return False
			Return GetBoolParam(DefDateCalcPeriodIsFirstDayID)
		End Get
	End Property

#End Region

#Region "Protected Set Params"
	''' <summary>
	''' Inverts the stored FilterOnAccPart flag in place, straight in PARAMS. A second call restores
	''' the original, so callers must run it exactly once per intended switch. It also flips the
	''' meaning of every existing row for this id at the same time, including per-user rows.
	''' </summary>
	Protected Friend Sub ViceVersaAccConstFilterOffEAccPartParameter()
		Using command = New SqlCommand()
			command.Connection = Me.Connection
			' Both spellings are handled because the flag may be stored as '1'/'0' or as
			' 'True'/'False'. Each spelling flips within itself, so '1' becomes '0' and never
			' 'False'.
			command.CommandText =
				" UPDATE PARAMS " &
				" SET fVALUE = " &
					" (CASE fVALUE " &
					  "  WHEN '1' THEN '0' " &
					  "  WHEN '0' THEN '1' " &
					  "  WHEN 'True'  THEN 'False' " &
					  "  WHEN 'False' THEN 'True' " &
					  "  ELSE fVALUE " &
					" END) " &
				" WHERE fPARID = " & FilterOnAccPartID
			' ExecuteNonQuery needs Me.Connection to be open, otherwise SqlClient throws
			' InvalidOperationException. If the connection has a pending local transaction,
			' SqlClient also throws, because command.Transaction is never assigned here.
			command.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Forces RemByDayOnRed to true for every row with this id. Unlike the flip above, running it
	''' again has no further effect.
	''' </summary>
	Protected Friend Sub SwitchONAccConstRemByDayOnRedParameter()
		Using command = New SqlCommand()
			command.Connection = Me.Connection
			' '1' and 'True' have no WHEN of their own, so they reach ELSE and end up as 'True'. A
			' value stored as '1' is therefore rewritten as 'True', and NULL or empty text becomes
			' 'True' as well.
			command.CommandText =
				" UPDATE PARAMS " &
				" SET fVALUE = " &
					" (CASE fVALUE " &
					  "  WHEN '0' THEN '1' " &
					  "  WHEN 'False' THEN 'True' " &
					  "  ELSE 'True' " &
					 " END) " &
				" WHERE fPARID = " & RemByDayOnRedID
			' The same rules apply as for the flip: the connection must be open, and there must be
			' no pending transaction unless command.Transaction is set.
			command.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Overwrites MinimumWage with a fixed literal for every row carrying MinimumWageID, whatever
	''' its current value or user. MinimumWageWithPension and NewMinimumWageWithPension keep
	''' separate ids and are not touched, so they can disagree with MinimumWage afterwards.
	''' </summary>
	Protected Friend Sub ChangeMinWagesParametr()
		Using command = New SqlCommand()
			' This command takes its connection from myBOS, while the neighbouring maintenance
			' methods use Me.Connection. It runs on whichever connection myBOS exposes, and
			' outside any transaction held on the other one.
			command.Connection = myBOS.Connection
			command.CommandText =
				" UPDATE PARAMS " &
				" SET fVALUE = " &
					  " 59523.81 " &
				" WHERE fPARID = " & MinimumWageID
			command.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Deletes rows outright instead of blanking them, so the change is not undone by setting a
	''' property back. Restoring the value needs a fresh insert through the base setter.
	''' </summary>
	Protected Friend Sub DeleteDateOfChageOfLegislationParametr()
		Using command = New SqlCommand()
			command.Connection = Me.Connection
			' The literal 152 is the same value as CreditForServAccID. This statement therefore
			' removes every stored CreditForServAcc row, company-wide and per-user alike. Any
			' later read of CreditForServAcc finds no row at all, not an empty one.
			command.CommandText =
				" DELETE FROM PARAMS " &
				" WHERE fPARID = 152 "
			command.ExecuteNonQuery()
		End Using
	End Sub
#End Region

End Class
