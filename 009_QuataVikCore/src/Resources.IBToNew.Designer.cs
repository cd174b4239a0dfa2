namespace QuataVik.Core {
    public partial class Resources {
        
        public static string IBLoginFailedMustChangePassword {
            get {
                return ResourceManager.GetString("IBLoginFailedMustChangePassword", resourceCulture);
            }
        }
        
        public static string IBLoginFailedUnallowableIPAddress {
            get {
                return ResourceManager.GetString("IBLoginFailedUnallowableIPAddress", resourceCulture);
            }
        }
        
        public static string IBNotLoggedIn {
            get {
                return ResourceManager.GetString("IBNotLoggedIn", resourceCulture);
            }
        }
        
        public static string IBRepeatOperationErrors {
            get {
                return ResourceManager.GetString("IBRepeatOperationErrors", resourceCulture);
            }
        }
        
        public static string IBSecurityErrors {
            get {
                return ResourceManager.GetString("IBSecurityErrors", resourceCulture);
            }
        }
        
        public static string IBSelectedLineMustHaveDifferentAccAndCorrAcc {
            get {
                return ResourceManager.GetString("IBSelectedLineMustHaveDifferentAccAndCorrAcc", resourceCulture);
            }
        }
        
        public static string IBSelectedLinesHaveCorrespondent {
            get {
                return ResourceManager.GetString("IBSelectedLinesHaveCorrespondent", resourceCulture);
            }
        }
        
        public static string IBSelectedLinesHaveDiffentDbCrSummsNCC {
            get {
                return ResourceManager.GetString("IBSelectedLinesHaveDiffentDbCrSummsNCC", resourceCulture);
            }
        }
        
        public static string IBSelectedLinesHaveDifferentAccAndCorrAcc {
            get {
                return ResourceManager.GetString("IBSelectedLinesHaveDifferentAccAndCorrAcc", resourceCulture);
            }
        }
        
        public static string IBSelectedLinesHaveDifferentDates {
            get {
                return ResourceManager.GetString("IBSelectedLinesHaveDifferentDates", resourceCulture);
            }
        }
        
        public static string IBSelectedLinesHaveDifferentDocNums {
            get {
                return ResourceManager.GetString("IBSelectedLinesHaveDifferentDocNums", resourceCulture);
            }
        }
        
        public static string IBSelectedLinesHaveDifferentSettlementAccounts {
            get {
                return ResourceManager.GetString("IBSelectedLinesHaveDifferentSettlementAccounts", resourceCulture);
            }
        }
        
        public static string IBSelectedLinesMustHaveDifferentCurr {
            get {
                return ResourceManager.GetString("IBSelectedLinesMustHaveDifferentCurr", resourceCulture);
            }
        }
        
        public static string IBServerError {
            get {
                return ResourceManager.GetString("IBServerError", resourceCulture);
            }
        }
        
        public static string IBTokenResponse {
            get {
                return ResourceManager.GetString("IBTokenResponse", resourceCulture);
            }
        }
        
        public static string IBTokenResponseInvalid {
            get {
                return ResourceManager.GetString("IBTokenResponseInvalid", resourceCulture);
            }
        }
        
        public static string IBTransactionsToImportNotFound {
            get {
                return ResourceManager.GetString("IBTransactionsToImportNotFound", resourceCulture);
            }
        }
        
        public static string IBTwoRowsMustBeSelected {
            get {
                return ResourceManager.GetString("IBTwoRowsMustBeSelected", resourceCulture);
            }
        }
        
        public static string IBUnknownBank {
            get {
                return ResourceManager.GetString("IBUnknownBank", resourceCulture);
            }
        }
        
        public static string IBUserNoLoggedOn {
            get {
                return ResourceManager.GetString("IBUserNoLoggedOn", resourceCulture);
            }
        }
        
        public static string IBXmlCaption {
            get {
                return ResourceManager.GetString("IBXmlCaption", resourceCulture);
            }
        }
        
        public static string Idram {
            get {
                return ResourceManager.GetString("Idram", resourceCulture);
            }
        }
        
        public static string Ignore {
            get {
                return ResourceManager.GetString("Ignore", resourceCulture);
            }
        }
        
        public static string IgnoreCase {
            get {
                return ResourceManager.GetString("IgnoreCase", resourceCulture);
            }
        }
        
        public static string Image {
            get {
                return ResourceManager.GetString("Image", resourceCulture);
            }
        }
        
        public static string Import {
            get {
                return ResourceManager.GetString("Import", resourceCulture);
            }
        }
        
        public static string ImportBankInfoFromb2bLongText {
            get {
                return ResourceManager.GetString("ImportBankInfoFromb2bLongText", resourceCulture);
            }
        }
        
        public static string ImportBanksFromB2B {
            get {
                return ResourceManager.GetString("ImportBanksFromB2B", resourceCulture);
            }
        }
        
        public static string ImportCompletedWithErrors {
            get {
                return ResourceManager.GetString("ImportCompletedWithErrors", resourceCulture);
            }
        }
        
        public static string ImportData {
            get {
                return ResourceManager.GetString("ImportData", resourceCulture);
            }
        }
        
        public static string ImportDataType {
            get {
                return ResourceManager.GetString("ImportDataType", resourceCulture);
            }
        }
        
        public static string Imported {
            get {
                return ResourceManager.GetString("Imported", resourceCulture);
            }
        }
        
        public static string ImportedCPACodesCount {
            get {
                return ResourceManager.GetString("ImportedCPACodesCount", resourceCulture);
            }
        }
        
        public static string ImportedData {
            get {
                return ResourceManager.GetString("ImportedData", resourceCulture);
            }
        }
        
        public static string ImportedDocsCount {
            get {
                return ResourceManager.GetString("ImportedDocsCount", resourceCulture);
            }
        }
        
        public static string ImportedFromUnitedProducts {
            get {
                return ResourceManager.GetString("ImportedFromUnitedProducts", resourceCulture);
            }
        }
        
        public static string ImportedFromUnitedProductsCount {
            get {
                return ResourceManager.GetString("ImportedFromUnitedProductsCount", resourceCulture);
            }
        }
        
        public static string ImportedItemsCount {
            get {
                return ResourceManager.GetString("ImportedItemsCount", resourceCulture);
            }
        }
        
        public static string ImportedOrUpdatedBanks {
            get {
                return ResourceManager.GetString("ImportedOrUpdatedBanks", resourceCulture);
            }
        }
        
        public static string ImportErrorsCount {
            get {
                return ResourceManager.GetString("ImportErrorsCount", resourceCulture);
            }
        }
        
        public static string ImportExchangeRatesOnLogin {
            get {
                return ResourceManager.GetString("ImportExchangeRatesOnLogin", resourceCulture);
            }
        }
        
        public static string ImportExtensions {
            get {
                return ResourceManager.GetString("ImportExtensions", resourceCulture);
            }
        }
        
        public static string ImportFile {
            get {
                return ResourceManager.GetString("ImportFile", resourceCulture);
            }
        }
        
        public static string ImportFileSelection {
            get {
                return ResourceManager.GetString("ImportFileSelection", resourceCulture);
            }
        }
        
        public static string ImportFromB2B {
            get {
                return ResourceManager.GetString("ImportFromB2B", resourceCulture);
            }
        }
        
        public static string ImportFromB2BCompleted {
            get {
                return ResourceManager.GetString("ImportFromB2BCompleted", resourceCulture);
            }
        }
        
        public static string ImportFromDropBox {
            get {
                return ResourceManager.GetString("ImportFromDropBox", resourceCulture);
            }
        }
        
        public static string ImportFromUnitedProducts {
            get {
                return ResourceManager.GetString("ImportFromUnitedProducts", resourceCulture);
            }
        }
        
        public static string ImportNewParameters {
            get {
                return ResourceManager.GetString("ImportNewParameters", resourceCulture);
            }
        }
        
        public static string ImportPartsFromXML {
            get {
                return ResourceManager.GetString("ImportPartsFromXML", resourceCulture);
            }
        }
        
        public static string ImportProgress {
            get {
                return ResourceManager.GetString("ImportProgress", resourceCulture);
            }
        }
        
        public static string ImportReceivedOrders {
            get {
                return ResourceManager.GetString("ImportReceivedOrders", resourceCulture);
            }
        }
        
        public static string ImportSuccessful {
            get {
                return ResourceManager.GetString("ImportSuccessful", resourceCulture);
            }
        }
        
        public static string ImportSuccessfullyCompleted {
            get {
                return ResourceManager.GetString("ImportSuccessfullyCompleted", resourceCulture);
            }
        }
        
        public static string ImportTemplates {
            get {
                return ResourceManager.GetString("ImportTemplates", resourceCulture);
            }
        }
        
        public static string ImportUnitsFromB2B {
            get {
                return ResourceManager.GetString("ImportUnitsFromB2B", resourceCulture);
            }
        }
        
        public static string IncludeAttachments {
            get {
                return ResourceManager.GetString("IncludeAttachments", resourceCulture);
            }
        }
        
        public static string IncludeDebugInfo {
            get {
                return ResourceManager.GetString("IncludeDebugInfo", resourceCulture);
            }
        }
        
        public static string IncludedVAT {
            get {
                return ResourceManager.GetString("IncludedVAT", resourceCulture);
            }
        }
        
        public static string Income {
            get {
                return ResourceManager.GetString("Income", resourceCulture);
            }
        }
        
        public static string IncomeDate {
            get {
                return ResourceManager.GetString("IncomeDate", resourceCulture);
            }
        }
        
        public static string IncomeDateShort {
            get {
                return ResourceManager.GetString("IncomeDateShort", resourceCulture);
            }
        }
        
        public static string IncomeDoc {
            get {
                return ResourceManager.GetString("IncomeDoc", resourceCulture);
            }
        }
        
        public static string IncorrectOldPassword {
            get {
                return ResourceManager.GetString("IncorrectOldPassword", resourceCulture);
            }
        }
        
        public static string IndexingTable {
            get {
                return ResourceManager.GetString("IndexingTable", resourceCulture);
            }
        }
        
        public static string InecoPay {
            get {
                return ResourceManager.GetString("InecoPay", resourceCulture);
            }
        }
        
        public static string InitRem {
            get {
                return ResourceManager.GetString("InitRem", resourceCulture);
            }
        }
        
        public static string InnerPrintTemplate {
            get {
                return ResourceManager.GetString("InnerPrintTemplate", resourceCulture);
            }
        }
        
        public static string InputFile {
            get {
                return ResourceManager.GetString("InputFile", resourceCulture);
            }
        }
        
        public static string Insert {
            get {
                return ResourceManager.GetString("Insert", resourceCulture);
            }
        }
        
        public static string InsertPageBreaks {
            get {
                return ResourceManager.GetString("InsertPageBreaks", resourceCulture);
            }
        }
        
        public static string Install {
            get {
                return ResourceManager.GetString("Install", resourceCulture);
            }
        }
        
        public static string InstallUpdateQ {
            get {
                return ResourceManager.GetString("InstallUpdateQ", resourceCulture);
            }
        }
        
        public static string InternalBankCaption {
            get {
                return ResourceManager.GetString("InternalBankCaption", resourceCulture);
            }
        }
        
        public static string InternalCode {
            get {
                return ResourceManager.GetString("InternalCode", resourceCulture);
            }
        }
        
        public static string InternalExternalUnitsDiff {
            get {
                return ResourceManager.GetString("InternalExternalUnitsDiff", resourceCulture);
            }
        }
        
        public static string InternalName {
            get {
                return ResourceManager.GetString("InternalName", resourceCulture);
            }
        }
        
        public static string InternalUnit {
            get {
                return ResourceManager.GetString("InternalUnit", resourceCulture);
            }
        }
        
        public static string InternetBank {
            get {
                return ResourceManager.GetString("InternetBank", resourceCulture);
            }
        }
        
        public static string InvaildFieldValue {
            get {
                return ResourceManager.GetString("InvaildFieldValue", resourceCulture);
            }
        }
        
        public static string InvalidColumnName {
            get {
                return ResourceManager.GetString("InvalidColumnName", resourceCulture);
            }
        }
        
        public static string InvalidComplectMt {
            get {
                return ResourceManager.GetString("InvalidComplectMt", resourceCulture);
            }
        }
        
        public static string InvalidDatabaseName {
            get {
                return ResourceManager.GetString("InvalidDatabaseName", resourceCulture);
            }
        }
        
        public static string InvalidDate {
            get {
                return ResourceManager.GetString("InvalidDate", resourceCulture);
            }
        }
        
        public static string InvalidDaysCount {
            get {
                return ResourceManager.GetString("InvalidDaysCount", resourceCulture);
            }
        }
        
        public static string InvalidDBName {
            get {
                return ResourceManager.GetString("InvalidDBName", resourceCulture);
            }
        }
        
        public static string InvalidDocISN {
            get {
                return ResourceManager.GetString("InvalidDocISN", resourceCulture);
            }
        }
        
        public static string InvalidFileFormat {
            get {
                return ResourceManager.GetString("InvalidFileFormat", resourceCulture);
            }
        }
        
        public static string InvalidGUID {
            get {
                return ResourceManager.GetString("InvalidGUID", resourceCulture);
            }
        }
        
        public static string InvalidIdentifier {
            get {
                return ResourceManager.GetString("InvalidIdentifier", resourceCulture);
            }
        }
        
        public static string InvalidIntegerExpression {
            get {
                return ResourceManager.GetString("InvalidIntegerExpression", resourceCulture);
            }
        }
        
        public static string InvalidLicense {
            get {
                return ResourceManager.GetString("InvalidLicense", resourceCulture);
            }
        }
        
        public static string InvalidLink {
            get {
                return ResourceManager.GetString("InvalidLink", resourceCulture);
            }
        }
        
        public static string InvalidMonthsCount {
            get {
                return ResourceManager.GetString("InvalidMonthsCount", resourceCulture);
            }
        }
        
        public static string InvalidNumberLength {
            get {
                return ResourceManager.GetString("InvalidNumberLength", resourceCulture);
            }
        }
        
        public static string InvalidNumberPrecision {
            get {
                return ResourceManager.GetString("InvalidNumberPrecision", resourceCulture);
            }
        }
        
        public static string InvalidNumberPrecisionForLength {
            get {
                return ResourceManager.GetString("InvalidNumberPrecisionForLength", resourceCulture);
            }
        }
        
        public static string InvalidStringLength {
            get {
                return ResourceManager.GetString("InvalidStringLength", resourceCulture);
            }
        }
        
        public static string InvalidTableName {
            get {
                return ResourceManager.GetString("InvalidTableName", resourceCulture);
            }
        }
        
        public static string InvalidTime {
            get {
                return ResourceManager.GetString("InvalidTime", resourceCulture);
            }
        }
        
        public static string InvalidTreeCaptionLength {
            get {
                return ResourceManager.GetString("InvalidTreeCaptionLength", resourceCulture);
            }
        }
        
        public static string InvalidTreeCodeLength {
            get {
                return ResourceManager.GetString("InvalidTreeCodeLength", resourceCulture);
            }
        }
        
        public static string InvalidTreeNameLength {
            get {
                return ResourceManager.GetString("InvalidTreeNameLength", resourceCulture);
            }
        }
        
        public static string InvalidWeeksCount {
            get {
                return ResourceManager.GetString("InvalidWeeksCount", resourceCulture);
            }
        }
        
        public static string InvalidWorkingPeriod {
            get {
                return ResourceManager.GetString("InvalidWorkingPeriod", resourceCulture);
            }
        }
        
        public static string Invert {
            get {
                return ResourceManager.GetString("Invert", resourceCulture);
            }
        }
        
        public static string InvFormFromTaxPayer {
            get {
                return ResourceManager.GetString("InvFormFromTaxPayer", resourceCulture);
            }
        }
        
        public static string InvFormSpecial {
            get {
                return ResourceManager.GetString("InvFormSpecial", resourceCulture);
            }
        }
        
        public static string Invoice {
            get {
                return ResourceManager.GetString("Invoice", resourceCulture);
            }
        }
        
        public static string InvoicecShort {
            get {
                return ResourceManager.GetString("InvoicecShort", resourceCulture);
            }
        }
        
        public static string InvoiceDateShort {
            get {
                return ResourceManager.GetString("InvoiceDateShort", resourceCulture);
            }
        }
        
        public static string InvoiceForPay {
            get {
                return ResourceManager.GetString("InvoiceForPay", resourceCulture);
            }
        }
        
        public static string InvoiceNumberShort {
            get {
                return ResourceManager.GetString("InvoiceNumberShort", resourceCulture);
            }
        }
        
        public static string IPAddress {
            get {
                return ResourceManager.GetString("IPAddress", resourceCulture);
            }
        }
        
        public static string IsAvailableOnPatverSite {
            get {
                return ResourceManager.GetString("IsAvailableOnPatverSite", resourceCulture);
            }
        }
        
        public static string IsPaid {
            get {
                return ResourceManager.GetString("IsPaid", resourceCulture);
            }
        }
        
        public static string IsRefunded {
            get {
                return ResourceManager.GetString("IsRefunded", resourceCulture);
            }
        }
        
        public static string IsService {
            get {
                return ResourceManager.GetString("IsService", resourceCulture);
            }
        }
        
        public static string IsWebAccessCheckedWhenCategoryImageFieldsAreRequired {
            get {
                return ResourceManager.GetString("IsWebAccessCheckedWhenCategoryImageFieldsAreRequired", resourceCulture);
            }
        }
        
        public static string IsWeight {
            get {
                return ResourceManager.GetString("IsWeight", resourceCulture);
            }
        }
        
        public static string ItemList {
            get {
                return ResourceManager.GetString("ItemList", resourceCulture);
            }
        }
        
        public static string January {
            get {
                return ResourceManager.GetString("January", resourceCulture);
            }
        }
        
        public static string Journals {
            get {
                return ResourceManager.GetString("Journals", resourceCulture);
            }
        }
        
        public static string July {
            get {
                return ResourceManager.GetString("July", resourceCulture);
            }
        }
        
        public static string JumpTo {
            get {
                return ResourceManager.GetString("JumpTo", resourceCulture);
            }
        }
        
        public static string JumpToDirectory {
            get {
                return ResourceManager.GetString("JumpToDirectory", resourceCulture);
            }
        }
        
        public static string June {
            get {
                return ResourceManager.GetString("June", resourceCulture);
            }
        }
        
        public static string KeyNotInSupport {
            get {
                return ResourceManager.GetString("KeyNotInSupport", resourceCulture);
            }
        }
        
        public static string KeyNumber {
            get {
                return ResourceManager.GetString("KeyNumber", resourceCulture);
            }
        }
        
        public static string KeyNumberShort {
            get {
                return ResourceManager.GetString("KeyNumberShort", resourceCulture);
            }
        }
        
        public static string KeyNumCopedToBufer {
            get {
                return ResourceManager.GetString("KeyNumCopedToBufer", resourceCulture);
            }
        }
        
        public static string KeyWasLost {
            get {
                return ResourceManager.GetString("KeyWasLost", resourceCulture);
            }
        }
        
        public static string KnowledgeBase {
            get {
                return ResourceManager.GetString("KnowledgeBase", resourceCulture);
            }
        }
        
        public static string LangChgInfo {
            get {
                return ResourceManager.GetString("LangChgInfo", resourceCulture);
            }
        }
        
        public static string LargeData {
            get {
                return ResourceManager.GetString("LargeData", resourceCulture);
            }
        }
        
        public static string LastChange {
            get {
                return ResourceManager.GetString("LastChange", resourceCulture);
            }
        }
        
        public static string LastCommand {
            get {
                return ResourceManager.GetString("LastCommand", resourceCulture);
            }
        }
        
        public static string LastModifyDate {
            get {
                return ResourceManager.GetString("LastModifyDate", resourceCulture);
            }
        }
        
        public static string LastValidDate {
            get {
                return ResourceManager.GetString("LastValidDate", resourceCulture);
            }
        }
        
        public static string LastXDays {
            get {
                return ResourceManager.GetString("LastXDays", resourceCulture);
            }
        }
        
        public static string Latitude {
            get {
                return ResourceManager.GetString("Latitude", resourceCulture);
            }
        }
        
        public static string LatitudeMustBeInRange {
            get {
                return ResourceManager.GetString("LatitudeMustBeInRange", resourceCulture);
            }
        }
        
        public static string LayoutClear {
            get {
                return ResourceManager.GetString("LayoutClear", resourceCulture);
            }
        }
        
        public static string LayoutDuplicate {
            get {
                return ResourceManager.GetString("LayoutDuplicate", resourceCulture);
            }
        }
        
        public static string LayoutEditLoad {
            get {
                return ResourceManager.GetString("LayoutEditLoad", resourceCulture);
            }
        }
        
        public static string LayoutLoad {
            get {
                return ResourceManager.GetString("LayoutLoad", resourceCulture);
            }
        }
        
        public static string LayoutRestoreDefault {
            get {
                return ResourceManager.GetString("LayoutRestoreDefault", resourceCulture);
            }
        }
        
        public static string LayoutTitle {
            get {
                return ResourceManager.GetString("LayoutTitle", resourceCulture);
            }
        }
        
        public static string LegalAddresses {
            get {
                return ResourceManager.GetString("LegalAddresses", resourceCulture);
            }
        }
        
        public static string LegalName {
            get {
                return ResourceManager.GetString("LegalName", resourceCulture);
            }
        }
        
        public static string LegalStatus {
            get {
                return ResourceManager.GetString("LegalStatus", resourceCulture);
            }
        }
        
        public static string Line {
            get {
                return ResourceManager.GetString("Line", resourceCulture);
            }
        }
        
        public static string LineInFile {
            get {
                return ResourceManager.GetString("LineInFile", resourceCulture);
            }
        }
        
        public static string Link {
            get {
                return ResourceManager.GetString("Link", resourceCulture);
            }
        }
        
        public static string Links {
            get {
                return ResourceManager.GetString("Links", resourceCulture);
            }
        }
        
        public static string List {
            get {
                return ResourceManager.GetString("List", resourceCulture);
            }
        }
        
        public static string ListOfRowsCount {
            get {
                return ResourceManager.GetString("ListOfRowsCount", resourceCulture);
            }
        }
        
        public static string LoadAssembly {
            get {
                return ResourceManager.GetString("LoadAssembly", resourceCulture);
            }
        }
        
        public static string LoadedRows {
            get {
                return ResourceManager.GetString("LoadedRows", resourceCulture);
            }
        }
        
        public static string LoadPartnerFromName {
            get {
                return ResourceManager.GetString("LoadPartnerFromName", resourceCulture);
            }
        }
        
        public static string LoadPartnerFromTIN {
            get {
                return ResourceManager.GetString("LoadPartnerFromTIN", resourceCulture);
            }
        }
        
        public static string LocalBackups {
            get {
                return ResourceManager.GetString("LocalBackups", resourceCulture);
            }
        }
        
        public static string LocalDateNotEqServerDate {
            get {
                return ResourceManager.GetString("LocalDateNotEqServerDate", resourceCulture);
            }
        }
        
        public static string LocalHelpPort {
            get {
                return ResourceManager.GetString("LocalHelpPort", resourceCulture);
            }
        }
        
        public static string Location {
            get {
                return ResourceManager.GetString("Location", resourceCulture);
            }
        }
        
        public static string Locations {
            get {
                return ResourceManager.GetString("Locations", resourceCulture);
            }
        }
        
        public static string LogCommentImportedFromB2B {
            get {
                return ResourceManager.GetString("LogCommentImportedFromB2B", resourceCulture);
            }
        }
        
        public static string Login {
            get {
                return ResourceManager.GetString("Login", resourceCulture);
            }
        }
        
        public static string LoginAgain {
            get {
                return ResourceManager.GetString("LoginAgain", resourceCulture);
            }
        }
        
        public static string Logout {
            get {
                return ResourceManager.GetString("Logout", resourceCulture);
            }
        }
        
        public static string LongAddress {
            get {
                return ResourceManager.GetString("LongAddress", resourceCulture);
            }
        }
        
        public static string Longitude {
            get {
                return ResourceManager.GetString("Longitude", resourceCulture);
            }
        }
        
        public static string LongitudeMustBeInRange {
            get {
                return ResourceManager.GetString("LongitudeMustBeInRange", resourceCulture);
            }
        }
        
        public static string Machine {
            get {
                return ResourceManager.GetString("Machine", resourceCulture);
            }
        }
        
        public static string MadeDraft {
            get {
                return ResourceManager.GetString("MadeDraft", resourceCulture);
            }
        }
        
        public static string MadeProcessed {
            get {
                return ResourceManager.GetString("MadeProcessed", resourceCulture);
            }
        }
        
        public static string Main {
            get {
                return ResourceManager.GetString("Main", resourceCulture);
            }
        }
        
        public static string MakeAssemblyFromExtensions {
            get {
                return ResourceManager.GetString("MakeAssemblyFromExtensions", resourceCulture);
            }
        }
        
        public static string MakeNotProcessed {
            get {
                return ResourceManager.GetString("MakeNotProcessed", resourceCulture);
            }
        }
        
        public static string ManageB2BProductsAndServices {
            get {
                return ResourceManager.GetString("ManageB2BProductsAndServices", resourceCulture);
            }
        }
        
        public static string ManageDataViewSettings {
            get {
                return ResourceManager.GetString("ManageDataViewSettings", resourceCulture);
            }
        }
        
        public static string Manager {
            get {
                return ResourceManager.GetString("Manager", resourceCulture);
            }
        }
        
        public static string ManagerFIO {
            get {
                return ResourceManager.GetString("ManagerFIO", resourceCulture);
            }
        }
        
        public static string ManagerPost {
            get {
                return ResourceManager.GetString("ManagerPost", resourceCulture);
            }
        }
        
        public static string ManagerPost1 {
            get {
                return ResourceManager.GetString("ManagerPost1", resourceCulture);
            }
        }
        
        public static string ManagerPost2 {
            get {
                return ResourceManager.GetString("ManagerPost2", resourceCulture);
            }
        }
        
        public static string ManagerPost3 {
            get {
                return ResourceManager.GetString("ManagerPost3", resourceCulture);
            }
        }
        
        public static string Map {
            get {
                return ResourceManager.GetString("Map", resourceCulture);
            }
        }
        
        public static string MapComment {
            get {
                return ResourceManager.GetString("MapComment", resourceCulture);
            }
        }
        
        public static string MapCommentNew {
            get {
                return ResourceManager.GetString("MapCommentNew", resourceCulture);
            }
        }
        
        public static string MappedOrganizations {
            get {
                return ResourceManager.GetString("MappedOrganizations", resourceCulture);
            }
        }
        
        public static string MappedOrganizationsDescription {
            get {
                return ResourceManager.GetString("MappedOrganizationsDescription", resourceCulture);
            }
        }
        
        public static string March {
            get {
                return ResourceManager.GetString("March", resourceCulture);
            }
        }
        
        public static string MarginBottom {
            get {
                return ResourceManager.GetString("MarginBottom", resourceCulture);
            }
        }
        
        public static string MarginLeft {
            get {
                return ResourceManager.GetString("MarginLeft", resourceCulture);
            }
        }
        
        public static string MarginRight {
            get {
                return ResourceManager.GetString("MarginRight", resourceCulture);
            }
        }
        
        public static string MarginTop {
            get {
                return ResourceManager.GetString("MarginTop", resourceCulture);
            }
        }
        
        public static string Matched {
            get {
                return ResourceManager.GetString("Matched", resourceCulture);
            }
        }
        
        public static string MatchedDocCount {
            get {
                return ResourceManager.GetString("MatchedDocCount", resourceCulture);
            }
        }
        
        public static string MaterialList {
            get {
                return ResourceManager.GetString("MaterialList", resourceCulture);
            }
        }
        
        public static string MaxQty {
            get {
                return ResourceManager.GetString("MaxQty", resourceCulture);
            }
        }
        
        public static string May {
            get {
                return ResourceManager.GetString("May", resourceCulture);
            }
        }
        
        public static string MeasureUnit {
            get {
                return ResourceManager.GetString("MeasureUnit", resourceCulture);
            }
        }
        
        public static string MeasureUnits {
            get {
                return ResourceManager.GetString("MeasureUnits", resourceCulture);
            }
        }
        
        public static string Mediator {
            get {
                return ResourceManager.GetString("Mediator", resourceCulture);
            }
        }
        
        public static string MediatorLicenseDate {
            get {
                return ResourceManager.GetString("MediatorLicenseDate", resourceCulture);
            }
        }
        
        public static string MenuItemNotAllowedForUser {
            get {
                return ResourceManager.GetString("MenuItemNotAllowedForUser", resourceCulture);
            }
        }
        
        public static string MinQty {
            get {
                return ResourceManager.GetString("MinQty", resourceCulture);
            }
        }
        
        public static string MinQtys {
            get {
                return ResourceManager.GetString("MinQtys", resourceCulture);
            }
        }
        
        public static string minutes {
            get {
                return ResourceManager.GetString("minutes", resourceCulture);
            }
        }
        
        public static string MixedPayForbidden {
            get {
                return ResourceManager.GetString("MixedPayForbidden", resourceCulture);
            }
        }
        
        public static string MobilePhone {
            get {
                return ResourceManager.GetString("MobilePhone", resourceCulture);
            }
        }
        
        public static string ModifiedDate {
            get {
                return ResourceManager.GetString("ModifiedDate", resourceCulture);
            }
        }
        
        public static string Month {
            get {
                return ResourceManager.GetString("Month", resourceCulture);
            }
        }
        
        public static string Monthly {
            get {
                return ResourceManager.GetString("Monthly", resourceCulture);
            }
        }
        
        public static string Months {
            get {
                return ResourceManager.GetString("Months", resourceCulture);
            }
        }
        
        public static string MoveDBToAnotherServer {
            get {
                return ResourceManager.GetString("MoveDBToAnotherServer", resourceCulture);
            }
        }
        
        public static string MsgDatabaseIsCorrupted {
            get {
                return ResourceManager.GetString("MsgDatabaseIsCorrupted", resourceCulture);
            }
        }
        
        public static string MTCheck {
            get {
                return ResourceManager.GetString("MTCheck", resourceCulture);
            }
        }
        
        public static string MTColStList {
            get {
                return ResourceManager.GetString("MTColStList", resourceCulture);
            }
        }
        
        public static string MtCurCost {
            get {
                return ResourceManager.GetString("MtCurCost", resourceCulture);
            }
        }
        
        public static string MTExpenseMethod {
            get {
                return ResourceManager.GetString("MTExpenseMethod", resourceCulture);
            }
        }
        
        public static string MTExpMethods {
            get {
                return ResourceManager.GetString("MTExpMethods", resourceCulture);
            }
        }
        
        public static string MTMoveExportedCount {
            get {
                return ResourceManager.GetString("MTMoveExportedCount", resourceCulture);
            }
        }
        
        public static string MTMoveNotForExport {
            get {
                return ResourceManager.GetString("MTMoveNotForExport", resourceCulture);
            }
        }
        
        public static string MTTAccCaptionUnit {
            get {
                return ResourceManager.GetString("MTTAccCaptionUnit", resourceCulture);
            }
        }
        
        public static string MTTAccSalePrice {
            get {
                return ResourceManager.GetString("MTTAccSalePrice", resourceCulture);
            }
        }
        
        public static string Multilevel {
            get {
                return ResourceManager.GetString("Multilevel", resourceCulture);
            }
        }
        
        public static string MustBeSaveDocBeforePrintECRCheck {
            get {
                return ResourceManager.GetString("MustBeSaveDocBeforePrintECRCheck", resourceCulture);
            }
        }
        
        public static string Name {
            get {
                return ResourceManager.GetString("Name", resourceCulture);
            }
        }
        
        public static string NamedListIsEpmty {
            get {
                return ResourceManager.GetString("NamedListIsEpmty", resourceCulture);
            }
        }
        
        public static string NameFromDirectory {
            get {
                return ResourceManager.GetString("NameFromDirectory", resourceCulture);
            }
        }
        
        public static string NameOfDirectories {
            get {
                return ResourceManager.GetString("NameOfDirectories", resourceCulture);
            }
        }
        
        public static string NewAdd {
            get {
                return ResourceManager.GetString("NewAdd", resourceCulture);
            }
        }
        
        public static string NewCode {
            get {
                return ResourceManager.GetString("NewCode", resourceCulture);
            }
        }
        
        public static string NewCodeEqualToOldCode {
            get {
                return ResourceManager.GetString("NewCodeEqualToOldCode", resourceCulture);
            }
        }
        
        public static string NewDocuments {
            get {
                return ResourceManager.GetString("NewDocuments", resourceCulture);
            }
        }
        
        public static string NewPassword {
            get {
                return ResourceManager.GetString("NewPassword", resourceCulture);
            }
        }
        
        public static string NewPrice {
            get {
                return ResourceManager.GetString("NewPrice", resourceCulture);
            }
        }
        
        public static string News {
            get {
                return ResourceManager.GetString("News", resourceCulture);
            }
        }
        
        public static string NewSpreadSheet {
            get {
                return ResourceManager.GetString("NewSpreadSheet", resourceCulture);
            }
        }
        
        public static string NewValue {
            get {
                return ResourceManager.GetString("NewValue", resourceCulture);
            }
        }
        
        public static string NewWord {
            get {
                return ResourceManager.GetString("NewWord", resourceCulture);
            }
        }
    }
}
