namespace QuataVik.Core {
    using System;
    
    
    public partial class Resources {
        
        public static string StandartComment {
            get {
                return ResourceManager.GetString("StandartComment", resourceCulture);
            }
        }
        
        public static string StandartComments {
            get {
                return ResourceManager.GetString("StandartComments", resourceCulture);
            }
        }
        
        public static string State {
            get {
                return ResourceManager.GetString("State", resourceCulture);
            }
        }
        
        public static string StateChangeComment {
            get {
                return ResourceManager.GetString("StateChangeComment", resourceCulture);
            }
        }
        
        public static string StatusRows {
            get {
                return ResourceManager.GetString("StatusRows", resourceCulture);
            }
        }
        
        public static string StatusSelectedRows {
            get {
                return ResourceManager.GetString("StatusSelectedRows", resourceCulture);
            }
        }
        
        public static string Stockkeeper {
            get {
                return ResourceManager.GetString("Stockkeeper", resourceCulture);
            }
        }
        
        public static string StocSeparatorDecimals {
            get {
                return ResourceManager.GetString("StocSeparatorDecimals", resourceCulture);
            }
        }
        
        public static string StocSeparatorHundreds {
            get {
                return ResourceManager.GetString("StocSeparatorHundreds", resourceCulture);
            }
        }
        
        public static string StocSeparatorTwoDigits {
            get {
                return ResourceManager.GetString("StocSeparatorTwoDigits", resourceCulture);
            }
        }
        
        public static string StocSeparatorWords {
            get {
                return ResourceManager.GetString("StocSeparatorWords", resourceCulture);
            }
        }
        
        public static string StocShowOneHundredInTheMiddle {
            get {
                return ResourceManager.GetString("StocShowOneHundredInTheMiddle", resourceCulture);
            }
        }
        
        public static string StocString00 {
            get {
                return ResourceManager.GetString("StocString00", resourceCulture);
            }
        }
        
        public static string StocString01 {
            get {
                return ResourceManager.GetString("StocString01", resourceCulture);
            }
        }
        
        public static string StocString02 {
            get {
                return ResourceManager.GetString("StocString02", resourceCulture);
            }
        }
        
        public static string StocString03 {
            get {
                return ResourceManager.GetString("StocString03", resourceCulture);
            }
        }
        
        public static string StocString04 {
            get {
                return ResourceManager.GetString("StocString04", resourceCulture);
            }
        }
        
        public static string StocString05 {
            get {
                return ResourceManager.GetString("StocString05", resourceCulture);
            }
        }
        
        public static string StocString06 {
            get {
                return ResourceManager.GetString("StocString06", resourceCulture);
            }
        }
        
        public static string StocString07 {
            get {
                return ResourceManager.GetString("StocString07", resourceCulture);
            }
        }
        
        public static string StocString08 {
            get {
                return ResourceManager.GetString("StocString08", resourceCulture);
            }
        }
        
        public static string StocString09 {
            get {
                return ResourceManager.GetString("StocString09", resourceCulture);
            }
        }
        
        public static string StocString10 {
            get {
                return ResourceManager.GetString("StocString10", resourceCulture);
            }
        }
        
        public static string StocString11 {
            get {
                return ResourceManager.GetString("StocString11", resourceCulture);
            }
        }
        
        public static string StocString12 {
            get {
                return ResourceManager.GetString("StocString12", resourceCulture);
            }
        }
        
        public static string StocString13 {
            get {
                return ResourceManager.GetString("StocString13", resourceCulture);
            }
        }
        
        public static string StocString14 {
            get {
                return ResourceManager.GetString("StocString14", resourceCulture);
            }
        }
        
        public static string StocString15 {
            get {
                return ResourceManager.GetString("StocString15", resourceCulture);
            }
        }
        
        public static string StocString16 {
            get {
                return ResourceManager.GetString("StocString16", resourceCulture);
            }
        }
        
        public static string StocString17 {
            get {
                return ResourceManager.GetString("StocString17", resourceCulture);
            }
        }
        
        public static string StocString18 {
            get {
                return ResourceManager.GetString("StocString18", resourceCulture);
            }
        }
        
        public static string StocString19 {
            get {
                return ResourceManager.GetString("StocString19", resourceCulture);
            }
        }
        
