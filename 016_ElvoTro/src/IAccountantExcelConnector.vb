' Declares the dual COM interface that a COM client uses to connect to the accounting data, load
' reference records and documents into it, and read balances, turnovers and lookup values back.
' The members fall into four kinds. Connection and session calls. Flat Import and Edit calls that
' take partners, services, materials and employees field by field. Create and Import pairs, where
' each Create returns the exact type that its matching Import accepts, so a client can get an
' instance, fill it and hand it back. Query functions that return Decimal or String. Nothing in
' the interface holds state itself; any state shared between calls lives in the implementing
' class.
Imports System.Runtime.InteropServices                                  'Needed for ComVisible
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst           'Needed for SummaTypes
Imports QuataVik.Accountant.BusinessObjects.Exchange                     'Needed for Exchange

''' <summary>
''' ComVisible exposes the interface to COM. The fixed Guid is its interface identity in the type
''' library. InterfaceIsDual publishes it both as a vtable and through IDispatch, so early-bound and
''' late-bound clients can both call it. Early-bound clients depend on member order and signatures
''' under this same Guid, so inserting, reordering or retyping members breaks them until they are
''' rebuilt against the new type library.
''' </summary>
<ComVisible(True), Guid("84D4E272-54F5-4126-A241-35F9A05A36E4"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IAccountantExcelConnector
#Region "Մուտք համակարգ"
    ''' <summary>
    ''' A Property in a COM interface is published as a get accessor and a put accessor, so clients
    ''' can both read and assign CalcMode. Because the type is a plain Integer with no enum, the
    ''' implementation alone decides which values mean anything.
    ''' </summary>
    Property CalcMode As Integer

    Function IsConnected() As Boolean

    '*** Փակում է գործող տվյալների բազայի կապը
    Sub CloseConnection()

    '*** Կատարում է միացումը
    Sub Connect()

    ''' <summary>
    ''' msg is ByRef, which COM publishes as an in/out string. Whatever the implementation assigns
    ''' to msg reaches the caller along with the Boolean result. A late-bound caller only sees that
    ''' text if it passes a variable, not a literal or an expression.
    ''' </summary>
    Function TryConnect(ByRef msg As String) As Boolean

    Function LastErrorMessage() As String

    '*** Ցուցադրում է հաղորդագրություն օգտագործողին
    Sub MessageBox(ByVal Text As String, Optional ByVal icon As Integer = 0, Optional ByVal Caption As String = "")

    Function ShowCalculateParams(ByVal SheetsCount As Integer) As Boolean

    ''' <summary>
    ''' StartSession and EndSession take no arguments and return nothing, so at the interface level
    ''' a caller can only observe the session through the Boolean returned by Session.
    ''' </summary>
    Sub StartSession()

    Sub EndSession()

    Function Session() As Boolean
#End Region
#Region "Գործընկերներ"
    ''' <summary>
    ''' None of the 27 parameters is Optional, so every call must supply all of them in this exact
    ''' positional order. foreign and vatPayer are Boolean and saleDiscountPercent is Decimal.
    ''' contractDate and authorizationDate are passed as String, not Date, so the implementation
    ''' decides how their text is read.
    ''' </summary>
    Function ImportPartner(ByVal code As String, ByVal name As String, ByVal longName As String, ByVal type As String,
                           ByVal foreign As Boolean, ByVal taxCode As String, ByVal vatPayer As Boolean,
                           ByVal address As String, ByVal businessAddress As String,
                           ByVal managerName As String, ByVal managerPosition As String,
                           ByVal chiefAccountantName As String, ByVal chiefAccountantPosition As String,
                           ByVal mainAIM As String, ByVal phone As String, ByVal email As String,
                           ByVal stateRegister As String, ByVal passport As String,
                           ByVal contract As String, ByVal contractDate As String, ByVal settlementAccount As String,
                           ByVal saleDiscountPercent As Decimal, ByVal buyerAdditionalData As String,
                           ByVal buyerShippingMethod As String, ByVal byWhomFio As String,
                           ByVal authorizationNumber As String, ByVal authorizationDate As String) As Boolean

    ''' <summary>
    ''' This is not a copy of ImportPartner's list. It has 26 parameters because settlementAccount
    ''' is absent, and foreign, vatPayer and saleDiscountPercent are Strings. Every argument after
    ''' contractDate therefore sits one position earlier than in ImportPartner. A positional call
    ''' copied from an ImportPartner call would put the settlement-account text into
    ''' saleDiscountPercent.
    ''' </summary>
    Function EditPartner(ByVal code As String, ByVal name As String, ByVal longName As String, ByVal type As String,
                         ByVal foreign As String, ByVal taxCode As String, ByVal vatPayer As String,
                         ByVal address As String, ByVal businessAddress As String,
                         ByVal managerName As String, ByVal managerPosition As String,
                         ByVal chiefAccountantName As String, ByVal chiefAccountantPosition As String,
                         ByVal mainAIM As String, ByVal phone As String, ByVal email As String,
                         ByVal stateRegister As String,
                         ByVal passport As String, ByVal contract As String, ByVal contractDate As String,
                         ByVal saleDiscountPercent As String, ByVal buyerAdditionalData As String,
                         ByVal buyerShippingMethod As String, ByVal byWhomFio As String,
                         ByVal authorizationNumber As String, ByVal authorizationDate As String) As Boolean

    ''' <summary>
    ''' EditPartner has no settlement-account parameter, so this is the call in this interface that
    ''' attaches accounts to a partner, keyed by PartnerCode, with IsDefault passed as a Boolean per
    ''' account.
    ''' </summary>
    Function ImportPartSettlementAccount(ByVal PartnerCode As String, ByVal AccCode As String, ByVal AccName As String,
                                         ByVal IsDefault As Boolean) As Boolean
#End Region
#Region "Ծառայություններ"
    ''' <summary>
    ''' There are two sets of prices. Price and RetailPrice are Decimals with no currency of their
    ''' own, while CurrPrice is paired with CurrCode. VAT is a Boolean flag, and all 11 arguments
    ''' are required.
    ''' </summary>
    Function ImportService(ByVal Code As String, ByVal Name As String, ByVal LongName As String, ByVal Unit As String,
                           ByVal SyntAcc As String, ByVal Price As Decimal, ByVal RetailPrice As Decimal, ByVal CurrCode As String,
                           ByVal CurrPrice As Decimal, ByVal BarCode As String, ByVal VAT As Boolean) As Boolean
