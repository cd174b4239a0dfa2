namespace QuataVik.Core {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    public partial class Resources {
        
        /// <summary>
        /// Each property here reads its text on every access and keeps no copy, so a change of
        /// resourceCulture or of the thread's UI culture shows up on the next read. The key literal
        /// must match the resource entry exactly. Renaming the property does not rename the key.
        /// </summary>
        public static string Publish {
            get {
                // When resourceCulture is null, ResourceManager.GetString resolves against the
                // current thread's UI culture. If the chosen culture has no entry, the lookup
                // falls back through parent cultures to the neutral resources.
                return ResourceManager.GetString("Publish", resourceCulture);
            }
        }
        
        /// <summary>
        /// Published and Publish are separate keys, so a translator may give the state and the
        /// action different wording.
        /// </summary>
        public static string Published {
            get {
                return ResourceManager.GetString("Published", resourceCulture);
            }
        }
        
        /// <summary>
        /// The key text is used as written. An entry added to the resource file under a different
        /// spelling or casing will not be found by this getter.
        /// </summary>
        public static string PublishedInB2B {
            get {
                return ResourceManager.GetString("PublishedInB2B", resourceCulture);
            }
        }
        
        public static string PublishGoods {
            get {
                return ResourceManager.GetString("PublishGoods", resourceCulture);
            }
        }
        
        public static string PublishServices {
            get {
                return ResourceManager.GetString("PublishServices", resourceCulture);
            }
        }
        
        /// <summary>
        /// If no culture, including the neutral one, holds this key, GetString returns null.
        /// Callers that concatenate or format the result then receive null.
        /// </summary>
        public static string PublishToB2B {
            get {
                return ResourceManager.GetString("PublishToB2B", resourceCulture);
            }
        }
        
        public static string PurchaseOrder {
            get {
                return ResourceManager.GetString("PurchaseOrder", resourceCulture);
            }
        }
        
        /// <summary>
        /// The lookup is the same as for PurchaseOrder, but the key differs. Each caption can
        /// therefore be translated on its own.
        /// </summary>
        public static string PurchaseOrderDocsJournal {
            get {
                return ResourceManager.GetString("PurchaseOrderDocsJournal", resourceCulture);
            }
        }
        
        public static string QRCode {
            get {
                return ResourceManager.GetString("QRCode", resourceCulture);
            }
        }
        
        public static string QRPaymentID {
            get {
                return ResourceManager.GetString("QRPaymentID", resourceCulture);
            }
        }
        
        public static string Quantity {
            get {
                return ResourceManager.GetString("Quantity", resourceCulture);
            }
        }
        
        public static string QuantityUnitShort {
            get {
                return ResourceManager.GetString("QuantityUnitShort", resourceCulture);
            }
        }
        
        /// <summary>
        /// The property returns the raw stored text. Any placeholders inside it are filled only by
        /// whoever formats the result.
        /// </summary>
        public static string QuestionWhenCloseWindow {
            get {
                return ResourceManager.GetString("QuestionWhenCloseWindow", resourceCulture);
            }
        }
        
        public static string QuickStartCentre {
            get {
                return ResourceManager.GetString("QuickStartCentre", resourceCulture);
            }
        }
        
        public static string ReadyToInstallUpdate {
            get {
                return ResourceManager.GetString("ReadyToInstallUpdate", resourceCulture);
            }
        }
        
        public static string Reason {
            get {
                return ResourceManager.GetString("Reason", resourceCulture);
            }
        }
        
        public static string Received {
            get {
                return ResourceManager.GetString("Received", resourceCulture);
            }
        }
        
        public static string ReceivedDocs {
            get {
                return ResourceManager.GetString("ReceivedDocs", resourceCulture);
            }
        }
        
        /// <summary>
        /// Descriptions for items received over B2B have one key per document kind: invoices here,
        /// purchase orders below.
        /// </summary>
        public static string ReceivedInvoiceFromB2BDescription {
            get {
                return ResourceManager.GetString("ReceivedInvoiceFromB2BDescription", resourceCulture);
            }
        }
        
        public static string ReceivedInvoicesForPayment {
            get {
                return ResourceManager.GetString("ReceivedInvoicesForPayment", resourceCulture);
            }
        }
        
        public static string ReceivedPOFromB2BDescription {
            get {
                return ResourceManager.GetString("ReceivedPOFromB2BDescription", resourceCulture);
            }
        }
        
        /// <summary>
        /// This message comes from the same lookup as a label. Changing the resource text changes
        /// what the user is told, and no code here changes with it.
        /// </summary>
        public static string ReceivedPOTaxCodeIncorrect {
            get {
                return ResourceManager.GetString("ReceivedPOTaxCodeIncorrect", resourceCulture);
            }
        }
        
        public static string ReceiverBankCode {
            get {
                return ResourceManager.GetString("ReceiverBankCode", resourceCulture);
            }
        }
        
        public static string ReceiverBankName {
            get {
                return ResourceManager.GetString("ReceiverBankName", resourceCulture);
            }
        }
        
        /// <summary>
        /// The key is looked up as written. It is not split or expanded in any way.
        /// </summary>
        public static string ReceiverBut {
            get {
                return ResourceManager.GetString("ReceiverBut", resourceCulture);
            }
        }
        
        public static string ReceiverFullName {
            get {
                return ResourceManager.GetString("ReceiverFullName", resourceCulture);
            }
        }
        
        public static string ReceiverName {
            get {
                return ResourceManager.GetString("ReceiverName", resourceCulture);
            }
        }
        
        public static string ReceiverSettlAcc {
            get {
                return ResourceManager.GetString("ReceiverSettlAcc", resourceCulture);
            }
        }
        
        public static string ReceiverTaxCode {
            get {
                return ResourceManager.GetString("ReceiverTaxCode", resourceCulture);
            }
        }
        
        public static string ReconciliationAccounts {
            get {
                return ResourceManager.GetString("ReconciliationAccounts", resourceCulture);
            }
        }
        
        public static string ReconciliationStatement {
            get {
                return ResourceManager.GetString("ReconciliationStatement", resourceCulture);
            }
        }
        
        public static string ReconciliationStatements {
            get {
                return ResourceManager.GetString("ReconciliationStatements", resourceCulture);
            }
        }
        
        public static string Records {
            get {
                return ResourceManager.GetString("Records", resourceCulture);
            }
        }
        
        /// <summary>
        /// Short key names like this one are kept exactly as they stand. The lookup depends on the
        /// literal, not on what the name might mean.
        /// </summary>
        public static string RecTO {
            get {
                return ResourceManager.GetString("RecTO", resourceCulture);
            }
        }
        
        public static string Refresh {
            get {
                return ResourceManager.GetString("Refresh", resourceCulture);
            }
        }
        
        public static string RefreshAll {
            get {
                return ResourceManager.GetString("RefreshAll", resourceCulture);
            }
        }
        
        public static string RefreshCalcGrid {
            get {
                return ResourceManager.GetString("RefreshCalcGrid", resourceCulture);
            }
        }
        
        public static string RefreshComplectGrid {
            get {
                return ResourceManager.GetString("RefreshComplectGrid", resourceCulture);
            }
        }
        
        public static string Region {
            get {
                return ResourceManager.GetString("Region", resourceCulture);
            }
        }
        
        public static string Regions {
            get {
                return ResourceManager.GetString("Regions", resourceCulture);
            }
        }
        
        public static string RegisterInB2B {
            get {
                return ResourceManager.GetString("RegisterInB2B", resourceCulture);
            }
        }
        
        /// <summary>
        /// This key is spelled as stored in the resources. Correcting the spelling in the literal
        /// alone would make GetString return null in every culture.
        /// </summary>
        public static string RegistredMakeDraft {
            get {
                return ResourceManager.GetString("RegistredMakeDraft", resourceCulture);
            }
        }
        
        /// <summary>
        /// ReIndex and ReindexDatabase differ in more than case. They are two separate entries.
        /// </summary>
        public static string ReIndex {
            get {
                return ResourceManager.GetString("ReIndex", resourceCulture);
            }
        }
        
        public static string ReindexDatabase {
            get {
                return ResourceManager.GetString("ReindexDatabase", resourceCulture);
            }
        }
        
        public static string ReindexingFailed {
            get {
                return ResourceManager.GetString("ReindexingFailed", resourceCulture);
            }
        }
        
        /// <summary>
        /// The literal must keep this spelling for the same reason as RegistredMakeDraft: the
        /// resource entry carries the identical key.
        /// </summary>
        public static string ReindexingSuccesfully {
            get {
                return ResourceManager.GetString("ReindexingSuccesfully", resourceCulture);
            }
        }
        
        public static string Reject {
            get {
                return ResourceManager.GetString("Reject", resourceCulture);
            }
        }
        
        public static string Rejected {
            get {
                return ResourceManager.GetString("Rejected", resourceCulture);
            }
        }
        
        public static string Reload {
            get {
                return ResourceManager.GetString("Reload", resourceCulture);
            }
        }
        
        /// <summary>
        /// The start-of-day and end-of-day texts are separate keys, so their wording can differ per
        /// language.
        /// </summary>
        public static string RemInEndDay {
            get {
                return ResourceManager.GetString("RemInEndDay", resourceCulture);
            }
        }
        
        public static string RemInStartDay {
            get {
                return ResourceManager.GetString("RemInStartDay", resourceCulture);
            }
        }
        
        /// <summary>
        /// The period caption and its begin and end parts are three lookups. Translating one does
        /// not update the others.
        /// </summary>
        public static string RemovalDatePeriod {
            get {
                return ResourceManager.GetString("RemovalDatePeriod", resourceCulture);
            }
        }
        
        public static string RemovalDatePeriodBegin {
            get {
                return ResourceManager.GetString("RemovalDatePeriodBegin", resourceCulture);
            }
        }
        
        public static string RemovalDatePeriodEnd {
            get {
                return ResourceManager.GetString("RemovalDatePeriodEnd", resourceCulture);
            }
        }
        
        public static string RemoveFromB2B {
            get {
                return ResourceManager.GetString("RemoveFromB2B", resourceCulture);
            }
        }
        
        public static string RemoveFromFavorites {
            get {
                return ResourceManager.GetString("RemoveFromFavorites", resourceCulture);
            }
        }
        
        /// <summary>
        /// The Rep-prefixed keys are looked up the same way as all the others. Nothing here groups
        /// them or treats them differently.
        /// </summary>
        public static string RepAvg {
            get {
                return ResourceManager.GetString("RepAvg", resourceCulture);
            }
        }
        
        public static string RepComment {
            get {
                return ResourceManager.GetString("RepComment", resourceCulture);
            }
        }
        
        public static string RepCount {
            get {
                return ResourceManager.GetString("RepCount", resourceCulture);
            }
        }
        
        public static string Report {
            get {
                return ResourceManager.GetString("Report", resourceCulture);
            }
        }
        
        public static string ReportCurr {
            get {
                return ResourceManager.GetString("ReportCurr", resourceCulture);
            }
        }
        
        public static string ReportDetails {
            get {
                return ResourceManager.GetString("ReportDetails", resourceCulture);
            }
        }
        
        public static string ReportExportExcel {
            get {
                return ResourceManager.GetString("ReportExportExcel", resourceCulture);
            }
        }
        
        public static string ReportPeriod {
            get {
                return ResourceManager.GetString("ReportPeriod", resourceCulture);
            }
        }
        
        public static string Reports {
            get {
                return ResourceManager.GetString("Reports", resourceCulture);
            }
        }
        
        public static string ReportsTemplates {
            get {
                return ResourceManager.GetString("ReportsTemplates", resourceCulture);
            }
        }
        
        public static string ReportView {
            get {
                return ResourceManager.GetString("ReportView", resourceCulture);
            }
        }
        
        /// <summary>
        /// Returns only the message text. Nothing in this getter enforces or measures a timeout.
        /// </summary>
        public static string RepQueryTimeOut {
            get {
                return ResourceManager.GetString("RepQueryTimeOut", resourceCulture);
            }
        }
        
        public static string RepSum {
            get {
                return ResourceManager.GetString("RepSum", resourceCulture);
            }
        }
        
        public static string ReregisterAll {
            get {
                return ResourceManager.GetString("ReregisterAll", resourceCulture);
            }
        }
        
        public static string Reset {
            get {
                return ResourceManager.GetString("Reset", resourceCulture);
            }
        }
        
        public static string Resolution {
            get {
                return ResourceManager.GetString("Resolution", resourceCulture);
            }
        }
        
        /// <summary>
        /// The key is used exactly as written. It is not the same entry as ResponsiblePersons.
        /// </summary>
        public static string Respons {
            get {
                return ResourceManager.GetString("Respons", resourceCulture);
            }
        }
        
        public static string ResponsiblePersons {
            get {
                return ResourceManager.GetString("ResponsiblePersons", resourceCulture);
            }
        }
        
        public static string Restore {
            get {
                return ResourceManager.GetString("Restore", resourceCulture);
            }
        }
        
        /// <summary>
        /// Like every getter here, this one only fetches a caption. It performs no restore.
        /// </summary>
        public static string RestoreAccdMasterDB {
            get {
                return ResourceManager.GetString("RestoreAccdMasterDB", resourceCulture);
            }
        }
        
        public static string RestoreConnection {
            get {
                return ResourceManager.GetString("RestoreConnection", resourceCulture);
            }
        }
        
        public static string RestoreError {
            get {
                return ResourceManager.GetString("RestoreError", resourceCulture);
            }
        }
        
        public static string RestoreInfo {
            get {
                return ResourceManager.GetString("RestoreInfo", resourceCulture);
            }
        }
        
        public static string RestoreSuccessful {
            get {
                return ResourceManager.GetString("RestoreSuccessful", resourceCulture);
            }
        }
        
        public static string Restoring {
            get {
                return ResourceManager.GetString("Restoring", resourceCulture);
            }
        }
        
        /// <summary>
        /// The casing of the key is part of its identity in the literal, so it must stay in step
        /// with the resource entry.
        /// </summary>
        public static string RESTServices {
            get {
                return ResourceManager.GetString("RESTServices", resourceCulture);
            }
        }
        
        public static string Revaluation {
            get {
                return ResourceManager.GetString("Revaluation", resourceCulture);
            }
        }
        
        public static string Revaluations {
            get {
                return ResourceManager.GetString("Revaluations", resourceCulture);
            }
        }
        
        public static string RibbonCloseAllWnds {
            get {
                return ResourceManager.GetString("RibbonCloseAllWnds", resourceCulture);
            }
        }
        
        public static string RibbonPageFavorites {
            get {
                return ResourceManager.GetString("RibbonPageFavorites", resourceCulture);
            }
        }
        
        public static string RibbonPageWindows {
            get {
                return ResourceManager.GetString("RibbonPageWindows", resourceCulture);
            }
        }
        
        public static string RibbonRSInvoiceCaption {
            get {
                return ResourceManager.GetString("RibbonRSInvoiceCaption", resourceCulture);
            }
        }
        
        public static string Row {
            get {
                return ResourceManager.GetString("Row", resourceCulture);
            }
        }
        
        /// <summary>
        /// The deleted and edited variants are distinct entries, so each situation can carry its
        /// own wording.
        /// </summary>
        public static string RowChangedWhenDeleted {
            get {
                return ResourceManager.GetString("RowChangedWhenDeleted", resourceCulture);
            }
        }
        
        public static string RowChangedWhenEdited {
            get {
                return ResourceManager.GetString("RowChangedWhenEdited", resourceCulture);
            }
        }
        
        public static string RowCount {
            get {
                return ResourceManager.GetString("RowCount", resourceCulture);
            }
        }
        
        /// <summary>
        /// RowCountInWords and RowCountInWordsEng are two keys. Both go through the same
        /// resourceCulture, so the Eng entry is not forced to English by this code; only its stored
        /// text decides that.
        /// </summary>
        public static string RowCountInWords {
            get {
                return ResourceManager.GetString("RowCountInWords", resourceCulture);
            }
        }
        
        public static string RowCountInWordsEng {
            get {
                return ResourceManager.GetString("RowCountInWordsEng", resourceCulture);
            }
        }
        
        /// <summary>
        /// RowN and RowNumber are different keys. Sharing a prefix implies nothing about their
        /// content.
        /// </summary>
        public static string RowN {
            get {
                return ResourceManager.GetString("RowN", resourceCulture);
            }
        }
        
        public static string RowNumber {
            get {
                return ResourceManager.GetString("RowNumber", resourceCulture);
            }
        }
        
        public static string RowSelection {
            get {
                return ResourceManager.GetString("RowSelection", resourceCulture);
            }
        }
        
        public static string RowsOfDifferentTypesAreSelected {
            get {
                return ResourceManager.GetString("RowsOfDifferentTypesAreSelected", resourceCulture);
            }
        }
        
        /// <summary>
        /// The code-only and code-and-date duplicate messages are separate entries, chosen by the
        /// caller.
        /// </summary>
        public static string RowWithCodeAlreadyExists {
            get {
                return ResourceManager.GetString("RowWithCodeAlreadyExists", resourceCulture);
            }
        }
        
        public static string RowWithCodeAndDateAlreadyExists {
            get {
                return ResourceManager.GetString("RowWithCodeAndDateAlreadyExists", resourceCulture);
            }
        }
        
        public static string RSCorrectInvoice {
            get {
                return ResourceManager.GetString("RSCorrectInvoice", resourceCulture);
            }
        }
        
        public static string RSCreateInvoice {
            get {
                return ResourceManager.GetString("RSCreateInvoice", resourceCulture);
            }
        }
        
        /// <summary>
        /// The key is kept as an opaque literal, and the lookup treats it like any other.
        /// </summary>
        public static string RSGE {
            get {
                return ResourceManager.GetString("RSGE", resourceCulture);
            }
        }
        
        public static string RSGEExportOptions {
            get {
                return ResourceManager.GetString("RSGEExportOptions", resourceCulture);
            }
        }
        
        public static string RSSendInvoice {
            get {
                return ResourceManager.GetString("RSSendInvoice", resourceCulture);
            }
        }
        
        /// <summary>
        /// The Russian-related keys come through resourceCulture like every other text, so their
        /// values may differ per interface language.
        /// </summary>
        public static string Russian {
            get {
                return ResourceManager.GetString("Russian", resourceCulture);
            }
        }
        
        public static string RussianCent {
            get {
                return ResourceManager.GetString("RussianCent", resourceCulture);
            }
        }
        
        public static string RussianRub {
            get {
                return ResourceManager.GetString("RussianRub", resourceCulture);
            }
        }
        
        public static string RussianRubShort {
            get {
                return ResourceManager.GetString("RussianRubShort", resourceCulture);
            }
        }
        
        /// <summary>
        /// The key is used as stored. Its spelling must match the resource entry character for
        /// character.
        /// </summary>
        public static string RvlAMDisntCurrency {
            get {
                return ResourceManager.GetString("RvlAMDisntCurrency", resourceCulture);
            }
        }
        
        public static string SaleDocuments {
            get {
                return ResourceManager.GetString("SaleDocuments", resourceCulture);
            }
        }
        
        public static string Sales {
            get {
                return ResourceManager.GetString("Sales", resourceCulture);
            }
        }
        
        public static string SalesOrder {
            get {
                return ResourceManager.GetString("SalesOrder", resourceCulture);
            }
        }
        
        public static string Save {
            get {
                return ResourceManager.GetString("Save", resourceCulture);
            }
        }
        
        public static string SaveAndClose {
            get {
                return ResourceManager.GetString("SaveAndClose", resourceCulture);
            }
        }
        
        public static string SaveAndContinue {
            get {
                return ResourceManager.GetString("SaveAndContinue", resourceCulture);
            }
        }
        
        public static string SaveAndNew {
            get {
                return ResourceManager.GetString("SaveAndNew", resourceCulture);
            }
        }
        
        public static string SaveAs {
            get {
                return ResourceManager.GetString("SaveAs", resourceCulture);
            }
        }
        
        /// <summary>
        /// Tooltip texts share the same store and lookup as captions. There is no separate source
        /// for them.
        /// </summary>
        public static string SaveValuesTooltip {
            get {
                return ResourceManager.GetString("SaveValuesTooltip", resourceCulture);
            }
        }
        
        public static string ScalePercent {
            get {
                return ResourceManager.GetString("ScalePercent", resourceCulture);
            }
        }
        
        public static string Scan {
            get {
                return ResourceManager.GetString("Scan", resourceCulture);
            }
        }
        
        public static string ScanAndPay {
            get {
                return ResourceManager.GetString("ScanAndPay", resourceCulture);
            }
        }
        
        /// <summary>
        /// Returns only status text. Nothing is searched from here.
        /// </summary>
        public static string SearchingHardwareKey {
            get {
                return ResourceManager.GetString("SearchingHardwareKey", resourceCulture);
            }
        }
        
        public static string SearchOptions {
            get {
                return ResourceManager.GetString("SearchOptions", resourceCulture);
            }
        }
        
        public static string SearchUp {
            get {
                return ResourceManager.GetString("SearchUp", resourceCulture);
            }
        }
        
        public static string SectionShort {
            get {
                return ResourceManager.GetString("SectionShort", resourceCulture);
            }
        }
        
        public static string SelectAll {
            get {
                return ResourceManager.GetString("SelectAll", resourceCulture);
            }
        }
        
        public static string SelectByCondition {
            get {
                return ResourceManager.GetString("SelectByCondition", resourceCulture);
            }
        }
        
        public static string SelectCertificate {
            get {
                return ResourceManager.GetString("SelectCertificate", resourceCulture);
            }
        }
        
        public static string SelectColumn {
            get {
                return ResourceManager.GetString("SelectColumn", resourceCulture);
            }
        }
        
        public static string SelectColumns {
            get {
                return ResourceManager.GetString("SelectColumns", resourceCulture);
            }
        }
        
        public static string SelectedAccDocsNotForExportToXML {
            get {
                return ResourceManager.GetString("SelectedAccDocsNotForExportToXML", resourceCulture);
            }
        }
        
        public static string SelectedDocsNotForSending {
            get {
                return ResourceManager.GetString("SelectedDocsNotForSending", resourceCulture);
            }
        }
        
        /// <summary>
        /// This literal must match the stored key exactly as written, including its spelling.
        /// </summary>
        public static string SelectedInvoiceesNotForExportToXML {
            get {
                return ResourceManager.GetString("SelectedInvoiceesNotForExportToXML", resourceCulture);
            }
        }
        
        public static string SelectedMTMovesNotForExport {
            get {
                return ResourceManager.GetString("SelectedMTMovesNotForExport", resourceCulture);
            }
        }
        
        public static string SelectedPartnersTaxCodesEmpty {
            get {
                return ResourceManager.GetString("SelectedPartnersTaxCodesEmpty", resourceCulture);
            }
        }
        
        /// <summary>
        /// The underscore is part of the key. Removing it from the literal breaks the lookup in
        /// every culture.
        /// </summary>
        public static string SelectedPayOrdsNotForExportToSWIFT_MT103 {
            get {
                return ResourceManager.GetString("SelectedPayOrdsNotForExportToSWIFT_MT103", resourceCulture);
            }
        }
        
        public static string SelectedRows {
            get {
                return ResourceManager.GetString("SelectedRows", resourceCulture);
            }
        }
        
        public static string SelectedRowsMode {
            get {
                return ResourceManager.GetString("SelectedRowsMode", resourceCulture);
            }
        }
        
        public static string SelectingWord {
            get {
                return ResourceManager.GetString("SelectingWord", resourceCulture);
            }
        }
        
        public static string SelectLocalDefaultBackupPath {
            get {
                return ResourceManager.GetString("SelectLocalDefaultBackupPath", resourceCulture);
            }
        }
        
        public static string SelectMarked {
            get {
                return ResourceManager.GetString("SelectMarked", resourceCulture);
            }
        }
        
        public static string SelectMTAndPublishInb2b {
            get {
                return ResourceManager.GetString("SelectMTAndPublishInb2b", resourceCulture);
            }
        }
        
        public static string SelectRow {
            get {
                return ResourceManager.GetString("SelectRow", resourceCulture);
            }
        }
        
        public static string SelectServicesAndPublishInb2b {
            get {
                return ResourceManager.GetString("SelectServicesAndPublishInb2b", resourceCulture);
            }
        }
        
        public static string SelectWord {
            get {
                return ResourceManager.GetString("SelectWord", resourceCulture);
            }
        }
        
        public static string SelfCost {
            get {
                return ResourceManager.GetString("SelfCost", resourceCulture);
            }
        }
        
        public static string SellerScans {
            get {
                return ResourceManager.GetString("SellerScans", resourceCulture);
            }
        }
        
        public static string Send {
            get {
                return ResourceManager.GetString("Send", resourceCulture);
            }
        }
        
        public static string SendByB2B {
            get {
                return ResourceManager.GetString("SendByB2B", resourceCulture);
            }
        }
        
        public static string SendByEmail {
            get {
                return ResourceManager.GetString("SendByEmail", resourceCulture);
            }
        }
        
        public static string SendDataTob2b {
            get {
                return ResourceManager.GetString("SendDataTob2b", resourceCulture);
            }
        }
        
        /// <summary>
        /// The lowercase b2b and this spelling belong to the key. Keep the literal unchanged unless
        /// the resource entry changes with it.
        /// </summary>
        public static string Sendedbyb2b {
            get {
                return ResourceManager.GetString("Sendedbyb2b", resourceCulture);
            }
        }
        
        /// <summary>
        /// The casing here differs from Sendedbyb2b. Each literal follows its own resource entry.
        /// </summary>
        public static string SendedbyEMail {
            get {
                return ResourceManager.GetString("SendedbyEMail", resourceCulture);
            }
        }
        
        /// <summary>
        /// Mail body and subject are separate keys. Editing one in the resources leaves the other
        /// as it was.
        /// </summary>
        public static string SendInvoiceForPayMailBody {
            get {
                return ResourceManager.GetString("SendInvoiceForPayMailBody", resourceCulture);
            }
        }
        
        public static string SendInvoiceForPayMailSubject {
            get {
                return ResourceManager.GetString("SendInvoiceForPayMailSubject", resourceCulture);
            }
        }
        
        public static string SendInvoiceMailBody {
            get {
                return ResourceManager.GetString("SendInvoiceMailBody", resourceCulture);
            }
        }
        
        public static string SendInvoiceMailSubject {
            get {
                return ResourceManager.GetString("SendInvoiceMailSubject", resourceCulture);
            }
        }
        
        public static string SendInvoicePDFMailBody {
            get {
                return ResourceManager.GetString("SendInvoicePDFMailBody", resourceCulture);
            }
        }
        
        public static string SendPurchaseOrderMailBody {
            get {
                return ResourceManager.GetString("SendPurchaseOrderMailBody", resourceCulture);
            }
        }
        
        public static string SendPurchaseOrderMailSubject {
            get {
                return ResourceManager.GetString("SendPurchaseOrderMailSubject", resourceCulture);
            }
        }
        
        public static string SentDocs {
            get {
                return ResourceManager.GetString("SentDocs", resourceCulture);
            }
        }
        
        public static string SentInvoicesForPayment {
            get {
                return ResourceManager.GetString("SentInvoicesForPayment", resourceCulture);
            }
        }
        
        public static string September {
            get {
                return ResourceManager.GetString("September", resourceCulture);
            }
        }
        
        /// <summary>
        /// Underscored names like this one follow the same rule: the underscore is part of the
        /// stored key.
        /// </summary>
        public static string SerialNum_NotAssignReason {
            get {
                return ResourceManager.GetString("SerialNum_NotAssignReason", resourceCulture);
            }
        }
        
        public static string SerialNum_Reason {
            get {
                return ResourceManager.GetString("SerialNum_Reason", resourceCulture);
            }
        }
        
        public static string SerialNumIsNotSame {
            get {
                return ResourceManager.GetString("SerialNumIsNotSame", resourceCulture);
            }
        }
        
        public static string SerialNumMTTaxInvoice {
            get {
                return ResourceManager.GetString("SerialNumMTTaxInvoice", resourceCulture);
            }
        }
        
        public static string SerialNumServiceTaxInv {
            get {
                return ResourceManager.GetString("SerialNumServiceTaxInv", resourceCulture);
            }
        }
        
        public static string Server {
            get {
                return ResourceManager.GetString("Server", resourceCulture);
            }
        }
        
        public static string Servers {
            get {
                return ResourceManager.GetString("Servers", resourceCulture);
            }
        }
        
        public static string Service {
            get {
                return ResourceManager.GetString("Service", resourceCulture);
            }
        }
        
        public static string ServiceCallTimeOut {
            get {
                return ResourceManager.GetString("ServiceCallTimeOut", resourceCulture);
            }
        }
        
        public static string ServiceCallUnexpectedError {
            get {
                return ResourceManager.GetString("ServiceCallUnexpectedError", resourceCulture);
            }
        }
        
        public static string Services {
            get {
                return ResourceManager.GetString("Services", resourceCulture);
            }
        }
        
        /// <summary>
        /// Returns the caption only. The database mode is not changed by reading it.
        /// </summary>
        public static string SetDBMultiUserMode {
            get {
                return ResourceManager.GetString("SetDBMultiUserMode", resourceCulture);
            }
        }
        
        public static string SetDBSingleUserMode {
            get {
                return ResourceManager.GetString("SetDBSingleUserMode", resourceCulture);
            }
        }
        
        public static string SetDefaultOff {
            get {
                return ResourceManager.GetString("SetDefaultOff", resourceCulture);
            }
        }
        
        public static string SetDefaultOn {
            get {
                return ResourceManager.GetString("SetDefaultOn", resourceCulture);
            }
        }
        
        public static string SetDocDraft {
            get {
                return ResourceManager.GetString("SetDocDraft", resourceCulture);
            }
        }
        
        public static string SetDocProcess {
            get {
                return ResourceManager.GetString("SetDocProcess", resourceCulture);
            }
        }
        
        public static string Settings {
            get {
                return ResourceManager.GetString("Settings", resourceCulture);
            }
        }
        
        public static string SettlementAccount {
            get {
                return ResourceManager.GetString("SettlementAccount", resourceCulture);
            }
        }
        
        public static string SettlementAccounts {
            get {
                return ResourceManager.GetString("SettlementAccounts", resourceCulture);
            }
        }
        
        /// <summary>
        /// The B2B and DB variants are distinct entries for the two storage places the names refer
        /// to.
        /// </summary>
        public static string SettlementAccountsStoredInB2B {
            get {
                return ResourceManager.GetString("SettlementAccountsStoredInB2B", resourceCulture);
            }
        }
        
        public static string SettlementAccountsStoredInDB {
            get {
                return ResourceManager.GetString("SettlementAccountsStoredInDB", resourceCulture);
            }
        }
        
        public static string Sex {
            get {
                return ResourceManager.GetString("Sex", resourceCulture);
            }
        }
        
        public static string SexFemale {
            get {
                return ResourceManager.GetString("SexFemale", resourceCulture);
            }
        }
        
        public static string SexMale {
            get {
                return ResourceManager.GetString("SexMale", resourceCulture);
            }
        }
        
        public static string ShippingMethod {
            get {
                return ResourceManager.GetString("ShippingMethod", resourceCulture);
            }
        }
        
        public static string ShowAll {
            get {
                return ResourceManager.GetString("ShowAll", resourceCulture);
            }
        }
        
        public static string ShowASInfo {
            get {
                return ResourceManager.GetString("ShowASInfo", resourceCulture);
            }
        }
        
        /// <summary>
        /// ShowASInfo and ShowAsInfoInPrint differ in case and suffix. They resolve to separate
        /// entries.
        /// </summary>
        public static string ShowAsInfoInPrint {
            get {
                return ResourceManager.GetString("ShowAsInfoInPrint", resourceCulture);
            }
        }
        
        public static string ShowAssemblySourceCode {
            get {
                return ResourceManager.GetString("ShowAssemblySourceCode", resourceCulture);
            }
        }
        
        public static string ShowClosed {
            get {
                return ResourceManager.GetString("ShowClosed", resourceCulture);
            }
        }
        
        public static string ShowColumns {
            get {
                return ResourceManager.GetString("ShowColumns", resourceCulture);
            }
        }
        
        public static string ShowCompanyName {
            get {
                return ResourceManager.GetString("ShowCompanyName", resourceCulture);
            }
        }
        
        public static string ShowDetails {
            get {
                return ResourceManager.GetString("ShowDetails", resourceCulture);
            }
        }
        
        public static string ShowDialog {
            get {
                return ResourceManager.GetString("ShowDialog", resourceCulture);
            }
        }
        
        public static string ShowDocumentLog {
            get {
                return ResourceManager.GetString("ShowDocumentLog", resourceCulture);
            }
        }
        
        public static string ShowEqualRows {
            get {
                return ResourceManager.GetString("ShowEqualRows", resourceCulture);
            }
        }
        
        public static string ShowFilterRow {
            get {
                return ResourceManager.GetString("ShowFilterRow", resourceCulture);
            }
        }
        
        /// <summary>
        /// The digit is part of the key. The lookup does not interpret it.
        /// </summary>
        public static string ShowHeaderIn2Lines {
            get {
                return ResourceManager.GetString("ShowHeaderIn2Lines", resourceCulture);
            }
        }
        
        public static string ShowLinesInPrintForms {
            get {
                return ResourceManager.GetString("ShowLinesInPrintForms", resourceCulture);
            }
        }
        
        public static string ShowNames {
            get {
                return ResourceManager.GetString("ShowNames", resourceCulture);
            }
        }
        
        public static string ShowParties {
            get {
                return ResourceManager.GetString("ShowParties", resourceCulture);
            }
        }
        
        public static string ShowPartners {
            get {
                return ResourceManager.GetString("ShowPartners", resourceCulture);
            }
        }
        
        public static string ShowPartnerTaxCode {
            get {
                return ResourceManager.GetString("ShowPartnerTaxCode", resourceCulture);
            }
        }
        
        public static string ShowPrePaymentChecks {
            get {
                return ResourceManager.GetString("ShowPrePaymentChecks", resourceCulture);
            }
        }
        
        public static string ShowPrintTrackingWindow {
            get {
                return ResourceManager.GetString("ShowPrintTrackingWindow", resourceCulture);
            }
        }
        
        public static string ShowStatisticInfo {
            get {
                return ResourceManager.GetString("ShowStatisticInfo", resourceCulture);
            }
        }
        
        public static string ShowSubTotals {
            get {
                return ResourceManager.GetString("ShowSubTotals", resourceCulture);
            }
        }
        
        public static string ShowZeroRows {
            get {
                return ResourceManager.GetString("ShowZeroRows", resourceCulture);
            }
        }
        
        public static string Signatories {
            get {
                return ResourceManager.GetString("Signatories", resourceCulture);
            }
        }
        
        public static string Signed {
            get {
                return ResourceManager.GetString("Signed", resourceCulture);
            }
        }
        
        public static string SignUsingIdCard {
            get {
                return ResourceManager.GetString("SignUsingIdCard", resourceCulture);
            }
        }
        
        public static string Simple {
            get {
                return ResourceManager.GetString("Simple", resourceCulture);
            }
        }
        
        public static string Size {
            get {
                return ResourceManager.GetString("Size", resourceCulture);
            }
        }
        
        public static string SizeKB {
            get {
                return ResourceManager.GetString("SizeKB", resourceCulture);
            }
        }
        
        public static string SmallChange {
            get {
                return ResourceManager.GetString("SmallChange", resourceCulture);
            }
        }
        
        public static string SOFullName {
            get {
                return ResourceManager.GetString("SOFullName", resourceCulture);
            }
        }
        
        /// <summary>
        /// SortBy1 and SortBy2 are two independent entries, so each can carry its own text.
        /// </summary>
        public static string SortBy1 {
            get {
                return ResourceManager.GetString("SortBy1", resourceCulture);
            }
        }
        
        public static string SortBy2 {
            get {
                return ResourceManager.GetString("SortBy2", resourceCulture);
            }
        }
        
        public static string Sorting {
            get {
                return ResourceManager.GetString("Sorting", resourceCulture);
            }
        }
        
        public static string SOUnit {
            get {
                return ResourceManager.GetString("SOUnit", resourceCulture);
            }
        }
        
        public static string Source {
            get {
                return ResourceManager.GetString("Source", resourceCulture);
            }
        }
        
        public static string SpecialDateHotKeyMsg {
            get {
                return ResourceManager.GetString("SpecialDateHotKeyMsg", resourceCulture);
            }
        }
        
        public static string Specification {
            get {
                return ResourceManager.GetString("Specification", resourceCulture);
            }
        }
        
        public static string SpecifyCorrespondentDocumentAttributes {
            get {
                return ResourceManager.GetString("SpecifyCorrespondentDocumentAttributes", resourceCulture);
            }
        }
        
        public static string Sphere {
            get {
                return ResourceManager.GetString("Sphere", resourceCulture);
            }
        }
        
        public static string Spheres {
            get {
                return ResourceManager.GetString("Spheres", resourceCulture);
            }
        }
        
        public static string SpreadSheet {
            get {
                return ResourceManager.GetString("SpreadSheet", resourceCulture);
            }
        }
        
        public static string SpreadSheetMode {
            get {
                return ResourceManager.GetString("SpreadSheetMode", resourceCulture);
            }
        }
        
        public static string SQLCheckNetworkConfiguration {
            get {
                return ResourceManager.GetString("SQLCheckNetworkConfiguration", resourceCulture);
            }
        }
        
        /// <summary>
        /// The title and Msg variants are looked up separately. A caller showing both needs both
        /// entries present in the fallback chain, or gets null for the missing one.
        /// </summary>
        public static string SqlObjectsVersionError {
            get {
                return ResourceManager.GetString("SqlObjectsVersionError", resourceCulture);
            }
        }
        
        public static string SqlObjectsVersionErrorMsg {
            get {
                return ResourceManager.GetString("SqlObjectsVersionErrorMsg", resourceCulture);
            }
        }
        
        public static string SQLPasswordValidationFailed {
            get {
                return ResourceManager.GetString("SQLPasswordValidationFailed", resourceCulture);
            }
        }
        
        public static string SQLServerAuthentication {
            get {
                return ResourceManager.GetString("SQLServerAuthentication", resourceCulture);
            }
        }
        
        public static string SQLServerCommunicationFail {
            get {
                return ResourceManager.GetString("SQLServerCommunicationFail", resourceCulture);
            }
        }
        
        public static string SQLSpecifiedDatabaseNotFound {
            get {
                return ResourceManager.GetString("SQLSpecifiedDatabaseNotFound", resourceCulture);
            }
        }
        
        public static string SQLSpecifiedSQLServerNotFound {
            get {
                return ResourceManager.GetString("SQLSpecifiedSQLServerNotFound", resourceCulture);
            }
        }
        
        public static string SQLTryAgain {
            get {
                return ResourceManager.GetString("SQLTryAgain", resourceCulture);
            }
        }
        
        /// <summary>
        /// This key is spelled exactly as stored. Changing the literal without the resource entry
        /// makes the getter return null.
        /// </summary>
        public static string Standart {
            get {
                return ResourceManager.GetString("Standart", resourceCulture);
            }
        }
    }
}
