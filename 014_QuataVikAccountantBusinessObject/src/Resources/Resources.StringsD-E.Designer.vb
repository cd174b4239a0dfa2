Namespace Resources

    Partial Public Module Resources

        Public ReadOnly Property DocMTImportDeclaration() As String
            Get
                Return ResourceManager.GetString("DocMTImportDeclaration", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTIncomeRem() As String
            Get
                Return ResourceManager.GetString("DocMTIncomeRem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTMove() As String
            Get
                Return ResourceManager.GetString("DocMTMove", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTMoveShort() As String
            Get
                Return ResourceManager.GetString("DocMTMoveShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTReturnFromCustomer() As String
            Get
                Return ResourceManager.GetString("DocMTReturnFromCustomer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTReturnToSupplier() As String
            Get
                Return ResourceManager.GetString("DocMTReturnToSupplier", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTRevalShort() As String
            Get
                Return ResourceManager.GetString("DocMTRevalShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTStockTaking() As String
            Get
                Return ResourceManager.GetString("DocMTStockTaking", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTStockTakingShort() As String
            Get
                Return ResourceManager.GetString("DocMTStockTakingShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocName() As String
            Get
                Return ResourceManager.GetString("DocName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocQWExploit() As String
            Get
                Return ResourceManager.GetString("DocQWExploit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocQWExploitShort() As String
            Get
                Return ResourceManager.GetString("DocQWExploitShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DOcQWIncome() As String
            Get
                Return ResourceManager.GetString("DOcQWIncome", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocQWIncomeRem() As String
            Get
                Return ResourceManager.GetString("DocQWIncomeRem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocQWIncomeShort() As String
            Get
                Return ResourceManager.GetString("DocQWIncomeShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocQWMove() As String
            Get
                Return ResourceManager.GetString("DocQWMove", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocQWOff() As String
            Get
                Return ResourceManager.GetString("DocQWOff", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocSavedInDraftMode() As String
            Get
                Return ResourceManager.GetString("DocSavedInDraftMode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocsSummaAndSummaVATVariance() As String
            Get
                Return ResourceManager.GetString("DocsSummaAndSummaVATVariance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocumentEntriesExist() As String
            Get
                Return ResourceManager.GetString("DocumentEntriesExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocumentEntriesNotExist() As String
            Get
                Return ResourceManager.GetString("DocumentEntriesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocumentHaveDifferenceRequisite() As String
            Get
                Return ResourceManager.GetString("DocumentHaveDifferenceRequisite", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocumentNum() As String
            Get
                Return ResourceManager.GetString("DocumentNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocumentSuccessfullyCreated() As String
            Get
                Return ResourceManager.GetString("DocumentSuccessfullyCreated", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DoesntExistDificit() As String
            Get
                Return ResourceManager.GetString("DoesntExistDificit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DoesntExistSurPlus() As String
            Get
                Return ResourceManager.GetString("DoesntExistSurPlus", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DraftEntrExitsDocumentNotEx() As String
            Get
                Return ResourceManager.GetString("DraftEntrExitsDocumentNotEx", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DraftEntries() As String
            Get
                Return ResourceManager.GetString("DraftEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DraftEntriesJournal() As String
            Get
                Return ResourceManager.GetString("DraftEntriesJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DraftEntriesJournalPart() As String
            Get
                Return ResourceManager.GetString("DraftEntriesJournalPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DraftOrDeleted() As String
            Get
                Return ResourceManager.GetString("DraftOrDeleted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Dram() As String
            Get
                Return ResourceManager.GetString("Dram", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EarnAcc() As String
            Get
                Return ResourceManager.GetString("EarnAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ECRBaseCheckNum() As String
            Get
                Return ResourceManager.GetString("ECRBaseCheckNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ECRCheckPrintForCredit() As String
            Get
                Return ResourceManager.GetString("ECRCheckPrintForCredit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ECRCrnReport() As String
            Get
                Return ResourceManager.GetString("ECRCrnReport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ECRReturnCheckNum() As String
            Get
                Return ResourceManager.GetString("ECRReturnCheckNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EditDocument() As String
            Get
                Return ResourceManager.GetString("EditDocument", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EditEmployeeEntries() As String
            Get
                Return ResourceManager.GetString("EditEmployeeEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EditEntries() As String
            Get
                Return ResourceManager.GetString("EditEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EditEntriesToolTip() As String
            Get
                Return ResourceManager.GetString("EditEntriesToolTip", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EditInventoryNumberCode() As String
            Get
                Return ResourceManager.GetString("EditInventoryNumberCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EditInvoice() As String
            Get
                Return ResourceManager.GetString("EditInvoice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EditWriteOffInvNumAbsurd() As String
            Get
                Return ResourceManager.GetString("EditWriteOffInvNumAbsurd", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EduBeginDate() As String
            Get
                Return ResourceManager.GetString("EduBeginDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Education() As String
            Get
                Return ResourceManager.GetString("Education", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EduCertificateNumber() As String
            Get
                Return ResourceManager.GetString("EduCertificateNumber", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EduEndDate() As String
            Get
                Return ResourceManager.GetString("EduEndDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmpHaveDepositAcc() As String
            Get
                Return ResourceManager.GetString("EmpHaveDepositAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplDateOff() As String
            Get
                Return ResourceManager.GetString("EmplDateOff", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplDateOn() As String
            Get
                Return ResourceManager.GetString("EmplDateOn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplDepositAccount() As String
            Get
                Return ResourceManager.GetString("EmplDepositAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplExistInFADepartment() As String
            Get
                Return ResourceManager.GetString("EmplExistInFADepartment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplFeeHold() As String
            Get
                Return ResourceManager.GetString("EmplFeeHold", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplFessHolds() As String
            Get
                Return ResourceManager.GetString("EmplFessHolds", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplHoldIncomeTax() As String
            Get
                Return ResourceManager.GetString("EmplHoldIncomeTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplIncomeTax() As String
            Get
                Return ResourceManager.GetString("EmplIncomeTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeCommuneIncorrect() As String
            Get
                Return ResourceManager.GetString("EmployeeCommuneIncorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeContractTypeIncorrect() As String
            Get
                Return ResourceManager.GetString("EmployeeContractTypeIncorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeCountryIncorrect() As String
            Get
                Return ResourceManager.GetString("EmployeeCountryIncorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeDeleteOneRecordFromList() As String
            Get
                Return ResourceManager.GetString("EmployeeDeleteOneRecordFromList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeEditOneRecord() As String
            Get
                Return ResourceManager.GetString("EmployeeEditOneRecord", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeExistenceInTableByField() As String
            Get
                Return ResourceManager.GetString("EmployeeExistenceInTableByField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeExistsDepartment() As String
            Get
                Return ResourceManager.GetString("EmployeeExistsDepartment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeExistsPosition() As String
            Get
                Return ResourceManager.GetString("EmployeeExistsPosition", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeExistsProfession() As String
            Get
                Return ResourceManager.GetString("EmployeeExistsProfession", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeFeeHold() As String
            Get
                Return ResourceManager.GetString("EmployeeFeeHold", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeIdDocTypeIncorrect() As String
            Get
                Return ResourceManager.GetString("EmployeeIdDocTypeIncorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeIDNotExist() As String
            Get
                Return ResourceManager.GetString("EmployeeIDNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeLanguages() As String
            Get
                Return ResourceManager.GetString("EmployeeLanguages", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeLaw() As String
            Get
                Return ResourceManager.GetString("EmployeeLaw", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeLocalityIncorrect() As String
            Get
                Return ResourceManager.GetString("EmployeeLocalityIncorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeNoCalcSalary() As String
            Get
                Return ResourceManager.GetString("EmployeeNoCalcSalary", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeNoCalcSalaryCont() As String
            Get
                Return ResourceManager.GetString("EmployeeNoCalcSalaryCont", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeNotExist() As String
            Get
                Return ResourceManager.GetString("EmployeeNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeePartner() As String
            Get
                Return ResourceManager.GetString("EmployeePartner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeePartnerCodeWasChanged() As String
            Get
                Return ResourceManager.GetString("EmployeePartnerCodeWasChanged", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeePartNotExist() As String
            Get
                Return ResourceManager.GetString("EmployeePartNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeRegionIncorrect() As String
            Get
                Return ResourceManager.GetString("EmployeeRegionIncorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeRegistrationRequest() As String
            Get
                Return ResourceManager.GetString("EmployeeRegistrationRequest", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeResourceLocked() As String
            Get
                Return ResourceManager.GetString("EmployeeResourceLocked", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeSalaryAccNotExist() As String
            Get
                Return ResourceManager.GetString("EmployeeSalaryAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeSexIncorrect() As String
            Get
                Return ResourceManager.GetString("EmployeeSexIncorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeSocialTax() As String
            Get
                Return ResourceManager.GetString("EmployeeSocialTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployeeSocialTaxPercent() As String
            Get
                Return ResourceManager.GetString("EmployeeSocialTaxPercent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Employer() As String
            Get
                Return ResourceManager.GetString("Employer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerEmailIsEmpty() As String
            Get
                Return ResourceManager.GetString("EmployerEmailIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerMaxDay() As String
            Get
                Return ResourceManager.GetString("EmployerMaxDay", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerPension() As String
            Get
                Return ResourceManager.GetString("EmployerPension", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerPercent() As String
            Get
                Return ResourceManager.GetString("EmployerPercent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerPercentSumm() As String
            Get
                Return ResourceManager.GetString("EmployerPercentSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerSocialTax() As String
            Get
                Return ResourceManager.GetString("EmployerSocialTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerSocialTaxAccount() As String
            Get
                Return ResourceManager.GetString("EmployerSocialTaxAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerSocialTaxPercent() As String
            Get
                Return ResourceManager.GetString("EmployerSocialTaxPercent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmployerSumm() As String
            Get
                Return ResourceManager.GetString("EmployerSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplPensionFund() As String
            Get
                Return ResourceManager.GetString("EmplPensionFund", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplPersonalPaper() As String
            Get
                Return ResourceManager.GetString("EmplPersonalPaper", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplPositCodeNotExist() As String
            Get
                Return ResourceManager.GetString("EmplPositCodeNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplProfessionCodeNotExist() As String
            Get
                Return ResourceManager.GetString("EmplProfessionCodeNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplResident() As String
            Get
                Return ResourceManager.GetString("EmplResident", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplSalaryFundAccount() As String
            Get
                Return ResourceManager.GetString("EmplSalaryFundAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmplTabNumIsMissingFromList() As String
            Get
                Return ResourceManager.GetString("EmplTabNumIsMissingFromList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyAccInMTHI_MTREST() As String
            Get
                Return ResourceManager.GetString("EmptyAccInMTHI_MTREST", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyDepartment() As String
            Get
                Return ResourceManager.GetString("EmptyDepartment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyDepartmentOut() As String
            Get
                Return ResourceManager.GetString("EmptyDepartmentOut", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyIncomeTax() As String
            Get
                Return ResourceManager.GetString("EmptyIncomeTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyIndPensTax() As String
            Get
                Return ResourceManager.GetString("EmptyIndPensTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyPartiesList() As String
            Get
                Return ResourceManager.GetString("EmptyPartiesList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyPensionTax() As String
            Get
                Return ResourceManager.GetString("EmptyPensionTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyQWPartiesList() As String
            Get
                Return ResourceManager.GetString("EmptyQWPartiesList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyResponsePerson() As String
            Get
                Return ResourceManager.GetString("EmptyResponsePerson", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyResponsePersonOut() As String
            Get
                Return ResourceManager.GetString("EmptyResponsePersonOut", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyValue() As String
            Get
                Return ResourceManager.GetString("EmptyValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyWGDocsListIntegrity() As String
            Get
                Return ResourceManager.GetString("EmptyWGDocsListIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmptyWGPayList() As String
            Get
                Return ResourceManager.GetString("EmptyWGPayList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Enclosed() As String
            Get
                Return ResourceManager.GetString("Enclosed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EndRem() As String
            Get
                Return ResourceManager.GetString("EndRem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EnterAccBalance() As String
            Get
                Return ResourceManager.GetString("EnterAccBalance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EnterPartAccBalance() As String
            Get
                Return ResourceManager.GetString("EnterPartAccBalance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntPatternEditCForm() As String
            Get
                Return ResourceManager.GetString("EntPatternEditCForm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntPatternEditCGetAcc() As String
            Get
                Return ResourceManager.GetString("EntPatternEditCGetAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntPatternEditCGetParam() As String
            Get
                Return ResourceManager.GetString("EntPatternEditCGetParam", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntPatternEditCGetSumma() As String
            Get
                Return ResourceManager.GetString("EntPatternEditCGetSumma", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntPatternEditCParam() As String
            Get
                Return ResourceManager.GetString("EntPatternEditCParam", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntPatternEditCRowNum() As String
            Get
                Return ResourceManager.GetString("EntPatternEditCRowNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntPatternEditCValue() As String
            Get
                Return ResourceManager.GetString("EntPatternEditCValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntPatternEditRowNum() As String
            Get
                Return ResourceManager.GetString("EntPatternEditRowNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntrExitsDocumentNotEx() As String
            Get
                Return ResourceManager.GetString("EntrExitsDocumentNotEx", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntriesEmptyList() As String
            Get
                Return ResourceManager.GetString("EntriesEmptyList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntriesFromDocsDelete() As String
            Get
                Return ResourceManager.GetString("EntriesFromDocsDelete", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntriesSumIsZero() As String
            Get
                Return ResourceManager.GetString("EntriesSumIsZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EntriesWithBand() As String
            Get
                Return ResourceManager.GetString("EntriesWithBand", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Entry() As String
            Get
                Return ResourceManager.GetString("Entry", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrBaseDocDraftState() As String
            Get
                Return ResourceManager.GetString("ErrBaseDocDraftState", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrCalcDateIsNotInPeriod() As String
            Get
                Return ResourceManager.GetString("ErrCalcDateIsNotInPeriod", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrCalcDateIsNotInUsetPeriod() As String
            Get
                Return ResourceManager.GetString("ErrCalcDateIsNotInUsetPeriod", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrChildasParent() As String
            Get
                Return ResourceManager.GetString("ErrChildasParent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrCostPriceForFAMustBeGtZero() As String
            Get
                Return ResourceManager.GetString("ErrCostPriceForFAMustBeGtZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrCostPriceForMTMustBeGtZero() As String
            Get
                Return ResourceManager.GetString("ErrCostPriceForMTMustBeGtZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrCostPriceForServMustBeZero() As String
            Get
                Return ResourceManager.GetString("ErrCostPriceForServMustBeZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDataEOF() As String
            Get
                Return ResourceManager.GetString("ErrDataEOF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDaySummListCount() As String
            Get
                Return ResourceManager.GetString("ErrDaySummListCount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentCurrNotAllowedForCashIn() As String
            Get
                Return ResourceManager.GetString("ErrDifferentCurrNotAllowedForCashIn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentCurrNotAllowedForMTIncomeCashOut() As String
            Get
                Return ResourceManager.GetString("ErrDifferentCurrNotAllowedForMTIncomeCashOut", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentCurrNotAllowedForMTReturn() As String
            Get
                Return ResourceManager.GetString("ErrDifferentCurrNotAllowedForMTReturn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentCurrNotAllowedForPayOrd() As String
            Get
                Return ResourceManager.GetString("ErrDifferentCurrNotAllowedForPayOrd", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentDocTypeNotAllowedForCashIn() As String
            Get
                Return ResourceManager.GetString("ErrDifferentDocTypeNotAllowedForCashIn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentDocTypeNotAllowedForMTIncomeCashOut() As String
            Get
                Return ResourceManager.GetString("ErrDifferentDocTypeNotAllowedForMTIncomeCashOut", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentDocTypeNotAllowedForPayOrd() As String
            Get
                Return ResourceManager.GetString("ErrDifferentDocTypeNotAllowedForPayOrd", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentPartnerSyntAcc() As String
            Get
                Return ResourceManager.GetString("ErrDifferentPartnerSyntAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentPartnerSyntAccMTIncome() As String
            Get
                Return ResourceManager.GetString("ErrDifferentPartnerSyntAccMTIncome", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentPartnerSyntAccMTInvoice() As String
            Get
                Return ResourceManager.GetString("ErrDifferentPartnerSyntAccMTInvoice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentPartNotAllowedForCashIn() As String
            Get
                Return ResourceManager.GetString("ErrDifferentPartNotAllowedForCashIn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentPartNotAllowedForMTIncomeCashOut() As String
            Get
                Return ResourceManager.GetString("ErrDifferentPartNotAllowedForMTIncomeCashOut", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentPartNotAllowedForPayOrd() As String
            Get
                Return ResourceManager.GetString("ErrDifferentPartNotAllowedForPayOrd", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrDifferentVATTypeNotAllowedForMTReturn() As String
            Get
                Return ResourceManager.GetString("ErrDifferentVATTypeNotAllowedForMTReturn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEmptyCurrExchange() As String
            Get
                Return ResourceManager.GetString("ErrEmptyCurrExchange", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEmptyCurrExchangeWithParams() As String
            Get
                Return ResourceManager.GetString("ErrEmptyCurrExchangeWithParams", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEntEnAccHaveAnalytic1() As String
            Get
                Return ResourceManager.GetString("ErrEntEnAccHaveAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEntEnAccHaveAnalytic2() As String
            Get
                Return ResourceManager.GetString("ErrEntEnAccHaveAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEntEnAccHavePartIdent() As String
            Get
                Return ResourceManager.GetString("ErrEntEnAccHavePartIdent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEntEnAccHavntAnalytic1() As String
            Get
                Return ResourceManager.GetString("ErrEntEnAccHavntAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEntEnAccHavntAnalytic2() As String
            Get
                Return ResourceManager.GetString("ErrEntEnAccHavntAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEntEnAccHavntCurCode() As String
            Get
                Return ResourceManager.GetString("ErrEntEnAccHavntCurCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEntEnAccHavntPartIdent() As String
            Get
                Return ResourceManager.GetString("ErrEntEnAccHavntPartIdent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrEntEnAccIsAccumulate() As String
            Get
                Return ResourceManager.GetString("ErrEntEnAccIsAccumulate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrInvalidBaseDocTypeForMTReturn() As String
            Get
                Return ResourceManager.GetString("ErrInvalidBaseDocTypeForMTReturn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrInvalidItemTypeForMTReturn() As String
            Get
                Return ResourceManager.GetString("ErrInvalidItemTypeForMTReturn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrInvalidRowNumber() As String
            Get
                Return ResourceManager.GetString("ErrInvalidRowNumber", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrInvalidSNforSalary() As String
            Get
                Return ResourceManager.GetString("ErrInvalidSNforSalary", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrNegOrZeroQuantity() As String
            Get
                Return ResourceManager.GetString("ErrNegOrZeroQuantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrReturnedFAQtyCannotBeBigger() As String
            Get
                Return ResourceManager.GetString("ErrReturnedFAQtyCannotBeBigger", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrReturnedMTQtyCannotBeBigger() As String
            Get
                Return ResourceManager.GetString("ErrReturnedMTQtyCannotBeBigger", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Excise() As String
            Get
                Return ResourceManager.GetString("Excise", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExciseRate() As String
            Get
                Return ResourceManager.GetString("ExciseRate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRem() As String
            Get
                Return ResourceManager.GetString("ExistActiveRem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRemByDate() As String
            Get
                Return ResourceManager.GetString("ExistActiveRemByDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRemByDateAndAnalytic1() As String
            Get
                Return ResourceManager.GetString("ExistActiveRemByDateAndAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRemByDateAndAnalytic2() As String
            Get
                Return ResourceManager.GetString("ExistActiveRemByDateAndAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRemByDateAndAnalytics() As String
            Get
                Return ResourceManager.GetString("ExistActiveRemByDateAndAnalytics", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRemByDateAndPart() As String
            Get
                Return ResourceManager.GetString("ExistActiveRemByDateAndPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRemByDateAndPartAndAnalytic1() As String
            Get
                Return ResourceManager.GetString("ExistActiveRemByDateAndPartAndAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRemByDateAndPartAndAnalytic2() As String
            Get
                Return ResourceManager.GetString("ExistActiveRemByDateAndPartAndAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistActiveRemByDateAndPartAndAnalytics() As String
            Get
                Return ResourceManager.GetString("ExistActiveRemByDateAndPartAndAnalytics", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistCashDocWithSpecifiedCode() As String
            Get
                Return ResourceManager.GetString("ExistCashDocWithSpecifiedCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistCorrByAcc() As String
            Get
                Return ResourceManager.GetString("ExistCorrByAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistDocByBaseISN() As String
            Get
                Return ResourceManager.GetString("ExistDocByBaseISN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistDocumentByBaseISN() As String
            Get
                Return ResourceManager.GetString("ExistDocumentByBaseISN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistDocumentWithSpecifiedEmployee() As String
            Get
                Return ResourceManager.GetString("ExistDocumentWithSpecifiedEmployee", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistDocumentWithSpecifiedInventoryCard() As String
            Get
                Return ResourceManager.GetString("ExistDocumentWithSpecifiedInventoryCard", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistDocumentWithSpecifiedMaterial() As String
            Get
                Return ResourceManager.GetString("ExistDocumentWithSpecifiedMaterial", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistDocWithCPACode() As String
            Get
                Return ResourceManager.GetString("ExistDocWithCPACode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistDraftEntriesNotAvailCurr() As String
            Get
                Return ResourceManager.GetString("ExistDraftEntriesNotAvailCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistEmployeeWithPart() As String
            Get
                Return ResourceManager.GetString("ExistEmployeeWithPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistEmplWithTabelNumInEmplList() As String
            Get
                Return ResourceManager.GetString("ExistEmplWithTabelNumInEmplList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistEntriesNotAvailCurr() As String
            Get
                Return ResourceManager.GetString("ExistEntriesNotAvailCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistFH943Entries() As String
            Get
                Return ResourceManager.GetString("ExistFH943Entries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistInputAndOutputForMTAndAcc() As String
            Get
                Return ResourceManager.GetString("ExistInputAndOutputForMTAndAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistInputAndOutputForMTAndDep() As String
            Get
                Return ResourceManager.GetString("ExistInputAndOutputForMTAndDep", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistInvoiceWithSN() As String
            Get
                Return ResourceManager.GetString("ExistInvoiceWithSN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistMTReturnByBaseISN() As String
            Get
                Return ResourceManager.GetString("ExistMTReturnByBaseISN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistOpAffectingCostOrVATForMTAndAcc() As String
            Get
                Return ResourceManager.GetString("ExistOpAffectingCostOrVATForMTAndAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistOutputForMTAndAcc() As String
            Get
                Return ResourceManager.GetString("ExistOutputForMTAndAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistOutputForMTAndDep() As String
            Get
                Return ResourceManager.GetString("ExistOutputForMTAndDep", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPartMTForPartner() As String
            Get
                Return ResourceManager.GetString("ExistPartMTForPartner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPartMTWithMT() As String
            Get
                Return ResourceManager.GetString("ExistPartMTWithMT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPasiveRem() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRem", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