        public static string StocString20 {
            get {
                return ResourceManager.GetString("StocString20", resourceCulture);
            }
        }
        
        public static string StocString30 {
            get {
                return ResourceManager.GetString("StocString30", resourceCulture);
            }
        }
        
        public static string StocString40 {
            get {
                return ResourceManager.GetString("StocString40", resourceCulture);
            }
        }
        
        public static string StocString50 {
            get {
                return ResourceManager.GetString("StocString50", resourceCulture);
            }
        }
        
        public static string StocString60 {
            get {
                return ResourceManager.GetString("StocString60", resourceCulture);
            }
        }
        
        public static string StocString70 {
            get {
                return ResourceManager.GetString("StocString70", resourceCulture);
            }
        }
        
        public static string StocString80 {
            get {
                return ResourceManager.GetString("StocString80", resourceCulture);
            }
        }
        
        public static string StocString90 {
            get {
                return ResourceManager.GetString("StocString90", resourceCulture);
            }
        }
        
        public static string StocStringHundred {
            get {
                return ResourceManager.GetString("StocStringHundred", resourceCulture);
            }
        }
        
        public static string StocStringMilliard {
            get {
                return ResourceManager.GetString("StocStringMilliard", resourceCulture);
            }
        }
        
        public static string StocStringMillion {
            get {
                return ResourceManager.GetString("StocStringMillion", resourceCulture);
            }
        }
        
        public static string StocStringThousand {
            get {
                return ResourceManager.GetString("StocStringThousand", resourceCulture);
            }
        }
        
        public static string StocStringTrillion {
            get {
                return ResourceManager.GetString("StocStringTrillion", resourceCulture);
            }
        }
        
        public static string StopWord {
            get {
                return ResourceManager.GetString("StopWord", resourceCulture);
            }
        }
        
        public static string Storage {
            get {
                return ResourceManager.GetString("Storage", resourceCulture);
            }
        }
        
        public static string StorageAndShop {
            get {
                return ResourceManager.GetString("StorageAndShop", resourceCulture);
            }
        }
        
        public static string StorageName {
            get {
                return ResourceManager.GetString("StorageName", resourceCulture);
            }
        }
        
        public static string Storages {
            get {
                return ResourceManager.GetString("Storages", resourceCulture);
            }
        }
        
        public static string StoragesAndShops {
            get {
                return ResourceManager.GetString("StoragesAndShops", resourceCulture);
            }
        }
        
        public static string StoreAssemblyIntoDB {
            get {
                return ResourceManager.GetString("StoreAssemblyIntoDB", resourceCulture);
            }
        }
        
        public static string Street {
            get {
                return ResourceManager.GetString("Street", resourceCulture);
            }
        }
        
        public static string StringHasMultipleDefinitions {
            get {
                return ResourceManager.GetString("StringHasMultipleDefinitions", resourceCulture);
            }
        }
        
        public static string StringResourceNotFound {
            get {
                return ResourceManager.GetString("StringResourceNotFound", resourceCulture);
            }
        }
        
        public static string SubmissionDate {
            get {
                return ResourceManager.GetString("SubmissionDate", resourceCulture);
            }
        }
        
        public static string SubSystem {
            get {
                return ResourceManager.GetString("SubSystem", resourceCulture);
            }
        }
        
        public static string SuccessfullyImported {
            get {
                return ResourceManager.GetString("SuccessfullyImported", resourceCulture);
            }
        }
        
        public static string SumCur {
            get {
                return ResourceManager.GetString("SumCur", resourceCulture);
            }
        }
        
        public static string Summa {
            get {
                return ResourceManager.GetString("Summa", resourceCulture);
            }
        }
        
        public static string SummaInWords {
            get {
                return ResourceManager.GetString("SummaInWords", resourceCulture);
            }
        }
        
        public static string SummaInWordsCur {
            get {
                return ResourceManager.GetString("SummaInWordsCur", resourceCulture);
            }
        }
        
        public static string SUMMAOut {
            get {
                return ResourceManager.GetString("SUMMAOut", resourceCulture);
            }
        }
        
        public static string Summarized {
            get {
                return ResourceManager.GetString("Summarized", resourceCulture);
            }
        }
        
        public static string SummaryAvg {
            get {
                return ResourceManager.GetString("SummaryAvg", resourceCulture);
            }
        }
        
