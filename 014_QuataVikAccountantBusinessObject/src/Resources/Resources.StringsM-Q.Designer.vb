Option Strict On
Option Explicit On


Namespace Resources
Partial Public Module Resources

    Public ReadOnly Property MTIncomeType() As String
        Get
            Return ResourceManager.GetString("MTIncomeType", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTInvoiceRetailBuyer() As String
        Get
            Return ResourceManager.GetString("MTInvoiceRetailBuyer", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTInvoiceRetailCash() As String
        Get
            Return ResourceManager.GetString("MTInvoiceRetailCash", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTInvoiceRetailRowCaption() As String
        Get
            Return ResourceManager.GetString("MTInvoiceRetailRowCaption", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTInvoiceRowCaption() As String
        Get
            Return ResourceManager.GetString("MTInvoiceRowCaption", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTIsAlreadyMapped() As String
        Get
            Return ResourceManager.GetString("MTIsAlreadyMapped", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTLIST() As String
        Get
            Return ResourceManager.GetString("MTLIST", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTListSalesIntegrity() As String
        Get
            Return ResourceManager.GetString("MTListSalesIntegrity", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTListsSalesIntegrityBaseErr() As String
        Get
            Return ResourceManager.GetString("MTListsSalesIntegrityBaseErr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTListsSalesIntegrityQtyErr() As String
        Get
            Return ResourceManager.GetString("MTListsSalesIntegrityQtyErr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTListsSalesIntegritySummErr() As String
        Get
            Return ResourceManager.GetString("MTListsSalesIntegritySummErr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTMoveExists() As String
        Get
            Return ResourceManager.GetString("MTMoveExists", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTMoveGroupedTemplate() As String
        Get
            Return ResourceManager.GetString("MTMoveGroupedTemplate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTNewAndOldCostsAreEqual() As String
        Get
            Return ResourceManager.GetString("MTNewAndOldCostsAreEqual", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTNewAndOldCostsAreEqualForAvg() As String
        Get
            Return ResourceManager.GetString("MTNewAndOldCostsAreEqualForAvg", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTNewAndOldVATAmountsAreEqual() As String
        Get
            Return ResourceManager.GetString("MTNewAndOldVATAmountsAreEqual", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTNewAndOldVATAmountsAreEqualForAvg() As String
        Get
            Return ResourceManager.GetString("MTNewAndOldVATAmountsAreEqualForAvg", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTOperations() As String
        Get
            Return ResourceManager.GetString("MTOperations", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTOperationsBetween() As String
        Get
            Return ResourceManager.GetString("MTOperationsBetween", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTOperationsJournal() As String
        Get
            Return ResourceManager.GetString("MTOperationsJournal", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTOverheadExpBaseDocNotExist() As String
        Get
            Return ResourceManager.GetString("MTOverheadExpBaseDocNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTOverheadExpBaseEmpty() As String
        Get
            Return ResourceManager.GetString("MTOverheadExpBaseEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTOvExpDateValidate() As String
        Get
            Return ResourceManager.GetString("MTOvExpDateValidate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTPriceExistsByDate() As String
        Get
            Return ResourceManager.GetString("MTPriceExistsByDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTPriceListShort() As String
        Get
            Return ResourceManager.GetString("MTPriceListShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTPrices() As String
        Get
            Return ResourceManager.GetString("MTPrices", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTPricesShort() As String
        Get
            Return ResourceManager.GetString("MTPricesShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTQntUnitHavntFractionalPart() As String
        Get
            Return ResourceManager.GetString("MTQntUnitHavntFractionalPart", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTQuantityIntegrityCheck() As String
        Get
            Return ResourceManager.GetString("MTQuantityIntegrityCheck", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTQuantityMustBePositive() As String
        Get
            Return ResourceManager.GetString("MTQuantityMustBePositive", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTRem() As String
        Get
            Return ResourceManager.GetString("MTRem", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTRetFromCustomerDocumentsCorrection() As String
        Get
            Return ResourceManager.GetString("MTRetFromCustomerDocumentsCorrection", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTRvlAcc() As String
        Get
            Return ResourceManager.GetString("MTRvlAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTStockTakingList() As String
        Get
            Return ResourceManager.GetString("MTStockTakingList", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTStockTakingListShort() As String
        Get
            Return ResourceManager.GetString("MTStockTakingListShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTStockTakingRep() As String
        Get
            Return ResourceManager.GetString("MTStockTakingRep", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccByAllAccounts() As String
        Get
            Return ResourceManager.GetString("MTTAccByAllAccounts", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccByAllStorages() As String
        Get
            Return ResourceManager.GetString("MTTAccByAllStorages", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccByTheAccount() As String
        Get
            Return ResourceManager.GetString("MTTAccByTheAccount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccByTheStorage() As String
        Get
            Return ResourceManager.GetString("MTTAccByTheStorage", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccCaptionMaterial() As String
        Get
            Return ResourceManager.GetString("MTTAccCaptionMaterial", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccCorObject() As String
        Get
            Return ResourceManager.GetString("MTTAccCorObject", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccCorObjectName() As String
        Get
            Return ResourceManager.GetString("MTTAccCorObjectName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccDlgGroupByCorObj() As String
        Get
            Return ResourceManager.GetString("MTTAccDlgGroupByCorObj", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccDlgShowDailyRem() As String
        Get
            Return ResourceManager.GetString("MTTAccDlgShowDailyRem", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccPrice() As String
        Get
            Return ResourceManager.GetString("MTTAccPrice", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccQuantitative() As String
        Get
            Return ResourceManager.GetString("MTTAccQuantitative", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTAccSaleRetailPrice() As String
        Get
            Return ResourceManager.GetString("MTTAccSaleRetailPrice", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTComplection() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTComplection", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTDeComplection() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTDeComplection", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTExpense() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTExpense", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTImpDecl() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTImpDecl", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTIncome() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTIncome", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTInvRetail() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTInvRetail", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTMove() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTMove", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTOverhead() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTOverhead", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTQWExploit() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTQWExploit", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTReturnFromCust() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTReturnFromCust", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTReturnToSup() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTReturnToSup", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblMTReval() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblMTReval", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTrnOvrRep_ShrtLblVARCorr() As String
        Get
            Return ResourceManager.GetString("MTTrnOvrRep_ShrtLblVARCorr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTTurnOver() As String
        Get
            Return ResourceManager.GetString("MTTurnOver", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTUnitCost() As String
        Get
            Return ResourceManager.GetString("MTUnitCost", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTVATCorrectionDoc() As String
        Get
            Return ResourceManager.GetString("MTVATCorrectionDoc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property MTVATCorrectionFromRemains() As String
        Get
            Return ResourceManager.GetString("MTVATCorrectionFromRemains", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Nationality() As String
        Get
            Return ResourceManager.GetString("Nationality", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NCAndFC() As String
        Get
            Return ResourceManager.GetString("NCAndFC", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NCOnly() As String
        Get
            Return ResourceManager.GetString("NCOnly", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NetSumm() As String
        Get
            Return ResourceManager.GetString("NetSumm", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NewOrderNumberInDay() As String
        Get
            Return ResourceManager.GetString("NewOrderNumberInDay", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NewPassword() As String
        Get
            Return ResourceManager.GetString("NewPassword", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NewPriceFormationMethod() As String
        Get
            Return ResourceManager.GetString("NewPriceFormationMethod", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NewPriceFormationMethods() As String
        Get
            Return ResourceManager.GetString("NewPriceFormationMethods", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NewSum() As String
        Get
            Return ResourceManager.GetString("NewSum", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NewVATAmount() As String
        Get
            Return ResourceManager.GetString("NewVATAmount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NextMonthSumm() As String
        Get
            Return ResourceManager.GetString("NextMonthSumm", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NoReportsToShowForTheDoc() As String
        Get
            Return ResourceManager.GetString("NoReportsToShowForTheDoc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotAssignedDocCount() As String
        Get
            Return ResourceManager.GetString("NotAssignedDocCount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotByAnalytic1Acc() As String
        Get
            Return ResourceManager.GetString("NotByAnalytic1Acc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotByAnalytic2Acc() As String
        Get
            Return ResourceManager.GetString("NotByAnalytic2Acc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotByPartAcc() As String
        Get
            Return ResourceManager.GetString("NotByPartAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotByPartAccForTurnOver() As String
        Get
            Return ResourceManager.GetString("NotByPartAccForTurnOver", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotCalcSalaryForAll() As String
        Get
            Return ResourceManager.GetString("NotCalcSalaryForAll", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotExistCopyForMTInvoiceUnitGE() As String
        Get
            Return ResourceManager.GetString("NotExistCopyForMTInvoiceUnitGE", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotExistCopyForWGDocs() As String
        Get
            Return ResourceManager.GetString("NotExistCopyForWGDocs", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotExistRev() As String
        Get
            Return ResourceManager.GetString("NotExistRev", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotExistVarianceInPeriod() As String
        Get
            Return ResourceManager.GetString("NotExistVarianceInPeriod", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotFullMonth() As String
        Get
            Return ResourceManager.GetString("NotFullMonth", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotImportedItemsCount() As String
        Get
            Return ResourceManager.GetString("NotImportedItemsCount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotInMTGroupDirectory() As String
        Get
            Return ResourceManager.GetString("NotInMTGroupDirectory", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotMarried() As String
        Get
            Return ResourceManager.GetString("NotMarried", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotMatchedDocs() As String
        Get
            Return ResourceManager.GetString("NotMatchedDocs", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotNumeric() As String
        Get
            Return ResourceManager.GetString("NotNumeric", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotParticipant() As String
        Get
            Return ResourceManager.GetString("NotParticipant", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotRevAcc() As String
        Get
            Return ResourceManager.GetString("NotRevAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotValidAbsenc() As String
        Get
            Return ResourceManager.GetString("NotValidAbsenc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotValidAccNetting() As String
        Get
            Return ResourceManager.GetString("NotValidAccNetting", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotValidSelection() As String
        Get
            Return ResourceManager.GetString("NotValidSelection", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NotValidSelectionForTurnOver() As String
        Get
            Return ResourceManager.GetString("NotValidSelectionForTurnOver", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NoWgEntries() As String
        Get
            Return ResourceManager.GetString("NoWgEntries", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property NPassport() As String
        Get
            Return ResourceManager.GetString("NPassport", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OffBalanceCorAcc() As String
        Get
            Return ResourceManager.GetString("OffBalanceCorAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OffOrderNumber() As String
        Get
            Return ResourceManager.GetString("OffOrderNumber", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OfInvNum() As String
        Get
            Return ResourceManager.GetString("OfInvNum", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OfMaterial() As String
        Get
            Return ResourceManager.GetString("OfMaterial", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OfService() As String
        Get
            Return ResourceManager.GetString("OfService", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OLAPPartEntries() As String
        Get
            Return ResourceManager.GetString("OLAPPartEntries", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OLAPPartRemains() As String
        Get
            Return ResourceManager.GetString("OLAPPartRemains", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OLAPPartTurnOver() As String
        Get
            Return ResourceManager.GetString("OLAPPartTurnOver", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OldCost() As String
        Get
            Return ResourceManager.GetString("OldCost", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OldSum() As String
        Get
            Return ResourceManager.GetString("OldSum", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OldVersion() As String
        Get
            Return ResourceManager.GetString("OldVersion", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OnlyOneSettlAccInBankCanbeIsDefault() As String
        Get
            Return ResourceManager.GetString("OnlyOneSettlAccInBankCanbeIsDefault", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OperationDetail() As String
        Get
            Return ResourceManager.GetString("OperationDetail", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionCheckSyntheticSubAccountCode() As String
        Get
            Return ResourceManager.GetString("OptionCheckSyntheticSubAccountCode", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionsCheckEntriesCorr() As String
        Get
            Return ResourceManager.GetString("OptionsCheckEntriesCorr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionsFilterAccPart() As String
        Get
            Return ResourceManager.GetString("OptionsFilterAccPart", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionsIgnoreEntrZeroSum() As String
        Get
            Return ResourceManager.GetString("OptionsIgnoreEntrZeroSum", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionsRetailSaleIncomeAcc() As String
        Get
            Return ResourceManager.GetString("OptionsRetailSaleIncomeAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionsSaleExpenseAcc() As String
        Get
            Return ResourceManager.GetString("OptionsSaleExpenseAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionsSaleIncomeAcc() As String
        Get
            Return ResourceManager.GetString("OptionsSaleIncomeAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionsSocCode() As String
        Get
            Return ResourceManager.GetString("OptionsSocCode", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OptionsTaxCodeEmpty() As String
        Get
            Return ResourceManager.GetString("OptionsTaxCodeEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OrderDate() As String
        Get
            Return ResourceManager.GetString("OrderDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OtherDocNum() As String
        Get
            Return ResourceManager.GetString("OtherDocNum", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OtherIncome() As String
        Get
            Return ResourceManager.GetString("OtherIncome", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OtherInformation() As String
        Get
            Return ResourceManager.GetString("OtherInformation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OutputAcc() As String
        Get
            Return ResourceManager.GetString("OutputAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OutStorage() As String
        Get
            Return ResourceManager.GetString("OutStorage", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property OverExpPay() As String
        Get
            Return ResourceManager.GetString("OverExpPay", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PaidBy() As String
        Get
            Return ResourceManager.GetString("PaidBy", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ParentAccHaveEntry() As String
        Get
            Return ResourceManager.GetString("ParentAccHaveEntry", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ParentAccHaveRem() As String
        Get
            Return ResourceManager.GetString("ParentAccHaveRem", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ParentAccNotExist() As String
        Get
            Return ResourceManager.GetString("ParentAccNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ParentLable1() As String
        Get
            Return ResourceManager.GetString("ParentLable1", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Parities() As String
        Get
            Return ResourceManager.GetString("Parities", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartColCaption() As String
        Get
            Return ResourceManager.GetString("PartColCaption", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartCr() As String
        Get
            Return ResourceManager.GetString("PartCr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartDb() As String
        Get
            Return ResourceManager.GetString("PartDb", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartDbCr() As String
        Get
            Return ResourceManager.GetString("PartDbCr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartGpChildrenExist() As String
        Get
            Return ResourceManager.GetString("PartGpChildrenExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartHaveSettlAcc() As String
        Get
            Return ResourceManager.GetString("PartHaveSettlAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartialPaymentNotPermitted() As String
        Get
            Return ResourceManager.GetString("PartialPaymentNotPermitted", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ParticipationStatus() As String
        Get
            Return ResourceManager.GetString("ParticipationStatus", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ParticipationTypes() As String
        Get
            Return ResourceManager.GetString("ParticipationTypes", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartiesIntegrityExpDocErr() As String
        Get
            Return ResourceManager.GetString("PartiesIntegrityExpDocErr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartiesValuesChanged() As String
        Get
            Return ResourceManager.GetString("PartiesValuesChanged", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartInitialRems() As String
        Get
            Return ResourceManager.GetString("PartInitialRems", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerCodeIsNotExist() As String
        Get
            Return ResourceManager.GetString("PartnerCodeIsNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerDraftEntries() As String
        Get
            Return ResourceManager.GetString("PartnerDraftEntries", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerEntries() As String
        Get
            Return ResourceManager.GetString("PartnerEntries", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerExistenceInTableByField() As String
        Get
            Return ResourceManager.GetString("PartnerExistenceInTableByField", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerExists() As String
        Get
            Return ResourceManager.GetString("PartnerExists", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerFullName() As String
        Get
            Return ResourceManager.GetString("PartnerFullName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerGroup() As String
        Get
            Return ResourceManager.GetString("PartnerGroup", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerGroupCodeNotExist() As String
        Get
            Return ResourceManager.GetString("PartnerGroupCodeNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerIDIsNotExist() As String
        Get
            Return ResourceManager.GetString("PartnerIDIsNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerInitialRems() As String
        Get
            Return ResourceManager.GetString("PartnerInitialRems", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerLable() As String
        Get
            Return ResourceManager.GetString("PartnerLable", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerMTDirectory() As String
        Get
            Return ResourceManager.GetString("PartnerMTDirectory", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerMTDirectoryFroMT() As String
        Get
            Return ResourceManager.GetString("PartnerMTDirectoryFroMT", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerMTOptions() As String
        Get
            Return ResourceManager.GetString("PartnerMTOptions", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerName() As String
        Get
            Return ResourceManager.GetString("PartnerName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerRevaluation() As String
        Get
            Return ResourceManager.GetString("PartnerRevaluation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerRevaluationShort() As String
        Get
            Return ResourceManager.GetString("PartnerRevaluationShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnersAccountsInBank() As String
        Get
            Return ResourceManager.GetString("PartnersAccountsInBank", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnersGroupRevaluation() As String
        Get
            Return ResourceManager.GetString("PartnersGroupRevaluation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerShort() As String
        Get
            Return ResourceManager.GetString("PartnerShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnersMTAndServices() As String
        Get
            Return ResourceManager.GetString("PartnersMTAndServices", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnersMTDirectory() As String
        Get
            Return ResourceManager.GetString("PartnersMTDirectory", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerTurnOverForDate() As String
        Get
            Return ResourceManager.GetString("PartnerTurnOverForDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartnerTypeNotExist() As String
        Get
            Return ResourceManager.GetString("PartnerTypeNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartRemforDate() As String
        Get
            Return ResourceManager.GetString("PartRemforDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartSettlAccIntegrity() As String
        Get
            Return ResourceManager.GetString("PartSettlAccIntegrity", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartStateRegister() As String
        Get
            Return ResourceManager.GetString("PartStateRegister", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartTAccount() As String
        Get
            Return ResourceManager.GetString("PartTAccount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartTurnOverWrong() As String
        Get
            Return ResourceManager.GetString("PartTurnOverWrong", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartTypeDbCr() As String
        Get
            Return ResourceManager.GetString("PartTypeDbCr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartyExistsOperations() As String
        Get
            Return ResourceManager.GetString("PartyExistsOperations", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartyExistsOperationsForDraft() As String
        Get
            Return ResourceManager.GetString("PartyExistsOperationsForDraft", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartyMTIDinequality() As String
        Get
            Return ResourceManager.GetString("PartyMTIDinequality", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PartyNotExist() As String
        Get
            Return ResourceManager.GetString("PartyNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Passive() As String
        Get
            Return ResourceManager.GetString("Passive", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Pattern() As String
        Get
            Return ResourceManager.GetString("Pattern", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Patterns() As String
        Get
            Return ResourceManager.GetString("Patterns", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PayableSalary() As String
        Get
            Return ResourceManager.GetString("PayableSalary", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PayedSalary() As String
        Get
            Return ResourceManager.GetString("PayedSalary", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Payer() As String
        Get
            Return ResourceManager.GetString("Payer", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PayJournalDr3() As String
        Get
            Return ResourceManager.GetString("PayJournalDr3", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PayList() As String
        Get
            Return ResourceManager.GetString("PayList", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Payment() As String
        Get
            Return ResourceManager.GetString("Payment", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PaymentOrdersByEmpl() As String
        Get
            Return ResourceManager.GetString("PaymentOrdersByEmpl", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PaymentsFromAccVS() As String
        Get
            Return ResourceManager.GetString("PaymentsFromAccVS", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PaymentsNotExist() As String
        Get
            Return ResourceManager.GetString("PaymentsNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PaymentSum() As String
        Get
            Return ResourceManager.GetString("PaymentSum", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PaymentType() As String
        Get
            Return ResourceManager.GetString("PaymentType", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PayOrdValidateDateTrans() As String
        Get
            Return ResourceManager.GetString("PayOrdValidateDateTrans", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PensionParticipation() As String
        Get
            Return ResourceManager.GetString("PensionParticipation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PensionSummFor942() As String
        Get
            Return ResourceManager.GetString("PensionSummFor942", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PensionTax() As String
        Get
            Return ResourceManager.GetString("PensionTax", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PersionInChargePost() As String
        Get
            Return ResourceManager.GetString("PersionInChargePost", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PersonInChargeCaption() As String
        Get
            Return ResourceManager.GetString("PersonInChargeCaption", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PersonInChargeCode() As String
        Get
            Return ResourceManager.GetString("PersonInChargeCode", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PlasticCardPaymentDialog() As String
        Get
            Return ResourceManager.GetString("PlasticCardPaymentDialog", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PositionStartDate() As String
        Get
            Return ResourceManager.GetString("PositionStartDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PrePayment() As String
        Get
            Return ResourceManager.GetString("PrePayment", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PrevDayRate() As String
        Get
            Return ResourceManager.GetString("PrevDayRate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PreviewExport() As String
        Get
            Return ResourceManager.GetString("PreviewExport", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PreviewExportWord() As String
        Get
            Return ResourceManager.GetString("PreviewExportWord", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PreviousReportPeriod() As String
        Get
            Return ResourceManager.GetString("PreviousReportPeriod", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PriceCur() As String
        Get
            Return ResourceManager.GetString("PriceCur", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PriceIsPositiveForMT() As String
        Get
            Return ResourceManager.GetString("PriceIsPositiveForMT", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PricesByItem() As String
        Get
            Return ResourceManager.GetString("PricesByItem", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PrintECRCheckAndNew() As String
        Get
            Return ResourceManager.GetString("PrintECRCheckAndNew", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PrintWithSellingPrices() As String
        Get
            Return ResourceManager.GetString("PrintWithSellingPrices", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Profession() As String
        Get
            Return ResourceManager.GetString("Profession", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ProfessionName() As String
        Get
            Return ResourceManager.GetString("ProfessionName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Professions() As String
        Get
            Return ResourceManager.GetString("Professions", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ProfitsAccFromFASale() As String
        Get
            Return ResourceManager.GetString("ProfitsAccFromFASale", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ProfitTax() As String
        Get
            Return ResourceManager.GetString("ProfitTax", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ProgramName() As String
        Get
            Return ResourceManager.GetString("ProgramName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PurchaseDocumentsJournal() As String
        Get
            Return ResourceManager.GetString("PurchaseDocumentsJournal", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property PurchasingType() As String
        Get
            Return ResourceManager.GetString("PurchasingType", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property QntUnit() As String
        Get
            Return ResourceManager.GetString("QntUnit", resourceCulture)
        End Get
    End Property

End Module
End Namespace
