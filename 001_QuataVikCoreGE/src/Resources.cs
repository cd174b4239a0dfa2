namespace QuataVik.Core.GE
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Globalization;
    using System.Resources;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), System.Diagnostics.DebuggerNonUserCodeAttribute(), System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class Resources
    {
        private static System.Resources.ResourceManager resourceMan;

        private static System.Globalization.CultureInfo resourceCulture;

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources()
        {
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        public static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((object.ReferenceEquals(resourceMan, null)))
                {
                    System.Resources.ResourceManager temp = new System.Resources.ResourceManager("QuataVik.Core.GE.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        public static System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        public static string AboutInfoGeorgian => ResourceManager.GetString("AboutInfoGeorgian", resourceCulture);

        public static string AgreemDate => ResourceManager.GetString("AgreemDate", resourceCulture);

        public static string BuyerTaxID => ResourceManager.GetString("BuyerTaxID", resourceCulture);

        public static string CarNumber => ResourceManager.GetString("CarNumber", resourceCulture);

        public static string CBAImportExchangeRates => ResourceManager.GetString("CBAImportExchangeRates", resourceCulture);

        public static string CBExchangeRatesShort => ResourceManager.GetString("CBExchangeRatesShort", resourceCulture);

        public static string CompterIPForRS => ResourceManager.GetString("CompterIPForRS", resourceCulture);

        public static string CorrectionNotAllowedWithoutBaseDoc => ResourceManager.GetString("CorrectionNotAllowedWithoutBaseDoc", resourceCulture);

        public static string Distribution => ResourceManager.GetString("Distribution", resourceCulture);

        public static string DocAlreadyCorrectedInvoice => ResourceManager.GetString("DocAlreadyCorrectedInvoice", resourceCulture);

        public static string DocAlreadyCreateInvoice => ResourceManager.GetString("DocAlreadyCreateInvoice", resourceCulture);

        public static string DocAlreadySendInvoice => ResourceManager.GetString("DocAlreadySendInvoice", resourceCulture);

        public static string DocdateDay => ResourceManager.GetString("DocdateDay", resourceCulture);

        public static string DocDateIsNotCurrentDate => ResourceManager.GetString("DocDateIsNotCurrentDate", resourceCulture);

        public static string DocdateMonth => ResourceManager.GetString("DocdateMonth", resourceCulture);

        public static string DocdateYear => ResourceManager.GetString("DocdateYear", resourceCulture);

        public static string DocIsNotCorrectedInvoice => ResourceManager.GetString("DocIsNotCorrectedInvoice", resourceCulture);

        public static string DocIsNotCreateInvoice => ResourceManager.GetString("DocIsNotCreateInvoice", resourceCulture);

        public static string DocMonthCannotExceedCurrentMonth => ResourceManager.GetString("DocMonthCannotExceedCurrentMonth", resourceCulture);

        public static string DocumentAlreadyExportedToRSGE => ResourceManager.GetString("DocumentAlreadyExportedToRSGE", resourceCulture);

        public static string DocumentIsCanceled => ResourceManager.GetString("DocumentIsCanceled", resourceCulture);

        public static string DocumentIsDeleted => ResourceManager.GetString("DocumentIsDeleted", resourceCulture);

        public static string DocumentIsNotCreatedState => ResourceManager.GetString("DocumentIsNotCreatedState", resourceCulture);

        public static string DocumentMustBeSavedNotDraft => ResourceManager.GetString("DocumentMustBeSavedNotDraft", resourceCulture);

        public static string DocumentNotExportedToRSGE => ResourceManager.GetString("DocumentNotExportedToRSGE", resourceCulture);

        public static string DocumentNotForClosingInRSGE => ResourceManager.GetString("DocumentNotForClosingInRSGE", resourceCulture);

        public static string DocumentNotForCorrectionInRSGE => ResourceManager.GetString("DocumentNotForCorrectionInRSGE", resourceCulture);

        public static string DocumentNotForExportToRSGE => ResourceManager.GetString("DocumentNotForExportToRSGE", resourceCulture);

        public static string DocumentsClosedCount => ResourceManager.GetString("DocumentsClosedCount", resourceCulture);

        public static string DocumentsExportedCount => ResourceManager.GetString("DocumentsExportedCount", resourceCulture);

        public static string DriverID => ResourceManager.GetString("DriverID", resourceCulture);

        public static string DriverPerson => ResourceManager.GetString("DriverPerson", resourceCulture);

        public static string EmptyBuyerTIN => ResourceManager.GetString("EmptyBuyerTIN", resourceCulture);

        public static string ExistsExchangeRates => ResourceManager.GetString("ExistsExchangeRates", resourceCulture);

        public static string ExistsExchangeRatesCurrentDate => ResourceManager.GetString("ExistsExchangeRatesCurrentDate", resourceCulture);

        public static string ExportRSGE => ResourceManager.GetString("ExportRSGE", resourceCulture);

        public static string ExportServicesToRS => ResourceManager.GetString("ExportServicesToRS", resourceCulture);

        public static string ExportWayBillToRSGEActivate => ResourceManager.GetString("ExportWayBillToRSGEActivate", resourceCulture);

        public static string ExportWayBillToRSGEActivateAndClose => ResourceManager.GetString("ExportWayBillToRSGEActivateAndClose", resourceCulture);

        public static string ExportWayBillToRSGECorrect => ResourceManager.GetString("ExportWayBillToRSGECorrect", resourceCulture);

        public static string ExportXMLToTBCBankFormat => ResourceManager.GetString("ExportXMLToTBCBankFormat", resourceCulture);

        public static string Fill => ResourceManager.GetString("Fill", resourceCulture);

        public static string GetNameFromTIN => ResourceManager.GetString("GetNameFromTIN", resourceCulture);

        public static string Import_eWayBillBarCodes => ResourceManager.GetString("Import_eWayBillBarCodes", resourceCulture);

        public static string Import_eWayBillPartners => ResourceManager.GetString("Import_eWayBillPartners", resourceCulture);

        public static string Import_eWayBillUnits => ResourceManager.GetString("Import_eWayBillUnits", resourceCulture);

        public static string ImportedFromRSGE => ResourceManager.GetString("ImportedFromRSGE", resourceCulture);

        public static string ImportExchangeRatesCompleted => ResourceManager.GetString("ImportExchangeRatesCompleted", resourceCulture);

        public static string ImportExchangeRatesFromb2b => ResourceManager.GetString("ImportExchangeRatesFromb2b", resourceCulture);

        public static string ImportExchangeRatesOnLogin => ResourceManager.GetString("ImportExchangeRatesOnLogin", resourceCulture);

        public static string ImportFromJournal => ResourceManager.GetString("ImportFromJournal", resourceCulture);

        public static string ImportInvoices => ResourceManager.GetString("ImportInvoices", resourceCulture);

        public static string ImportReceivedInvoices => ResourceManager.GetString("ImportReceivedInvoices", resourceCulture);

        public static string ImportReceivedWayBills => ResourceManager.GetString("ImportReceivedWayBills", resourceCulture);

        public static string ImportWayBills => ResourceManager.GetString("ImportWayBills", resourceCulture);

        public static string InternalShipping => ResourceManager.GetString("InternalShipping", resourceCulture);

        public static string InvalidVATType => ResourceManager.GetString("InvalidVATType", resourceCulture);

        public static string Invoces => ResourceManager.GetString("Invoces", resourceCulture);

        public static string InvoiceDocNotExistsWithThisID => ResourceManager.GetString("InvoiceDocNotExistsWithThisID", resourceCulture);

        public static string InvoiceDocumentAbsentInRSGE => ResourceManager.GetString("InvoiceDocumentAbsentInRSGE", resourceCulture);

        public static string InvoiceID => ResourceManager.GetString("InvoiceID", resourceCulture);

        public static string InvoiceN => ResourceManager.GetString("InvoiceN", resourceCulture);

        public static string InvoiceNotForCorrectionInRSGE => ResourceManager.GetString("InvoiceNotForCorrectionInRSGE", resourceCulture);

        public static string InvoiceNotForExportToRSGE => ResourceManager.GetString("InvoiceNotForExportToRSGE", resourceCulture);

        public static string InvoicePrintTempName => ResourceManager.GetString("InvoicePrintTempName", resourceCulture);

        public static string InvoicesImportErrorsList => ResourceManager.GetString("InvoicesImportErrorsList", resourceCulture);

        public static string IPAddress => ResourceManager.GetString("IPAddress", resourceCulture);

        public static string IsAlsoCloseWayBill => ResourceManager.GetString("IsAlsoCloseWayBill", resourceCulture);

        public static string IsAlsoSendToBuyer => ResourceManager.GetString("IsAlsoSendToBuyer", resourceCulture);

        public static string IsImportedToOurSystemFromRS => ResourceManager.GetString("IsImportedToOurSystemFromRS", resourceCulture);

        public static string IssuedInvoices => ResourceManager.GetString("IssuedInvoices", resourceCulture);

        public static string IssuedWayBills => ResourceManager.GetString("IssuedWayBills", resourceCulture);

        public static string ListContainsOnlyServicesRows => ResourceManager.GetString("ListContainsOnlyServicesRows", resourceCulture);

        public static string ListContainsRepeatedRows => ResourceManager.GetString("ListContainsRepeatedRows", resourceCulture);

        public static string ListContainsRepeatedRowsWithDiffPrices => ResourceManager.GetString("ListContainsRepeatedRowsWithDiffPrices", resourceCulture);

        public static string ListContainsRepeatedRowsWithDiffTypes => ResourceManager.GetString("ListContainsRepeatedRowsWithDiffTypes", resourceCulture);

        public static string ListContainsServiceRow => ResourceManager.GetString("ListContainsServiceRow", resourceCulture);

        public static string NoDataForImport => ResourceManager.GetString("NoDataForImport", resourceCulture);

        public static string OperationDate => ResourceManager.GetString("OperationDate", resourceCulture);

        public static string OperationPeriod => ResourceManager.GetString("OperationPeriod", resourceCulture);

        public static string OrgName => ResourceManager.GetString("OrgName", resourceCulture);

        public static string OtherTransportCaption => ResourceManager.GetString("OtherTransportCaption", resourceCulture);

        public static string ReceivedServicesCreationErrorsList => ResourceManager.GetString("ReceivedServicesCreationErrorsList", resourceCulture);

        public static string ReceivedWayBill => ResourceManager.GetString("ReceivedWayBill", resourceCulture);

        public static string ReceiverPerson => ResourceManager.GetString("ReceiverPerson", resourceCulture);

        public static string RegistrationDate => ResourceManager.GetString("RegistrationDate", resourceCulture);

        public static string RegistrationPeriod => ResourceManager.GetString("RegistrationPeriod", resourceCulture);

        public static string Reversion => ResourceManager.GetString("Reversion", resourceCulture);

        public static string RSActivated => ResourceManager.GetString("RSActivated", resourceCulture);

        public static string RSActivateDate => ResourceManager.GetString("RSActivateDate", resourceCulture);

        public static string RSCanceled => ResourceManager.GetString("RSCanceled", resourceCulture);

        public static string RSClosed => ResourceManager.GetString("RSClosed", resourceCulture);

        public static string RSCloseDate => ResourceManager.GetString("RSCloseDate", resourceCulture);

        public static string RSConfirmed => ResourceManager.GetString("RSConfirmed", resourceCulture);

        public static string RSConfirmedPlusState => ResourceManager.GetString("RSConfirmedPlusState", resourceCulture);

        public static string RSCreateDate => ResourceManager.GetString("RSCreateDate", resourceCulture);

        public static string RSCreatedState => ResourceManager.GetString("RSCreatedState", resourceCulture);

        public static string RSCreateInvoiceAndSendBuyer => ResourceManager.GetString("RSCreateInvoiceAndSendBuyer", resourceCulture);

        public static string RSDeleted => ResourceManager.GetString("RSDeleted", resourceCulture);

        public static string RSDraftState => ResourceManager.GetString("RSDraftState", resourceCulture);

        public static string RSInvoiceState => ResourceManager.GetString("RSInvoiceState", resourceCulture);

        public static string RSInvoiceStatus => ResourceManager.GetString("RSInvoiceStatus", resourceCulture);

        public static string RSIsConfirmed => ResourceManager.GetString("RSIsConfirmed", resourceCulture);

        public static string RSIsCorrected => ResourceManager.GetString("RSIsCorrected", resourceCulture);

        public static string RSLogin => ResourceManager.GetString("RSLogin", resourceCulture);

        public static string RSLoginFailed => ResourceManager.GetString("RSLoginFailed", resourceCulture);

        public static string RSLoginWindow => ResourceManager.GetString("RSLoginWindow", resourceCulture);

        public static string RSMasterLoginWindow => ResourceManager.GetString("RSMasterLoginWindow", resourceCulture);

        public static string RSOnTheWay => ResourceManager.GetString("RSOnTheWay", resourceCulture);

        public static string RSOperationWithInvoice => ResourceManager.GetString("RSOperationWithInvoice", resourceCulture);

        public static string RSPrimary => ResourceManager.GetString("RSPrimary", resourceCulture);

        public static string RSReceived => ResourceManager.GetString("RSReceived", resourceCulture);

        public static string RSRefused => ResourceManager.GetString("RSRefused", resourceCulture);

        public static string RSReplaced => ResourceManager.GetString("RSReplaced", resourceCulture);

        public static string RSRevokedState => ResourceManager.GetString("RSRevokedState", resourceCulture);

        public static string RSSendedToBuyerState => ResourceManager.GetString("RSSendedToBuyerState", resourceCulture);

        public static string RSServiceReceivedInvoicesJournal => ResourceManager.GetString("RSServiceReceivedInvoicesJournal", resourceCulture);

        public static string RSServiceReceivedWayBills => ResourceManager.GetString("RSServiceReceivedWayBills", resourceCulture);

        public static string RSServiceSentInvoicesJournal => ResourceManager.GetString("RSServiceSentInvoicesJournal", resourceCulture);

        public static string RSServiceWayBills => ResourceManager.GetString("RSServiceWayBills", resourceCulture);

        public static string RSTINNotEquelTaxCode => ResourceManager.GetString("RSTINNotEquelTaxCode", resourceCulture);

        public static string RSUnknownError => ResourceManager.GetString("RSUnknownError", resourceCulture);

        public static string RSUser => ResourceManager.GetString("RSUser", resourceCulture);

        public static string RSUsers => ResourceManager.GetString("RSUsers", resourceCulture);

        public static string RSUsersManagment => ResourceManager.GetString("RSUsersManagment", resourceCulture);

        public static string RSWayBillState => ResourceManager.GetString("RSWayBillState", resourceCulture);

        public static string RSWayBillStatus => ResourceManager.GetString("RSWayBillStatus", resourceCulture);

        public static string SalePriceWithCurrency => ResourceManager.GetString("SalePriceWithCurrency", resourceCulture);

        public static string SalePriceWithNCC => ResourceManager.GetString("SalePriceWithNCC", resourceCulture);

        public static string SelectedDocumentsNotForClosingInRSGE => ResourceManager.GetString("SelectedDocumentsNotForClosingInRSGE", resourceCulture);

        public static string SelectedDocumentsNotForCorrectionInRSGE => ResourceManager.GetString("SelectedDocumentsNotForCorrectionInRSGE", resourceCulture);

        public static string SelectedDocumentsNotForExportToRSGE => ResourceManager.GetString("SelectedDocumentsNotForExportToRSGE", resourceCulture);

        public static string SelectedInvoicesNotForCorrectionInRSGE => ResourceManager.GetString("SelectedInvoicesNotForCorrectionInRSGE", resourceCulture);

        public static string SelectedInvoicesNotForExportToRSGE => ResourceManager.GetString("SelectedInvoicesNotForExportToRSGE", resourceCulture);

        public static string SelectedRowsPayerAccSame => ResourceManager.GetString("SelectedRowsPayerAccSame", resourceCulture);

        public static string SentWayBill => ResourceManager.GetString("SentWayBill", resourceCulture);

        public static string Shipping => ResourceManager.GetString("Shipping", resourceCulture);

        public static string ShippingAddressEnd => ResourceManager.GetString("ShippingAddressEnd", resourceCulture);

        public static string ShippingAddressStart => ResourceManager.GetString("ShippingAddressStart", resourceCulture);

        public static string ShippingAddressStartIsRequired => ResourceManager.GetString("ShippingAddressStartIsRequired", resourceCulture);

        public static string ShippingCostsBuyer => ResourceManager.GetString("ShippingCostsBuyer", resourceCulture);

        public static string ShippingCostsSumm => ResourceManager.GetString("ShippingCostsSumm", resourceCulture);

        public static string ShippingCostsSuplier => ResourceManager.GetString("ShippingCostsSuplier", resourceCulture);

        public static string ShippingCostsType => ResourceManager.GetString("ShippingCostsType", resourceCulture);

        public static string ShippingCostsTypes => ResourceManager.GetString("ShippingCostsTypes", resourceCulture);

        public static string ShippingCostTypeIsRequired => ResourceManager.GetString("ShippingCostTypeIsRequired", resourceCulture);

        public static string ShippingEndDate => ResourceManager.GetString("ShippingEndDate", resourceCulture);

        public static string ShippingStartDate => ResourceManager.GetString("ShippingStartDate", resourceCulture);

        public static string ShippingStartDay => ResourceManager.GetString("ShippingStartDay", resourceCulture);

        public static string ShippingStartMonth => ResourceManager.GetString("ShippingStartMonth", resourceCulture);

        public static string ShippingStartTime => ResourceManager.GetString("ShippingStartTime", resourceCulture);

        public static string ShippingStartYear => ResourceManager.GetString("ShippingStartYear", resourceCulture);

        public static string ShippingTrailer => ResourceManager.GetString("ShippingTrailer", resourceCulture);

        public static string ShippingType => ResourceManager.GetString("ShippingType", resourceCulture);

        public static string ShippingTypeIsEmpty => ResourceManager.GetString("ShippingTypeIsEmpty", resourceCulture);

        public static string ShippingTypeNotSupport => ResourceManager.GetString("ShippingTypeNotSupport", resourceCulture);

        public static string ShippingTypeNotSupportForRS => ResourceManager.GetString("ShippingTypeNotSupportForRS", resourceCulture);

        public static string ShippingTypes => ResourceManager.GetString("ShippingTypes", resourceCulture);

        public static string SubmittPerson => ResourceManager.GetString("SubmittPerson", resourceCulture);

        public static string SubWayBill => ResourceManager.GetString("SubWayBill", resourceCulture);

        public static string SupplierTaxID => ResourceManager.GetString("SupplierTaxID", resourceCulture);

        public static string SupplyWithOutShipping => ResourceManager.GetString("SupplyWithOutShipping", resourceCulture);

        public static string SupplyWithShipping => ResourceManager.GetString("SupplyWithShipping", resourceCulture);

        public static string TaxInvCorrectedCount => ResourceManager.GetString("TaxInvCorrectedCount", resourceCulture);

        public static string TaxPayerIDShort => ResourceManager.GetString("TaxPayerIDShort", resourceCulture);

        public static string ThisInvoiceNumberExists => ResourceManager.GetString("ThisInvoiceNumberExists", resourceCulture);

        public static string ThisReceivedServiceExists => ResourceManager.GetString("ThisReceivedServiceExists", resourceCulture);

        public static string ThisWayBillNumberExists => ResourceManager.GetString("ThisWayBillNumberExists", resourceCulture);

        public static string TransportCars => ResourceManager.GetString("TransportCars", resourceCulture);

        public static string TransportCarsCarrier => ResourceManager.GetString("TransportCarsCarrier", resourceCulture);

        public static string TransportCarsForeign => ResourceManager.GetString("TransportCarsForeign", resourceCulture);

        public static string TransportOther => ResourceManager.GetString("TransportOther", resourceCulture);

        public static string TransportPlane => ResourceManager.GetString("TransportPlane", resourceCulture);

        public static string TransportTrain => ResourceManager.GetString("TransportTrain", resourceCulture);

        public static string TransportType => ResourceManager.GetString("TransportType", resourceCulture);

        public static string TransportTypes => ResourceManager.GetString("TransportTypes", resourceCulture);

        public static string WayBillAbsentInRSGE => ResourceManager.GetString("WayBillAbsentInRSGE", resourceCulture);

        public static string WayBillCantBeCorrected => ResourceManager.GetString("WayBillCantBeCorrected", resourceCulture);

        public static string WayBillCommonSumma => ResourceManager.GetString("WayBillCommonSumma", resourceCulture);

        public static string WayBillCorrectedinRSGELogComment => ResourceManager.GetString("WayBillCorrectedinRSGELogComment", resourceCulture);

        public static string WayBillDocumentAbsentInRSGE => ResourceManager.GetString("WayBillDocumentAbsentInRSGE", resourceCulture);

        public static string WayBillID => ResourceManager.GetString("WayBillID", resourceCulture);

        public static string WayBillIsNotActivatedState => ResourceManager.GetString("WayBillIsNotActivatedState", resourceCulture);

        public static string WayBillList => ResourceManager.GetString("WayBillList", resourceCulture);

        public static string WayBillMustBeActivate => ResourceManager.GetString("WayBillMustBeActivate", resourceCulture);

        public static string WayBillN => ResourceManager.GetString("WayBillN", resourceCulture);

        public static string WayBills => ResourceManager.GetString("WayBills", resourceCulture);

        public static string WayBillsImportErrorsList => ResourceManager.GetString("WayBillsImportErrorsList", resourceCulture);

        public static string WayBillSumma => ResourceManager.GetString("WayBillSumma", resourceCulture);

        public static string WayBillSummaInWordsNC => ResourceManager.GetString("WayBillSummaInWordsNC", resourceCulture);
    }
}