        public static string SummaryCnt {
            get {
                return ResourceManager.GetString("SummaryCnt", resourceCulture);
            }
        }
        
        public static string SummaryMax {
            get {
                return ResourceManager.GetString("SummaryMax", resourceCulture);
            }
        }
        
        public static string SummaryMin {
            get {
                return ResourceManager.GetString("SummaryMin", resourceCulture);
            }
        }
        
        public static string SummarySelectedRowsSum {
            get {
                return ResourceManager.GetString("SummarySelectedRowsSum", resourceCulture);
            }
        }
        
        public static string SummaVAT {
            get {
                return ResourceManager.GetString("SummaVAT", resourceCulture);
            }
        }
        
        public static string SummCur {
            get {
                return ResourceManager.GetString("SummCur", resourceCulture);
            }
        }
        
        public static string SupBookN {
            get {
                return ResourceManager.GetString("SupBookN", resourceCulture);
            }
        }
        
        public static string SupBookNPageNRowN {
            get {
                return ResourceManager.GetString("SupBookNPageNRowN", resourceCulture);
            }
        }
        
        public static string Supplier {
            get {
                return ResourceManager.GetString("Supplier", resourceCulture);
            }
        }
        
        public static string SupplierLowerCase {
            get {
                return ResourceManager.GetString("SupplierLowerCase", resourceCulture);
            }
        }
        
        public static string SupplierName {
            get {
                return ResourceManager.GetString("SupplierName", resourceCulture);
            }
        }
        
        public static string SupplierPartnerDataView {
            get {
                return ResourceManager.GetString("SupplierPartnerDataView", resourceCulture);
            }
        }
        
        public static string Suppliers {
            get {
                return ResourceManager.GetString("Suppliers", resourceCulture);
            }
        }
        
        public static string SupplierTaxCode {
            get {
                return ResourceManager.GetString("SupplierTaxCode", resourceCulture);
            }
        }
        
        public static string SurplusQty {
            get {
                return ResourceManager.GetString("SurplusQty", resourceCulture);
            }
        }
        
        public static string SurplusSumm {
            get {
                return ResourceManager.GetString("SurplusSumm", resourceCulture);
            }
        }
        
        public static string SurplusValue {
            get {
                return ResourceManager.GetString("SurplusValue", resourceCulture);
            }
        }
        
        public static string SWIFTCODE {
            get {
                return ResourceManager.GetString("SWIFTCODE", resourceCulture);
            }
        }
        
        public static string System {
            get {
                return ResourceManager.GetString("System", resourceCulture);
            }
        }
        
        public static string SystemAdministrator {
            get {
                return ResourceManager.GetString("SystemAdministrator", resourceCulture);
            }
        }
        
        public static string SystemAWPDefDeleteNotAllowed {
            get {
                return ResourceManager.GetString("SystemAWPDefDeleteNotAllowed", resourceCulture);
            }
        }
        
        public static string SystemDataViewDefDeleteNotAllowed {
            get {
                return ResourceManager.GetString("SystemDataViewDefDeleteNotAllowed", resourceCulture);
            }
        }
        
        public static string SystemEntriesGenerated {
            get {
                return ResourceManager.GetString("SystemEntriesGenerated", resourceCulture);
            }
        }
        
        public static string SystemTemplateDeleteNotAllowed {
            get {
                return ResourceManager.GetString("SystemTemplateDeleteNotAllowed", resourceCulture);
            }
        }
        
        public static string SystemTreeDefDeleteNotAllowed {
            get {
                return ResourceManager.GetString("SystemTreeDefDeleteNotAllowed", resourceCulture);
            }
        }
        
        public static string SystemUserReportDefDeleteNotAllowed {
            get {
                return ResourceManager.GetString("SystemUserReportDefDeleteNotAllowed", resourceCulture);
            }
        }
        
        public static string TableCellValueContainsTime {
            get {
                return ResourceManager.GetString("TableCellValueContainsTime", resourceCulture);
            }
        }
        
        public static string TableCellValueExceeded {
            get {
                return ResourceManager.GetString("TableCellValueExceeded", resourceCulture);
            }
        }
        
        public static string TableCellValueIsEmpty {
            get {
                return ResourceManager.GetString("TableCellValueIsEmpty", resourceCulture);
            }
        }
        
