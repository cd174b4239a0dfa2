Option Strict On
Option Explicit On

Namespace Resources

    Partial Public Module Resources

        Public ReadOnly Property ByDateWithoutNullRows() As String
            Get
                Return ResourceManager.GetString("ByDateWithoutNullRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ByDiffAcc() As String
            Get
                Return ResourceManager.GetString("ByDiffAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CalcDate() As String
            Get
                Return ResourceManager.GetString("CalcDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CalcDepSum() As String
            Get
                Return ResourceManager.GetString("CalcDepSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CalcSalaryAtOnce() As String
            Get
                Return ResourceManager.GetString("CalcSalaryAtOnce", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CalcSalaryForIncomeTaxReport() As String
            Get
                Return ResourceManager.GetString("CalcSalaryForIncomeTaxReport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CalcSumm() As String
            Get
                Return ResourceManager.GetString("CalcSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CalcTaxBeforeIncomeTaxReport() As String
            Get
                Return ResourceManager.GetString("CalcTaxBeforeIncomeTaxReport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CalculatedSalary() As String
            Get
                Return ResourceManager.GetString("CalculatedSalary", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotAddWriteOffInvNumAtOnce() As String
            Get
                Return ResourceManager.GetString("CannotAddWriteOffInvNumAtOnce", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantBeAccumulativeAcc() As String
            Get
                Return ResourceManager.GetString("CantBeAccumulativeAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantBeAccumulativeAccItHasDraftEntries() As String
            Get
                Return ResourceManager.GetString("CantBeAccumulativeAccItHasDraftEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantBeAccumulativeAccItHasEntries() As String
            Get
                Return ResourceManager.GetString("CantBeAccumulativeAccItHasEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantBeAccumulativeAccItHasRems() As String
            Get
                Return ResourceManager.GetString("CantBeAccumulativeAccItHasRems", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantBeByAnalyticAcc() As String
            Get
                Return ResourceManager.GetString("CantBeByAnalyticAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantBeByPartnerAcc() As String
            Get
                Return ResourceManager.GetString("CantBeByPartnerAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CashesCurrIntegrity() As String
            Get
                Return ResourceManager.GetString("CashesCurrIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CashierFrom() As String
            Get
                Return ResourceManager.GetString("CashierFrom", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CashInDocs() As String
            Get
                Return ResourceManager.GetString("CashInDocs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CashOutDocGeneral() As String
            Get
                Return ResourceManager.GetString("CashOutDocGeneral", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CashOutDocs() As String
            Get
                Return ResourceManager.GetString("CashOutDocs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CashOutDocsByEmpl() As String
            Get
                Return ResourceManager.GetString("CashOutDocsByEmpl", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBErrLongDocNumber() As String
            Get
                Return ResourceManager.GetString("CBErrLongDocNumber", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBErrRepeatPayRollDateAndDocNum() As String
            Get
                Return ResourceManager.GetString("CBErrRepeatPayRollDateAndDocNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBImportErrorsCaption() As String
            Get
                Return ResourceManager.GetString("CBImportErrorsCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBIncorrectBankCode() As String
            Get
                Return ResourceManager.GetString("CBIncorrectBankCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBIncorrectSymbol() As String
            Get
                Return ResourceManager.GetString("CBIncorrectSymbol", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBInvalidDocPasses() As String
            Get
                Return ResourceManager.GetString("CBInvalidDocPasses", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBInvalidPayerAccInPayRoll() As String
            Get
                Return ResourceManager.GetString("CBInvalidPayerAccInPayRoll", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBSameDbAndCrAccounts() As String
            Get
                Return ResourceManager.GetString("CBSameDbAndCrAccounts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CBSameDebitAndCreditAcc() As String
            Get
                Return ResourceManager.GetString("CBSameDebitAndCreditAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChangeStorageValues() As String
            Get
                Return ResourceManager.GetString("ChangeStorageValues", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChangingDocsOrderNums() As String
            Get
                Return ResourceManager.GetString("ChangingDocsOrderNums", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChangingMTHIRowIDs() As String
            Get
                Return ResourceManager.GetString("ChangingMTHIRowIDs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChangingMTHITrans() As String
            Get
                Return ResourceManager.GetString("ChangingMTHITrans", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChangingMTOverheadExpDocsBaseISN() As String
            Get
                Return ResourceManager.GetString("ChangingMTOverheadExpDocsBaseISN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChangingQWHIRowIDs() As String
            Get
                Return ResourceManager.GetString("ChangingQWHIRowIDs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChangingServicesQntUnit() As String
            Get
                Return ResourceManager.GetString("ChangingServicesQntUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChartOfAccount() As String
            Get
                Return ResourceManager.GetString("ChartOfAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Check() As String
            Get
                Return ResourceManager.GetString("Check", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckAccRestIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckAccRestIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckChartOfAccIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckChartOfAccIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckDraftEntriesIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckDraftEntriesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckEmplDepHIIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckEmplDepHIIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckEmployeesIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckEmployeesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckFADepartIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckFADepartIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckFAInvNumIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckFAInvNumIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckFAOperIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckFAOperIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckFARestIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckFARestIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckFATypesIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckFATypesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckFeesHoldsIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckFeesHoldsIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckHRIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckHRIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckMaterialIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckMaterialIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckMTComplectsIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckMTComplectsIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckMTListsIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckMTListsIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckPartiesIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckPartiesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckQWListsIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckQWListsIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckQWPartiesIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckQWPartiesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckQWTurnIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckQWTurnIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckSalesIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckSalesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckTurnOverIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckTurnOverIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckTurnOverIntegrityMaterial() As String
            Get
                Return ResourceManager.GetString("CheckTurnOverIntegrityMaterial", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckWEntriesIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckWEntriesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CheckWGListsIntegrity() As String
            Get
                Return ResourceManager.GetString("CheckWGListsIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChecSersisesIntegrity() As String
            Get
                Return ResourceManager.GetString("ChecSersisesIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChgModeManual() As String
            Get
                Return ResourceManager.GetString("ChgModeManual", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChooseDocType() As String
            Get
                Return ResourceManager.GetString("ChooseDocType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChooseMTIncomeDocs() As String
            Get
                Return ResourceManager.GetString("ChooseMTIncomeDocs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ChooseMTIncomeDocsToolTip() As String
            Get
                Return ResourceManager.GetString("ChooseMTIncomeDocsToolTip", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CivilContract() As String
            Get
                Return ResourceManager.GetString("CivilContract", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CivilContractIncome() As String
            Get
                Return ResourceManager.GetString("CivilContractIncome", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CivilContractShort() As String
            Get
                Return ResourceManager.GetString("CivilContractShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CloseAccountsBalances() As String
            Get
                Return ResourceManager.GetString("CloseAccountsBalances", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ClosingOfAccFromRemains() As String
            Get
                Return ResourceManager.GetString("ClosingOfAccFromRemains", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ClosingOfAnalytics() As String
            Get
                Return ResourceManager.GetString("ClosingOfAnalytics", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ClosingOfPartFromRemains() As String
            Get
                Return ResourceManager.GetString("ClosingOfPartFromRemains", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ClosingOfPartners() As String
            Get
                Return ResourceManager.GetString("ClosingOfPartners", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CNFEAClassifiers() As String
            Get
                Return ResourceManager.GetString("CNFEAClassifiers", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CNFEACodeShort() As String
            Get
                Return ResourceManager.GetString("CNFEACodeShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsCrAccountIsEmpty() As String
            Get
                Return ResourceManager.GetString("CnvrsCrAccountIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsCrCurrIsEmpty() As String
            Get
                Return ResourceManager.GetString("CnvrsCrCurrIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsCrPartnerIsEmpty() As String
            Get
                Return ResourceManager.GetString("CnvrsCrPartnerIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsCrSummIsZero() As String
            Get
                Return ResourceManager.GetString("CnvrsCrSummIsZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsDbAccountIsEmpty() As String
            Get
                Return ResourceManager.GetString("CnvrsDbAccountIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsDbCurrIsEmpty() As String
            Get
                Return ResourceManager.GetString("CnvrsDbCurrIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsDbPartnerIsEmpty() As String
            Get
                Return ResourceManager.GetString("CnvrsDbPartnerIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsDbSummIsZero() As String
            Get
                Return ResourceManager.GetString("CnvrsDbSummIsZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsExpenseAccIsReq() As String
            Get
                Return ResourceManager.GetString("CnvrsExpenseAccIsReq", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsIncomeAccIsReq() As String
            Get
                Return ResourceManager.GetString("CnvrsIncomeAccIsReq", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CnvrsTransAccIsReq() As String
            Get
                Return ResourceManager.GetString("CnvrsTransAccIsReq", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CodeAndCaptionSeparately() As String
            Get
                Return ResourceManager.GetString("CodeAndCaptionSeparately", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CodeAndCaptionTogether() As String
            Get
                Return ResourceManager.GetString("CodeAndCaptionTogether", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CodeBeg01to06CantDelete() As String
            Get
                Return ResourceManager.GetString("CodeBeg01to06CantDelete", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CodeCantBegining01to06() As String
            Get
                Return ResourceManager.GetString("CodeCantBegining01to06", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ComplectPartTypes() As String
            Get
                Return ResourceManager.GetString("ComplectPartTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfDocDeleteEntries() As String
            Get
                Return ResourceManager.GetString("ConfDocDeleteEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfDocGenerateSystemEntries() As String
            Get
                Return ResourceManager.GetString("ConfDocGenerateSystemEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfirmAccByAnalyticFlag() As String
            Get
                Return ResourceManager.GetString("ConfirmAccByAnalyticFlag", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfirmAccByPartFlag() As String
            Get
                Return ResourceManager.GetString("ConfirmAccByPartFlag", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfirmConstFeeHoldOp() As String
            Get
                Return ResourceManager.GetString("ConfirmConstFeeHoldOp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfirmConstFeeHoldPaymentAbsentOp() As String
            Get
                Return ResourceManager.GetString("ConfirmConstFeeHoldPaymentAbsentOp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfirmHRSystemUse() As String
            Get
                Return ResourceManager.GetString("ConfirmHRSystemUse", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfirmNewPassword() As String
            Get
                Return ResourceManager.GetString("ConfirmNewPassword", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfMTPriceAtDateDel() As String
            Get
                Return ResourceManager.GetString("ConfMTPriceAtDateDel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfSelDocDeleteEntries() As String
            Get
                Return ResourceManager.GetString("ConfSelDocDeleteEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfSelDocGenerateSystemEntries() As String
            Get
                Return ResourceManager.GetString("ConfSelDocGenerateSystemEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConfServPriceAtDateDel() As String
            Get
                Return ResourceManager.GetString("ConfServPriceAtDateDel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConstFeeHoldErrDaysOrHours() As String
            Get
                Return ResourceManager.GetString("ConstFeeHoldErrDaysOrHours", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConvEntriesAndDocDelete() As String
            Get
                Return ResourceManager.GetString("ConvEntriesAndDocDelete", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Conversion() As String
            Get
                Return ResourceManager.GetString("Conversion", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConversionExpenseAccount() As String
            Get
                Return ResourceManager.GetString("ConversionExpenseAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConversionIncomeAccount() As String
            Get
                Return ResourceManager.GetString("ConversionIncomeAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConversionVS() As String
            Get
                Return ResourceManager.GetString("ConversionVS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ConvertedEditedInvoices() As String
            Get
                Return ResourceManager.GetString("ConvertedEditedInvoices", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CopyDocumentEntries() As String
            Get
                Return ResourceManager.GetString("CopyDocumentEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CorPartner() As String
            Get
                Return ResourceManager.GetString("CorPartner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CorrAccShort() As String
            Get
                Return ResourceManager.GetString("CorrAccShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CorrAnalytic1() As String
            Get
                Return ResourceManager.GetString("CorrAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CorrAnalytic2() As String
            Get
                Return ResourceManager.GetString("CorrAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CorrBank() As String
            Get
                Return ResourceManager.GetString("CorrBank", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CorrBankName() As String
            Get
                Return ResourceManager.GetString("CorrBankName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CorrectionInvoice() As String
            Get
                Return ResourceManager.GetString("CorrectionInvoice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CorrTaxCode() As String
            Get
                Return ResourceManager.GetString("CorrTaxCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CostSyntAcc() As String
            Get
                Return ResourceManager.GetString("CostSyntAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CostVATSumm() As String
            Get
                Return ResourceManager.GetString("CostVATSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrAcc() As String
            Get
                Return ResourceManager.GetString("CrAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrAnalytic1IsEmpty() As String
            Get
                Return ResourceManager.GetString("CrAnalytic1IsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrAnalytic2IsEmpty() As String
            Get
                Return ResourceManager.GetString("CrAnalytic2IsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrCode() As String
            Get
                Return ResourceManager.GetString("CrCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreateBasedInvoiceOnDoc() As String
            Get
                Return ResourceManager.GetString("CreateBasedInvoiceOnDoc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreateConversionDoc() As String
            Get
                Return ResourceManager.GetString("CreateConversionDoc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreateDocForCorrespondence() As String
            Get
                Return ResourceManager.GetString("CreateDocForCorrespondence", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreatedUnitInvoiceDocument() As String
            Get
                Return ResourceManager.GetString("CreatedUnitInvoiceDocument", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreateExpenseReport() As String
            Get
                Return ResourceManager.GetString("CreateExpenseReport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreatingWGDocs() As String
            Get
                Return ResourceManager.GetString("CreatingWGDocs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreditAccForMT() As String
            Get
                Return ResourceManager.GetString("CreditAccForMT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreditAccForServ() As String
            Get
                Return ResourceManager.GetString("CreditAccForServ", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreditAccounts() As String
            Get
                Return ResourceManager.GetString("CreditAccounts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreditFC() As String
            Get
                Return ResourceManager.GetString("CreditFC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CreditNC() As String
            Get
                Return ResourceManager.GetString("CreditNC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrGroup() As String
            Get
                Return ResourceManager.GetString("CrGroup", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrImportVatAccount() As String
            Get
                Return ResourceManager.GetString("CrImportVatAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrName() As String
            Get
                Return ResourceManager.GetString("CrName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CRShort() As String
            Get
                Return ResourceManager.GetString("CRShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrTaxCode() As String
            Get
                Return ResourceManager.GetString("CrTaxCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CrVatAccount() As String
            Get
                Return ResourceManager.GetString("CrVatAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrAccounting() As String
            Get
                Return ResourceManager.GetString("CurrAccounting", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrDbCr() As String
            Get
                Return ResourceManager.GetString("CurrDbCr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrencyNotSpecified() As String
            Get
                Return ResourceManager.GetString("CurrencyNotSpecified", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrencySumma() As String
            Get
                Return ResourceManager.GetString("CurrencySumma", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrentPassword() As String
            Get
                Return ResourceManager.GetString("CurrentPassword", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Currentprice() As String
            Get
                Return ResourceManager.GetString("Currentprice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrMustBeNCC() As String
            Get
                Return ResourceManager.GetString("CurrMustBeNCC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrNotExist() As String
            Get
                Return ResourceManager.GetString("CurrNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurSumIsZero() As String
            Get
                Return ResourceManager.GetString("CurSumIsZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Customs() As String
            Get
                Return ResourceManager.GetString("Customs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CustomsDuty() As String
            Get
                Return ResourceManager.GetString("CustomsDuty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CustomsDutyPercent() As String
            Get
                Return ResourceManager.GetString("CustomsDutyPercent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CustomsDutySyntAcc() As String
            Get
                Return ResourceManager.GetString("CustomsDutySyntAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CustomsFee() As String
            Get
                Return ResourceManager.GetString("CustomsFee", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CustomsFeeSyntAcc() As String
            Get
                Return ResourceManager.GetString("CustomsFeeSyntAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CustomsValue() As String
            Get
                Return ResourceManager.GetString("CustomsValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CustomsValueSyntAcc() As String
            Get
                Return ResourceManager.GetString("CustomsValueSyntAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DatabasesVersionsMustBeTheSame() As String
            Get
                Return ResourceManager.GetString("DatabasesVersionsMustBeTheSame", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DataBites() As String
            Get
                Return ResourceManager.GetString("DataBites", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DataImportFromASTrade() As String
            Get
                Return ResourceManager.GetString("DataImportFromASTrade", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DataImportFromOldTrade() As String
            Get
                Return ResourceManager.GetString("DataImportFromOldTrade", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DataOffIsLessThanCalcDt() As String
            Get
                Return ResourceManager.GetString("DataOffIsLessThanCalcDt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DataOnIsMoreThanCalcDt() As String
            Get
                Return ResourceManager.GetString("DataOnIsMoreThanCalcDt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Daughter() As String
            Get
                Return ResourceManager.GetString("Daughter", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DayAvg() As String
            Get
                Return ResourceManager.GetString("DayAvg", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DaysInMonth() As String
            Get
                Return ResourceManager.GetString("DaysInMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DaysWorked() As String
            Get
                Return ResourceManager.GetString("DaysWorked", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbAcc() As String
            Get
                Return ResourceManager.GetString("DbAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbAnalytic1IsEmpty() As String
            Get
                Return ResourceManager.GetString("DbAnalytic1IsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbAnalytic2IsEmpty() As String
            Get
                Return ResourceManager.GetString("DbAnalytic2IsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbCode() As String
            Get
                Return ResourceManager.GetString("DbCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbGroup() As String
            Get
                Return ResourceManager.GetString("DbGroup", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbImportVatAccount() As String
            Get
                Return ResourceManager.GetString("DbImportVatAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbName() As String
            Get
                Return ResourceManager.GetString("DbName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbNotExists() As String
            Get
                Return ResourceManager.GetString("DbNotExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DBShort() As String
            Get
                Return ResourceManager.GetString("DBShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbTaxCode() As String
            Get
                Return ResourceManager.GetString("DbTaxCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbVatAccount() As String
            Get
                Return ResourceManager.GetString("DbVatAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DBVersionInconsistencyForConverted() As String
            Get
                Return ResourceManager.GetString("DBVersionInconsistencyForConverted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DebCrCurrInPayOrd() As String
            Get
                Return ResourceManager.GetString("DebCrCurrInPayOrd", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DebitFC() As String
            Get
                Return ResourceManager.GetString("DebitFC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DebitNC() As String
            Get
                Return ResourceManager.GetString("DebitNC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DecCrAccMustNotBeSame() As String
            Get
                Return ResourceManager.GetString("DecCrAccMustNotBeSame", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DeclarationNumber() As String
            Get
                Return ResourceManager.GetString("DeclarationNumber", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DefaultAccrual() As String
            Get
                Return ResourceManager.GetString("DefaultAccrual", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DefaultSettlAccInBankMustBeAtLeastOne() As String
            Get
                Return ResourceManager.GetString("DefaultSettlAccInBankMustBeAtLeastOne", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DefaultStorageCaption() As String
            Get
                Return ResourceManager.GetString("DefaultStorageCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DegreeOfRoundEng() As String
            Get
                Return ResourceManager.GetString("DegreeOfRoundEng", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DeleteTransactions() As String
            Get
                Return ResourceManager.GetString("DeleteTransactions", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Department() As String
            Get
                Return ResourceManager.GetString("Department", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Departments() As String
            Get
                Return ResourceManager.GetString("Departments", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DepositAccForMT() As String
            Get
                Return ResourceManager.GetString("DepositAccForMT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DepositAccForServ() As String
            Get
                Return ResourceManager.GetString("DepositAccForServ", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DifferentDocAndOperDates() As String
            Get
                Return ResourceManager.GetString("DifferentDocAndOperDates", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DifferentDocAndOperOrderNums() As String
            Get
                Return ResourceManager.GetString("DifferentDocAndOperOrderNums", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DiffPrice() As String
            Get
                Return ResourceManager.GetString("DiffPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DiffSum() As String
            Get
                Return ResourceManager.GetString("DiffSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DiscountedFCPrice() As String
            Get
                Return ResourceManager.GetString("DiscountedFCPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DiscountSumm() As String
            Get
                Return ResourceManager.GetString("DiscountSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DiscountUse() As String
            Get
                Return ResourceManager.GetString("DiscountUse", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DistributeByCNFEA() As String
            Get
                Return ResourceManager.GetString("DistributeByCNFEA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DistributeByCNFEAToolTip() As String
            Get
                Return ResourceManager.GetString("DistributeByCNFEAToolTip", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DistributedSumm() As String
            Get
                Return ResourceManager.GetString("DistributedSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DistributeOnVATSums() As String
            Get
                Return ResourceManager.GetString("DistributeOnVATSums", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DistributionType() As String
            Get
                Return ResourceManager.GetString("DistributionType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DistributionTypes() As String
            Get
                Return ResourceManager.GetString("DistributionTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocBaseISNDuplicate() As String
            Get
                Return ResourceManager.GetString("DocBaseISNDuplicate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocConversionShort() As String
            Get
                Return ResourceManager.GetString("DocConversionShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocDateAndNum() As String
            Get
                Return ResourceManager.GetString("DocDateAndNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocDateDifferECRDate() As String
            Get
                Return ResourceManager.GetString("DocDateDifferECRDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocExpenseReport() As String
            Get
                Return ResourceManager.GetString("DocExpenseReport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTComplectation() As String
            Get
                Return ResourceManager.GetString("DocMTComplectation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTComplectationShort() As String
            Get
                Return ResourceManager.GetString("DocMTComplectationShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTDeComplectation() As String
            Get
                Return ResourceManager.GetString("DocMTDeComplectation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DocMTDeComplectationShort() As String
            Get
                Return ResourceManager.GetString("DocMTDeComplectationShort", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