#End Region
#Region "Նյութական արժեքներ"
    ''' <summary>
    ''' All 23 parameters are required. [Group] is bracketed only to escape a VB keyword, and COM
    ''' clients see the name Group. Prices, EcoFeeRate, Coeff, MinQty and MaxQTY are Decimals and
    ''' VAT is Boolean.
    ''' </summary>
    Function ImportMaterial(ByVal Code As String, ByVal Name As String, ByVal LongName As String, ByVal Unit As String,
                            ByVal [Group] As String, ByVal CPACode As String, ByVal SyntAcc As String, ByVal MTSaleIncomeAcc As String,
                            ByVal MTRetailSaleIncomeAcc As String, ByVal MTSaleExpenseAcc As String, ByVal ExpMethod As String,
                            ByVal Description As String, ByVal BarCode As String, ByVal Price As Decimal, ByVal RetailPrice As Decimal,
                            ByVal CurrCode As String, ByVal CurrPrice As Decimal, ByVal VAT As Boolean, ByVal EcoFeeRate As Decimal,
                            ByVal Coeff As Decimal, ByVal MinQty As Decimal, ByVal MaxQTY As Decimal, ByVal ExternalCode As String) As Boolean

    ''' <summary>
    ''' The parameters keep the same 23 positions as ImportMaterial, so a positional call built for
    ''' one lines up with the other. However, Price, RetailPrice, CurrPrice, VAT, EcoFeeRate, Coeff,
    ''' MinQty and MaxQty arrive here as Strings, and any conversion is left to the implementation.
    ''' </summary>
    Function EditMaterial(ByVal Code As String, ByVal Name As String, ByVal LongName As String, ByVal Unit As String,
                          ByVal [Group] As String, ByVal CPACode As String, ByVal SyntAcc As String, ByVal MTSaleIncomeAcc As String,
                          ByVal MTRetailSaleIncomeAcc As String, ByVal MTSaleExpenseAcc As String, ByVal ExpMethod As String,
                          ByVal Description As String, ByVal BarCode As String, ByVal Price As String, ByVal RetailPrice As String,
                          ByVal CurrCode As String, ByVal CurrPrice As String, ByVal VAT As String,
                          ByVal EcoFeeRate As String, ByVal Coeff As String, ByVal MinQty As String, ByVal MaxQty As String,
                          ByVal ExternalCode As String) As Boolean

    ''' <summary>
    ''' Coeff is a String here, whereas ImportMaterial takes Coeff as a Decimal. PartnerItemCode and
    ''' InternalItemCode are separate arguments, so one call relates a partner's item code to an
    ''' internal one.
    ''' </summary>
    Function ImportPartnersMT(ByVal PartnerCode As String, ByVal Type As String, ByVal PartnerItemCode As String,
                              ByVal PartnerItemName As String, ByVal PartnerItemUnit As String,
                              ByVal Coeff As String, ByVal InternalItemCode As String) As Boolean
#End Region
#Region "Աշխատակիցներ"
    '*** Ստեղծում է աշխատակցի օբյեկտ
    Function CreateEmployee() As Employee

    '*** Իրականացնում է Employee տեսակի փաստաթղթի (Աշխատակից) ներմուծումը
    Function ImportEmployee(ByVal Empl As Employee, ByVal FeeCode As String, ByVal Amount As Decimal) As Boolean
    ''' <summary>
    ''' The employee is passed as the object from CreateEmployee. The extra fields, including
    ''' Birthday, GivenDate, TradeUnionPercent and the IsRegisteredInSameStay flag, are all Strings
    ''' rather than Date, Decimal or Boolean.
    ''' </summary>
    Function EditEmployee(ByVal Empl As Employee, ByVal Birthday As String, ByVal TradeUnionPercent As String,
                          ByVal GivenDate As String, ByVal RegistrationPlace As String,
                          ByVal IsRegisteredInSameStay As String, ByVal StayPlace As String) As Boolean
    ''' <summary>
    ''' Unlike ImportEmployee, this call identifies the employee by the EmplCode string instead of
    ''' an Employee object, so it needs no object from CreateEmployee. Amount is a Decimal and
    ''' IsDefault a Boolean.
    ''' </summary>
    Function ImportEmployeeFeeHold(ByVal EmplCode As String, ByVal FeeCode As String, ByVal Amount As Decimal, ByVal IsDefault As Boolean) As Boolean
#End Region
#Region "Ֆիքսված ակտիվներ"
    '*** Ստեղծում է FAPPP_PurchasePutting 'Ֆիքսված ակտիվների ձեռքբերում և շահագործման հանձնում' փաստաթղթի օբյեկտը
    Function CreatePPTInvNum() As FAPPP_PurchasePutting

    '*** Ստեղծում է 'Գույքագրման քարտ' (InvNum) տեսակի փաստաթղթի օբյեկտը
    Function CreateInvNum() As InvNum

    '*** Կատարում է 'Գույքագրման քարտ' (InvNum) տեսակի փաստաթղթի ներմուծում
    Function ImportInvNum(ByVal FAInvNum As InvNum) As Boolean

    '*** Վերադարձնում է հաջորդ փաստաթղթի համարը՝ ըստ նախորդի
    Function GetNextDocNum(ByVal DocNum As String) As String
#End Region
#Region "Memorial Order"
    ''' <summary>
    ''' The same pattern holds for every Create/Import pair below. Create returns the document type
    ''' and Import takes that type back and reports the outcome as a Boolean, so a client without
    ''' its own way to construct these types gets them through the Create call.
    ''' </summary>
    Function CreateMemOrder() As MemOrder

    Function ImportMemOrder(ByVal MemOrderDoc As MemOrder) As Boolean