        public static string TableCellValueNegative {
            get {
                return ResourceManager.GetString("TableCellValueNegative", resourceCulture);
            }
        }
        
        public static string TableCellValueNotMatchFormat {
            get {
                return ResourceManager.GetString("TableCellValueNotMatchFormat", resourceCulture);
            }
        }
        
        public static string Tar {
            get {
                return ResourceManager.GetString("Tar", resourceCulture);
            }
        }
        
        public static string TarePrice {
            get {
                return ResourceManager.GetString("TarePrice", resourceCulture);
            }
        }
        
        public static string TaxAccountOfGoods {
            get {
                return ResourceManager.GetString("TaxAccountOfGoods", resourceCulture);
            }
        }
        
        public static string TaxAccountOfServices {
            get {
                return ResourceManager.GetString("TaxAccountOfServices", resourceCulture);
            }
        }
        
        public static string TaxAccType {
            get {
                return ResourceManager.GetString("TaxAccType", resourceCulture);
            }
        }
        
        public static string TaxCodeAndActorMismatch {
            get {
                return ResourceManager.GetString("TaxCodeAndActorMismatch", resourceCulture);
            }
        }
        
        public static string TaxCodeSeparated {
            get {
                return ResourceManager.GetString("TaxCodeSeparated", resourceCulture);
            }
        }
        
        public static string TaxCodeStateRegNumPassport {
            get {
                return ResourceManager.GetString("TaxCodeStateRegNumPassport", resourceCulture);
            }
        }
        
        public static string TaxCodeStateRegNumPassportLabel {
            get {
                return ResourceManager.GetString("TaxCodeStateRegNumPassportLabel", resourceCulture);
            }
        }
        
        public static string TaxInvExportedCount {
            get {
                return ResourceManager.GetString("TaxInvExportedCount", resourceCulture);
            }
        }
        
        public static string TaxInvExportFormElectronic {
            get {
                return ResourceManager.GetString("TaxInvExportFormElectronic", resourceCulture);
            }
        }
        
        public static string TaxInvExportFormPaper {
            get {
                return ResourceManager.GetString("TaxInvExportFormPaper", resourceCulture);
            }
        }
        
        public static string TaxInvNumAlreadyAssigned {
            get {
                return ResourceManager.GetString("TaxInvNumAlreadyAssigned", resourceCulture);
            }
        }
        
        public static string TaxInvoiceDateShort {
            get {
                return ResourceManager.GetString("TaxInvoiceDateShort", resourceCulture);
            }
        }
        
        public static string TaxInvoiceExportForm {
            get {
                return ResourceManager.GetString("TaxInvoiceExportForm", resourceCulture);
            }
        }
        
        public static string TaxInvoiceSerialsAndNum {
            get {
                return ResourceManager.GetString("TaxInvoiceSerialsAndNum", resourceCulture);
            }
        }
        
        public static string TaxInvoiceSerialsAndNums {
            get {
                return ResourceManager.GetString("TaxInvoiceSerialsAndNums", resourceCulture);
            }
        }
        
        public static string TaxInvoiceSeries {
            get {
                return ResourceManager.GetString("TaxInvoiceSeries", resourceCulture);
            }
        }
        
        public static string TaxInvoicesForm {
            get {
                return ResourceManager.GetString("TaxInvoicesForm", resourceCulture);
            }
        }
        
        public static string TaxSerialNumber {
            get {
                return ResourceManager.GetString("TaxSerialNumber", resourceCulture);
            }
        }
        
        public static string TaxSNAnuled {
            get {
                return ResourceManager.GetString("TaxSNAnuled", resourceCulture);
            }
        }
        
        public static string TaxSNNotForElectronicInv {
            get {
                return ResourceManager.GetString("TaxSNNotForElectronicInv", resourceCulture);
            }
        }
        
        public static string TCPPort {
            get {
                return ResourceManager.GetString("TCPPort", resourceCulture);
            }
        }
        
        public static string TeamViewer {
            get {
                return ResourceManager.GetString("TeamViewer", resourceCulture);
            }
        }
        
        public static string TeamViewerNotInstalled {
            get {
                return ResourceManager.GetString("TeamViewerNotInstalled", resourceCulture);
            }
        }
        
        public static string Telcell {
            get {
                return ResourceManager.GetString("Telcell", resourceCulture);
            }
        }
        
