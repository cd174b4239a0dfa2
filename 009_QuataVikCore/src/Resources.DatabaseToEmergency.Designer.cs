namespace QuataVik.Core
{
    using System;
    
    
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    public partial class Resources {
        
        /// <summary>
        ///   Looks up a localized string similar to Database log.
        /// </summary>
        public static string DatabaseLog {
            get {
                return ResourceManager.GetString("DatabaseLog", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Database is not connected.
        /// </summary>
        public static string DatabaseNotConnected {
            get {
                return ResourceManager.GetString("DatabaseNotConnected", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Database path.
        /// </summary>
        public static string DatabasePath {
            get {
                return ResourceManager.GetString("DatabasePath", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Databases.
        /// </summary>
        public static string Databases {
            get {
                return ResourceManager.GetString("Databases", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to System information about database.
        /// </summary>
        public static string DatabaseSystemInfo {
            get {
                return ResourceManager.GetString("DatabaseSystemInfo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to BD data integrity checking.
        /// </summary>
        public static string DataIntegrityChecking {
            get {
                return ResourceManager.GetString("DataIntegrityChecking", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The data item definition {0} has multiple occurrence in file {1}.
        /// </summary>
        public static string DataItemHasMultipleDefinitions {
            get {
                return ResourceManager.GetString("DataItemHasMultipleDefinitions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The data item {0} does not exist..
        /// </summary>
        public static string DataItemNotExists {
            get {
                return ResourceManager.GetString("DataItemNotExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The item {0} is not intended for the user interface..
        /// </summary>
        public static string DataItemNotForUI {
            get {
                return ResourceManager.GetString("DataItemNotForUI", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Data source.
        /// </summary>
        public static string DataSource {
            get {
                return ResourceManager.GetString("DataSource", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Data source name.
        /// </summary>
        public static string DataSourceName {
            get {
                return ResourceManager.GetString("DataSourceName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The data is stored in the cloud database (B2B).
        /// </summary>
        public static string DataStoredInB2B {
            get {
                return ResourceManager.GetString("DataStoredInB2B", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Data is stored in the local database..
        /// </summary>
        public static string DataStoredInDB {
            get {
                return ResourceManager.GetString("DataStoredInDB", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Browsing the data.
        /// </summary>
        public static string DataView {
            get {
                return ResourceManager.GetString("DataView", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Browsing definition of data.
        /// </summary>
        public static string DataViewDefinition {
            get {
                return ResourceManager.GetString("DataViewDefinition", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to {0} view with name &apos;{1}&apos; already exists..
        /// </summary>
        public static string DataViewNameDuplicate {
            get {
                return ResourceManager.GetString("DataViewNameDuplicate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Additional data views.
        /// </summary>
        public static string DataViewsExtensions {
            get {
                return ResourceManager.GetString("DataViewsExtensions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Change date.
        /// </summary>
        public static string DateChanged {
            get {
                return ResourceManager.GetString("DateChanged", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Date in words.
        /// </summary>
        public static string DateInWords {
            get {
                return ResourceManager.GetString("DateInWords", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Birthdate.
        /// </summary>
        public static string DateOfBirth {
            get {
                return ResourceManager.GetString("DateOfBirth", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Period.
        /// </summary>
        public static string DatePeriod {
            get {
                return ResourceManager.GetString("DatePeriod", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Begin period.
        /// </summary>
        public static string DatePeriodBegin {
            get {
                return ResourceManager.GetString("DatePeriodBegin", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Ending period.
        /// </summary>
        public static string DatePeriodEnd {
            get {
                return ResourceManager.GetString("DatePeriodEnd", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Dates.
        /// </summary>
        public static string Dates {
            get {
                return ResourceManager.GetString("Dates", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Date.
        /// </summary>
        public static string DateShort {
            get {
                return ResourceManager.GetString("DateShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Date in words.
        /// </summary>
        public static string DateWord {
            get {
                return ResourceManager.GetString("DateWord", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Day.
        /// </summary>
        public static string Day {
            get {
                return ResourceManager.GetString("Day", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Day.
        /// </summary>
        public static string Dayly {
            get {
                return ResourceManager.GetString("Dayly", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Mo.
        /// </summary>
        public static string DayOfWeekShortString1 {
            get {
                return ResourceManager.GetString("DayOfWeekShortString1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Tu.
        /// </summary>
        public static string DayOfWeekShortString2 {
            get {
                return ResourceManager.GetString("DayOfWeekShortString2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to We.
        /// </summary>
        public static string DayOfWeekShortString3 {
            get {
                return ResourceManager.GetString("DayOfWeekShortString3", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Th.
        /// </summary>
        public static string DayOfWeekShortString4 {
            get {
                return ResourceManager.GetString("DayOfWeekShortString4", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Fr.
        /// </summary>
        public static string DayOfWeekShortString5 {
            get {
                return ResourceManager.GetString("DayOfWeekShortString5", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Sa.
        /// </summary>
        public static string DayOfWeekShortString6 {
            get {
                return ResourceManager.GetString("DayOfWeekShortString6", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Su.
        /// </summary>
        public static string DayOfWeekShortString7 {
            get {
                return ResourceManager.GetString("DayOfWeekShortString7", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Monday.
        /// </summary>
        public static string DayOfWeekString1 {
            get {
                return ResourceManager.GetString("DayOfWeekString1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Tuesday.
        /// </summary>
        public static string DayOfWeekString2 {
            get {
                return ResourceManager.GetString("DayOfWeekString2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Wednesday.
        /// </summary>
        public static string DayOfWeekString3 {
            get {
                return ResourceManager.GetString("DayOfWeekString3", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Thursday.
        /// </summary>
        public static string DayOfWeekString4 {
            get {
                return ResourceManager.GetString("DayOfWeekString4", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Friday.
        /// </summary>
        public static string DayOfWeekString5 {
            get {
                return ResourceManager.GetString("DayOfWeekString5", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Saturday.
        /// </summary>
        public static string DayOfWeekString6 {
            get {
                return ResourceManager.GetString("DayOfWeekString6", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Sunday.
        /// </summary>
        public static string DayOfWeekString7 {
            get {
                return ResourceManager.GetString("DayOfWeekString7", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Day serial number {0} is already set for document {1}..
        /// </summary>
        public static string DayOrderNumberAssignedAnotherDocument {
            get {
                return ResourceManager.GetString("DayOrderNumberAssignedAnotherDocument", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Daily number.
        /// </summary>
        public static string DayOrderNumberChanged {
            get {
                return ResourceManager.GetString("DayOrderNumberChanged", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Days.
        /// </summary>
        public static string Days {
            get {
                return ResourceManager.GetString("Days", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Days of week.
        /// </summary>
        public static string DaysOfWeek {
            get {
                return ResourceManager.GetString("DaysOfWeek", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Relations of account &apos;{0}&apos; for resource and analytical subconto.
        /// </summary>
        public static string DbCrRems {
            get {
                return ResourceManager.GetString("DbCrRems", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Current data will be removed..
        /// </summary>
        public static string DBCurDataRemove {
            get {
                return ResourceManager.GetString("DBCurDataRemove", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to database is being updated.
        /// </summary>
        public static string DBIsBeingUpgraded {
            get {
                return ResourceManager.GetString("DBIsBeingUpgraded", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Login in this database is not allowed!
        ///Please contact system administrator!.
        /// </summary>
        public static string DBLoginNotAllowed {
            get {
                return ResourceManager.GetString("DBLoginNotAllowed", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to database not exists.
        /// </summary>
        public static string DbNotExists {
            get {
                return ResourceManager.GetString("DbNotExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to This DB participate in ETL and the structure is automatically updated, you cannot use UI.
        /// </summary>
        public static string DBParticipateInETL {
            get {
                return ResourceManager.GetString("DBParticipateInETL", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to DB remarks.
        /// </summary>
        public static string DBRem {
            get {
                return ResourceManager.GetString("DBRem", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to DB version.
        /// </summary>
        public static string DBVersion {
            get {
                return ResourceManager.GetString("DBVersion", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Version of database is older then program version.
        ///Database version will be updated!.
        /// </summary>
        public static string DBVersOlderThenExeVers {
            get {
                return ResourceManager.GetString("DBVersOlderThenExeVers", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Debit.
        /// </summary>
        public static string Debit {
            get {
                return ResourceManager.GetString("Debit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Relations to the beginning of debitors for resource and analytical subconto.
        /// </summary>
        public static string DebitorRems {
            get {
                return ResourceManager.GetString("DebitorRems", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to December.
        /// </summary>
        public static string December {
            get {
                return ResourceManager.GetString("December", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Formulas decoding.
        /// </summary>
        public static string DecodeFormulas {
            get {
                return ResourceManager.GetString("DecodeFormulas", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Decoding of formulas.
        /// </summary>
        public static string DecodeTitle {
            get {
                return ResourceManager.GetString("DecodeTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Decoding error!!!.
        /// </summary>
        public static string DecodingError {
            get {
                return ResourceManager.GetString("DecodingError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Decoding of roolbooks completed successfully..
        /// </summary>
        public static string DecodingOK {
            get {
                return ResourceManager.GetString("DecodingOK", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Relations of analytical subconto for resource and analytical subconto.
        /// </summary>
        public static string DeedsAndRems {
            get {
                return ResourceManager.GetString("DeedsAndRems", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to List of statements which the account is causing.
        /// </summary>
        public static string DeedsList {
            get {
                return ResourceManager.GetString("DeedsList", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Default.
        /// </summary>
        public static string DefaultCashDeskCaption {
            get {
                return ResourceManager.GetString("DefaultCashDeskCaption", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Default view for document portray.
        /// </summary>
        public static string DefaultForBaseView {
            get {
                return ResourceManager.GetString("DefaultForBaseView", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Default values.
        /// </summary>
        public static string DefaultValues {
            get {
                return ResourceManager.GetString("DefaultValues", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Deficit quantity.
        /// </summary>
        public static string DeficitQty {
            get {
                return ResourceManager.GetString("DeficitQty", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Deficit amount.
        /// </summary>
        public static string DeficitSumm {
            get {
                return ResourceManager.GetString("DeficitSumm", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Deficit in value.
        /// </summary>
        public static string DeficitValue {
            get {
                return ResourceManager.GetString("DeficitValue", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Degree of lookup.
        /// </summary>
        public static string DegreeOfRound {
            get {
                return ResourceManager.GetString("DegreeOfRound", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delete.
        /// </summary>
        public static string Delete {
            get {
                return ResourceManager.GetString("Delete", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delete all rows.
        /// </summary>
        public static string DeleteAllRows {
            get {
                return ResourceManager.GetString("DeleteAllRows", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delete archieve.
        /// </summary>
        public static string DeleteAttachmentFile {
            get {
                return ResourceManager.GetString("DeleteAttachmentFile", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Deleted.
        /// </summary>
        public static string Deleted {
            get {
                return ResourceManager.GetString("Deleted", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Deleted documents journal.
        /// </summary>
        public static string DeletedDocumentsJournal {
            get {
                return ResourceManager.GetString("DeletedDocumentsJournal", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Deleted.
        /// </summary>
        public static string DeletedState {
            get {
                return ResourceManager.GetString("DeletedState", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delete incorrect symbols.
        /// </summary>
        public static string DeleteIncorrectSymbols {
            get {
                return ResourceManager.GetString("DeleteIncorrectSymbols", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delete incorrect symbols from table {0}.
        /// </summary>
        public static string DeleteIncorrectSymbolsFromTable {
            get {
                return ResourceManager.GetString("DeleteIncorrectSymbolsFromTable", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delete selected.
        /// </summary>
        public static string DeleteSelected {
            get {
                return ResourceManager.GetString("DeleteSelected", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delivery.
        /// </summary>
        public static string Delivery {
            get {
                return ResourceManager.GetString("Delivery", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delivery date.
        /// </summary>
        public static string DeliveryDate {
            get {
                return ResourceManager.GetString("DeliveryDate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Demand requirement.
        /// </summary>
        public static string Demand {
            get {
                return ResourceManager.GetString("Demand", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Demo version.
        /// </summary>
        public static string DemoVersion {
            get {
                return ResourceManager.GetString("DemoVersion", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Descending.
        /// </summary>
        public static string Descending {
            get {
                return ResourceManager.GetString("Descending", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Description.
        /// </summary>
        public static string Description {
            get {
                return ResourceManager.GetString("Description", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to To remove from the list.
        /// </summary>
        public static string Deselect {
            get {
                return ResourceManager.GetString("Deselect", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Details.
        /// </summary>
        public static string Details {
            get {
                return ResourceManager.GetString("Details", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Kind of diagram.
        /// </summary>
        public static string DiagramKind {
            get {
                return ResourceManager.GetString("DiagramKind", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Different program and Database versions..
        /// </summary>
        public static string DifferentProgramAndDBVersions {
            get {
                return ResourceManager.GetString("DifferentProgramAndDBVersions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Directories.
        /// </summary>
        public static string Directories {
            get {
                return ResourceManager.GetString("Directories", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Database history of directories.
        /// </summary>
        public static string DirectoryItemLogCaption {
            get {
                return ResourceManager.GetString("DirectoryItemLogCaption", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Unavailable.
        /// </summary>
        public static string Disable {
            get {
                return ResourceManager.GetString("Disable", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Disconnect.
        /// </summary>
        public static string Disconnect {
            get {
                return ResourceManager.GetString("Disconnect", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Disconnected.
        /// </summary>
        public static string Disconnected {
            get {
                return ResourceManager.GetString("Disconnected", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Disconnect from Dropbox.
        /// </summary>
        public static string DisConnectFromDropbox {
            get {
                return ResourceManager.GetString("DisConnectFromDropbox", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Disconnecting...
        /// </summary>
        public static string Disconnecting {
            get {
                return ResourceManager.GetString("Disconnecting", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Calculated discount.
        /// </summary>
        public static string DiscountCalculated {
            get {
                return ResourceManager.GetString("DiscountCalculated", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Discounted price.
        /// </summary>
        public static string DiscountedPrice {
            get {
                return ResourceManager.GetString("DiscountedPrice", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Selected discount %.
        /// </summary>
        public static string DiscountPercent {
            get {
                return ResourceManager.GetString("DiscountPercent", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Distribution base.
        /// </summary>
        public static string DistributionBase {
            get {
                return ResourceManager.GetString("DistributionBase", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Distribution bases.
        /// </summary>
        public static string DistributionBases {
            get {
                return ResourceManager.GetString("DistributionBases", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Custom Windows UI implementation is not yet implemented.
        /// </summary>
        public static string DlgExtTabbedUINotImplemented {
            get {
                return ResourceManager.GetString("DlgExtTabbedUINotImplemented", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to BCo.
        /// </summary>
        public static string DocCashInShort {
            get {
                return ResourceManager.GetString("DocCashInShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to CO.
        /// </summary>
        public static string DocCashOutShort {
            get {
                return ResourceManager.GetString("DocCashOutShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document changed.
        /// </summary>
        public static string DocChanged {
            get {
                return ResourceManager.GetString("DocChanged", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Note.
        /// </summary>
        public static string DocComment {
            get {
                return ResourceManager.GetString("DocComment", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Are you sure want to save the document for the date of the present time?.
        /// </summary>
        public static string DocDateNotCurrent {
            get {
                return ResourceManager.GetString("DocDateNotCurrent", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Date.
        /// </summary>
        public static string DocDateShort {
            get {
                return ResourceManager.GetString("DocDateShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Quick editing grid rows.
        /// </summary>
        public static string DocExtensionsGroupEdit {
            get {
                return ResourceManager.GetString("DocExtensionsGroupEdit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Warning! Document was created using data of the web store and should be edited only there..
        /// </summary>
        public static string DocHasBeenCreated {
            get {
                return ResourceManager.GetString("DocHasBeenCreated", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Imported.
        /// </summary>
        public static string DocImported {
            get {
                return ResourceManager.GetString("DocImported", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Invoice (retail).
        /// </summary>
        public static string DocInvoiceRetail {
            get {
                return ResourceManager.GetString("DocInvoiceRetail", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to ITnF_retail.
        /// </summary>
        public static string DocInvoiceRetailShort {
            get {
                return ResourceManager.GetString("DocInvoiceRetailShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to ITnF.
        /// </summary>
        public static string DocInvoiceShort {
            get {
                return ResourceManager.GetString("DocInvoiceShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to It is impossible to modify the document as it is marked for deletion.
        ///To modify and use this document you need to select it in the documents magazine, and in a context menu to select the option &quot;Undo user sign of deletion&quot;..
        /// </summary>
        public static string DocIsDeleted {
            get {
                return ResourceManager.GetString("DocIsDeleted", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Move to the bottom.
        /// </summary>
        public static string DockToBottom {
            get {
                return ResourceManager.GetString("DockToBottom", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Move to the right.
        /// </summary>
        public static string DockToRight {
            get {
                return ResourceManager.GetString("DockToRight", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Cost/production order.
        /// </summary>
        public static string DocMTExpense {
            get {
                return ResourceManager.GetString("DocMTExpense", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to COrd..
        /// </summary>
        public static string DocMTExpenseShort {
            get {
                return ResourceManager.GetString("DocMTExpenseShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Receipt for production.
        /// </summary>
        public static string DocMTIncome {
            get {
                return ResourceManager.GetString("DocMTIncome", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Rec..
        /// </summary>
        public static string DocMTIncomeShort {
            get {
                return ResourceManager.GetString("DocMTIncomeShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Overhead expenses.
        /// </summary>
        public static string DocMTOverheadExpenses {
            get {
                return ResourceManager.GetString("DocMTOverheadExpenses", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to OvEx..
        /// </summary>
        public static string DocMTOverheadExpShort {
            get {
                return ResourceManager.GetString("DocMTOverheadExpShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Production order.
        /// </summary>
        public static string DocMTPurchaseOrder {
            get {
                return ResourceManager.GetString("DocMTPurchaseOrder", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Following receipts doc. numbers are available for that business day {0} and for that storehouse {1}.
        /// </summary>
        public static string DocNextCashInNumbers {
            get {
                return ResourceManager.GetString("DocNextCashInNumbers", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Following doc. numbers are available for that business day {0} and for that storehouse {1}.
        /// </summary>
        public static string DocNextCashOutNumbers {
            get {
                return ResourceManager.GetString("DocNextCashOutNumbers", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Following doc. numbers are available for that business day {0} and for that storehouse {1}.
        /// </summary>
        public static string DocNextNumbers {
            get {
                return ResourceManager.GetString("DocNextNumbers", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The document is not subject to the dispatch through Internet.
        ///Read about how the documents get sent, located in UI at User guide > Installation and service > Documents Tracking via Internet...
        /// </summary>
        public static string DocNotForSending {
            get {
                return ResourceManager.GetString("DocNotForSending", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Number.
        /// </summary>
        public static string DocNumber {
            get {
                return ResourceManager.GetString("DocNumber", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Doc. #.
        /// </summary>
        public static string DocNumberShort {
            get {
                return ResourceManager.GetString("DocNumberShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Documentt options.
        /// </summary>
        public static string DocOptions {
            get {
                return ResourceManager.GetString("DocOptions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to CO. #.
        /// </summary>
        public static string DocPayOrdShort {
            get {
                return ResourceManager.GetString("DocPayOrdShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to There are documents with different numbers in the daily numbering of doc.s..
        /// </summary>
        public static string DocsOrderNumberNotUnique {
            get {
                return ResourceManager.GetString("DocsOrderNumberNotUnique", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document.
        /// </summary>
        public static string Document {
            get {
                return ResourceManager.GetString("Document", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document(s) already exported to the bank.
        /// </summary>
        public static string DocumentAlreadyExprotedToBank {
            get {
                return ResourceManager.GetString("DocumentAlreadyExprotedToBank", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document has already been sent ..
        /// </summary>
        public static string DocumentAlreadySentToB2B {
            get {
                return ResourceManager.GetString("DocumentAlreadySentToB2B", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to On document basis.
        /// </summary>
        public static string DocumentBased {
            get {
                return ResourceManager.GetString("DocumentBased", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document grid mode.
        /// </summary>
        public static string DocumentGridMode {
            get {
                return ResourceManager.GetString("DocumentGridMode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to In dialog.
        /// </summary>
        public static string DocumentGridModeDialog {
            get {
                return ResourceManager.GetString("DocumentGridModeDialog", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to In row.
        /// </summary>
        public static string DocumentGridModeRow {
            get {
                return ResourceManager.GetString("DocumentGridModeRow", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document ISN.
        /// </summary>
        public static string DocumentISN {
            get {
                return ResourceManager.GetString("DocumentISN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Doc.with ISN {0} doesn&apos;t exist in the DB.
        ///Do you want to create new doc.?.
        /// </summary>
        public static string DocumentISNNotExist {
            get {
                return ResourceManager.GetString("DocumentISNNotExist", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Database document log.
        /// </summary>
        public static string DocumentLogCaption {
            get {
                return ResourceManager.GetString("DocumentLogCaption", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Documents.
        /// </summary>
        public static string Documents {
            get {
                return ResourceManager.GetString("Documents", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document extensions.
        /// </summary>
        public static string DocumentsExtensions {
            get {
                return ResourceManager.GetString("DocumentsExtensions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Documents import mode.
        /// </summary>
        public static string DocumentsImportMode {
            get {
                return ResourceManager.GetString("DocumentsImportMode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Invoice total.
        /// </summary>
        public static string DocumentsInvoiceItogo {
            get {
                return ResourceManager.GetString("DocumentsInvoiceItogo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Invoice VAT.
        /// </summary>
        public static string DocumentsInvoiceVAT {
            get {
                return ResourceManager.GetString("DocumentsInvoiceVAT", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Documents magazine.
        /// </summary>
        public static string DocumentsJournal {
            get {
                return ResourceManager.GetString("DocumentsJournal", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Documents history.
        /// </summary>
        public static string DocumentsLog {
            get {
                return ResourceManager.GetString("DocumentsLog", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Documents numbers.
        /// </summary>
        public static string DocumentsNumbers {
            get {
                return ResourceManager.GetString("DocumentsNumbers", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document status.
        /// </summary>
        public static string DocumentState {
            get {
                return ResourceManager.GetString("DocumentState", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document statuses.
        /// </summary>
        public static string DocumentStates {
            get {
                return ResourceManager.GetString("DocumentStates", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Total.
        /// </summary>
        public static string DocumentsTotalLabel {
            get {
                return ResourceManager.GetString("DocumentsTotalLabel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to A document to be modified has the following serial number {0}..
        /// </summary>
        public static string DocumentThatDayOrderNumberToBeChanged {
            get {
                return ResourceManager.GetString("DocumentThatDayOrderNumberToBeChanged", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document type.
        /// </summary>
        public static string DocumentType {
            get {
                return ResourceManager.GetString("DocumentType", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document types.
        /// </summary>
        public static string DocumentTypes {
            get {
                return ResourceManager.GetString("DocumentTypes", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Doc.with ISN {0} already exists in the DB and {1}..
        /// </summary>
        public static string DocumentWithISNExists {
            get {
                return ResourceManager.GetString("DocumentWithISNExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document has already following serial number {0}..
        /// </summary>
        public static string DocumentWithNextDayOrderNumber {
            get {
                return ResourceManager.GetString("DocumentWithNextDayOrderNumber", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Document has already preceding serial number {0}..
        /// </summary>
        public static string DocumentWithPreviousDayOrderNumber {
            get {
                return ResourceManager.GetString("DocumentWithPreviousDayOrderNumber", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The deficit doesn&apos;t exist.
        /// </summary>
        public static string DoesntExistDificit {
            get {
                return ResourceManager.GetString("DoesntExistDificit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Do not display night.
        /// </summary>
        public static string DontShowNextTime {
            get {
                return ResourceManager.GetString("DontShowNextTime", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Don&apos;t show once more.
        /// </summary>
        public static string DontShowNextTimeThisWindow {
            get {
                return ResourceManager.GetString("DontShowNextTimeThisWindow", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Point in the calculation.
        /// </summary>
        public static string DotPicInfoMessage {
            get {
                return ResourceManager.GetString("DotPicInfoMessage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Below.
        /// </summary>
        public static string Down {
            get {
                return ResourceManager.GetString("Down", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Download.
        /// </summary>
        public static string Download {
            get {
                return ResourceManager.GetString("Download", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The file downloaded successfully.
        /// </summary>
        public static string Downloaded {
            get {
                return ResourceManager.GetString("Downloaded", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Download error.
        /// </summary>
        public static string DownloadError {
            get {
                return ResourceManager.GetString("DownloadError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Downloading...
        /// </summary>
        public static string DownloadingLicense {
            get {
                return ResourceManager.GetString("DownloadingLicense", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Draft.
        /// </summary>
        public static string Draft {
            get {
                return ResourceManager.GetString("Draft", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Draft or processed.
        /// </summary>
        public static string DraftOrProcessed {
            get {
                return ResourceManager.GetString("DraftOrProcessed", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Dropboc user.
        /// </summary>
        public static string DropboxUser {
            get {
                return ResourceManager.GetString("DropboxUser", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Downlist.
        /// </summary>
        public static string DropDown {
            get {
                return ResourceManager.GetString("DropDown", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Jan.
        /// </summary>
        public static string DtocShortString01 {
            get {
                return ResourceManager.GetString("DtocShortString01", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Feb.
        /// </summary>
        public static string DtocShortString02 {
            get {
                return ResourceManager.GetString("DtocShortString02", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Mar.
        /// </summary>
        public static string DtocShortString03 {
            get {
                return ResourceManager.GetString("DtocShortString03", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Apr.
        /// </summary>
        public static string DtocShortString04 {
            get {
                return ResourceManager.GetString("DtocShortString04", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to May.
        /// </summary>
        public static string DtocShortString05 {
            get {
                return ResourceManager.GetString("DtocShortString05", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to June.
        /// </summary>
        public static string DtocShortString06 {
            get {
                return ResourceManager.GetString("DtocShortString06", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Jul.
        /// </summary>
        public static string DtocShortString07 {
            get {
                return ResourceManager.GetString("DtocShortString07", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Aug.
        /// </summary>
        public static string DtocShortString08 {
            get {
                return ResourceManager.GetString("DtocShortString08", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Sep.
        /// </summary>
        public static string DtocShortString09 {
            get {
                return ResourceManager.GetString("DtocShortString09", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Oct.
        /// </summary>
        public static string DtocShortString10 {
            get {
                return ResourceManager.GetString("DtocShortString10", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Nov.
        /// </summary>
        public static string DtocShortString11 {
            get {
                return ResourceManager.GetString("DtocShortString11", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Dec.
        /// </summary>
        public static string DtocShortString12 {
            get {
                return ResourceManager.GetString("DtocShortString12", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Year.
        /// </summary>
        public static string DtocShortYear {
            get {
                return ResourceManager.GetString("DtocShortYear", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to January.
        /// </summary>
        public static string DtocString01 {
            get {
                return ResourceManager.GetString("DtocString01", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to February.
        /// </summary>
        public static string DtocString02 {
            get {
                return ResourceManager.GetString("DtocString02", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to March.
        /// </summary>
        public static string DtocString03 {
            get {
                return ResourceManager.GetString("DtocString03", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to April.
        /// </summary>
        public static string DtocString04 {
            get {
                return ResourceManager.GetString("DtocString04", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to May.
        /// </summary>
        public static string DtocString05 {
            get {
                return ResourceManager.GetString("DtocString05", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to June.
        /// </summary>
        public static string DtocString06 {
            get {
                return ResourceManager.GetString("DtocString06", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to July.
        /// </summary>
        public static string DtocString07 {
            get {
                return ResourceManager.GetString("DtocString07", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to August.
        /// </summary>
        public static string DtocString08 {
            get {
                return ResourceManager.GetString("DtocString08", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to September.
        /// </summary>
        public static string DtocString09 {
            get {
                return ResourceManager.GetString("DtocString09", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to October.
        /// </summary>
        public static string DtocString10 {
            get {
                return ResourceManager.GetString("DtocString10", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to November.
        /// </summary>
        public static string DtocString11 {
            get {
                return ResourceManager.GetString("DtocString11", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to December.
        /// </summary>
        public static string DtocString12 {
            get {
                return ResourceManager.GetString("DtocString12", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to In the service is already registered a person with the ID {0} and passport issued by {1} in date {2}..
        /// </summary>
        public static string DublicatePassportNum {
            get {
                return ResourceManager.GetString("DublicatePassportNum", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Personal code {0} has been already associated with the identification details {1} issued by {2} in date {3}..
        /// </summary>
        public static string DublicateTaxCode {
            get {
                return ResourceManager.GetString("DublicateTaxCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to You have earlier received for posting the assessed VAT, Internal reg.#: {0} - {1} that does not correspond to the information of current assessed VAT..
        /// </summary>
        public static string DuplicateReceivedTaxInv {
            get {
                return ResourceManager.GetString("DuplicateReceivedTaxInv", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Dynamically calculated values.
        /// </summary>
        public static string DynamicValuesCalculated {
            get {
                return ResourceManager.GetString("DynamicValuesCalculated", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to E-Pay.
        /// </summary>
        public static string EasyPay {
            get {
                return ResourceManager.GetString("EasyPay", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Eco tax rate.
        /// </summary>
        public static string EcoFeeRate {
            get {
                return ResourceManager.GetString("EcoFeeRate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to FPN.
        /// </summary>
        public static string ECR {
            get {
                return ResourceManager.GetString("ECR", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to ECR.
        /// </summary>
        public static string ECRC {
            get {
                return ResourceManager.GetString("ECRC", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Fiscal check.
        /// </summary>
        public static string ECRCheck {
            get {
                return ResourceManager.GetString("ECRCheck", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to FC #.
        /// </summary>
        public static string ECRCheckNum {
            get {
                return ResourceManager.GetString("ECRCheckNum", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Fiscal check parameters.
        /// </summary>
        public static string ECRCheckOptions {
            get {
                return ResourceManager.GetString("ECRCheckOptions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Fiscal checks magazine.
        /// </summary>
        public static string ECRChecksJournal {
            get {
                return ResourceManager.GetString("ECRChecksJournal", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Fiscal printer register number.
        /// </summary>
        public static string ECRCrn {
            get {
                return ResourceManager.GetString("ECRCrn", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to ΦΠ error.
        /// </summary>
        public static string ECRError {
            get {
                return ResourceManager.GetString("ECRError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Initialization of fiscal printer device has not been succeeded..
        /// </summary>
        public static string ECRInitFailed {
            get {
                return ResourceManager.GetString("ECRInitFailed", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Fis. printer operator.
        /// </summary>
        public static string ECROperator {
            get {
                return ResourceManager.GetString("ECROperator", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Operator password in fiscal printer.
        /// </summary>
        public static string ECROperatorPassword {
            get {
                return ResourceManager.GetString("ECROperatorPassword", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Prints the duplicate only of the last fiscal check?.
        /// </summary>
        public static string ECRPrintLastCheckDuplicate {
            get {
                return ResourceManager.GetString("ECRPrintLastCheckDuplicate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Fiscal printing mode.
        /// </summary>
        public static string ECRPrintMode {
            get {
                return ResourceManager.GetString("ECRPrintMode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Fiscal printing modes.
        /// </summary>
        public static string ECRPrintModes {
            get {
                return ResourceManager.GetString("ECRPrintModes", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Return fiscal check.
        /// </summary>
        public static string ECRReturnCheck {
            get {
                return ResourceManager.GetString("ECRReturnCheck", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit.
        /// </summary>
        public static string Edit {
            get {
                return ResourceManager.GetString("Edit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit the appear rights list.
        /// </summary>
        public static string EditAccessMenuList {
            get {
                return ResourceManager.GetString("EditAccessMenuList", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit participant information.
        /// </summary>
        public static string EditActorInfoCombine {
            get {
                return ResourceManager.GetString("EditActorInfoCombine", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit file.
        /// </summary>
        public static string EditAttachmentFile {
            get {
                return ResourceManager.GetString("EditAttachmentFile", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit.
        /// </summary>
        public static string EditCodeOfDirectories {
            get {
                return ResourceManager.GetString("EditCodeOfDirectories", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edited.
        /// </summary>
        public static string Edited {
            get {
                return ResourceManager.GetString("Edited", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Editing of database items&apos; codes.
        /// </summary>
        public static string EditedCodeOfDirectories {
            get {
                return ResourceManager.GetString("EditedCodeOfDirectories", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit print templates.
        /// </summary>
        public static string EditPrintTemplate {
            get {
                return ResourceManager.GetString("EditPrintTemplate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Replace goods code.
        /// </summary>
        public static string EditpublishedGoods {
            get {
                return ResourceManager.GetString("EditpublishedGoods", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit selected.
        /// </summary>
        public static string EditSelected {
            get {
                return ResourceManager.GetString("EditSelected", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit users rights.
        /// </summary>
        public static string EditUserAccessOper {
            get {
                return ResourceManager.GetString("EditUserAccessOper", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit users rights in data view.
        /// </summary>
        public static string EditUserAccessView {
            get {
                return ResourceManager.GetString("EditUserAccessView", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Edit data view description.
        /// </summary>
        public static string EditViewSetting {
            get {
                return ResourceManager.GetString("EditViewSetting", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to E-Invoicing.
        /// </summary>
        public static string EInvoicing {
            get {
                return ResourceManager.GetString("EInvoicing", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Doc.with code {0} doesn&apos;t exists in the data base!.
        /// </summary>
        public static string ElemWithCodeNotExists {
            get {
                return ResourceManager.GetString("ElemWithCodeNotExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Doc. with GUID {0} doesn&apos;t exists in the data base!.
        /// </summary>
        public static string ElemWithGUIDNotExists {
            get {
                return ResourceManager.GetString("ElemWithGUIDNotExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Doc.with ISN {0} is already exists in the data base!.
        /// </summary>
        public static string ElemWithISNAlreadyExists {
            get {
                return ResourceManager.GetString("ElemWithISNAlreadyExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Doc.with ISN {0} doesn&apos;t exist in the data base!.
        /// </summary>
        public static string ElemWithISNNotExists {
            get {
                return ResourceManager.GetString("ElemWithISNNotExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Doc. with number {0} doesn&apos;t exist in the data base!.
        /// </summary>
        public static string ElemWithNumNotExists {
            get {
                return ResourceManager.GetString("ElemWithNumNotExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to online fiscal cash register.
        /// </summary>
        public static string ElSupportSystem {
            get {
                return ResourceManager.GetString("ElSupportSystem", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to online fiscal cash registers.
        /// </summary>
        public static string ElSupportSystems {
            get {
                return ResourceManager.GetString("ElSupportSystems", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to E-mail.
        /// </summary>
        public static string Email {
            get {
                return ResourceManager.GetString("Email", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to E-Mail.
        /// </summary>
        public static string EMailShort {
            get {
                return ResourceManager.GetString("EMailShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Emergency mode.
        /// </summary>
        public static string EmergencyMode {
            get {
                return ResourceManager.GetString("EmergencyMode", resourceCulture);
            }
        }
    }
}