#End Region
#Region "Նյութական արժեքների շարժ և փաստաթղթի տեսակ"
    ''' <summary>
    ''' The retail and non-retail invoices are separate types, MTInvoiceRetailGE and MTInvoiceGE. An
    ''' object from CreateMTInvoice does not match the parameter type of ImportMTInvoiceRetail, and
    ''' the reverse holds too.
    ''' </summary>
    Function CreateMTInvoiceRetail() As MTInvoiceRetailGE

    Function ImportMTInvoiceRetail(ByVal MTInvoiceRetailDoc As MTInvoiceRetailGE) As Boolean

    Function CreateMTInvoice() As MTInvoiceGE

    Function ImportMTInvoice(ByVal MTInvoiceDoc As MTInvoiceGE) As Boolean

    '*** Ստեղծում է նյութական արժեքների մուտքի փաստաթղթի օբյեկտը
    Function CreateMTIncome() As MTIncomeGE

    '*** Կատարում է նյութական արժեքների մուտքի փաստաթղթի ներմուծումը
    Function ImportMTIncome(ByVal MTIncomeDoc As MTIncomeGE) As Boolean

    '*** Ստեղծում է նյութական արժեքների տեղափոխման փաստաթղթի օբյեկտը
    Function CreateMTMove() As MTMoveGE

    '*** Կատարում է նյութական արժեքների տեղափոխման փաստաթղթի ներմուծումը
    Function ImportMTMove(ByVal MTMoveDoc As MTMoveGE) As Boolean
#End Region
#Region "Կատարված աշխատանքների մասին փաստաթուղթ"
    '*** Ստեղծում է QWIncome տիպի փաստաթղթի օբյեկտը
    Function CreateQWIncome() As QWIncome

    '*** Կատարում է QWIncome փաստաթղթի ներմուծումը
    Function ImportQWIncome(ByVal QWIncomeDoc As QWIncome) As Boolean
#End Region
#Region "Ստացված ծառայությունների ակտ և փաստաթղթի տեսակ"
    '*** Ստեղծում է ReceivedService փաստաթղթի օբյեկտը
    Function CreateReceivedService() As ReceivedService

    '*** Կատարում է ReceivedService փաստաթղթի ներմուծումը
    Function ImportReceivedService(ByVal ReceivedServiceDoc As ReceivedService) As Boolean
#End Region
#Region "Նյութական արժեքների ելքի փաստաթղթի տեսակ"
    '*** Ստեղծում է նյութական արժեքների ելքի փաստաթղթի օբյեկտը
    Function CreateMTExpense() As MTExpense

    '*** Կատարում է նյութական արժեքների ելքի փաստաթղթի ներմուծումը
    Function ImportMTExpense(ByVal MTExpenseDoc As MTExpense) As Boolean
#End Region
#Region "Դրամարկղային գործառնություն"
    ''' <summary>
    ''' In ImportCashIn and ImportCashOut the parameter has the same name as its type. Inside an
    ''' implementing method that name means the parameter wherever it is used as an expression.
    ''' </summary>
    Function CreateCashIn() As CashIn
    Function ImportCashIn(ByVal CashIn As CashIn) As Boolean
    Function CreateCashOut() As CashOut
    Function ImportCashOut(ByVal CashOut As CashOut) As Boolean
    ''' <summary>
    ''' The type returned and accepted here is PayOrd, and the parameter is named PayOrder.
    ''' </summary>
    Function CreatePayOrder() As PayOrd
    Function ImportPayOrder(ByVal PayOrder As PayOrd) As Boolean