        public static string TemplateEnabled {
            get {
                return ResourceManager.GetString("TemplateEnabled", resourceCulture);
            }
        }
        
        public static string Templates {
            get {
                return ResourceManager.GetString("Templates", resourceCulture);
            }
        }
        
        public static string TempSmall {
            get {
                return ResourceManager.GetString("TempSmall", resourceCulture);
            }
        }
        
        public static string Test {
            get {
                return ResourceManager.GetString("Test", resourceCulture);
            }
        }
        
        public static string TheDatabaseIsCreating {
            get {
                return ResourceManager.GetString("TheDatabaseIsCreating", resourceCulture);
            }
        }
        
        public static string TheDatabaseIsUpdating {
            get {
                return ResourceManager.GetString("TheDatabaseIsUpdating", resourceCulture);
            }
        }
        
        public static string Themes {
            get {
                return ResourceManager.GetString("Themes", resourceCulture);
            }
        }
        
        public static string ThereAreUpdatesAvailable {
            get {
                return ResourceManager.GetString("ThereAreUpdatesAvailable", resourceCulture);
            }
        }
        
        public static string TheTurn {
            get {
                return ResourceManager.GetString("TheTurn", resourceCulture);
            }
        }
        
        public static string ThisOperMustBeInExclusiveMode {
            get {
                return ResourceManager.GetString("ThisOperMustBeInExclusiveMode", resourceCulture);
            }
        }
        
        public static string Time {
            get {
                return ResourceManager.GetString("Time", resourceCulture);
            }
        }
        
        public static string Today {
            get {
                return ResourceManager.GetString("Today", resourceCulture);
            }
        }
        
        public static string Token {
            get {
                return ResourceManager.GetString("Token", resourceCulture);
            }
        }
        
        public static string Tools {
            get {
                return ResourceManager.GetString("Tools", resourceCulture);
            }
        }
        
        public static string Top {
            get {
                return ResourceManager.GetString("Top", resourceCulture);
            }
        }
        
        public static string Total {
            get {
                return ResourceManager.GetString("Total", resourceCulture);
            }
        }
        
        public static string TotalAccQuantity {
            get {
                return ResourceManager.GetString("TotalAccQuantity", resourceCulture);
            }
        }
        
        public static string TotalAccValue {
            get {
                return ResourceManager.GetString("TotalAccValue", resourceCulture);
            }
        }
        
        public static string TotalActualQuantity {
            get {
                return ResourceManager.GetString("TotalActualQuantity", resourceCulture);
            }
        }
        
        public static string TotalActualQuantityInWords {
            get {
                return ResourceManager.GetString("TotalActualQuantityInWords", resourceCulture);
            }
        }
        
        public static string TotalActualQuantityInWordsEng {
            get {
                return ResourceManager.GetString("TotalActualQuantityInWordsEng", resourceCulture);
            }
        }
        
        public static string TotalActualValue {
            get {
                return ResourceManager.GetString("TotalActualValue", resourceCulture);
            }
        }
        
        public static string TotalActualValueInWords {
            get {
                return ResourceManager.GetString("TotalActualValueInWords", resourceCulture);
            }
        }
        
        public static string TotalActualValueInWordsEng {
            get {
                return ResourceManager.GetString("TotalActualValueInWordsEng", resourceCulture);
            }
        }
        
        public static string TotalCost {
            get {
                return ResourceManager.GetString("TotalCost", resourceCulture);
            }
        }
        
        public static string TotalDeficitQuantity {
            get {
                return ResourceManager.GetString("TotalDeficitQuantity", resourceCulture);
            }
        }
        
        public static string TotalDeficitSumm {
            get {
                return ResourceManager.GetString("TotalDeficitSumm", resourceCulture);
            }
        }
        
        public static string TotalDeficitValue {
            get {
                return ResourceManager.GetString("TotalDeficitValue", resourceCulture);
            }
        }
        
        public static string TotalQty {
            get {
                return ResourceManager.GetString("TotalQty", resourceCulture);
            }
        }
        
        public static string TotalSum {
            get {
                return ResourceManager.GetString("TotalSum", resourceCulture);
            }
        }
        
        public static string TotalSurplusQuantity {
            get {
                return ResourceManager.GetString("TotalSurplusQuantity", resourceCulture);
            }
        }
        
