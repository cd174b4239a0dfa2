Namespace Resources

    Partial Public Module Resources

        Public ReadOnly Property QntUnitMismatch() As String
            Get
                Return ResourceManager.GetString("QntUnitMismatch", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QntUnitPiece() As String
            Get
                Return ResourceManager.GetString("QntUnitPiece", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QTYIn() As String
            Get
                Return ResourceManager.GetString("QTYIn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QTYOut() As String
            Get
                Return ResourceManager.GetString("QTYOut", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QuantityIsPositiveForMT() As String
            Get
                Return ResourceManager.GetString("QuantityIsPositiveForMT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quarter() As String
            Get
                Return ResourceManager.GetString("Quarter", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quarter1() As String
            Get
                Return ResourceManager.GetString("Quarter1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quarter2() As String
            Get
                Return ResourceManager.GetString("Quarter2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quarter3() As String
            Get
                Return ResourceManager.GetString("Quarter3", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quarter4() As String
            Get
                Return ResourceManager.GetString("Quarter4", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quarters() As String
            Get
                Return ResourceManager.GetString("Quarters", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QuickWearing() As String
            Get
                Return ResourceManager.GetString("QuickWearing", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWDocumentsJournal() As String
            Get
                Return ResourceManager.GetString("QWDocumentsJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWDocumentsJournalShort() As String
            Get
                Return ResourceManager.GetString("QWDocumentsJournalShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWEngineInvalidNegativeQTY() As String
            Get
                Return ResourceManager.GetString("QWEngineInvalidNegativeQTY", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWExixstsOperations() As String
            Get
                Return ResourceManager.GetString("QWExixstsOperations", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWExpenseRow() As String
            Get
                Return ResourceManager.GetString("QWExpenseRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWIncomeRowCaption() As String
            Get
                Return ResourceManager.GetString("QWIncomeRowCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWInput() As String
            Get
                Return ResourceManager.GetString("QWInput", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWInputType() As String
            Get
                Return ResourceManager.GetString("QWInputType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWLIST() As String
            Get
                Return ResourceManager.GetString("QWLIST", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWOffBalanceAcc() As String
            Get
                Return ResourceManager.GetString("QWOffBalanceAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWOperations() As String
            Get
                Return ResourceManager.GetString("QWOperations", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWOperationsBetWeen() As String
            Get
                Return ResourceManager.GetString("QWOperationsBetWeen", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWOperTypes() As String
            Get
                Return ResourceManager.GetString("QWOperTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWQuantityIntegrityCheck() As String
            Get
                Return ResourceManager.GetString("QWQuantityIntegrityCheck", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWRepAvailability() As String
            Get
                Return ResourceManager.GetString("QWRepAvailability", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWRepAvailByParties() As String
            Get
                Return ResourceManager.GetString("QWRepAvailByParties", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWRepOperJournal() As String
            Get
                Return ResourceManager.GetString("QWRepOperJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWRepTurnOver() As String
            Get
                Return ResourceManager.GetString("QWRepTurnOver", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QWRepTurnOverByParties() As String
            Get
                Return ResourceManager.GetString("QWRepTurnOverByParties", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RAPassport() As String
            Get
                Return ResourceManager.GetString("RAPassport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceiptDate() As String
            Get
                Return ResourceManager.GetString("ReceiptDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceivedAccEmpty() As String
            Get
                Return ResourceManager.GetString("ReceivedAccEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceivedPrePayment() As String
            Get
                Return ResourceManager.GetString("ReceivedPrePayment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceivedServicesJournal() As String
            Get
                Return ResourceManager.GetString("ReceivedServicesJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceivedSumms() As String
            Get
                Return ResourceManager.GetString("ReceivedSumms", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceivedTaxInvImport() As String
            Get
                Return ResourceManager.GetString("ReceivedTaxInvImport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceivedTaxInvoice() As String
            Get
                Return ResourceManager.GetString("ReceivedTaxInvoice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceivedTaxInvoiceShort() As String
            Get
                Return ResourceManager.GetString("ReceivedTaxInvoiceShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReceivedTaxInvoicesJournal() As String
            Get
                Return ResourceManager.GetString("ReceivedTaxInvoicesJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RecServOrMTIncJournal() As String
            Get
                Return ResourceManager.GetString("RecServOrMTIncJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RecTaxInvoiceRowTypes() As String
            Get
                Return ResourceManager.GetString("RecTaxInvoiceRowTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RedistributeAmountsForOneCNFEA() As String
            Get
                Return ResourceManager.GetString("RedistributeAmountsForOneCNFEA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RedistributeAmountsForTwoCNFEA() As String
            Get
                Return ResourceManager.GetString("RedistributeAmountsForTwoCNFEA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReducedIncome() As String
            Get
                Return ResourceManager.GetString("ReducedIncome", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Registration() As String
            Get
                Return ResourceManager.GetString("Registration", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RegistrationPlace() As String
            Get
                Return ResourceManager.GetString("RegistrationPlace", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RegPlaceSameStayPlace() As String
            Get
                Return ResourceManager.GetString("RegPlaceSameStayPlace", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReloadFAList() As String
            Get
                Return ResourceManager.GetString("ReloadFAList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemainsforDate() As String
            Get
                Return ResourceManager.GetString("RemainsforDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemExistWithAccAndCur() As String
            Get
                Return ResourceManager.GetString("RemExistWithAccAndCur", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemExistWithAccAndCurAn1() As String
            Get
                Return ResourceManager.GetString("RemExistWithAccAndCurAn1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemExistWithAccAndCurAn1An2() As String
            Get
                Return ResourceManager.GetString("RemExistWithAccAndCurAn1An2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemExistWithAccAndCurAn2() As String
            Get
                Return ResourceManager.GetString("RemExistWithAccAndCurAn2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemineInput() As String
            Get
                Return ResourceManager.GetString("RemineInput", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Remsexist() As String
            Get
                Return ResourceManager.GetString("Remsexist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemsexistWithAnalytic1() As String
            Get
                Return ResourceManager.GetString("RemsexistWithAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemsexistWithAnalytic2() As String
            Get
                Return ResourceManager.GetString("RemsexistWithAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemsexistWithPart() As String
            Get
                Return ResourceManager.GetString("RemsexistWithPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemShort() As String
            Get
                Return ResourceManager.GetString("RemShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemWithCurr() As String
            Get
                Return ResourceManager.GetString("RemWithCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RemWithNC() As String
            Get
                Return ResourceManager.GetString("RemWithNC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReplaceMTEmptyAcc() As String
            Get
                Return ResourceManager.GetString("ReplaceMTEmptyAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReplaceMTEmptyAccIfExistsMTHI() As String
            Get
                Return ResourceManager.GetString("ReplaceMTEmptyAccIfExistsMTHI", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReportTAccTheAccountCr() As String
            Get
                Return ResourceManager.GetString("ReportTAccTheAccountCr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReportTAccTheAccountDb() As String
            Get
                Return ResourceManager.GetString("ReportTAccTheAccountDb", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReportTTheAccount() As String
            Get
                Return ResourceManager.GetString("ReportTTheAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReportType() As String
            Get
                Return ResourceManager.GetString("ReportType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReportTypes() As String
            Get
                Return ResourceManager.GetString("ReportTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RepWGItogiAllDeps() As String
            Get
                Return ResourceManager.GetString("RepWGItogiAllDeps", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Residence() As String
            Get
                Return ResourceManager.GetString("Residence", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ResidenceCertificate() As String
            Get
                Return ResourceManager.GetString("ResidenceCertificate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RetailSaleDbAcc() As String
            Get
                Return ResourceManager.GetString("RetailSaleDbAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RetailSaleIncomeAcc() As String
            Get
                Return ResourceManager.GetString("RetailSaleIncomeAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RetailSalePriceWithNCC() As String
            Get
                Return ResourceManager.GetString("RetailSalePriceWithNCC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReturnArchivationLogComment() As String
            Get
                Return ResourceManager.GetString("ReturnArchivationLogComment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReturnFromCustomerIncAcc() As String
            Get
                Return ResourceManager.GetString("ReturnFromCustomerIncAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReturnFromCustomerRowTypes() As String
            Get
                Return ResourceManager.GetString("ReturnFromCustomerRowTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RevAccFromRemains() As String
            Get
                Return ResourceManager.GetString("RevAccFromRemains", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RevAnalyticFromRemains() As String
            Get
                Return ResourceManager.GetString("RevAnalyticFromRemains", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RevMaterialFromRemains() As String
            Get
                Return ResourceManager.GetString("RevMaterialFromRemains", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RevPartnerFromRemains() As String
            Get
                Return ResourceManager.GetString("RevPartnerFromRemains", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RevSumCurZ() As String
            Get
                Return ResourceManager.GetString("RevSumCurZ", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RowsMustHaveSameDepartmentAndEmployee() As String
            Get
                Return ResourceManager.GetString("RowsMustHaveSameDepartmentAndEmployee", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RowsMustHaveSameStorage() As String
            Get
                Return ResourceManager.GetString("RowsMustHaveSameStorage", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RowWithIdentifierAlreadyExists() As String
            Get
                Return ResourceManager.GetString("RowWithIdentifierAlreadyExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RussianPassport() As String
            Get
                Return ResourceManager.GetString("RussianPassport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RvlAcc() As String
            Get
                Return ResourceManager.GetString("RvlAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RvlExistsRVLByLateDate() As String
            Get
                Return ResourceManager.GetString("RvlExistsRVLByLateDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RvlSumisZero() As String
            Get
                Return ResourceManager.GetString("RvlSumisZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Salary() As String
            Get
                Return ResourceManager.GetString("Salary", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SalaryCalcMethod() As String
            Get
                Return ResourceManager.GetString("SalaryCalcMethod", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SalaryPayment() As String
            Get
                Return ResourceManager.GetString("SalaryPayment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SalaryPaymentMethod() As String
            Get
                Return ResourceManager.GetString("SalaryPaymentMethod", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SalaryTaxEdit() As String
            Get
                Return ResourceManager.GetString("SalaryTaxEdit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaleDBAcc() As String
            Get
                Return ResourceManager.GetString("SaleDBAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaleDiscountPercent() As String
            Get
                Return ResourceManager.GetString("SaleDiscountPercent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaleExpenseAcc() As String
            Get
                Return ResourceManager.GetString("SaleExpenseAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaleIncomeAcc() As String
            Get
                Return ResourceManager.GetString("SaleIncomeAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Sales() As String
            Get
                Return ResourceManager.GetString("Sales", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SalesBetween() As String
            Get
                Return ResourceManager.GetString("SalesBetween", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SalesJournal() As String
            Get
                Return ResourceManager.GetString("SalesJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaleSum() As String
            Get
                Return ResourceManager.GetString("SaleSum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaleVATPrice() As String
            Get
                Return ResourceManager.GetString("SaleVATPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaleVATSumm() As String
            Get
                Return ResourceManager.GetString("SaleVATSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaveDocBeforePrintECRCheck() As String
            Get
                Return ResourceManager.GetString("SaveDocBeforePrintECRCheck", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SeeAttachedFile() As String
            Get
                Return ResourceManager.GetString("SeeAttachedFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SelectedDocsNotForCreateMTInvoiceUnitGE() As String
            Get
                Return ResourceManager.GetString("SelectedDocsNotForCreateMTInvoiceUnitGE", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SelectedInvoiceesNotForExportToXML() As String
            Get
                Return ResourceManager.GetString("SelectedInvoiceesNotForExportToXML", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SelectedRowHaveWgEntries() As String
            Get
                Return ResourceManager.GetString("SelectedRowHaveWgEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SelectedRowsHasWgEntries() As String
            Get
                Return ResourceManager.GetString("SelectedRowsHasWgEntries", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SelectRowsWithSameExpMethod() As String
            Get
                Return ResourceManager.GetString("SelectRowsWithSameExpMethod", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SelfCostSumWithoutVAT() As String
            Get
                Return ResourceManager.GetString("SelfCostSumWithoutVAT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SelfCostWithoutVAT() As String
            Get
                Return ResourceManager.GetString("SelfCostWithoutVAT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SendByEmail() As String
            Get
                Return ResourceManager.GetString("SendByEmail", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SendWgRepRListByEmail() As String
            Get
                Return ResourceManager.GetString("SendWgRepRListByEmail", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServCodeRepeatedInList() As String
            Get
                Return ResourceManager.GetString("ServCodeRepeatedInList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceBarCodeNotExist() As String
            Get
                Return ResourceManager.GetString("ServiceBarCodeNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceCurrIntegrity() As String
            Get
                Return ResourceManager.GetString("ServiceCurrIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceExistsQNT() As String
            Get
                Return ResourceManager.GetString("ServiceExistsQNT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceIDNotExist() As String
            Get
                Return ResourceManager.GetString("ServiceIDNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceIncomType() As String
            Get
                Return ResourceManager.GetString("ServiceIncomType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceInMTComplect() As String
            Get
                Return ResourceManager.GetString("ServiceInMTComplect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceIsAlreadyMapped() As String
            Get
                Return ResourceManager.GetString("ServiceIsAlreadyMapped", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceIsComplectPart() As String
            Get
                Return ResourceManager.GetString("ServiceIsComplectPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceNotExist() As String
            Get
                Return ResourceManager.GetString("ServiceNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServicePrice() As String
            Get
                Return ResourceManager.GetString("ServicePrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceQntUnitHasntFractionalPart() As String
            Get
                Return ResourceManager.GetString("ServiceQntUnitHasntFractionalPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceQntUnitHavntFractionalPart() As String
            Get
                Return ResourceManager.GetString("ServiceQntUnitHavntFractionalPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServiceQntUnitMismatch() As String
            Get
                Return ResourceManager.GetString("ServiceQntUnitMismatch", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServicesAccNotExist() As String
            Get
                Return ResourceManager.GetString("ServicesAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServicesMissingInInvoice() As String
            Get
                Return ResourceManager.GetString("ServicesMissingInInvoice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServPriceExistsByDate() As String
            Get
                Return ResourceManager.GetString("ServPriceExistsByDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ServPrices() As String
            Get
                Return ResourceManager.GetString("ServPrices", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SetDefault() As String
            Get
                Return ResourceManager.GetString("SetDefault", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SettlAccCurrIntegrity() As String
            Get
                Return ResourceManager.GetString("SettlAccCurrIntegrity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SettlAccWithCurNotExist() As String
            Get
                Return ResourceManager.GetString("SettlAccWithCurNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SettlementAccountNotExist() As String
            Get
                Return ResourceManager.GetString("SettlementAccountNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShortDate() As String
            Get
                Return ResourceManager.GetString("ShortDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShortLifeItems() As String
            Get
                Return ResourceManager.GetString("ShortLifeItems", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShortQWMOve() As String
            Get
                Return ResourceManager.GetString("ShortQWMOve", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShortQWOff() As String
            Get
                Return ResourceManager.GetString("ShortQWOff", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowAdditionalColumns() As String
            Get
                Return ResourceManager.GetString("ShowAdditionalColumns", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowAlsoBadRows() As String
            Get
                Return ResourceManager.GetString("ShowAlsoBadRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowAnalytics1() As String
            Get
                Return ResourceManager.GetString("ShowAnalytics1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowAnalytics2() As String
            Get
                Return ResourceManager.GetString("ShowAnalytics2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowAvailables() As String
            Get
                Return ResourceManager.GetString("ShowAvailables", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowCodeCaption() As String
            Get
                Return ResourceManager.GetString("ShowCodeCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowCurrencies() As String
            Get
                Return ResourceManager.GetString("ShowCurrencies", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowDetailByDate() As String
            Get
                Return ResourceManager.GetString("ShowDetailByDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowDiagram() As String
            Get
                Return ResourceManager.GetString("ShowDiagram", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowHoursInRList() As String
            Get
                Return ResourceManager.GetString("ShowHoursInRList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowInvoiceWithoutVAT() As String
            Get
                Return ResourceManager.GetString("ShowInvoiceWithoutVAT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowInvoiceWithZeroVAT() As String
            Get
                Return ResourceManager.GetString("ShowInvoiceWithZeroVAT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowLastLevel() As String
            Get
                Return ResourceManager.GetString("ShowLastLevel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowMinCounts() As String
            Get
                Return ResourceManager.GetString("ShowMinCounts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowMTAdditionalColumns() As String
            Get
                Return ResourceManager.GetString("ShowMTAdditionalColumns", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowMTCodeCaption() As String
            Get
                Return ResourceManager.GetString("ShowMTCodeCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowMTGroupCodeCaption() As String
            Get
                Return ResourceManager.GetString("ShowMTGroupCodeCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowPartIdentAccounts() As String
            Get
                Return ResourceManager.GetString("ShowPartIdentAccounts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowSpreadSheetStyle() As String
            Get
                Return ResourceManager.GetString("ShowSpreadSheetStyle", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowStorageCodeCaption() As String
            Get
                Return ResourceManager.GetString("ShowStorageCodeCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowTemplatesCaption5() As String
            Get
                Return ResourceManager.GetString("ShowTemplatesCaption5", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowTransactions() As String
            Get
                Return ResourceManager.GetString("ShowTransactions", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShowVATSumma() As String
            Get
                Return ResourceManager.GetString("ShowVATSumma", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Sister() As String
            Get
                Return ResourceManager.GetString("Sister", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SmallActive() As String
            Get
                Return ResourceManager.GetString("SmallActive", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SmallActPas() As String
            Get
                Return ResourceManager.GetString("SmallActPas", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SmallPasive() As String
            Get
                Return ResourceManager.GetString("SmallPasive", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SocCardNum() As String
            Get
                Return ResourceManager.GetString("SocCardNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SocCardNumforPayList() As String
            Get
                Return ResourceManager.GetString("SocCardNumforPayList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SocCardShort() As String
            Get
                Return ResourceManager.GetString("SocCardShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SomeRemsexistWithAnalytic1() As String
            Get
                Return ResourceManager.GetString("SomeRemsexistWithAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SomeRemsexistWithAnalytic2() As String
            Get
                Return ResourceManager.GetString("SomeRemsexistWithAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Son() As String
            Get
                Return ResourceManager.GetString("Son", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StampFee() As String
            Get
                Return ResourceManager.GetString("StampFee", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StampFeeSummFor942() As String
            Get
                Return ResourceManager.GetString("StampFeeSummFor942", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Start() As String
            Get
                Return ResourceManager.GetString("Start", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StartingSumm() As String
            Get
                Return ResourceManager.GetString("StartingSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StateBudget() As String
            Get
                Return ResourceManager.GetString("StateBudget", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StayPlace() As String
            Get
                Return ResourceManager.GetString("StayPlace", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StopBites() As String
            Get
                Return ResourceManager.GetString("StopBites", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StorageAndQW() As String
            Get
                Return ResourceManager.GetString("StorageAndQW", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StorageExistenceInUserParamsTable() As String
            Get
                Return ResourceManager.GetString("StorageExistenceInUserParamsTable", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StorageNotExist() As String
            Get
                Return ResourceManager.GetString("StorageNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SubDocuments() As String
            Get
                Return ResourceManager.GetString("SubDocuments", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SummaCur() As String
            Get
                Return ResourceManager.GetString("SummaCur", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SUMMAIn() As String
            Get
                Return ResourceManager.GetString("SUMMAIn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SummaInWordsAMD() As String
            Get
                Return ResourceManager.GetString("SummaInWordsAMD", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SummaInWordsCurEng() As String
            Get
                Return ResourceManager.GetString("SummaInWordsCurEng", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SummaInWordsNCCEng() As String
            Get
                Return ResourceManager.GetString("SummaInWordsNCCEng", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SummAMD() As String
            Get
                Return ResourceManager.GetString("SummAMD", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SummaPart() As String
            Get
                Return ResourceManager.GetString("SummaPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SummPart() As String
            Get
                Return ResourceManager.GetString("SummPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SummWithPartial() As String
            Get
                Return ResourceManager.GetString("SummWithPartial", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SumNCC() As String
            Get
                Return ResourceManager.GetString("SumNCC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SumOfDistribution() As String
            Get
                Return ResourceManager.GetString("SumOfDistribution", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SupplierTaxCodeEmpty() As String
            Get
                Return ResourceManager.GetString("SupplierTaxCodeEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SuspiciousDocumentsJournal() As String
            Get
                Return ResourceManager.GetString("SuspiciousDocumentsJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SyntAccDescrTitle() As String
            Get
                Return ResourceManager.GetString("SyntAccDescrTitle", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SyntAccGroupRevaluation() As String
            Get
                Return ResourceManager.GetString("SyntAccGroupRevaluation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SyntAccountsTypeBalanceInconsistency() As String
            Get
                Return ResourceManager.GetString("SyntAccountsTypeBalanceInconsistency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SyntheticAccExistenceInDocListTableByField() As String
            Get
                Return ResourceManager.GetString("SyntheticAccExistenceInDocListTableByField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SyntheticAccExistenceInPARAMSTable() As String
            Get
                Return ResourceManager.GetString("SyntheticAccExistenceInPARAMSTable", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SyntheticAccExistenceInTableByField() As String
            Get
                Return ResourceManager.GetString("SyntheticAccExistenceInTableByField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SyntheticSubAccountAndParentAccountCodesInconsistency() As String
            Get
                Return ResourceManager.GetString("SyntheticSubAccountAndParentAccountCodesInconsistency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SyntheticSumm() As String
            Get
                Return ResourceManager.GetString("SyntheticSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SysFeeHoldAccIsIncorrect() As String
            Get
                Return ResourceManager.GetString("SysFeeHoldAccIsIncorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SysFeeHoldAccNotExist() As String
            Get
                Return ResourceManager.GetString("SysFeeHoldAccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SysFeesHold() As String
            Get
                Return ResourceManager.GetString("SysFeesHold", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SysFeesHolds() As String
            Get
                Return ResourceManager.GetString("SysFeesHolds", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SysFHEmployeeSocialTax() As String
            Get
                Return ResourceManager.GetString("SysFHEmployeeSocialTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SysFHEmployerSocialTax() As String
            Get
                Return ResourceManager.GetString("SysFHEmployerSocialTax", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Tabel() As String
            Get
                Return ResourceManager.GetString("Tabel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TabelExists() As String
            Get
                Return ResourceManager.GetString("TabelExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TabelInvalidHourCount() As String
            Get
                Return ResourceManager.GetString("TabelInvalidHourCount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TabelInvalidMonth() As String
            Get
                Return ResourceManager.GetString("TabelInvalidMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TabelInvalidYear() As String
            Get
                Return ResourceManager.GetString("TabelInvalidYear", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TabelNum() As String
            Get
                Return ResourceManager.GetString("TabelNum", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Tabels() As String
            Get
                Return ResourceManager.GetString("Tabels", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TableConvertion() As String
            Get
                Return ResourceManager.GetString("TableConvertion", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TabShort() As String
            Get
                Return ResourceManager.GetString("TabShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TabSurPlus() As String
            Get
                Return ResourceManager.GetString("TabSurPlus", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TAccDlgShowMonthlyTurn() As String
            Get
                Return ResourceManager.GetString("TAccDlgShowMonthlyTurn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TAccount() As String
            Get
                Return ResourceManager.GetString("TAccount", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