#End Region
#Region "Աշխատավարձի փաստաթղթի տեսակներ"
    '*** Ստեղծում է WGConstFeeHold տեսակի փաստաթղթի օբյեկտը
    Function CreateConstFeeHold() As WGConstFeeHold

    '*** Կատարում է WGConstFeeHold փաստաթղթի ներմուծումը
    Function ImportConstFeeHold(ByVal ConstFeeHoldDoc As WGConstFeeHold) As Boolean

    '*** Ստեղծում է WGAffirmWages տեսակի փաստաթղթի օբյեկտը
    Function CreateAffirmWages() As WGAffirmWages

    '*** Կատարում է WGAffirmWages փաստաթղթի ներմուծումը
    Function ImportAffirmWages(ByVal AffirmWagesDoc As WGAffirmWages) As Boolean

#End Region
#Region "Վերադարձ գնորդներից փաստաթղթի տեսակ"
    '*** Ստեղծում է MTReturnFromCustomer տեսակի փաստաթղթի օբյեկտը
    Function CreateMTReturnFromCustomer() As MTReturnFromCustomerGE

    '*** Կատարում է MTReturnFromCustomer փաստաթղթի ներմուծումը
    Function ImportMTReturnFromCustomer(ByVal MTRetFromCustDoc As MTReturnFromCustomerGE, ByVal BaseDocType As String, ByVal BaseDocDate As String, ByVal BaseDocNum As String) As Boolean
#End Region
#Region "Նյութական արժեքների վերադարձ մատակարարին փաստաթղթի տեսակ"
    '*** Ստեղծում է MTReturnToSupplier տեսակի փաստաթղթի օբյեկտը
    Function CreateMTReturnToSupplier() As MTReturnToSupplierGE

    '*** Կատարում է MTReturnToSupplier փաստաթղթի ներմուծումը
    Function ImportMTReturnToSupplier(ByVal MTRetToSupDoc As MTReturnToSupplierGE) As Boolean
#End Region
#Region "Օպերացիաների կատարում"
    ''' <summary>
    ''' BeginDate is declared as Date while EndDate is declared as String, so a COM caller passes a
    ''' date value for the first and text for the second. Any comparison between the two depends on
    ''' how the implementation reads EndDate.
    ''' </summary>
    Function ExportReports(ByVal Branch As String, ByVal Path As String, ByVal BeginDate As Date, ByVal EndDate As String) As Boolean
#End Region
#Region "Ֆիքսված ակտիվների այլ փաստաթղթեր"
    ''' <summary>
    ''' FASTR uses the plain pattern of one Create and one Import taking only the document.
    ''' </summary>
    Function CreateFASTR() As FASTR

    Function ImportFASTR(ByVal FASTRDoc As FASTR) As Boolean

    Function CreateFARevaluation() As FARevaluation

    ''' <summary>
    ''' Unlike the other Import members, this one has a second, required Integer after the document.
    ''' A late-bound call that passes only the FARevaluation object fails to bind.
    ''' </summary>
    Function ImportFARevaluation(ByVal FARevaluationDoc As FARevaluation, ByVal EmptyArgs As Integer) As Boolean
#End Region
#Region "Կոմպլեկտավորում"
    ''' <summary>
    ''' A complectation and its parts each have their own Create and Import calls. No parameter ties
    ''' a part to a complectation, so any link between them is carried inside the objects.
    ''' </summary>
    Function CreateMTComplectation() As MTComplectation

    Function CreateMTComplectPart() As MTComplectPart

    Function ImportMTComplectation(ByVal mtComplectation As MTComplectation) As Boolean

    Function ImportMTComplectPart(ByVal mtComplectPart As MTComplectPart) As Boolean
#End Region
#Region "Գնացուցակ"
    Function CreatePriceList() As PriceList

    ''' <summary>
    ''' The parameter priceList differs from its type PriceList only by letter case. VB names ignore
    ''' case, so inside an implementation the parameter hides the type in expressions.
    ''' </summary>
    Function ImportPriceList(ByVal priceList As PriceList) As Boolean