        public static string TotalSurplusSumm {
            get {
                return ResourceManager.GetString("TotalSurplusSumm", resourceCulture);
            }
        }
        
        public static string TotalSurplusValue {
            get {
                return ResourceManager.GetString("TotalSurplusValue", resourceCulture);
            }
        }
        
        public static string TotalVolumeInLiter {
            get {
                return ResourceManager.GetString("TotalVolumeInLiter", resourceCulture);
            }
        }
        
        public static string Transaction {
            get {
                return ResourceManager.GetString("Transaction", resourceCulture);
            }
        }
        
        public static string TransferringDocGridsToSpecTables {
            get {
                return ResourceManager.GetString("TransferringDocGridsToSpecTables", resourceCulture);
            }
        }
        
        public static string TransportationDocumentsJournal {
            get {
                return ResourceManager.GetString("TransportationDocumentsJournal", resourceCulture);
            }
        }
        
        public static string TransportationMethod {
            get {
                return ResourceManager.GetString("TransportationMethod", resourceCulture);
            }
        }
        
        public static string TreeDefs {
            get {
                return ResourceManager.GetString("TreeDefs", resourceCulture);
            }
        }
        
        public static string TreeHasMultipleDefinitions {
            get {
                return ResourceManager.GetString("TreeHasMultipleDefinitions", resourceCulture);
            }
        }
        
        public static string TreeNode {
            get {
                return ResourceManager.GetString("TreeNode", resourceCulture);
            }
        }
        
        public static string TreeNodeIsClosed {
            get {
                return ResourceManager.GetString("TreeNodeIsClosed", resourceCulture);
            }
        }
        
        public static string TreeNotExists {
            get {
                return ResourceManager.GetString("TreeNotExists", resourceCulture);
            }
        }
        
        public static string TreeView {
            get {
                return ResourceManager.GetString("TreeView", resourceCulture);
            }
        }
        
        public static string Trust {
            get {
                return ResourceManager.GetString("Trust", resourceCulture);
            }
        }
        
        public static string TurnOver {
            get {
                return ResourceManager.GetString("TurnOver", resourceCulture);
            }
        }
        
        public static string Type {
            get {
                return ResourceManager.GetString("Type", resourceCulture);
            }
        }
        
        public static string TypeWord {
            get {
                return ResourceManager.GetString("TypeWord", resourceCulture);
            }
        }
        
        public static string UnallocSpace {
            get {
                return ResourceManager.GetString("UnallocSpace", resourceCulture);
            }
        }
        
        public static string UnCompressedSize {
            get {
                return ResourceManager.GetString("UnCompressedSize", resourceCulture);
            }
        }
        
        public static string Undefined {
            get {
                return ResourceManager.GetString("Undefined", resourceCulture);
            }
        }
        
        public static string UnexpectedXMLConstruction {
            get {
                return ResourceManager.GetString("UnexpectedXMLConstruction", resourceCulture);
            }
        }
        
        public static string Unit {
            get {
                return ResourceManager.GetString("Unit", resourceCulture);
            }
        }
        
        public static string Unitedb2bCloudGoodsCatalog {
            get {
                return ResourceManager.GetString("Unitedb2bCloudGoodsCatalog", resourceCulture);
            }
        }
        
        public static string Unitedb2bCloudGoodsCatalogText {
            get {
                return ResourceManager.GetString("Unitedb2bCloudGoodsCatalogText", resourceCulture);
            }
        }
        
        public static string UnitedProductsDirectory {
            get {
                return ResourceManager.GetString("UnitedProductsDirectory", resourceCulture);
            }
        }
        
        public static string Unknown {
            get {
                return ResourceManager.GetString("Unknown", resourceCulture);
            }
        }
        
        public static string UnknownImportXMLElement {
            get {
                return ResourceManager.GetString("UnknownImportXMLElement", resourceCulture);
            }
        }
        
        public static string UnnecessaryMakeThisOperation {
            get {
                return ResourceManager.GetString("UnnecessaryMakeThisOperation", resourceCulture);
            }
        }
        
        public static string UnrecognizableFileFormat {
            get {
                return ResourceManager.GetString("UnrecognizableFileFormat", resourceCulture);
            }
        }
        
        public static string UnSelectByCondition {
            get {
                return ResourceManager.GetString("UnSelectByCondition", resourceCulture);
            }
        }
        
