Option Strict On
Option Explicit On

Namespace Resources

    Partial Public Module Resources

        Public ReadOnly Property Including() As String
            Get
                Return ResourceManager.GetString("Including", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncludTaxableSumm() As String
            Get
                Return ResourceManager.GetString("IncludTaxableSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeAccount() As String
            Get
                Return ResourceManager.GetString("IncomeAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeAnalytic1() As String
            Get
                Return ResourceManager.GetString("IncomeAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeAnalytic1Empty() As String
            Get
                Return ResourceManager.GetString("IncomeAnalytic1Empty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeAnalytic2() As String
            Get
                Return ResourceManager.GetString("IncomeAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeAnalytic2Empty() As String
            Get
                Return ResourceManager.GetString("IncomeAnalytic2Empty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeDate() As String
            Get
                Return ResourceManager.GetString("IncomeDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeExpenseAccounts() As String
            Get
                Return ResourceManager.GetString("IncomeExpenseAccounts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomePartnerEmpty() As String
            Get
                Return ResourceManager.GetString("IncomePartnerEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Incomes() As String
            Get
                Return ResourceManager.GetString("Incomes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeTax() As String
            Get
                Return ResourceManager.GetString("IncomeTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeTaxAcc() As String
            Get
                Return ResourceManager.GetString("IncomeTaxAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeTaxAccount() As String
            Get
                Return ResourceManager.GetString("IncomeTaxAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncomeTaxSummFor942() As String
            Get
                Return ResourceManager.GetString("IncomeTaxSummFor942", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInCashes() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInCashes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInEmployee() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInEmployee", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInFA() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInFA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInFADep() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInFADep", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInFAType() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInFAType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInFeeHold() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInFeeHold", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInMaterial() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInMaterial", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInService() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInService", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccInSettlAcc() As String
            Get
                Return ResourceManager.GetString("IncorrectAccInSettlAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectAccPath() As String
            Get
                Return ResourceManager.GetString("IncorrectAccPath", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectBalAccInFAMoveList() As String
            Get
                Return ResourceManager.GetString("IncorrectBalAccInFAMoveList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectDepAccInFAMoveList() As String
            Get
                Return ResourceManager.GetString("IncorrectDepAccInFAMoveList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectExpAccInFAMoveList() As String
            Get
                Return ResourceManager.GetString("IncorrectExpAccInFAMoveList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncorrectSupplierIdInFA() As String
            Get
                Return ResourceManager.GetString("IncorrectSupplierIdInFA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncrementPercent() As String
            Get
                Return ResourceManager.GetString("IncrementPercent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IncrementSumma() As String
            Get
                Return ResourceManager.GetString("IncrementSumma", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IndividualPensionTax() As String
            Get
                Return ResourceManager.GetString("IndividualPensionTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitData943ExistCurrMonth() As String
            Get
                Return ResourceManager.GetString("InitData943ExistCurrMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitData948ExistCurrMonth() As String
            Get
                Return ResourceManager.GetString("InitData948ExistCurrMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitDate() As String
            Get
                Return ResourceManager.GetString("InitDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitialCost() As String
            Get
                Return ResourceManager.GetString("InitialCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitialPrice() As String
            Get
                Return ResourceManager.GetString("InitialPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitialRems() As String
            Get
                Return ResourceManager.GetString("InitialRems", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitialTaxCost() As String
            Get
                Return ResourceManager.GetString("InitialTaxCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitRem() As String
            Get
                Return ResourceManager.GetString("InitRem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitRemCr() As String
            Get
                Return ResourceManager.GetString("InitRemCr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitRemCrNC() As String
            Get
                Return ResourceManager.GetString("InitRemCrNC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitRemDb() As String
            Get
                Return ResourceManager.GetString("InitRemDb", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitRemDbNC() As String
            Get
                Return ResourceManager.GetString("InitRemDbNC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitRemIn() As String
            Get
                Return ResourceManager.GetString("InitRemIn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitRemWithCurr() As String
            Get
                Return ResourceManager.GetString("InitRemWithCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InitRemWithNCC() As String
            Get
                Return ResourceManager.GetString("InitRemWithNCC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InListNotExistsRowToSave() As String
            Get
                Return ResourceManager.GetString("InListNotExistsRowToSave", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InMTComplect() As String
            Get
                Return ResourceManager.GetString("InMTComplect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InOrderNotExist() As String
            Get
                Return ResourceManager.GetString("InOrderNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InOrderNumber() As String
            Get
                Return ResourceManager.GetString("InOrderNumber", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InputAcc() As String
            Get
                Return ResourceManager.GetString("InputAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InputOutput() As String
            Get
                Return ResourceManager.GetString("InputOutput", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InstallTime() As String
            Get
                Return ResourceManager.GetString("InstallTime", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Institute() As String
            Get
                Return ResourceManager.GetString("Institute", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InStorage() As String
            Get
                Return ResourceManager.GetString("InStorage", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IntegrityCheckBegin() As String
            Get
                Return ResourceManager.GetString("IntegrityCheckBegin", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IntegrityCheckEnd() As String
            Get
                Return ResourceManager.GetString("IntegrityCheckEnd", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidAccCorr() As String
            Get
                Return ResourceManager.GetString("InvalidAccCorr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidAccCurr() As String
            Get
                Return ResourceManager.GetString("InvalidAccCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidCashCode() As String
            Get
                Return ResourceManager.GetString("InvalidCashCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidCodeInMTComplectation() As String
            Get
                Return ResourceManager.GetString("InvalidCodeInMTComplectation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidComplectPartType() As String
            Get
                Return ResourceManager.GetString("InvalidComplectPartType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidCurrencyForCash() As String
            Get
                Return ResourceManager.GetString("InvalidCurrencyForCash", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidEntries() As String
            Get
                Return ResourceManager.GetString("InvalidEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidFormula() As String
            Get
                Return ResourceManager.GetString("InvalidFormula", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidLiqSum() As String
            Get
                Return ResourceManager.GetString("InvalidLiqSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidRecAccKey() As String
            Get
                Return ResourceManager.GetString("InvalidRecAccKey", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidVAT() As String
            Get
                Return ResourceManager.GetString("InvalidVAT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvFormFromSupplier() As String
            Get
                Return ResourceManager.GetString("InvFormFromSupplier", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvNumCodeRepeatedInList() As String
            Get
                Return ResourceManager.GetString("InvNumCodeRepeatedInList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvoiceDt() As String
            Get
                Return ResourceManager.GetString("InvoiceDt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvoiceNotForExport() As String
            Get
                Return ResourceManager.GetString("InvoiceNotForExport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvoiceNumber() As String
            Get
                Return ResourceManager.GetString("InvoiceNumber", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvoiceRetailRowTypes() As String
            Get
                Return ResourceManager.GetString("InvoiceRetailRowTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvoiceRowTypes() As String
            Get
                Return ResourceManager.GetString("InvoiceRowTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvPrice() As String
            Get
                Return ResourceManager.GetString("InvPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvSumm() As String
            Get
                Return ResourceManager.GetString("InvSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IsDepreciateSign() As String
            Get
                Return ResourceManager.GetString("IsDepreciateSign", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LabourContract() As String
            Get
                Return ResourceManager.GetString("LabourContract", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LabourContractShort() As String
            Get
                Return ResourceManager.GetString("LabourContractShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LabourInspRep() As String
            Get
                Return ResourceManager.GetString("LabourInspRep", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LastName() As String
            Get
                Return ResourceManager.GetString("LastName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LiquidationValue() As String
            Get
                Return ResourceManager.GetString("LiquidationValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Luma() As String
            Get
                Return ResourceManager.GetString("Luma", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MagicToolTip() As String
            Get
                Return ResourceManager.GetString("MagicToolTip", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MakeIdentAccount() As String
            Get
                Return ResourceManager.GetString("MakeIdentAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MakeItByAnalytic() As String
            Get
                Return ResourceManager.GetString("MakeItByAnalytic", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MakeParentAndMoveTurnover() As String
            Get
                Return ResourceManager.GetString("MakeParentAndMoveTurnover", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MandAndVolPensMandParticipant() As String
            Get
                Return ResourceManager.GetString("MandAndVolPensMandParticipant", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MandAndVolPensVolParticipant() As String
            Get
                Return ResourceManager.GetString("MandAndVolPensVolParticipant", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MandatoryPension() As String
            Get
                Return ResourceManager.GetString("MandatoryPension", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MandatoryPensionSystem() As String
            Get
                Return ResourceManager.GetString("MandatoryPensionSystem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MandPensionShort() As String
            Get
                Return ResourceManager.GetString("MandPensionShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MandPensMandParticipant() As String
            Get
                Return ResourceManager.GetString("MandPensMandParticipant", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MandPensVolParticipant() As String
            Get
                Return ResourceManager.GetString("MandPensVolParticipant", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Manually() As String
            Get
                Return ResourceManager.GetString("Manually", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaritalStatus() As String
            Get
                Return ResourceManager.GetString("MaritalStatus", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Married() As String
            Get
                Return ResourceManager.GetString("Married", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatakararAccount() As String
            Get
                Return ResourceManager.GetString("MatakararAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatchPayOrderAutomatically() As String
            Get
                Return ResourceManager.GetString("MatchPayOrderAutomatically", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterGrps() As String
            Get
                Return ResourceManager.GetString("MaterGrps", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterGrpsShort() As String
            Get
                Return ResourceManager.GetString("MaterGrpsShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialAccNotExist() As String
            Get
                Return ResourceManager.GetString("MaterialAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialExistsQNT() As String
            Get
                Return ResourceManager.GetString("MaterialExistsQNT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialExistsTYPE() As String
            Get
                Return ResourceManager.GetString("MaterialExistsTYPE", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialExpMethodNotExist() As String
            Get
                Return ResourceManager.GetString("MaterialExpMethodNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialGroup() As String
            Get
                Return ResourceManager.GetString("MaterialGroup", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialGroupNotExist() As String
            Get
                Return ResourceManager.GetString("MaterialGroupNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialIDNotExist() As String
            Get
                Return ResourceManager.GetString("MaterialIDNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialIsComplectPart() As String
            Get
                Return ResourceManager.GetString("MaterialIsComplectPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialNotExist() As String
            Get
                Return ResourceManager.GetString("MaterialNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialOrService() As String
            Get
                Return ResourceManager.GetString("MaterialOrService", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialOrServiceExistsWithCPA() As String
            Get
                Return ResourceManager.GetString("MaterialOrServiceExistsWithCPA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialPrice() As String
            Get
                Return ResourceManager.GetString("MaterialPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialRevaluation() As String
            Get
                Return ResourceManager.GetString("MaterialRevaluation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Materials() As String
            Get
                Return ResourceManager.GetString("Materials", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialTAccount() As String
            Get
                Return ResourceManager.GetString("MaterialTAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialValue() As String
            Get
                Return ResourceManager.GetString("MaterialValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaterialValueShort() As String
            Get
                Return ResourceManager.GetString("MaterialValueShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperations() As String
            Get
                Return ResourceManager.GetString("MatOperations", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperCustomsClearance() As String
            Get
                Return ResourceManager.GetString("MatOperCustomsClearance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperExpense() As String
            Get
                Return ResourceManager.GetString("MatOperExpense", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperInput() As String
            Get
                Return ResourceManager.GetString("MatOperInput", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperInputRem() As String
            Get
                Return ResourceManager.GetString("MatOperInputRem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperMovement() As String
            Get
                Return ResourceManager.GetString("MatOperMovement", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperRealization() As String
            Get
                Return ResourceManager.GetString("MatOperRealization", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperRealizationRetail() As String
            Get
                Return ResourceManager.GetString("MatOperRealizationRetail", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperReturn() As String
            Get
                Return ResourceManager.GetString("MatOperReturn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatOperRevaluation() As String
            Get
                Return ResourceManager.GetString("MatOperRevaluation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepAvail() As String
            Get
                Return ResourceManager.GetString("MatRepAvail", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepAvailByParties() As String
            Get
                Return ResourceManager.GetString("MatRepAvailByParties", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepCorObject() As String
            Get
                Return ResourceManager.GetString("MatRepCorObject", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepCorObjectName() As String
            Get
                Return ResourceManager.GetString("MatRepCorObjectName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepCreditSum() As String
            Get
                Return ResourceManager.GetString("MatRepCreditSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepCreditVATSum() As String
            Get
                Return ResourceManager.GetString("MatRepCreditVATSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepCrQtyInternal() As String
            Get
                Return ResourceManager.GetString("MatRepCrQtyInternal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepCrSumInternal() As String
            Get
                Return ResourceManager.GetString("MatRepCrSumInternal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepCurrentCost() As String
            Get
                Return ResourceManager.GetString("MatRepCurrentCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepCurrentCurrCost() As String
            Get
                Return ResourceManager.GetString("MatRepCurrentCurrCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepDbQtyInternal() As String
            Get
                Return ResourceManager.GetString("MatRepDbQtyInternal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepDbSumInternal() As String
            Get
                Return ResourceManager.GetString("MatRepDbSumInternal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepDbSumVATInternal() As String
            Get
                Return ResourceManager.GetString("MatRepDbSumVATInternal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepDebitSum() As String
            Get
                Return ResourceManager.GetString("MatRepDebitSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepDebitVATSum() As String
            Get
                Return ResourceManager.GetString("MatRepDebitVATSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepEndQty() As String
            Get
                Return ResourceManager.GetString("MatRepEndQty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepEndSum() As String
            Get
                Return ResourceManager.GetString("MatRepEndSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepEndVATSum() As String
            Get
                Return ResourceManager.GetString("MatRepEndVATSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepOperationType() As String
            Get
                Return ResourceManager.GetString("MatRepOperationType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepSalePriceCur() As String
            Get
                Return ResourceManager.GetString("MatRepSalePriceCur", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepSaleRetailTotalSum() As String
            Get
                Return ResourceManager.GetString("MatRepSaleRetailTotalSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepSaleTotalSum() As String
            Get
                Return ResourceManager.GetString("MatRepSaleTotalSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepSaleTotalSumCur() As String
            Get
                Return ResourceManager.GetString("MatRepSaleTotalSumCur", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepShowPrices() As String
            Get
                Return ResourceManager.GetString("MatRepShowPrices", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepStartQty() As String
            Get
                Return ResourceManager.GetString("MatRepStartQty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepStartSum() As String
            Get
                Return ResourceManager.GetString("MatRepStartSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepStartVATSum() As String
            Get
                Return ResourceManager.GetString("MatRepStartVATSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepSum() As String
            Get
                Return ResourceManager.GetString("MatRepSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepTurnOver() As String
            Get
                Return ResourceManager.GetString("MatRepTurnOver", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MatRepTurnOverByParties() As String
            Get
                Return ResourceManager.GetString("MatRepTurnOverByParties", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaxDay() As String
            Get
                Return ResourceManager.GetString("MaxDay", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MemorialOrder() As String
            Get
                Return ResourceManager.GetString("MemorialOrder", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MemorialOrderVS() As String
            Get
                Return ResourceManager.GetString("MemorialOrderVS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MiddleName() As String
            Get
                Return ResourceManager.GetString("MiddleName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MilitaryService() As String
            Get
                Return ResourceManager.GetString("MilitaryService", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MinimumWage() As String
            Get
                Return ResourceManager.GetString("MinimumWage", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MinSumma() As String
            Get
                Return ResourceManager.GetString("MinSumma", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingFromAnalyticGroupDirectory() As String
            Get
                Return ResourceManager.GetString("MissingFromAnalyticGroupDirectory", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MonthAvg() As String
            Get
                Return ResourceManager.GetString("MonthAvg", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MonthlyYearly() As String
            Get
                Return ResourceManager.GetString("MonthlyYearly", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MonthsQuarters() As String
            Get
                Return ResourceManager.GetString("MonthsQuarters", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MonthYear() As String
            Get
                Return ResourceManager.GetString("MonthYear", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Mother() As String
            Get
                Return ResourceManager.GetString("Mother", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MoveInRowNotExist() As String
            Get
                Return ResourceManager.GetString("MoveInRowNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MoveOutRowNotExist() As String
            Get
                Return ResourceManager.GetString("MoveOutRowNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTAccount() As String
            Get
                Return ResourceManager.GetString("MTAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTAnalyticSyntheticCheck() As String
            Get
                Return ResourceManager.GetString("MTAnalyticSyntheticCheck", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTAnalyticSyntheticVarianceDate() As String
            Get
                Return ResourceManager.GetString("MTAnalyticSyntheticVarianceDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTCleanUp() As String
            Get
                Return ResourceManager.GetString("MTCleanUp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTCodeHasAlsoComplect() As String
            Get
                Return ResourceManager.GetString("MTCodeHasAlsoComplect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTCodeRepeatedInList() As String
            Get
                Return ResourceManager.GetString("MTCodeRepeatedInList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTCollationStatement() As String
            Get
                Return ResourceManager.GetString("MTCollationStatement", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTCollationStatementShort() As String
            Get
                Return ResourceManager.GetString("MTCollationStatementShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplect() As String
            Get
                Return ResourceManager.GetString("MTComplect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplectation() As String
            Get
                Return ResourceManager.GetString("MTComplectation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplectationWithoutParty() As String
            Get
                Return ResourceManager.GetString("MTComplectationWithoutParty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplectPart() As String
            Get
                Return ResourceManager.GetString("MTComplectPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplectPartNotExist() As String
            Get
                Return ResourceManager.GetString("MTComplectPartNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplectsParts() As String
            Get
                Return ResourceManager.GetString("MTComplectsParts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplectWithoutParty() As String
            Get
                Return ResourceManager.GetString("MTComplectWithoutParty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplectWithParty() As String
            Get
                Return ResourceManager.GetString("MTComplectWithParty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTComplTransitAccount() As String
            Get
                Return ResourceManager.GetString("MTComplTransitAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTCostCalculation() As String
            Get
                Return ResourceManager.GetString("MTCostCalculation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTDescription() As String
            Get
                Return ResourceManager.GetString("MTDescription", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTDocumentsJournal() As String
            Get
                Return ResourceManager.GetString("MTDocumentsJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTDocumentsJournalShort() As String
            Get
                Return ResourceManager.GetString("MTDocumentsJournalShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTDocumentTypes() As String
            Get
                Return ResourceManager.GetString("MTDocumentTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTEgineInavidNegativeQTY() As String
            Get
                Return ResourceManager.GetString("MTEgineInavidNegativeQTY", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTEgineInavidNegativeQTYByAcc() As String
            Get
                Return ResourceManager.GetString("MTEgineInavidNegativeQTYByAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExistsWithBarCode() As String
            Get
                Return ResourceManager.GetString("MTExistsWithBarCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExixstsOperations() As String
            Get
                Return ResourceManager.GetString("MTExixstsOperations", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExpenseMethodAverage() As String
            Get
                Return ResourceManager.GetString("MTExpenseMethodAverage", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExpenseMethodFIFO() As String
            Get
                Return ResourceManager.GetString("MTExpenseMethodFIFO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExpenseMethodIdentFIFO() As String
            Get
                Return ResourceManager.GetString("MTExpenseMethodIdentFIFO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExpenseMethodIdentLIFO() As String
            Get
                Return ResourceManager.GetString("MTExpenseMethodIdentLIFO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExpenseMethodLIFO() As String
            Get
                Return ResourceManager.GetString("MTExpenseMethodLIFO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExpenseRow() As String
            Get
                Return ResourceManager.GetString("MTExpenseRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTExpRow() As String
            Get
                Return ResourceManager.GetString("MTExpRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTGpChildrenExist() As String
            Get
                Return ResourceManager.GetString("MTGpChildrenExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTGroupCodeNotExist() As String
            Get
                Return ResourceManager.GetString("MTGroupCodeNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTGroupShort() As String
            Get
                Return ResourceManager.GetString("MTGroupShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTGroupsName() As String
            Get
                Return ResourceManager.GetString("MTGroupsName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTHISalesIntegrity() As String
            Get
                Return ResourceManager.GetString("MTHISalesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTHISalesIntegrityBaseErr() As String
            Get
                Return ResourceManager.GetString("MTHISalesIntegrityBaseErr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTHISalesIntegrityCostErr() As String
            Get
                Return ResourceManager.GetString("MTHISalesIntegrityCostErr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTHISalesIntegrityCountErr() As String
            Get
                Return ResourceManager.GetString("MTHISalesIntegrityCountErr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTHISalesIntegrityQtyErr() As String
            Get
                Return ResourceManager.GetString("MTHISalesIntegrityQtyErr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTHISalesIntegritySummErr() As String
            Get
                Return ResourceManager.GetString("MTHISalesIntegritySummErr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTImpDeclCNFEARow() As String
            Get
                Return ResourceManager.GetString("MTImpDeclCNFEARow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTImpDeclCNFEARows() As String
            Get
                Return ResourceManager.GetString("MTImpDeclCNFEARows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTImportDeclarationInvalidDate() As String
            Get
                Return ResourceManager.GetString("MTImportDeclarationInvalidDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeCost() As String
            Get
                Return ResourceManager.GetString("MTIncomeCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeCostCalculation() As String
            Get
                Return ResourceManager.GetString("MTIncomeCostCalculation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeCostChanged() As String
            Get
                Return ResourceManager.GetString("MTIncomeCostChanged", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeCostChangedErr() As String
            Get
                Return ResourceManager.GetString("MTIncomeCostChangedErr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeCostInCurr() As String
            Get
                Return ResourceManager.GetString("MTIncomeCostInCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeOrders() As String
            Get
                Return ResourceManager.GetString("MTIncomeOrders", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeRemRowCaption() As String
            Get
                Return ResourceManager.GetString("MTIncomeRemRowCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeRowCaption() As String
            Get
                Return ResourceManager.GetString("MTIncomeRowCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MTIncomeSumm() As String
            Get
                Return ResourceManager.GetString("MTIncomeSumm", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
