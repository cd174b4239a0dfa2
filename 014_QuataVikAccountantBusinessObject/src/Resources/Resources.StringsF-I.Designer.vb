Namespace Resources
Partial Public Module Resources

    Public ReadOnly Property FAOperation() As String
        Get
            Return ResourceManager.GetString("FAOperation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOperCostRemIn() As String
        Get
            Return ResourceManager.GetString("FAOperCostRemIn", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOperCostRemOut() As String
        Get
            Return ResourceManager.GetString("FAOperCostRemOut", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOperCostRemS() As String
        Get
            Return ResourceManager.GetString("FAOperCostRemS", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperDepInMustBeEmpty() As String
        Get
            Return ResourceManager.GetString("FaOperDepInMustBeEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperDepInMustBeNonEmpty() As String
        Get
            Return ResourceManager.GetString("FaOperDepInMustBeNonEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperDepOutMustBeEmpty() As String
        Get
            Return ResourceManager.GetString("FaOperDepOutMustBeEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperDepOutMustBeNonEmpty() As String
        Get
            Return ResourceManager.GetString("FaOperDepOutMustBeNonEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOperDeprRemIn() As String
        Get
            Return ResourceManager.GetString("FAOperDeprRemIn", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOperDeprRemOut() As String
        Get
            Return ResourceManager.GetString("FAOperDeprRemOut", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOperDeprRemS() As String
        Get
            Return ResourceManager.GetString("FAOperDeprRemS", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperFinPartIsNegat() As String
        Get
            Return ResourceManager.GetString("FaOperFinPartIsNegat", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperFinUslifeMustBePos() As String
        Get
            Return ResourceManager.GetString("FaOperFinUslifeMustBePos", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOperLastDate() As String
        Get
            Return ResourceManager.GetString("FAOperLastDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperOpCodeNonCorrect() As String
        Get
            Return ResourceManager.GetString("FaOperOpCodeNonCorrect", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperRespPersInMustBeEmpty() As String
        Get
            Return ResourceManager.GetString("FaOperRespPersInMustBeEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperRespPersInMustBeNonEmpty() As String
        Get
            Return ResourceManager.GetString("FaOperRespPersInMustBeNonEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperRespPersOutMustBeEmpty() As String
        Get
            Return ResourceManager.GetString("FaOperRespPersOutMustBeEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperRespPersOutMustBeNonEmpty() As String
        Get
            Return ResourceManager.GetString("FaOperRespPersOutMustBeNonEmpty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperTaxPartIsNegat() As String
        Get
            Return ResourceManager.GetString("FaOperTaxPartIsNegat", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaOperTaxUslifeMustBePos() As String
        Get
            Return ResourceManager.GetString("FaOperTaxUslifeMustBePos", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOperTypes() As String
        Get
            Return ResourceManager.GetString("FAOperTypes", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOpIsForOneRow() As String
        Get
            Return ResourceManager.GetString("FAOpIsForOneRow", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAOpSTREquels() As String
        Get
            Return ResourceManager.GetString("FAOpSTREquels", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPartnerAccPur() As String
        Get
            Return ResourceManager.GetString("FAPartnerAccPur", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPassport() As String
        Get
            Return ResourceManager.GetString("FAPassport", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPersonInCharge() As String
        Get
            Return ResourceManager.GetString("FAPersonInCharge", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPIO() As String
        Get
            Return ResourceManager.GetString("FAPIO", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPIOOp() As String
        Get
            Return ResourceManager.GetString("FAPIOOp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPIOOpShort() As String
        Get
            Return ResourceManager.GetString("FAPIOOpShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPPPOp() As String
        Get
            Return ResourceManager.GetString("FAPPPOp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPPPOpShort() As String
        Get
            Return ResourceManager.GetString("FAPPPOpShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPRTOp() As String
        Get
            Return ResourceManager.GetString("FAPRTOp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPurchase() As String
        Get
            Return ResourceManager.GetString("FAPurchase", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAPUROp() As String
        Get
            Return ResourceManager.GetString("FAPUROp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAQntUnitHavntFractionalPart() As String
        Get
            Return ResourceManager.GetString("FAQntUnitHavntFractionalPart", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAQuantity() As String
        Get
            Return ResourceManager.GetString("FAQuantity", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARECExpAccount() As String
        Get
            Return ResourceManager.GetString("FARECExpAccount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARECOp() As String
        Get
            Return ResourceManager.GetString("FARECOp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAReportAmort() As String
        Get
            Return ResourceManager.GetString("FAReportAmort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAReportByDepAndResPers() As String
        Get
            Return ResourceManager.GetString("FAReportByDepAndResPers", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAReportByOper() As String
        Get
            Return ResourceManager.GetString("FAReportByOper", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAReportCard() As String
        Get
            Return ResourceManager.GetString("FAReportCard", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAReportTurnByOper() As String
        Get
            Return ResourceManager.GetString("FAReportTurnByOper", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FaRespPersIsMissing() As String
        Get
            Return ResourceManager.GetString("FaRespPersIsMissing", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARestDateInvalid() As String
        Get
            Return ResourceManager.GetString("FARestDateInvalid", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARestDepIsMissing() As String
        Get
            Return ResourceManager.GetString("FARestDepIsMissing", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARestFinCalcLastDateInvalid() As String
        Get
            Return ResourceManager.GetString("FARestFinCalcLastDateInvalid", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARestTaxCalcLastDateInvalid() As String
        Get
            Return ResourceManager.GetString("FARestTaxCalcLastDateInvalid", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARIOOp() As String
        Get
            Return ResourceManager.GetString("FARIOOp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARVLBalAccount() As String
        Get
            Return ResourceManager.GetString("FARVLBalAccount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FARVLOp() As String
        Get
            Return ResourceManager.GetString("FARVLOp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FASelectDepreciated() As String
        Get
            Return ResourceManager.GetString("FASelectDepreciated", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FASelectDepreciatedCurrentState() As String
        Get
            Return ResourceManager.GetString("FASelectDepreciatedCurrentState", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FASerialNumber() As String
        Get
            Return ResourceManager.GetString("FASerialNumber", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FASkzbZnIznWidthNN() As String
        Get
            Return ResourceManager.GetString("FASkzbZnIznWidthNN", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAState1() As String
        Get
            Return ResourceManager.GetString("FAState1", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAState2() As String
        Get
            Return ResourceManager.GetString("FAState2", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAState3() As String
        Get
            Return ResourceManager.GetString("FAState3", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAState4() As String
        Get
            Return ResourceManager.GetString("FAState4", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAStockTaking() As String
        Get
            Return ResourceManager.GetString("FAStockTaking", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAStockTakingList() As String
        Get
            Return ResourceManager.GetString("FAStockTakingList", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAStockTakingListShort() As String
        Get
            Return ResourceManager.GetString("FAStockTakingListShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FASTROp() As String
        Get
            Return ResourceManager.GetString("FASTROp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FASTROpShort() As String
        Get
            Return ResourceManager.GetString("FASTROpShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAStructDepartment() As String
        Get
            Return ResourceManager.GetString("FAStructDepartment", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAStructDepartments() As String
        Get
            Return ResourceManager.GetString("FAStructDepartments", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FASystemAmortDocs() As String
        Get
            Return ResourceManager.GetString("FASystemAmortDocs", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATax() As String
        Get
            Return ResourceManager.GetString("FATax", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATaxHinNorLng() As String
        Get
            Return ResourceManager.GetString("FATaxHinNorLng", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATaxIsDepreciate() As String
        Get
            Return ResourceManager.GetString("FATaxIsDepreciate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATaxIsDepreciateSelectAll() As String
        Get
            Return ResourceManager.GetString("FATaxIsDepreciateSelectAll", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATaxLiquidationValue() As String
        Get
            Return ResourceManager.GetString("FATaxLiquidationValue", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATaxUsefulLife() As String
        Get
            Return ResourceManager.GetString("FATaxUsefulLife", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Father() As String
        Get
            Return ResourceManager.GetString("Father", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATMP() As String
        Get
            Return ResourceManager.GetString("FATMP", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATMPOp() As String
        Get
            Return ResourceManager.GetString("FATMPOp", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATMPOpShort() As String
        Get
            Return ResourceManager.GetString("FATMPOpShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATotalBalanceCost() As String
        Get
            Return ResourceManager.GetString("FATotalBalanceCost", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAType() As String
        Get
            Return ResourceManager.GetString("FAType", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATypeAccNotExist() As String
        Get
            Return ResourceManager.GetString("FATypeAccNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATypeChildrenExist() As String
        Get
            Return ResourceManager.GetString("FATypeChildrenExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATypeCodeNotExist() As String
        Get
            Return ResourceManager.GetString("FATypeCodeNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FATypes() As String
        Get
            Return ResourceManager.GetString("FATypes", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAUseFulLifeRem() As String
        Get
            Return ResourceManager.GetString("FAUseFulLifeRem", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAUsfulLife() As String
        Get
            Return ResourceManager.GetString("FAUsfulLife", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAUSLChangFin() As String
        Get
            Return ResourceManager.GetString("FAUSLChangFin", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAUSLChangTax() As String
        Get
            Return ResourceManager.GetString("FAUSLChangTax", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAValidUsablePeriod() As String
        Get
            Return ResourceManager.GetString("FAValidUsablePeriod", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAViewEntriesLng() As String
        Get
            Return ResourceManager.GetString("FAViewEntriesLng", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FAWhereabouts() As String
        Get
            Return ResourceManager.GetString("FAWhereabouts", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FCDiscountPrice() As String
        Get
            Return ResourceManager.GetString("FCDiscountPrice", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FCOnly() As String
        Get
            Return ResourceManager.GetString("FCOnly", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Fee() As String
        Get
            Return ResourceManager.GetString("Fee", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeeAccNotExist() As String
        Get
            Return ResourceManager.GetString("FeeAccNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeeHold() As String
        Get
            Return ResourceManager.GetString("FeeHold", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeeHoldCode() As String
        Get
            Return ResourceManager.GetString("FeeHoldCode", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeeHoldEdit() As String
        Get
            Return ResourceManager.GetString("FeeHoldEdit", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeeHoldName() As String
        Get
            Return ResourceManager.GetString("FeeHoldName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeeHoldShort() As String
        Get
            Return ResourceManager.GetString("FeeHoldShort", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeeHoldValidate() As String
        Get
            Return ResourceManager.GetString("FeeHoldValidate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeeHoldWithCodeForEmplAlreadyExists() As String
        Get
            Return ResourceManager.GetString("FeeHoldWithCodeForEmplAlreadyExists", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Fees() As String
        Get
            Return ResourceManager.GetString("Fees", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds() As String
        Get
            Return ResourceManager.GetString("FeesHolds", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds920() As String
        Get
            Return ResourceManager.GetString("FeesHolds920", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds921() As String
        Get
            Return ResourceManager.GetString("FeesHolds921", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds922() As String
        Get
            Return ResourceManager.GetString("FeesHolds922", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds924() As String
        Get
            Return ResourceManager.GetString("FeesHolds924", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds942() As String
        Get
            Return ResourceManager.GetString("FeesHolds942", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds943() As String
        Get
            Return ResourceManager.GetString("FeesHolds943", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds946() As String
        Get
            Return ResourceManager.GetString("FeesHolds946", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds990() As String
        Get
            Return ResourceManager.GetString("FeesHolds990", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHolds991() As String
        Get
            Return ResourceManager.GetString("FeesHolds991", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsAverageWages() As String
        Get
            Return ResourceManager.GetString("FeesHoldsAverageWages", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsEmployerPens() As String
        Get
            Return ResourceManager.GetString("FeesHoldsEmployerPens", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsMandPens() As String
        Get
            Return ResourceManager.GetString("FeesHoldsMandPens", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsOnlyForDue() As String
        Get
            Return ResourceManager.GetString("FeesHoldsOnlyForDue", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsReducedIncome() As String
        Get
            Return ResourceManager.GetString("FeesHoldsReducedIncome", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsTabCode() As String
        Get
            Return ResourceManager.GetString("FeesHoldsTabCode", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsTabcodeNotExist() As String
        Get
            Return ResourceManager.GetString("FeesHoldsTabcodeNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsTradeUnionDSign() As String
        Get
            Return ResourceManager.GetString("FeesHoldsTradeUnionDSign", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsTradeUnionDue() As String
        Get
            Return ResourceManager.GetString("FeesHoldsTradeUnionDue", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesHoldsVarRs() As String
        Get
            Return ResourceManager.GetString("FeesHoldsVarRs", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesMustChangedAUA() As String
        Get
            Return ResourceManager.GetString("FeesMustChangedAUA", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FeesMustChangedAUAToPartial() As String
        Get
            Return ResourceManager.GetString("FeesMustChangedAUAToPartial", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FHEmployeeSocialTax() As String
        Get
            Return ResourceManager.GetString("FHEmployeeSocialTax", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FHEmployerPension() As String
        Get
            Return ResourceManager.GetString("FHEmployerPension", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FHEmployerSocialTax() As String
        Get
            Return ResourceManager.GetString("FHEmployerSocialTax", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FHHoldIncomeTax() As String
        Get
            Return ResourceManager.GetString("FHHoldIncomeTax", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FHMandatoryPension() As String
        Get
            Return ResourceManager.GetString("FHMandatoryPension", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FHPensionSumm() As String
        Get
            Return ResourceManager.GetString("FHPensionSumm", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FHVoluntaryPension() As String
        Get
            Return ResourceManager.GetString("FHVoluntaryPension", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FillAllAvailability() As String
        Get
            Return ResourceManager.GetString("FillAllAvailability", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FillDayAndSummsByOrder() As String
        Get
            Return ResourceManager.GetString("FillDayAndSummsByOrder", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FillFAGroupsInitValuesFromDepCalc() As String
        Get
            Return ResourceManager.GetString("FillFAGroupsInitValuesFromDepCalc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FillingPriceLists() As String
        Get
            Return ResourceManager.GetString("FillingPriceLists", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FillNewPrice() As String
        Get
            Return ResourceManager.GetString("FillNewPrice", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FillNewVATAmount() As String
        Get
            Return ResourceManager.GetString("FillNewVATAmount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FillUsingBaseQ() As String
        Get
            Return ResourceManager.GetString("FillUsingBaseQ", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FinacialReport1() As String
        Get
            Return ResourceManager.GetString("FinacialReport1", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FinacialReports() As String
        Get
            Return ResourceManager.GetString("FinacialReports", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Finish() As String
        Get
            Return ResourceManager.GetString("Finish", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FirstName() As String
        Get
            Return ResourceManager.GetString("FirstName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FixedAssets() As String
        Get
            Return ResourceManager.GetString("FixedAssets", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FixedPrice() As String
        Get
            Return ResourceManager.GetString("FixedPrice", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForAccountExistMTRows() As String
        Get
            Return ResourceManager.GetString("ForAccountExistMTRows", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForDayOrderNumberChangeDocMustBeDraft() As String
        Get
            Return ResourceManager.GetString("ForDayOrderNumberChangeDocMustBeDraft", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForeignPartner() As String
        Get
            Return ResourceManager.GetString("ForeignPartner", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForeignPassport() As String
        Get
            Return ResourceManager.GetString("ForeignPassport", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForEntriesMustSaveDoc() As String
        Get
            Return ResourceManager.GetString("ForEntriesMustSaveDoc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForGenerateEntriesMustSaveDoc() As String
        Get
            Return ResourceManager.GetString("ForGenerateEntriesMustSaveDoc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Form02() As String
        Get
            Return ResourceManager.GetString("Form02", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Form03() As String
        Get
            Return ResourceManager.GetString("Form03", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Form04() As String
        Get
            Return ResourceManager.GetString("Form04", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Form05() As String
        Get
            Return ResourceManager.GetString("Form05", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FormulaCalculate() As String
        Get
            Return ResourceManager.GetString("FormulaCalculate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FormulasCalculation() As String
        Get
            Return ResourceManager.GetString("FormulasCalculation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FormulasNotFound() As String
        Get
            Return ResourceManager.GetString("FormulasNotFound", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForPrintPrevMustSaveDoc() As String
        Get
            Return ResourceManager.GetString("ForPrintPrevMustSaveDoc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForReportMustSaveDoc() As String
        Get
            Return ResourceManager.GetString("ForReportMustSaveDoc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForRowSelectedParties() As String
        Get
            Return ResourceManager.GetString("ForRowSelectedParties", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForRvlBothCurrIsNCC() As String
        Get
            Return ResourceManager.GetString("ForRvlBothCurrIsNCC", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForRvlCurSumisntZero() As String
        Get
            Return ResourceManager.GetString("ForRvlCurSumisntZero", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ForShowFADocumentsINVNUMColumn() As String
        Get
            Return ResourceManager.GetString("ForShowFADocumentsINVNUMColumn", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FromAdvanceHolder1Act() As String
        Get
            Return ResourceManager.GetString("FromAdvanceHolder1Act", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FromAdvanceHolder2Act() As String
        Get
            Return ResourceManager.GetString("FromAdvanceHolder2Act", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FromShopWithCheck() As String
        Get
            Return ResourceManager.GetString("FromShopWithCheck", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property FromSuplyerWithInvoice() As String
        Get
            Return ResourceManager.GetString("FromSuplyerWithInvoice", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GeneralExchgRate() As String
        Get
            Return ResourceManager.GetString("GeneralExchgRate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GeneralLedger() As String
        Get
            Return ResourceManager.GetString("GeneralLedger", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Georgia() As String
        Get
            Return ResourceManager.GetString("Georgia", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GEPassport() As String
        Get
            Return ResourceManager.GetString("GEPassport", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GetDepositAcc() As String
        Get
            Return ResourceManager.GetString("GetDepositAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GiveBy() As String
        Get
            Return ResourceManager.GetString("GiveBy", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GiveDate() As String
        Get
            Return ResourceManager.GetString("GiveDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GivedPrePayment() As String
        Get
            Return ResourceManager.GetString("GivedPrePayment", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Goods() As String
        Get
            Return ResourceManager.GetString("Goods", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Groove() As String
        Get
            Return ResourceManager.GetString("Groove", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GroupByCNFEAColumn() As String
        Get
            Return ResourceManager.GetString("GroupByCNFEAColumn", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GroupByCorAcc() As String
        Get
            Return ResourceManager.GetString("GroupByCorAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GroupEditErrChildrenExist() As String
        Get
            Return ResourceManager.GetString("GroupEditErrChildrenExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property GroupsName() As String
        Get
            Return ResourceManager.GetString("GroupsName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HlpAbout() As String
        Get
            Return ResourceManager.GetString("HlpAbout", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Hold() As String
        Get
            Return ResourceManager.GetString("Hold", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HoldAccIsIncorrect() As String
        Get
            Return ResourceManager.GetString("HoldAccIsIncorrect", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HoldAccNotExist() As String
        Get
            Return ResourceManager.GetString("HoldAccNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Holds() As String
        Get
            Return ResourceManager.GetString("Holds", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HoldsAverageWages() As String
        Get
            Return ResourceManager.GetString("HoldsAverageWages", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HoldsIncomeTax() As String
        Get
            Return ResourceManager.GetString("HoldsIncomeTax", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Hour() As String
        Get
            Return ResourceManager.GetString("Hour", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HourCount() As String
        Get
            Return ResourceManager.GetString("HourCount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HoursInMonth() As String
        Get
            Return ResourceManager.GetString("HoursInMonth", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HoursWorked() As String
        Get
            Return ResourceManager.GetString("HoursWorked", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRCalculation() As String
        Get
            Return ResourceManager.GetString("HRCalculation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRDocuments() As String
        Get
            Return ResourceManager.GetString("HRDocuments", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRDocumentsJournal() As String
        Get
            Return ResourceManager.GetString("HRDocumentsJournal", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRErrorMessage() As String
        Get
            Return ResourceManager.GetString("HRErrorMessage", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRInOrder() As String
        Get
            Return ResourceManager.GetString("HRInOrder", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HROffOrder() As String
        Get
            Return ResourceManager.GetString("HROffOrder", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HROffOrderNumber() As String
        Get
            Return ResourceManager.GetString("HROffOrderNumber", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HROperations() As String
        Get
            Return ResourceManager.GetString("HROperations", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HROperationsJournal() As String
        Get
            Return ResourceManager.GetString("HROperationsJournal", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HROperationsJournalReport() As String
        Get
            Return ResourceManager.GetString("HROperationsJournalReport", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRReports() As String
        Get
            Return ResourceManager.GetString("HRReports", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRSystemUsageInfo() As String
        Get
            Return ResourceManager.GetString("HRSystemUsageInfo", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRTransferOrder() As String
        Get
            Return ResourceManager.GetString("HRTransferOrder", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property HRTransferOrderNumber() As String
        Get
            Return ResourceManager.GetString("HRTransferOrderNumber", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Husband() As String
        Get
            Return ResourceManager.GetString("Husband", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IBCreditAcc() As String
        Get
            Return ResourceManager.GetString("IBCreditAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IBDebetAcc() As String
        Get
            Return ResourceManager.GetString("IBDebetAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IBSelectedLinesHaveDifferentDocNums() As String
        Get
            Return ResourceManager.GetString("IBSelectedLinesHaveDifferentDocNums", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IBSelectedLinesMustHaveDifferentCurr() As String
        Get
            Return ResourceManager.GetString("IBSelectedLinesMustHaveDifferentCurr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IBTwoRowsMustBeSelected() As String
        Get
            Return ResourceManager.GetString("IBTwoRowsMustBeSelected", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IDDocType() As String
        Get
            Return ResourceManager.GetString("IDDocType", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IDDocTypes() As String
        Get
            Return ResourceManager.GetString("IDDocTypes", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IdentificationCard() As String
        Get
            Return ResourceManager.GetString("IdentificationCard", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IDNumber() As String
        Get
            Return ResourceManager.GetString("IDNumber", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportDataFromASTrade() As String
        Get
            Return ResourceManager.GetString("ImportDataFromASTrade", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportDataFromASTradeOld() As String
        Get
            Return ResourceManager.GetString("ImportDataFromASTradeOld", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportedFromASTradeLogComment() As String
        Get
            Return ResourceManager.GetString("ImportedFromASTradeLogComment", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportedFromASTradeNewLogComment() As String
        Get
            Return ResourceManager.GetString("ImportedFromASTradeNewLogComment", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportedTransactions() As String
        Get
            Return ResourceManager.GetString("ImportedTransactions", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportExchangeRates() As String
        Get
            Return ResourceManager.GetString("ImportExchangeRates", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportTable() As String
        Get
            Return ResourceManager.GetString("ImportTable", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportTransactionsFromFile() As String
        Get
            Return ResourceManager.GetString("ImportTransactionsFromFile", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ImportTransactionsFromTBC() As String
        Get
            Return ResourceManager.GetString("ImportTransactionsFromTBC", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IncExpAccount() As String
        Get
            Return ResourceManager.GetString("IncExpAccount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IncludeBenefits() As String
        Get
            Return ResourceManager.GetString("IncludeBenefits", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IncludeInAvg() As String
        Get
            Return ResourceManager.GetString("IncludeInAvg", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IncludeVATInCost() As String
        Get
            Return ResourceManager.GetString("IncludeVATInCost", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property IncludeVATInExpense() As String
        Get
            Return ResourceManager.GetString("IncludeVATInExpense", resourceCulture)
        End Get
    End Property
End Module
End Namespace