        public static string Up {
            get {
                return ResourceManager.GetString("Up", resourceCulture);
            }
        }
        
        public static string UpdateAvailable {
            get {
                return ResourceManager.GetString("UpdateAvailable", resourceCulture);
            }
        }
        
        public static string UpdateB2bBankInfoWasSuccessfull {
            get {
                return ResourceManager.GetString("UpdateB2bBankInfoWasSuccessfull", resourceCulture);
            }
        }
        
        public static string UpdateDescriptionNotFound {
            get {
                return ResourceManager.GetString("UpdateDescriptionNotFound", resourceCulture);
            }
        }
        
        public static string UpdateInformation {
            get {
                return ResourceManager.GetString("UpdateInformation", resourceCulture);
            }
        }
        
        public static string UpdateServerNotFound {
            get {
                return ResourceManager.GetString("UpdateServerNotFound", resourceCulture);
            }
        }
        
        public static string UpdateSystem {
            get {
                return ResourceManager.GetString("UpdateSystem", resourceCulture);
            }
        }
        
        public static string useb2bNotifications {
            get {
                return ResourceManager.GetString("useb2bNotifications", resourceCulture);
            }
        }
        
        public static string UseForB2BNotifications {
            get {
                return ResourceManager.GetString("UseForB2BNotifications", resourceCulture);
            }
        }
        
        public static string UseLocalHelp {
            get {
                return ResourceManager.GetString("UseLocalHelp", resourceCulture);
            }
        }
        
        public static string UseLTV {
            get {
                return ResourceManager.GetString("UseLTV", resourceCulture);
            }
        }
        
        public static string User {
            get {
                return ResourceManager.GetString("User", resourceCulture);
            }
        }
        
        public static string UserAccessEditDbLabel {
            get {
                return ResourceManager.GetString("UserAccessEditDbLabel", resourceCulture);
            }
        }
        
        public static string UserAccessHeader {
            get {
                return ResourceManager.GetString("UserAccessHeader", resourceCulture);
            }
        }
        
        public static string UserAccessMenu {
            get {
                return ResourceManager.GetString("UserAccessMenu", resourceCulture);
            }
        }
        
        public static string UserAccessOper {
            get {
                return ResourceManager.GetString("UserAccessOper", resourceCulture);
            }
        }
        
        public static string UserAccessView {
            get {
                return ResourceManager.GetString("UserAccessView", resourceCulture);
            }
        }
        
        public static string UserAdminCanntBeLocked {
            get {
                return ResourceManager.GetString("UserAdminCanntBeLocked", resourceCulture);
            }
        }
        
        public static string UserAWP {
            get {
                return ResourceManager.GetString("UserAWP", resourceCulture);
            }
        }
        
        public static string UserCanntRemoveADMIN {
            get {
                return ResourceManager.GetString("UserCanntRemoveADMIN", resourceCulture);
            }
        }
        
        public static string UserCanntRemoveAMD {
            get {
                return ResourceManager.GetString("UserCanntRemoveAMD", resourceCulture);
            }
        }
        
        public static string UserCanntRemoveMyself {
            get {
                return ResourceManager.GetString("UserCanntRemoveMyself", resourceCulture);
            }
        }
        
        public static string UserDescription {
            get {
                return ResourceManager.GetString("UserDescription", resourceCulture);
            }
        }
        
        public static string UserDocOptions {
            get {
                return ResourceManager.GetString("UserDocOptions", resourceCulture);
            }
        }
        
        public static string UserDoseNotExists {
            get {
                return ResourceManager.GetString("UserDoseNotExists", resourceCulture);
            }
        }
        
        public static string UserIsAdmin {
            get {
                return ResourceManager.GetString("UserIsAdmin", resourceCulture);
            }
        }
        
        public static string UserLoginEnable {
            get {
                return ResourceManager.GetString("UserLoginEnable", resourceCulture);
            }
        }
        
        public static string UserName {
            get {
                return ResourceManager.GetString("UserName", resourceCulture);
            }
        }
        
        public static string UserNameIsEmpty {
            get {
                return ResourceManager.GetString("UserNameIsEmpty", resourceCulture);
            }
        }
        
        public static string UserNameWord {
            get {
                return ResourceManager.GetString("UserNameWord", resourceCulture);
            }
        }
        
