Option Strict On
Option Explicit On

Namespace Resources

    Partial Public Module Resources

        Public ReadOnly Property ExistPasiveRemByDate() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRemByDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPasiveRemByDateAndAnalytic1() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRemByDateAndAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPasiveRemByDateAndAnalytic2() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRemByDateAndAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPasiveRemByDateAndAnalytics() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRemByDateAndAnalytics", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPasiveRemByDateAndPart() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRemByDateAndPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPasiveRemByDateAndPartAndAnalytic1() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRemByDateAndPartAndAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPasiveRemByDateAndPartAndAnalytic2() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRemByDateAndPartAndAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPasiveRemByDateAndPartAndAnalytics() As String
            Get
                Return ResourceManager.GetString("ExistPasiveRemByDateAndPartAndAnalytics", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistPayment() As String
            Get
                Return ResourceManager.GetString("ExistPayment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistRemsNotAvailCurr() As String
            Get
                Return ResourceManager.GetString("ExistRemsNotAvailCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsDocBasedBeforeClosingDate() As String
            Get
                Return ResourceManager.GetString("ExistsDocBasedBeforeClosingDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsEmployee() As String
            Get
                Return ResourceManager.GetString("ExistsEmployee", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsExchangeRates() As String
            Get
                Return ResourceManager.GetString("ExistsExchangeRates", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsFees() As String
            Get
                Return ResourceManager.GetString("ExistsFees", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsHolds() As String
            Get
                Return ResourceManager.GetString("ExistsHolds", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsHRInOrderForEmpl() As String
            Get
                Return ResourceManager.GetString("ExistsHRInOrderForEmpl", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsOpAtLaterDateWithParty() As String
            Get
                Return ResourceManager.GetString("ExistsOpAtLaterDateWithParty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsProcessedMTReturnBySaleBaseISN() As String
            Get
                Return ResourceManager.GetString("ExistsProcessedMTReturnBySaleBaseISN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsTransactionsImportedFromFile() As String
            Get
                Return ResourceManager.GetString("ExistsTransactionsImportedFromFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsTransactionsImportedFromFileByAcc() As String
            Get
                Return ResourceManager.GetString("ExistsTransactionsImportedFromFileByAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistsWGEntriesByDepart() As String
            Get
                Return ResourceManager.GetString("ExistsWGEntriesByDepart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistTypeOfDocumentWithSpecifiedInventoryCard() As String
            Get
                Return ResourceManager.GetString("ExistTypeOfDocumentWithSpecifiedInventoryCard", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistTypeOfDocumentWithSpecifiedMaterial() As String
            Get
                Return ResourceManager.GetString("ExistTypeOfDocumentWithSpecifiedMaterial", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistTypeOfDocumentWithSpecifiedService() As String
            Get
                Return ResourceManager.GetString("ExistTypeOfDocumentWithSpecifiedService", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistUnitForPartnerAndMT() As String
            Get
                Return ResourceManager.GetString("ExistUnitForPartnerAndMT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistUnitForPartnerAndService() As String
            Get
                Return ResourceManager.GetString("ExistUnitForPartnerAndService", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistWEntriesRowWithTabel() As String
            Get
                Return ResourceManager.GetString("ExistWEntriesRowWithTabel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistWEntryWithPartner() As String
            Get
                Return ResourceManager.GetString("ExistWEntryWithPartner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistWGDocWithEmployee() As String
            Get
                Return ResourceManager.GetString("ExistWGDocWithEmployee", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistWGInitDataDocForEmployee() As String
            Get
                Return ResourceManager.GetString("ExistWGInitDataDocForEmployee", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExistWorderbyEmpl() As String
            Get
                Return ResourceManager.GetString("ExistWorderbyEmpl", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExitMTForPartner() As String
            Get
                Return ResourceManager.GetString("ExitMTForPartner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExitServiceForPartner() As String
            Get
                Return ResourceManager.GetString("ExitServiceForPartner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpAcc() As String
            Get
                Return ResourceManager.GetString("ExpAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpAccount902() As String
            Get
                Return ResourceManager.GetString("ExpAccount902", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpAccount971() As String
            Get
                Return ResourceManager.GetString("ExpAccount971", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpAccount983() As String
            Get
                Return ResourceManager.GetString("ExpAccount983", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpenseAccount() As String
            Get
                Return ResourceManager.GetString("ExpenseAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpenseAnalytic1() As String
            Get
                Return ResourceManager.GetString("ExpenseAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpenseAnalytic1Empty() As String
            Get
                Return ResourceManager.GetString("ExpenseAnalytic1Empty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpenseAnalytic2() As String
            Get
                Return ResourceManager.GetString("ExpenseAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpenseAnalytic2Empty() As String
            Get
                Return ResourceManager.GetString("ExpenseAnalytic2Empty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpenseComment() As String
            Get
                Return ResourceManager.GetString("ExpenseComment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpensePartnerEmpty() As String
            Get
                Return ResourceManager.GetString("ExpensePartnerEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpenseRepAcc() As String
            Get
                Return ResourceManager.GetString("ExpenseRepAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExpenseRepPerson() As String
            Get
                Return ResourceManager.GetString("ExpenseRepPerson", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExploitationDate() As String
            Get
                Return ResourceManager.GetString("ExploitationDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExploitationDateShort() As String
            Get
                Return ResourceManager.GetString("ExploitationDateShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExploitDate() As String
            Get
                Return ResourceManager.GetString("ExploitDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExploitDoc() As String
            Get
                Return ResourceManager.GetString("ExploitDoc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExportAsBatchTransaction() As String
            Get
                Return ResourceManager.GetString("ExportAsBatchTransaction", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExportAsMaterialCode() As String
            Get
                Return ResourceManager.GetString("ExportAsMaterialCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExportAsMaterialName() As String
            Get
                Return ResourceManager.GetString("ExportAsMaterialName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA1Form() As String
            Get
                Return ResourceManager.GetString("FA1Form", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA1Template() As String
            Get
                Return ResourceManager.GetString("FA1Template", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA3Form() As String
            Get
                Return ResourceManager.GetString("FA3Form", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA3Template() As String
            Get
                Return ResourceManager.GetString("FA3Template", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA4Form() As String
            Get
                Return ResourceManager.GetString("FA4Form", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA6Form() As String
            Get
                Return ResourceManager.GetString("FA6Form", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA7Form() As String
            Get
                Return ResourceManager.GetString("FA7Form", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA8Form() As String
            Get
                Return ResourceManager.GetString("FA8Form", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FA9Form() As String
            Get
                Return ResourceManager.GetString("FA9Form", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAAccNotExist() As String
            Get
                Return ResourceManager.GetString("FAAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAAmortAcc() As String
            Get
                Return ResourceManager.GetString("FAAmortAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAAmortCost() As String
            Get
                Return ResourceManager.GetString("FAAmortCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAAMTChangFin() As String
            Get
                Return ResourceManager.GetString("FAAMTChangFin", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAAMTChangTax() As String
            Get
                Return ResourceManager.GetString("FAAMTChangTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAAMTOp() As String
            Get
                Return ResourceManager.GetString("FAAMTOp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FABrand() As String
            Get
                Return ResourceManager.GetString("FABrand", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACalcDeprAndLiqSumTotalNotGrInitVal() As String
            Get
                Return ResourceManager.GetString("FACalcDeprAndLiqSumTotalNotGrInitVal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACalcDeprCantBeNegative() As String
            Get
                Return ResourceManager.GetString("FACalcDeprCantBeNegative", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACalcDeprValNotGrInitVal() As String
            Get
                Return ResourceManager.GetString("FACalcDeprValNotGrInitVal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACalculation() As String
            Get
                Return ResourceManager.GetString("FACalculation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACalculations() As String
            Get
                Return ResourceManager.GetString("FACalculations", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACantDeleteEmplFA() As String
            Get
                Return ResourceManager.GetString("FACantDeleteEmplFA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACantDeleteFADepart() As String
            Get
                Return ResourceManager.GetString("FACantDeleteFADepart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACantDeleteGroup() As String
            Get
                Return ResourceManager.GetString("FACantDeleteGroup", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACantDeleteOrMakeDraftSystemAmortDoc() As String
            Get
                Return ResourceManager.GetString("FACantDeleteOrMakeDraftSystemAmortDoc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACantDeleteType() As String
            Get
                Return ResourceManager.GetString("FACantDeleteType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACantEditFADepart() As String
            Get
                Return ResourceManager.GetString("FACantEditFADepart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACard() As String
            Get
                Return ResourceManager.GetString("FACard", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACardRepRowDetails() As String
            Get
                Return ResourceManager.GetString("FACardRepRowDetails", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACardsFolderALL() As String
            Get
                Return ResourceManager.GetString("FACardsFolderALL", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACardsFolderOFF() As String
            Get
                Return ResourceManager.GetString("FACardsFolderOFF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACardsFolderPIO() As String
            Get
                Return ResourceManager.GetString("FACardsFolderPIO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACardsFolderPUR() As String
            Get
                Return ResourceManager.GetString("FACardsFolderPUR", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACardsFolderTMP() As String
            Get
                Return ResourceManager.GetString("FACardsFolderTMP", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACollationStatement() As String
            Get
                Return ResourceManager.GetString("FACollationStatement", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACollationStatementShort() As String
            Get
                Return ResourceManager.GetString("FACollationStatementShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAConfInvNumEntriesDel() As String
            Get
                Return ResourceManager.GetString("FAConfInvNumEntriesDel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACostOFF() As String
            Get
                Return ResourceManager.GetString("FACostOFF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACostPRT() As String
            Get
                Return ResourceManager.GetString("FACostPRT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACostPUR_PIO() As String
            Get
                Return ResourceManager.GetString("FACostPUR_PIO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACostREC() As String
            Get
                Return ResourceManager.GetString("FACostREC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACostRemE() As String
            Get
                Return ResourceManager.GetString("FACostRemE", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACostRemS() As String
            Get
                Return ResourceManager.GetString("FACostRemS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACostRVLCR() As String
            Get
                Return ResourceManager.GetString("FACostRVLCR", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACostRVLDB() As String
            Get
                Return ResourceManager.GetString("FACostRVLDB", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FACurrentBalanceCost() As String
            Get
                Return ResourceManager.GetString("FACurrentBalanceCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeadline() As String
            Get
                Return ResourceManager.GetString("FADeadline", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADelENtries() As String
            Get
                Return ResourceManager.GetString("FADelENtries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeletedOneRecordFromList() As String
            Get
                Return ResourceManager.GetString("FADeletedOneRecordFromList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeleteLastRecordWarning() As String
            Get
                Return ResourceManager.GetString("FADeleteLastRecordWarning", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepAccNotExist() As String
            Get
                Return ResourceManager.GetString("FADepAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepartmentIn() As String
            Get
                Return ResourceManager.GetString("FADepartmentIn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepartmentNotExist() As String
            Get
                Return ResourceManager.GetString("FADepartmentNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepartmentOut() As String
            Get
                Return ResourceManager.GetString("FADepartmentOut", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepartmentShort() As String
            Get
                Return ResourceManager.GetString("FADepartmentShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FaDepIsMissing() As String
            Get
                Return ResourceManager.GetString("FaDepIsMissing", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepPercent() As String
            Get
                Return ResourceManager.GetString("FADepPercent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepPercentShort() As String
            Get
                Return ResourceManager.GetString("FADepPercentShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprAMT() As String
            Get
                Return ResourceManager.GetString("FADeprAMT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprecValue() As String
            Get
                Return ResourceManager.GetString("FADeprecValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepRespPersIsMissing() As String
            Get
                Return ResourceManager.GetString("FADepRespPersIsMissing", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprOFF() As String
            Get
                Return ResourceManager.GetString("FADeprOFF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprPIO() As String
            Get
                Return ResourceManager.GetString("FADeprPIO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprPRT() As String
            Get
                Return ResourceManager.GetString("FADeprPRT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprRemE() As String
            Get
                Return ResourceManager.GetString("FADeprRemE", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprRemS() As String
            Get
                Return ResourceManager.GetString("FADeprRemS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprRVLCR() As String
            Get
                Return ResourceManager.GetString("FADeprRVLCR", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeprRVLDB() As String
            Get
                Return ResourceManager.GetString("FADeprRVLDB", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADepSyntAccIsEmpty() As String
            Get
                Return ResourceManager.GetString("FADepSyntAccIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADescr() As String
            Get
                Return ResourceManager.GetString("FADescr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADeSelectDepreciated() As String
            Get
                Return ResourceManager.GetString("FADeSelectDepreciated", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADetails() As String
            Get
                Return ResourceManager.GetString("FADetails", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FADocumentsJournal() As String
            Get
                Return ResourceManager.GetString("FADocumentsJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAEmployeeIn() As String
            Get
                Return ResourceManager.GetString("FAEmployeeIn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAEmployeeOut() As String
            Get
                Return ResourceManager.GetString("FAEmployeeOut", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAEmptyInputDate() As String
            Get
                Return ResourceManager.GetString("FAEmptyInputDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAEntries() As String
            Get
                Return ResourceManager.GetString("FAEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAEntriesLng() As String
            Get
                Return ResourceManager.GetString("FAEntriesLng", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAExpDate() As String
            Get
                Return ResourceManager.GetString("FAExpDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAExpDateIsEmpty() As String
            Get
                Return ResourceManager.GetString("FAExpDateIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAExpDateNotLessInpDate() As String
            Get
                Return ResourceManager.GetString("FAExpDateNotLessInpDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAExpSyntAccIsEmpty() As String
            Get
                Return ResourceManager.GetString("FAExpSyntAccIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFieldCantBeNegative() As String
            Get
                Return ResourceManager.GetString("FAFieldCantBeNegative", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFinancial() As String
            Get
                Return ResourceManager.GetString("FAFinancial", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFinHinNorLng() As String
            Get
                Return ResourceManager.GetString("FAFinHinNorLng", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFinInitValIsEmpty() As String
            Get
                Return ResourceManager.GetString("FAFinInitValIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFinIsDepreciate() As String
            Get
                Return ResourceManager.GetString("FAFinIsDepreciate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFinIsDepreciateSelectAll() As String
            Get
                Return ResourceManager.GetString("FAFinIsDepreciateSelectAll", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFinLiquidationValue() As String
            Get
                Return ResourceManager.GetString("FAFinLiquidationValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFinUsefulLife() As String
            Get
                Return ResourceManager.GetString("FAFinUsefulLife", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFinUsLifeIsEmpty() As String
            Get
                Return ResourceManager.GetString("FAFinUsLifeIsEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFirstCostAcc() As String
            Get
                Return ResourceManager.GetString("FAFirstCostAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFixedAsset() As String
            Get
                Return ResourceManager.GetString("FAFixedAsset", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFixedAssets() As String
            Get
                Return ResourceManager.GetString("FAFixedAssets", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAFoldOffInvNumNotExist() As String
            Get
                Return ResourceManager.GetString("FAFoldOffInvNumNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroup() As String
            Get
                Return ResourceManager.GetString("FAGroup", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupBy() As String
            Get
                Return ResourceManager.GetString("FAGroupBy", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupByState() As String
            Get
                Return ResourceManager.GetString("FAGroupByState", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupByStateCapt() As String
            Get
                Return ResourceManager.GetString("FAGroupByStateCapt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupByStateType() As String
            Get
                Return ResourceManager.GetString("FAGroupByStateType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupByStateTypeCapt() As String
            Get
                Return ResourceManager.GetString("FAGroupByStateTypeCapt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupByType() As String
            Get
                Return ResourceManager.GetString("FAGroupByType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupByTypeCapt() As String
            Get
                Return ResourceManager.GetString("FAGroupByTypeCapt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupDepSumm() As String
            Get
                Return ResourceManager.GetString("FAGroupDepSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupEndValue() As String
            Get
                Return ResourceManager.GetString("FAGroupEndValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupIncomeSumm() As String
            Get
                Return ResourceManager.GetString("FAGroupIncomeSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupOffQty() As String
            Get
                Return ResourceManager.GetString("FAGroupOffQty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupOffSumm() As String
            Get
                Return ResourceManager.GetString("FAGroupOffSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupOffSumm1() As String
            Get
                Return ResourceManager.GetString("FAGroupOffSumm1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupPrtLiqInitSumm() As String
            Get
                Return ResourceManager.GetString("FAGroupPrtLiqInitSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupPrtLiqQty() As String
            Get
                Return ResourceManager.GetString("FAGroupPrtLiqQty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupPrtLiqSumm() As String
            Get
                Return ResourceManager.GetString("FAGroupPrtLiqSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupPrtLiqSumm1() As String
            Get
                Return ResourceManager.GetString("FAGroupPrtLiqSumm1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupPurchase() As String
            Get
                Return ResourceManager.GetString("FAGroupPurchase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupPurchaseInvNumErr() As String
            Get
                Return ResourceManager.GetString("FAGroupPurchaseInvNumErr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupRecSumm() As String
            Get
                Return ResourceManager.GetString("FAGroupRecSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroups() As String
            Get
                Return ResourceManager.GetString("FAGroups", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAGroupShort() As String
            Get
                Return ResourceManager.GetString("FAGroupShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInitialValue() As String
            Get
                Return ResourceManager.GetString("FAInitialValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInitQty() As String
            Get
                Return ResourceManager.GetString("FAInitQty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInitSumm() As String
            Get
                Return ResourceManager.GetString("FAInitSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInitSumms() As String
            Get
                Return ResourceManager.GetString("FAInitSumms", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInitValueForYear() As String
            Get
                Return ResourceManager.GetString("FAInitValueForYear", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInThisOpSkzbZnMecanal() As String
            Get
                Return ResourceManager.GetString("FAInThisOpSkzbZnMecanal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInThisOpSkzbZnNvazel() As String
            Get
                Return ResourceManager.GetString("FAInThisOpSkzbZnNvazel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInThisOpZnIznosaNvazel() As String
            Get
                Return ResourceManager.GetString("FAInThisOpZnIznosaNvazel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNonCorrectState() As String
            Get
                Return ResourceManager.GetString("FAInvNonCorrectState", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNum() As String
            Get
                Return ResourceManager.GetString("FAInvNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumAlreadyIsOFF() As String
            Get
                Return ResourceManager.GetString("FAInvNumAlreadyIsOFF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumHasOperations() As String
            Get
                Return ResourceManager.GetString("FAInvNumHasOperations", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumHasOperationsAccNotEditable() As String
            Get
                Return ResourceManager.GetString("FAInvNumHasOperationsAccNotEditable", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumIDNotExist() As String
            Get
                Return ResourceManager.GetString("FAInvNumIDNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumIsMissingFromList() As String
            Get
                Return ResourceManager.GetString("FAInvNumIsMissingFromList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumNotExist() As String
            Get
                Return ResourceManager.GetString("FAInvNumNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumResourceLocked() As String
            Get
                Return ResourceManager.GetString("FAInvNumResourceLocked", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNums() As String
            Get
                Return ResourceManager.GetString("FAInvNums", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumsRange() As String
            Get
                Return ResourceManager.GetString("FAInvNumsRange", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumsUnion() As String
            Get
                Return ResourceManager.GetString("FAInvNumsUnion", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAInvNumUnion() As String
            Get
                Return ResourceManager.GetString("FAInvNumUnion", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAIsOFF() As String
            Get
                Return ResourceManager.GetString("FAIsOFF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAIsPIO() As String
            Get
                Return ResourceManager.GetString("FAIsPIO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAIsPur() As String
            Get
                Return ResourceManager.GetString("FAIsPur", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAIsTmp() As String
            Get
                Return ResourceManager.GetString("FAIsTmp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FALiqSumCantBeNegative() As String
            Get
                Return ResourceManager.GetString("FALiqSumCantBeNegative", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FALiqSumValNotGrInitVal() As String
            Get
                Return ResourceManager.GetString("FALiqSumValNotGrInitVal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAListBalAccNotExist() As String
            Get
                Return ResourceManager.GetString("FAListBalAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAListDepAccNotExist() As String
            Get
                Return ResourceManager.GetString("FAListDepAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAListDepartmentMustNotBeEmpty() As String
            Get
                Return ResourceManager.GetString("FAListDepartmentMustNotBeEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAListExpAccMustNotBeEmpty() As String
            Get
                Return ResourceManager.GetString("FAListExpAccMustNotBeEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAListExpAccNotExist() As String
            Get
                Return ResourceManager.GetString("FAListExpAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAListRespPersonMustNotBeEmpty() As String
            Get
                Return ResourceManager.GetString("FAListRespPersonMustNotBeEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAMaker() As String
            Get
                Return ResourceManager.GetString("FAMaker", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAMakeYear() As String
            Get
                Return ResourceManager.GetString("FAMakeYear", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FamilyMember() As String
            Get
                Return ResourceManager.GetString("FamilyMember", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FamilyMembers() As String
            Get
                Return ResourceManager.GetString("FamilyMembers", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAMOV() As String
            Get
                Return ResourceManager.GetString("FAMOV", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAMOVOp() As String
            Get
                Return ResourceManager.GetString("FAMOVOp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAMOVOpShort() As String
            Get
                Return ResourceManager.GetString("FAMOVOpShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FANewDepCalcByGroup() As String
            Get
                Return ResourceManager.GetString("FANewDepCalcByGroup", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FANewDepCalcReport() As String
            Get
                Return ResourceManager.GetString("FANewDepCalcReport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FANextInvNum() As String
            Get
                Return ResourceManager.GetString("FANextInvNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAOFF() As String
            Get
                Return ResourceManager.GetString("FAOFF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAOFFOp() As String
            Get
                Return ResourceManager.GetString("FAOFFOp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAOFFPRTExpAccount() As String
            Get
                Return ResourceManager.GetString("FAOFFPRTExpAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAOgtakarJamket() As String
            Get
                Return ResourceManager.GetString("FAOgtakarJamket", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAOpDateOpLastDate() As String
            Get
                Return ResourceManager.GetString("FAOpDateOpLastDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAOpDepartMatch() As String
            Get
                Return ResourceManager.GetString("FAOpDepartMatch", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAOpDepEquels() As String
            Get
                Return ResourceManager.GetString("FAOpDepEquels", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FAOpEmloyeeMatch() As String
            Get
                Return ResourceManager.GetString("FAOpEmloyeeMatch", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