#End Region
#Region "Մնացորդներ և շրջանառություններ"
    ''' <summary>
    ''' In every query below, the filter parameters are single Strings even where the name is
    ''' plural, so any list syntax is up to the implementation. Date parameters are Object with a
    ''' default of Nothing, which COM carries as a VARIANT. A caller can therefore omit a date or
    ''' pass a cell value as it is, and the implementation can tell an omitted date from a real one.
    ''' Every result is a Decimal.
    ''' </summary>
    Function RemCrAn1(ByVal Analytic1s As String, Optional ByVal SyntAccounts As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function RemCrAn2(ByVal Analytic2s As String, Optional ByVal SyntAccounts As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function RemDbAn1(ByVal Analytic1s As String, Optional ByVal SyntAccounts As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function RemDbAn2(ByVal Analytic2s As String, Optional ByVal SyntAccounts As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    ''' <summary>
    ''' The Cur forms move CurrCode to the front and make it required, and they drop the trailing
    ''' CurrCode. For example, RemCrAn1(an, acc, , cur) becomes CurRemCrAn1(cur, an, acc).
    ''' </summary>
    Function CurRemCrAn1(ByVal CurrCode As String, ByVal Analytic1s As String, Optional ByVal SyntAccount As String = "", Optional ByVal RemDate As Object = Nothing) As Decimal
    Function CurRemCrAn2(ByVal CurrCode As String, ByVal Analytic2s As String, Optional ByVal SyntAccount As String = "", Optional ByVal RemDate As Object = Nothing) As Decimal
    Function CurRemDbAn1(ByVal CurrCode As String, ByVal Analytic1s As String, Optional ByVal SyntAccount As String = "", Optional ByVal RemDate As Object = Nothing) As Decimal
    Function CurRemDbAn2(ByVal CurrCode As String, ByVal Analytic2s As String, Optional ByVal SyntAccount As String = "", Optional ByVal RemDate As Object = Nothing) As Decimal
    ''' <summary>
    ''' Beyond accounts, period and currency, this takes optional Analytic1 and Analytic2 filters,
    ''' both defaulting to an empty string, after CurrCode.
    ''' </summary>
    Function TurnDbAccGr(ByVal SyntAccounts As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal CurrCode As String = "", Optional ByVal Analytic1 As String = "", Optional ByVal Analytic2 As String = "") As Decimal
    Function TurnCrAccGr(ByVal SyntAccounts As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal CurrCode As String = "", Optional ByVal Analytic1 As String = "", Optional ByVal Analytic2 As String = "") As Decimal
    ''' <summary>
    ''' The debit and credit sides each take their own currency and analytic filters. All ten
    ''' parameters are positional, and after the two accounts and the two dates come CurrCodeDb,
    ''' CurrCodeCr, Analytic1Db, Analytic2Db, Analytic1Cr and Analytic2Cr in that order.
    ''' </summary>
    Function TurnDbCrAccGr(ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal CurrCodeDb As String = "", Optional ByVal CurrCodeCr As String = "", Optional ByVal Analytic1Db As String = "", Optional ByVal Analytic2Db As String = "", Optional ByVal Analytic1Cr As String = "", Optional ByVal Analytic2Cr As String = "") As Decimal
    ''' <summary>
    ''' The account-level balances put RemDate before CurrCode. RemCr(acc, d) is the date-only form,
    ''' while RemCr(acc, , cur) filters by currency alone.
    ''' </summary>
    Function RemCr(ByVal SyntAccounts As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function RemDb(ByVal SyntAccounts As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function CurRemCr(ByVal CurrCode As String, ByVal SyntAccounts As String, Optional ByVal RemDate As Object = Nothing) As Decimal
    Function CurRemDb(ByVal CurrCode As String, ByVal SyntAccounts As String, Optional ByVal RemDate As Object = Nothing) As Decimal
    ''' <summary>
    ''' The S-suffixed forms have parameter lists identical to RemCr, RemDb, CurRemCr and CurRemDb,
    ''' so switching between the two families changes only the member name at the call site.
    ''' </summary>
    Function RemCrS(ByVal SyntAccounts As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function RemDbS(ByVal SyntAccounts As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function CurRemCrS(ByVal CurrCode As String, ByVal SyntAccounts As String, Optional ByVal RemDate As Object = Nothing) As Decimal
    Function CurRemDbS(ByVal CurrCode As String, ByVal SyntAccounts As String, Optional ByVal RemDate As Object = Nothing) As Decimal
    ''' <summary>
    ''' Turnovers take a period as StartDate then EndDate, both Object, in place of the single
    ''' RemDate of the balance functions.
    ''' </summary>
    Function TurnCr(ByVal SyntAccounts As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function TurnDb(ByVal SyntAccounts As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal
    Function CurTurnCr(ByVal CurrCode As String, ByVal SyntAccounts As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing) As Decimal
    Function CurTurnDb(ByVal CurrCode As String, ByVal SyntAccounts As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing) As Decimal
    ''' <summary>
    ''' The debit and credit accounts are both required. Each side has its own optional currency
    ''' code after the two dates.
    ''' </summary>
    Function TurnDbCr(ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal CurrCodeDb As String = "", Optional ByVal CurrCodeCr As String = "") As Decimal
    ''' <summary>
    ''' Here one required CurrCode comes first and applies to both sides, where TurnDbCr allows
    ''' separate debit and credit currencies.
    ''' </summary>
    Function CurTurnDbCr(ByVal CurrCode As String, ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing) As Decimal
    ''' <summary>
    ''' Both currency codes are required and placed before the dates. By contrast, TurnDbCr has them
    ''' optional and after the dates, so positional calls cannot be moved between the two unchanged.
    ''' </summary>
    Function CurTurnDbCrExt(ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, ByVal CurrCodeDb As String, ByVal CurrCodeCr As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing) As Decimal
    ''' <summary>
    ''' The parameter order differs from RemCrAn1. Here RemDate comes second and SyntAccount third,
    ''' while RemCrAn1 has SyntAccounts second. A positional call RemCrAn1(x, y) binds y as
    ''' accounts, but RemCrAn(x, y) binds y as the date.
    ''' </summary>
    Function RemCrAn(ByVal Partners As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function RemDbAn(ByVal Partners As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function CurRemCrAn(ByVal CurrCode As String, ByVal Partners As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurRemDbAn(ByVal CurrCode As String, ByVal Partners As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    ''' <summary>
    ''' The ByAnGroup forms repeat the RemCrAn parameter order, but their required first argument is
    ''' PartnerGroups instead of Partners. The S-suffixed variants share exactly the same list.
    ''' </summary>
    Function RemCrByAnGroup(ByVal PartnerGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function RemCrByAnGroupS(ByVal PartnerGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function RemDbByAnGroup(ByVal PartnerGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function RemDbByAnGroupS(ByVal PartnerGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function CurRemCrByAnGroup(ByVal CurrCode As String, ByVal PartnerGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurRemDbByAnGroup(ByVal CurrCode As String, ByVal PartnerGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    ''' <summary>
    ''' These follow the RemCrAn order with the single RemDate replaced by StartDate and EndDate, so
    ''' SyntAccount lands in position four and CurrCode in position five.
    ''' </summary>
    Function TurnCrAn(ByVal Partners As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function TurnDbAn(ByVal Partners As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function CurTurnCrAn(ByVal CurrCode As String, ByVal Partners As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurTurnDbAn(ByVal CurrCode As String, ByVal Partners As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurTurnCrByAnGroup(ByVal CurrCode As String, ByVal PartnerGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurTurnDbByAnGroup(ByVal CurrCode As String, ByVal PartnerGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    ''' <summary>
    ''' Past the usual group, period, account and currency filters, this takes optional
    ''' SyntAccountDb and CurrCodeDb for the debit side of the same entries. TurnDbByAnGroup mirrors
    ''' it with SyntAccountCr and CurrCodeCr.
    ''' </summary>
    Function TurnCrByAnGroup(ByVal PartnerGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "", Optional ByVal SyntAccountDb As String = "", Optional ByVal CurrCodeDb As String = "") As Decimal
    Function TurnDbByAnGroup(ByVal PartnerGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "", Optional ByVal SyntAccountCr As String = "", Optional ByVal CurrCodeCr As String = "") As Decimal
    ''' <summary>
    ''' Debit and credit partner filters are both required. They are followed by the period, then
    ''' account and currency filters for each side, each pair in debit-then-credit order.
    ''' </summary>
    Function TurnDbCrAn(ByVal PartnerDb As String, ByVal PartnerCr As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccountDb As String = "", Optional ByVal SyntAccountCr As String = "", Optional ByVal CurrCodeDb As String = "", Optional ByVal CurrCodeCr As String = "") As Decimal
    Function CurTurnDbCrAn(ByVal CurrCode As String, ByVal PartnerDb As String, ByVal PartnerCr As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccountDb As String = "", Optional ByVal SyntAccountCr As String = "") As Decimal
    ''' <summary>
    ''' The Ext form requires CurrCodeDb and CurrCodeCr right after the two partners, while
    ''' CurTurnDbCrAn takes one leading CurrCode for both sides.
    ''' </summary>
    Function CurTurnDbCrAnExt(ByVal PartnerDb As String, ByVal PartnerCr As String, ByVal CurrCodeDb As String, ByVal CurrCodeCr As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccountDb As String = "", Optional ByVal SyntAccountCr As String = "") As Decimal
    ''' <summary>
    ''' In each PartTurn and PartRem function the analytic named in the suffix is required and sits
    ''' second, and the other analytic follows as Optional. PartTurnCrByAn1(p, a1, a2) and
    ''' PartTurnCrByAn2(p, a2, a1) therefore filter the same two analytics with the arguments
    ''' swapped.
    ''' </summary>
    Function PartTurnCrByAn1(ByVal Partners As String, ByVal Analytic1 As String, Optional ByVal Analytic2 As String = "", Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function PartTurnCrByAn2(ByVal Partners As String, ByVal Analytic2 As String, Optional ByVal Analytic1 As String = "", Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function PartTurnDbByAn1(ByVal Partners As String, ByVal Analytic1 As String, Optional ByVal Analytic2 As String = "", Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function PartTurnDbByAn2(ByVal Partners As String, ByVal Analytic2 As String, Optional ByVal Analytic1 As String = "", Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function CurPartTurnCrByAn1(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic1 As String, Optional ByVal Analytic2 As String = "", Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurPartTurnCrByAn2(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic2 As String, Optional ByVal Analytic1 As String = "", Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurPartTurnDbByAn1(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic1 As String, Optional ByVal Analytic2 As String = "", Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurPartTurnDbByAn2(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic2 As String, Optional ByVal Analytic1 As String = "", Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    ''' <summary>
    ''' These are the balance counterparts of the PartTurn functions. They keep the same analytic
    ''' ordering, and a single RemDate replaces the period.
    ''' </summary>
    Function PartRemCrByAn1(ByVal Partners As String, ByVal Analytic1 As String, Optional ByVal Analytic2 As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function PartRemCrByAn2(ByVal Partners As String, ByVal Analytic2 As String, Optional ByVal Analytic1 As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function PartRemDbByAn1(ByVal Partners As String, ByVal Analytic1 As String, Optional ByVal Analytic2 As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    Function PartRemDbByAn2(ByVal Partners As String, ByVal Analytic2 As String, Optional ByVal Analytic1 As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "", Optional ByVal CurrCode As String = "") As Decimal
    ''' <summary>
    ''' The Cur forms prepend a required CurrCode and drop the trailing CurrCode, leaving
    ''' SyntAccount last.
    ''' </summary>
    Function CurPartRemCrByAn1(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic1 As String, Optional ByVal Analytic2 As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurPartRemCrByAn2(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic2 As String, Optional ByVal Analytic1 As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurPartRemDbByAn1(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic1 As String, Optional ByVal Analytic2 As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    Function CurPartRemDbByAn2(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic2 As String, Optional ByVal Analytic1 As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal SyntAccount As String = "") As Decimal
    ''' <summary>
    ''' SummaType is the SummaTypes enum imported from CommonConst, and omitting it gives
    ''' SummaTypes.NCCSumm. A late-bound caller without the type library has to pass the underlying
    ''' integer value. Renumbering the enum changes the meaning of such calls.
    ''' </summary>
    Function MTRemSum(ByVal Materials As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    ''' <summary>
    ''' This matches MTRemSum except that the first argument selects material groups in place of
    ''' individual materials. SummaType keeps the same SummaTypes.NCCSumm default.
    ''' </summary>
    Function MTGroupRemSum(ByVal MTGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    ''' <summary>
    ''' The Count forms have no SummaType parameter. The Sum and Count pairs otherwise share their
    ''' leading arguments.
    ''' </summary>
    Function MTRemCount(ByVal Materials As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal Storages As String = "") As Decimal
    Function MTGroupRemCount(ByVal MTGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal Storages As String = "") As Decimal
    ''' <summary>
    ''' PriceType is required and comes first, ahead of the material filter, which is the reverse of
    ''' MTRemSum where materials lead.
    ''' </summary>
    Function MTRemPriceSum(ByVal PriceType As String, ByVal Materials As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal Storages As String = "") As Decimal
    ''' <summary>
    ''' [date] is bracketed because Date is a VB keyword, and COM clients see the parameter as date.
    ''' It is an Object like the other optional dates, so it can be omitted.
    ''' </summary>
    Function GetMTPriceByPriceType(ByVal PriceType As String, ByVal materials As String, Optional ByVal [date] As Object = Nothing) As Decimal
    Function MTGroupRemPriceSum(ByVal PriceType As String, ByVal MTGroups As String, Optional ByVal RemDate As Object = Nothing, Optional ByVal Storages As String = "") As Decimal
    ''' <summary>
    ''' The In and Out turnover functions add an optional SyntAccounts filter after Storages. For
    ''' the Sum forms SummaType stays last, so it is the sixth positional argument.
    ''' </summary>
    Function MTTurnInSum(ByVal Materials As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SyntAccounts As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTGroupTurnInSum(ByVal MTGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SyntAccounts As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTTurnInCount(ByVal Materials As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SyntAccounts As String = "") As Decimal
    Function MTGroupTurnInCount(ByVal MTGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SyntAccounts As String = "") As Decimal
    Function MTTurnOutSum(ByVal Materials As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SyntAccounts As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTGroupTurnOutSum(ByVal MTGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SyntAccounts As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTTurnOutCount(ByVal Materials As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SyntAccounts As String = "") As Decimal
    Function MTGroupTurnOutCount(ByVal MTGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SyntAccounts As String = "") As Decimal
    ''' <summary>
    ''' OpType is required and comes second, and these functions have no SyntAccounts filter, so
    ''' SummaType moves up to the sixth position after Storages.
    ''' </summary>
    Function MTTurnOperSum(ByVal Materials As String, ByVal OpType As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTGroupTurnOperSum(ByVal MTGroups As String, ByVal OpType As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTTurnOperCount(ByVal Materials As String, ByVal OpType As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "") As Decimal
    Function MTGroupTurnOperCount(ByVal MTGroups As String, ByVal OpType As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "") As Decimal
    ''' <summary>
    ''' Movements take both StorageIn and StorageOut as required arguments, in place of the single
    ''' optional Storages filter.
    ''' </summary>
    Function MTMoveSum(ByVal Materials As String, ByVal StorageIn As String, ByVal StorageOut As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTGroupMoveSum(ByVal MTGroups As String, ByVal StorageIn As String, ByVal StorageOut As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTMoveCount(ByVal Materials As String, ByVal StorageIn As String, ByVal StorageOut As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing) As Decimal
    Function MTGroupMoveCount(ByVal MTGroups As String, ByVal StorageIn As String, ByVal StorageOut As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing) As Decimal
    ''' <summary>
    ''' Partners is the optional fifth argument here. SummaType follows it, so selecting a SummaType
    ''' positionally means passing or skipping Partners first.
    ''' </summary>
    Function MTSaleSum(ByVal Materials As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal Partners As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    ''' <summary>
    ''' In contrast to MTSaleSum, Partners is required and is the second argument, and the dates and
    ''' Storages shift right by one.
    ''' </summary>
    Function MTCostSaleSumByPartner(ByVal Materials As String, ByVal Partners As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTGroupSaleSum(ByVal MTGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal Partners As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTSaleQty(ByVal Materials As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal Partners As String = "") As Decimal
    Function MTGroupSaleQty(ByVal MTGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal Partners As String = "") As Decimal
    ''' <summary>
    ''' These take PartnerGroups in the position where MTSaleSum takes Partners, so positional calls
    ''' line up between the two families.
    ''' </summary>
    Function MTSaleSumByPRGroup(ByVal Materials As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal PartnerGroups As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTGroupSaleSumByPRGroup(ByVal MTGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal PartnerGroups As String = "", Optional ByVal SummaType As SummaTypes = SummaTypes.NCCSumm) As Decimal
    Function MTSaleQtyByPRGroup(ByVal Materials As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal PartnerGroups As String = "") As Decimal
    Function MTGroupSaleQtyByPRGroup(ByVal MTGroups As String, Optional ByVal StartDate As Object = Nothing, Optional ByVal EndDate As Object = Nothing, Optional ByVal Storages As String = "", Optional ByVal PartnerGroups As String = "") As Decimal
#End Region
#Region "Վճարումներ հաշվից"
    Function CreateWgPaymentFromAcc() As WGPaymentsFromAcc

    ''' <summary>
    ''' The type is WGPaymentsFromAcc, plural, while the Create and Import names and the parameter
    ''' use the singular, so they must be spelled as declared.
    ''' </summary>
    Function ImportwgPaymentFromAcc(ByVal wgPaymentFromAcc As WGPaymentsFromAcc) As Boolean
#End Region
#Region "Տեղեկատու ֆունկցիաներ"
    ''' <summary>
    ''' IsFullName is Optional and defaults to False. The same flag appears on the service and
    ''' partner name lookups.
    ''' </summary>
    Function GetMTNameByCode(ByVal MTCode As String, Optional ByVal IsFullName As Boolean = False) As String
    Function GetMTCodeByName(ByVal Name As String, Optional ByVal IsFullName As Boolean = False) As String
    Function GetServiceNameByCode(ByVal ServCode As String, Optional ByVal IsFullName As Boolean = False) As String
    Function GetServiceCodeByName(ByVal Name As String, Optional ByVal IsFullName As Boolean = False) As String
    ''' <summary>
    ''' Unlike the other queries, the dates here are typed Date, not Object. An omitted Date is
    ''' Nothing, which VB turns into Date.MinValue, so the implementation cannot tell an omitted
    ''' date from an explicit Date.MinValue.
    ''' </summary>
    Function GetReceivedServSumByCode(ByVal servCode As String, Optional ByVal dateStart As Date = Nothing, Optional ByVal dateEnd As Date = Nothing) As Decimal
    ''' <summary>
    ''' Every company getter returns a String, including GetCompanyStateRegDate, so that date
    ''' reaches the caller as text.
    ''' </summary>
    Function GetCompanyName() As String
    Function GetCompanyAddress() As String
    Function GetCompanyBussAddress() As String
    Function GetCompanyStateRegN() As String
    Function GetCompanyStateRegDate() As String
    Function GetCompanyPhone() As String
    Function GetCompanyTIN() As String
    Function GetCompanyManagerName() As String
    Function GetCompanyManagerPost() As String
    Function GetCompanyGenAccName() As String
    Function GetCompanyGenAccPost() As String
    Function Precision() As Integer
    Function Divider() As Integer
    Function ToArmenianUnicode(ByVal msg As String) As String
    Function ToGeorgianUnicode(ByVal msg As String) As String
    Function Lang() As String
    Function UserName() As String
    Function ServerName() As String
    Function DatabaseName() As String
    ''' <summary>
    ''' The reverse lookups from tax code, passport and settlement account each return a partner
    ''' code as a String.
    ''' </summary>
    Function GetPartNameByCode(ByVal PartnerCode As String, Optional ByVal IsFullName As Boolean = False) As String
    Function GetPartCodeByTaxCode(ByVal TaxCode As String) As String
    Function GetPartCodeByPassport(ByVal Passport As String) As String
    Function GetPartCodeBySettlAcc(ByVal SettlAcc As String) As String
    Function GetAnalytic1NameByCode(ByVal Analytic1Code As String) As String
    Function GetAnalytic2NameByCode(ByVal Analytic2Code As String) As String
    Function GetQntUnitCodeByName(ByVal UnitName As String) As String
    ''' <summary>
    ''' Because this is an ordinary method, the caller evaluates both ExpressionTrue and
    ''' ExpressionFalse before the call. A failing expression raises its error even when Condition
    ''' would not select it.
    ''' </summary>
    Function IIf(ByVal Condition As Boolean, ByVal ExpressionTrue As Object, ByVal ExpressionFalse As Object) As Object
    Function f(ByVal FormulaCodes As String, Optional ByVal DateFirst As Object = Nothing, Optional ByVal DateLast As Object = Nothing) As Decimal
    ''' <summary>
    ''' The parameter Precision has the same name as the Precision member of this interface. Inside
    ''' an implementation of AsRound the bare name means the parameter, so the member has to be
    ''' reached through Me.
    ''' </summary>
    Function AsRound(ByVal Number As Decimal, ByVal Precision As Integer) As Decimal
    ''' <summary>
    ''' Many query methods above have parameters named StartDate and EndDate. Inside their
    ''' implementations those names refer to the parameters, so these functions have to be called
    ''' through Me.
    ''' </summary>
    Function StartDate() As Date
    Function EndDate() As Date
    Function CurrentDate() As Date
#End Region
End Interface