        public static string UserProperties {
            get {
                return ResourceManager.GetString("UserProperties", resourceCulture);
            }
        }
        
        public static string UserReportDoesNotExist {
            get {
                return ResourceManager.GetString("UserReportDoesNotExist", resourceCulture);
            }
        }
        
        public static string UserReportsDefinitions {
            get {
                return ResourceManager.GetString("UserReportsDefinitions", resourceCulture);
            }
        }
        
        public static string UserReportTemplate {
            get {
                return ResourceManager.GetString("UserReportTemplate", resourceCulture);
            }
        }
        
        public static string UserReportTemplateCodeEmpty {
            get {
                return ResourceManager.GetString("UserReportTemplateCodeEmpty", resourceCulture);
            }
        }
        
        public static string UserReportTemplateFileNotExist {
            get {
                return ResourceManager.GetString("UserReportTemplateFileNotExist", resourceCulture);
            }
        }
        
        public static string UserReportTemplateNotFound {
            get {
                return ResourceManager.GetString("UserReportTemplateNotFound", resourceCulture);
            }
        }
        
        public static string UserReportTemplates {
            get {
                return ResourceManager.GetString("UserReportTemplates", resourceCulture);
            }
        }
        
        public static string Users {
            get {
                return ResourceManager.GetString("Users", resourceCulture);
            }
        }
        
        public static string UsersAccessDenied {
            get {
                return ResourceManager.GetString("UsersAccessDenied", resourceCulture);
            }
        }
        
        public static string UserScriptDoesNotExist {
            get {
                return ResourceManager.GetString("UserScriptDoesNotExist", resourceCulture);
            }
        }
        
        public static string UserScriptsDefinitions {
            get {
                return ResourceManager.GetString("UserScriptsDefinitions", resourceCulture);
            }
        }
        
        public static string ValidateAllocation {
            get {
                return ResourceManager.GetString("ValidateAllocation", resourceCulture);
            }
        }
        
        public static string ValidateAmountGTZero {
            get {
                return ResourceManager.GetString("ValidateAmountGTZero", resourceCulture);
            }
        }
        
        public static string ValidateDepthLevIsLimit {
            get {
                return ResourceManager.GetString("ValidateDepthLevIsLimit", resourceCulture);
            }
        }
        
        public static string ValidateEmptyCode {
            get {
                return ResourceManager.GetString("ValidateEmptyCode", resourceCulture);
            }
        }
        
        public static string ValidateEmptyDate {
            get {
                return ResourceManager.GetString("ValidateEmptyDate", resourceCulture);
            }
        }
        
        public static string ValidateEmptyStorage {
            get {
                return ResourceManager.GetString("ValidateEmptyStorage", resourceCulture);
            }
        }
        
        public static string ValidateEntriesRowInvalidCurrCode {
            get {
                return ResourceManager.GetString("ValidateEntriesRowInvalidCurrCode", resourceCulture);
            }
        }
        
        public static string ValidateWrongPeriod {
            get {
                return ResourceManager.GetString("ValidateWrongPeriod", resourceCulture);
            }
        }
        
        public static string ValidEmptyCash {
            get {
                return ResourceManager.GetString("ValidEmptyCash", resourceCulture);
            }
        }
        
        public static string ValidEmptyExpenseStorage {
            get {
                return ResourceManager.GetString("ValidEmptyExpenseStorage", resourceCulture);
            }
        }
        
        public static string Value {
            get {
                return ResourceManager.GetString("Value", resourceCulture);
            }
        }
        
        public static string ValueDoesNotExistInTheList {
            get {
                return ResourceManager.GetString("ValueDoesNotExistInTheList", resourceCulture);
            }
        }
        
        public static string ValueDoesNotExistInTheListWithName {
            get {
                return ResourceManager.GetString("ValueDoesNotExistInTheListWithName", resourceCulture);
            }
        }
        
        public static string ValueIsNegative {
            get {
                return ResourceManager.GetString("ValueIsNegative", resourceCulture);
            }
        }
        
        public static string ValueIsNegativeWithName {
            get {
                return ResourceManager.GetString("ValueIsNegativeWithName", resourceCulture);
            }
        }
        
        public static string VarianceQty {
            get {
                return ResourceManager.GetString("VarianceQty", resourceCulture);
            }
        }
    }
}
