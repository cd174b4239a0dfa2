namespace QuataVik.Core {
  [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
  public partial class Resources {
    
    private static global::System.Resources.ResourceManager resourceMan;
    
    private static global::System.Globalization.CultureInfo resourceCulture;
    
    [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
    internal Resources() {
    }
    
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
    public static global::System.Resources.ResourceManager ResourceManager {
      get {
        if (object.ReferenceEquals(resourceMan, null)) {
          global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("QuataVik.Core.Properties.Resources", typeof(Resources).Assembly);
          resourceMan = temp;
        }
        return resourceMan;
      }
    }
    
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
    public static global::System.Globalization.CultureInfo Culture {
      get {
        return resourceCulture;
      }
      set {
        resourceCulture = value;
      }
    }

    public static string AAH {
      get {
        return ResourceManager.GetString("AAH", resourceCulture);
      }
    }

    public static string Aborting {
      get {
        return ResourceManager.GetString("Aborting", resourceCulture);
      }
    }

    public static string ACBAClientBank {
      get {
        return ResourceManager.GetString("ACBAClientBank", resourceCulture);
      }
    }

    public static string ACBAClientBankNotInstall {
      get {
        return ResourceManager.GetString("ACBAClientBankNotInstall", resourceCulture);
      }
    }

    public static string AccessDenied {
      get {
        return ResourceManager.GetString("AccessDenied", resourceCulture);
      }
    }

    public static string AccessToAllSubsystemsDenied {
      get {
        return ResourceManager.GetString("AccessToAllSubsystemsDenied", resourceCulture);
      }
    }

    public static string AccessToStoragesDenied {
      get {
        return ResourceManager.GetString("AccessToStoragesDenied", resourceCulture);
      }
    }

    public static string AccInBankIntegrity {
      get {
        return ResourceManager.GetString("AccInBankIntegrity", resourceCulture);
      }
    }

    public static string AccordanceWithInvoice {
      get {
        return ResourceManager.GetString("AccordanceWithInvoice", resourceCulture);
      }
    }

    public static string AccordanceWithInvoices {
      get {
        return ResourceManager.GetString("AccordanceWithInvoices", resourceCulture);
      }
    }

    public static string Account {
      get {
        return ResourceManager.GetString("Account", resourceCulture);
      }
    }

    public static string AccountantPost {
      get {
        return ResourceManager.GetString("AccountantPost", resourceCulture);
      }
    }

    public static string AccountInBank {
      get {
        return ResourceManager.GetString("AccountInBank", resourceCulture);
      }
    }

    public static string AccQTY {
      get {
        return ResourceManager.GetString("AccQTY", resourceCulture);
      }
    }

    public static string AccSumm {
      get {
        return ResourceManager.GetString("AccSumm", resourceCulture);
      }
    }

    public static string Accuracy {
      get {
        return ResourceManager.GetString("Accuracy", resourceCulture);
      }
    }

    public static string AccValue {
      get {
        return ResourceManager.GetString("AccValue", resourceCulture);
      }
    }

    public static string ActivateEmergencyMode {
      get {
        return ResourceManager.GetString("ActivateEmergencyMode", resourceCulture);
      }
    }

    public static string ActivatePaymentSystems {
      get {
        return ResourceManager.GetString("ActivatePaymentSystems", resourceCulture);
      }
    }

    public static string ActivateWayBill {
      get {
        return ResourceManager.GetString("ActivateWayBill", resourceCulture);
      }
    }

    public static string Actor {
      get {
        return ResourceManager.GetString("Actor", resourceCulture);
      }
    }

    public static string ActorID {
      get {
        return ResourceManager.GetString("ActorID", resourceCulture);
      }
    }

    public static string ActorInfoCombineInb2b {
      get {
        return ResourceManager.GetString("ActorInfoCombineInb2b", resourceCulture);
      }
    }

    public static string Actors {
      get {
        return ResourceManager.GetString("Actors", resourceCulture);
      }
    }

    public static string ActualQTY {
      get {
        return ResourceManager.GetString("ActualQTY", resourceCulture);
      }
    }

    public static string ActualSumm {
      get {
        return ResourceManager.GetString("ActualSumm", resourceCulture);
      }
    }

    public static string ActualValue {
      get {
        return ResourceManager.GetString("ActualValue", resourceCulture);
      }
    }

    public static string AddAndMap {
      get {
        return ResourceManager.GetString("AddAndMap", resourceCulture);
      }
    }

    public static string AddBarCodeAndGetGoodsDataFromB2b {
      get {
        return ResourceManager.GetString("AddBarCodeAndGetGoodsDataFromB2b", resourceCulture);
      }
    }

    public static string AddedNewPartner {
      get {
        return ResourceManager.GetString("AddedNewPartner", resourceCulture);
      }
    }

    public static string AddedPartnersCount {
      get {
        return ResourceManager.GetString("AddedPartnersCount", resourceCulture);
      }
    }

    public static string AddedRowsInPartnersMT {
      get {
        return ResourceManager.GetString("AddedRowsInPartnersMT", resourceCulture);
      }
    }

    public static string Additional {
      get {
        return ResourceManager.GetString("Additional", resourceCulture);
      }
    }

    public static string AdditionalBusAddrList {
      get {
        return ResourceManager.GetString("AdditionalBusAddrList", resourceCulture);
      }
    }

    public static string AdditionalData {
      get {
        return ResourceManager.GetString("AdditionalData", resourceCulture);
      }
    }

    public static string AdditionalInfo {
      get {
        return ResourceManager.GetString("AdditionalInfo", resourceCulture);
      }
    }

    public static string AddNewCodes {
      get {
        return ResourceManager.GetString("AddNewCodes", resourceCulture);
      }
    }

    public static string AddNewMT {
      get {
        return ResourceManager.GetString("AddNewMT", resourceCulture);
      }
    }

    public static string AddPartner {
      get {
        return ResourceManager.GetString("AddPartner", resourceCulture);
      }
    }

    public static string AddPartners {
      get {
        return ResourceManager.GetString("AddPartners", resourceCulture);
      }
    }

    public static string AddPartnersFromB2B {
      get {
        return ResourceManager.GetString("AddPartnersFromB2B", resourceCulture);
      }
    }

    public static string Address {
      get {
        return ResourceManager.GetString("Address", resourceCulture);
      }
    }

    public static string Addresses {
      get {
        return ResourceManager.GetString("Addresses", resourceCulture);
      }
    }

    public static string AddressLabel {
      get {
        return ResourceManager.GetString("AddressLabel", resourceCulture);
      }
    }

    public static string AddSettlementAccounts {
      get {
        return ResourceManager.GetString("AddSettlementAccounts", resourceCulture);
      }
    }

    public static string AddToFavorites {
      get {
        return ResourceManager.GetString("AddToFavorites", resourceCulture);
      }
    }

    public static string ADGGAAClassification {
      get {
        return ResourceManager.GetString("ADGGAAClassification", resourceCulture);
      }
    }

    public static string ADGTClassification {
      get {
        return ResourceManager.GetString("ADGTClassification", resourceCulture);
      }
    }

    public static string AdjustGeoCoordinatesUsingMap {
      get {
        return ResourceManager.GetString("AdjustGeoCoordinatesUsingMap", resourceCulture);
      }
    }

    public static string AdminHaveAllAllow {
      get {
        return ResourceManager.GetString("AdminHaveAllAllow", resourceCulture);
      }
    }

    public static string AdministrativeTools {
      get {
        return ResourceManager.GetString("AdministrativeTools", resourceCulture);
      }
    }

    public static string AEBClientBank {
      get {
        return ResourceManager.GetString("AEBClientBank", resourceCulture);
      }
    }

    public static string All {
      get {
        return ResourceManager.GetString("All", resourceCulture);
      }
    }

    public static string AllowEditCodeOfDirectories {
      get {
        return ResourceManager.GetString("AllowEditCodeOfDirectories", resourceCulture);
      }
    }

    public static string Allower {
      get {
        return ResourceManager.GetString("Allower", resourceCulture);
      }
    }

    public static string AllowListEdit {
      get {
        return ResourceManager.GetString("AllowListEdit", resourceCulture);
      }
    }

    public static string AllRows {
      get {
        return ResourceManager.GetString("AllRows", resourceCulture);
      }
    }

    public static string AlreadyDocBased {
      get {
        return ResourceManager.GetString("AlreadyDocBased", resourceCulture);
      }
    }

    public static string AlsoSendByMail {
      get {
        return ResourceManager.GetString("AlsoSendByMail", resourceCulture);
      }
    }

    public static string AnalysisCaption {
      get {
        return ResourceManager.GetString("AnalysisCaption", resourceCulture);
      }
    }

    public static string ApplicationCannotAccessTheFile {
      get {
        return ResourceManager.GetString("ApplicationCannotAccessTheFile", resourceCulture);
      }
    }

    public static string AppLockBlocking {
      get {
        return ResourceManager.GetString("AppLockBlocking", resourceCulture);
      }
    }

    public static string Apply {
      get {
        return ResourceManager.GetString("Apply", resourceCulture);
      }
    }

    public static string ApproveDelete {
      get {
        return ResourceManager.GetString("ApproveDelete", resourceCulture);
      }
    }

    public static string TelneTor {
      get {
        return ResourceManager.GetString("TelneTor", resourceCulture);
      }
    }

    public static string TelneTorwareHomePage {
      get {
        return ResourceManager.GetString("TelneTorwareHomePage", resourceCulture);
      }
    }

    public static string TelneTorwareLiveChat {
      get {
        return ResourceManager.GetString("TelneTorwareLiveChat", resourceCulture);
      }
    }

    public static string TelneTorwareOnline {
      get {
        return ResourceManager.GetString("TelneTorwareOnline", resourceCulture);
      }
    }

    public static string April {
      get {
        return ResourceManager.GetString("April", resourceCulture);
      }
    }

    public static string Armenian {
      get {
        return ResourceManager.GetString("Armenian", resourceCulture);
      }
    }

    public static string ArmenianBut {
      get {
        return ResourceManager.GetString("ArmenianBut", resourceCulture);
      }
    }

    public static string Quatavik {
      get {
        return ResourceManager.GetString("Quatavik", resourceCulture);
      }
    }

    public static string QuataVikHomePage {
      get {
        return ResourceManager.GetString("QuataVikHomePage", resourceCulture);
      }
    }

    public static string QuataVikLiveChat {
      get {
        return ResourceManager.GetString("QuataVikLiveChat", resourceCulture);
      }
    }

    public static string QuatavikOnline {
      get {
        return ResourceManager.GetString("QuatavikOnline", resourceCulture);
      }
    }

    public static string ArmSwissBank {
      get {
        return ResourceManager.GetString("ArmSwissBank", resourceCulture);
      }
    }

    public static string Ascending {
      get {
        return ResourceManager.GetString("Ascending", resourceCulture);
      }
    }

    public static string ASECRCheckItemCode {
      get {
        return ResourceManager.GetString("ASECRCheckItemCode", resourceCulture);
      }
    }

    public static string ASECRCheckItemName {
      get {
        return ResourceManager.GetString("ASECRCheckItemName", resourceCulture);
      }
    }

    public static string ASECRCheckNamesHeader {
      get {
        return ResourceManager.GetString("ASECRCheckNamesHeader", resourceCulture);
      }
    }

    public static string ASerrWindow {
      get {
        return ResourceManager.GetString("ASerrWindow", resourceCulture);
      }
    }

    public static string AskContinue {
      get {
        return ResourceManager.GetString("AskContinue", resourceCulture);
      }
    }

    public static string ASNews {
      get {
        return ResourceManager.GetString("ASNews", resourceCulture);
      }
    }

    public static string Assigned {
      get {
        return ResourceManager.GetString("Assigned", resourceCulture);
      }
    }

    public static string AssignedDocCount {
      get {
        return ResourceManager.GetString("AssignedDocCount", resourceCulture);
      }
    }

    public static string AssignMTOrServCode {
      get {
        return ResourceManager.GetString("AssignMTOrServCode", resourceCulture);
      }
    }

    public static string AssignServCode {
      get {
        return ResourceManager.GetString("AssignServCode", resourceCulture);
      }
    }

    public static string AssignTaxInvNums {
      get {
        return ResourceManager.GetString("AssignTaxInvNums", resourceCulture);
      }
    }

    public static string AssignTaxInvNumToDocNum {
      get {
        return ResourceManager.GetString("AssignTaxInvNumToDocNum", resourceCulture);
      }
    }

    public static string AssignUserAWPNavName {
      get {
        return ResourceManager.GetString("AssignUserAWPNavName", resourceCulture);
      }
    }

    public static string At {
      get {
        return ResourceManager.GetString("At", resourceCulture);
      }
    }

    public static string AttachedFiles {
      get {
        return ResourceManager.GetString("AttachedFiles", resourceCulture);
      }
    }

    public static string Attachments {
      get {
        return ResourceManager.GetString("Attachments", resourceCulture);
      }
    }

    public static string AttachPdfFile {
      get {
        return ResourceManager.GetString("AttachPdfFile", resourceCulture);
      }
    }

    public static string AttentionDisconectFromDropBox {
      get {
        return ResourceManager.GetString("AttentionDisconectFromDropBox", resourceCulture);
      }
    }

    public static string August {
      get {
        return ResourceManager.GetString("August", resourceCulture);
      }
    }

    public static string AuthenticateWithDropbox {
      get {
        return ResourceManager.GetString("AuthenticateWithDropbox", resourceCulture);
      }
    }

    public static string Authentication {
      get {
        return ResourceManager.GetString("Authentication", resourceCulture);
      }
    }

    public static string AutoBackUp {
      get {
        return ResourceManager.GetString("AutoBackUp", resourceCulture);
      }
    }

    public static string AutoCalcDiscount {
      get {
        return ResourceManager.GetString("AutoCalcDiscount", resourceCulture);
      }
    }

    public static string AutoCreatePurchase {
      get {
        return ResourceManager.GetString("AutoCreatePurchase", resourceCulture);
      }
    }

    public static string AutoSelect {
      get {
        return ResourceManager.GetString("AutoSelect", resourceCulture);
      }
    }

    public static string AutoSelection {
      get {
        return ResourceManager.GetString("AutoSelection", resourceCulture);
      }
    }

    public static string AutoWidthColumns {
      get {
        return ResourceManager.GetString("AutoWidthColumns", resourceCulture);
      }
    }

    public static string Availability {
      get {
        return ResourceManager.GetString("Availability", resourceCulture);
      }
    }

    public static string AvailableColumns {
      get {
        return ResourceManager.GetString("AvailableColumns", resourceCulture);
      }
    }

    public static string AWPDefinitions {
      get {
        return ResourceManager.GetString("AWPDefinitions", resourceCulture);
      }
    }

    public static string B2BActor {
      get {
        return ResourceManager.GetString("B2BActor", resourceCulture);
      }
    }

    public static string B2BActorNotAccessibleToTaxCode {
      get {
        return ResourceManager.GetString("B2BActorNotAccessibleToTaxCode", resourceCulture);
      }
    }

    public static string B2BActorNotAccessibleToUser {
      get {
        return ResourceManager.GetString("B2BActorNotAccessibleToUser", resourceCulture);
      }
    }

    public static string B2BActors {
      get {
        return ResourceManager.GetString("B2BActors", resourceCulture);
      }
    }

    public static string B2BActorWithTaxCodeDoesNotExist {
      get {
        return ResourceManager.GetString("B2BActorWithTaxCodeDoesNotExist", resourceCulture);
      }
    }

    public static string b2bClosed {
      get {
        return ResourceManager.GetString("b2bClosed", resourceCulture);
      }
    }

    public static string b2bConnectionWithUserSucceed {
      get {
        return ResourceManager.GetString("b2bConnectionWithUserSucceed", resourceCulture);
      }
    }

    public static string b2bInvoicesForPay {
      get {
        return ResourceManager.GetString("b2bInvoicesForPay", resourceCulture);
      }
    }

    public static string b2bLogin {
      get {
        return ResourceManager.GetString("b2bLogin", resourceCulture);
      }
    }

    public static string b2bLoginButton {
      get {
        return ResourceManager.GetString("b2bLoginButton", resourceCulture);
      }
    }

    public static string B2BMTList {
      get {
        return ResourceManager.GetString("B2BMTList", resourceCulture);
      }
    }

    public static string b2bNewDocument {
      get {
        return ResourceManager.GetString("b2bNewDocument", resourceCulture);
      }
    }

    public static string b2bNewDocumentFrom {
      get {
        return ResourceManager.GetString("b2bNewDocumentFrom", resourceCulture);
      }
    }

    public static string b2bNewDocuments {
      get {
        return ResourceManager.GetString("b2bNewDocuments", resourceCulture);
      }
    }

    public static string b2bPartnerComparisonPartlNotFoundInB2B {
      get {
        return ResourceManager.GetString("b2bPartnerComparisonPartlNotFoundInB2B", resourceCulture);
      }
    }

    public static string b2bPasswordNotConfirmed {
      get {
        return ResourceManager.GetString("b2bPasswordNotConfirmed", resourceCulture);
      }
    }

    public static string b2bPending {
      get {
        return ResourceManager.GetString("b2bPending", resourceCulture);
      }
    }

    public static string b2bProductComparisonNotEqual {
      get {
        return ResourceManager.GetString("b2bProductComparisonNotEqual", resourceCulture);
      }
    }

    public static string b2bPublishWizard {
      get {
        return ResourceManager.GetString("b2bPublishWizard", resourceCulture);
      }
    }

    public static string b2bPublishWizardShort {
      get {
        return ResourceManager.GetString("b2bPublishWizardShort", resourceCulture);
      }
    }

    public static string b2bPurchaseOrders {
      get {
        return ResourceManager.GetString("b2bPurchaseOrders", resourceCulture);
      }
    }

    public static string b2bRegisterAsExsitingUser {
      get {
        return ResourceManager.GetString("b2bRegisterAsExsitingUser", resourceCulture);
      }
    }

    public static string b2bRegisterAsNewUser {
      get {
        return ResourceManager.GetString("b2bRegisterAsNewUser", resourceCulture);
      }
    }

    public static string b2bRegisterAsUser {
      get {
        return ResourceManager.GetString("b2bRegisterAsUser", resourceCulture);
      }
    }

    public static string b2bRegisterAsUser1 {
      get {
        return ResourceManager.GetString("b2bRegisterAsUser1", resourceCulture);
      }
    }

    public static string b2bRegisterAsUser2 {
      get {
        return ResourceManager.GetString("b2bRegisterAsUser2", resourceCulture);
      }
    }

    public static string b2bRegisterExistingUser {
      get {
        return ResourceManager.GetString("b2bRegisterExistingUser", resourceCulture);
      }
    }

    public static string b2bRegistrationInProcess {
      get {
        return ResourceManager.GetString("b2bRegistrationInProcess", resourceCulture);
      }
    }

    public static string b2bSent {
      get {
        return ResourceManager.GetString("b2bSent", resourceCulture);
      }
    }

    public static string b2bSystem {
      get {
        return ResourceManager.GetString("b2bSystem", resourceCulture);
      }
    }

    public static string b2bSystemDescription {
      get {
        return ResourceManager.GetString("b2bSystemDescription", resourceCulture);
      }
    }

    public static string b2bTokenResponse {
      get {
        return ResourceManager.GetString("b2bTokenResponse", resourceCulture);
      }
    }

    public static string b2bUnproccessedDocument {
      get {
        return ResourceManager.GetString("b2bUnproccessedDocument", resourceCulture);
      }
    }

    public static string b2bUnproccessedDocuments {
      get {
        return ResourceManager.GetString("b2bUnproccessedDocuments", resourceCulture);
      }
    }

    public static string b2bUserIsNotRobot {
      get {
        return ResourceManager.GetString("b2bUserIsNotRobot", resourceCulture);
      }
    }

    public static string Back {
      get {
        return ResourceManager.GetString("Back", resourceCulture);
      }
    }

    public static string Backup {
      get {
        return ResourceManager.GetString("Backup", resourceCulture);
      }
    }

    public static string BackupAndDBOnDiffServers {
      get {
        return ResourceManager.GetString("BackupAndDBOnDiffServers", resourceCulture);
      }
    }

    public static string BackUpCompleted {
      get {
        return ResourceManager.GetString("BackUpCompleted", resourceCulture);
      }
    }

    public static string BackUpError {
      get {
        return ResourceManager.GetString("BackUpError", resourceCulture);
      }
    }

    public static string BackupExport {
      get {
        return ResourceManager.GetString("BackupExport", resourceCulture);
      }
    }

    public static string BackupImport {
      get {
        return ResourceManager.GetString("BackupImport", resourceCulture);
      }
    }

    public static string BackupInfo {
      get {
        return ResourceManager.GetString("BackupInfo", resourceCulture);
      }
    }

    public static string BackupIsNotYetComplete {
      get {
        return ResourceManager.GetString("BackupIsNotYetComplete", resourceCulture);
      }
    }

    public static string BackupPath {
      get {
        return ResourceManager.GetString("BackupPath", resourceCulture);
      }
    }

    public static string Backups {
      get {
        return ResourceManager.GetString("Backups", resourceCulture);
      }
    }

    public static string BackupSuccessful {
      get {
        return ResourceManager.GetString("BackupSuccessful", resourceCulture);
      }
    }

    public static string Bank {
      get {
        return ResourceManager.GetString("Bank", resourceCulture);
      }
    }

    public static string Bank_AEB {
      get {
        return ResourceManager.GetString("Bank_AEB", resourceCulture);
      }
    }

    public static string Bank_Ameria {
      get {
        return ResourceManager.GetString("Bank_Ameria", resourceCulture);
      }
    }

    public static string Bank_AraratBank {
      get {
        return ResourceManager.GetString("Bank_AraratBank", resourceCulture);
      }
    }

    public static string Bank_AreximBank {
      get {
        return ResourceManager.GetString("Bank_AreximBank", resourceCulture);
      }
    }

    public static string Bank_ArmBusinessBank {
      get {
        return ResourceManager.GetString("Bank_ArmBusinessBank", resourceCulture);
      }
    }

    public static string Bank_ArmDevBank {
      get {
        return ResourceManager.GetString("Bank_ArmDevBank", resourceCulture);
      }
    }

    public static string Bank_ArmSwissBank {
      get {
        return ResourceManager.GetString("Bank_ArmSwissBank", resourceCulture);
      }
    }

    public static string Bank_BTA {
      get {
        return ResourceManager.GetString("Bank_BTA", resourceCulture);
      }
    }

    public static string Bank_Byblos {
      get {
        return ResourceManager.GetString("Bank_Byblos", resourceCulture);
      }
    }

    public static string Bank_Converse {
      get {
        return ResourceManager.GetString("Bank_Converse", resourceCulture);
      }
    }

    public static string Bank_Demo {
      get {
        return ResourceManager.GetString("Bank_Demo", resourceCulture);
      }
    }

    public static string Bank_Evoca {
      get {
        return ResourceManager.GetString("Bank_Evoca", resourceCulture);
      }
    }

    public static string BankCode {
      get {
        return ResourceManager.GetString("BankCode", resourceCulture);
      }
    }

    public static string Banks {
      get {
        return ResourceManager.GetString("Banks", resourceCulture);
      }
    }

    public static string BarCode {
      get {
        return ResourceManager.GetString("BarCode", resourceCulture);
      }
    }

    public static string BarCodeRepeated {
      get {
        return ResourceManager.GetString("BarCodeRepeated", resourceCulture);
      }
    }

    public static string BarCodes {
      get {
        return ResourceManager.GetString("BarCodes", resourceCulture);
      }
    }

    public static string Base {
      get {
        return ResourceManager.GetString("Base", resourceCulture);
      }
    }

    public static string BaseDoc {
      get {
        return ResourceManager.GetString("BaseDoc", resourceCulture);
      }
    }

    public static string BaseDocDate {
      get {
        return ResourceManager.GetString("BaseDocDate", resourceCulture);
      }
    }

    public static string BaseDocDateValidate {
      get {
        return ResourceManager.GetString("BaseDocDateValidate", resourceCulture);
      }
    }

    public static string BaseDocIsDraft {
      get {
        return ResourceManager.GetString("BaseDocIsDraft", resourceCulture);
      }
    }

    public static string BaseDocNotExist {
      get {
        return ResourceManager.GetString("BaseDocNotExist", resourceCulture);
      }
    }

    public static string BaseDocNum {
      get {
        return ResourceManager.GetString("BaseDocNum", resourceCulture);
      }
    }

    public static string BeforPublishFillData {
      get {
        return ResourceManager.GetString("BeforPublishFillData", resourceCulture);
      }
    }

    public static string BeginOfPeriod {
      get {
        return ResourceManager.GetString("BeginOfPeriod", resourceCulture);
      }
    }

    public static string BeginOfPeriodShort {
      get {
        return ResourceManager.GetString("BeginOfPeriodShort", resourceCulture);
      }
    }

    public static string BestSellers {
      get {
        return ResourceManager.GetString("BestSellers", resourceCulture);
      }
    }

    public static string BestSellersTopCount {
      get {
        return ResourceManager.GetString("BestSellersTopCount", resourceCulture);
      }
    }

    public static string BoughtServices {
      get {
        return ResourceManager.GetString("BoughtServices", resourceCulture);
      }
    }

    public static string BoughtServicesShort {
      get {
        return ResourceManager.GetString("BoughtServicesShort", resourceCulture);
      }
    }

    public static string BreakCorrespondenceToDoc {
      get {
        return ResourceManager.GetString("BreakCorrespondenceToDoc", resourceCulture);
      }
    }

    public static string Brief {
      get {
        return ResourceManager.GetString("Brief", resourceCulture);
      }
    }

    public static string BringOneStepToDayBegin {
      get {
        return ResourceManager.GetString("BringOneStepToDayBegin", resourceCulture);
      }
    }

    public static string BringOneStepToDayEnd {
      get {
        return ResourceManager.GetString("BringOneStepToDayEnd", resourceCulture);
      }
    }

    public static string BringToDayBegin {
      get {
        return ResourceManager.GetString("BringToDayBegin", resourceCulture);
      }
    }

    public static string BringToDayEnd {
      get {
        return ResourceManager.GetString("BringToDayEnd", resourceCulture);
      }
    }

    public static string BusinessAddress {
      get {
        return ResourceManager.GetString("BusinessAddress", resourceCulture);
      }
    }

    public static string BusinessAddresses {
      get {
        return ResourceManager.GetString("BusinessAddresses", resourceCulture);
      }
    }

    public static string ButtonLoad {
      get {
        return ResourceManager.GetString("ButtonLoad", resourceCulture);
      }
    }

    public static string Buyer {
      get {
        return ResourceManager.GetString("Buyer", resourceCulture);
      }
    }

    public static string BuyerName {
      get {
        return ResourceManager.GetString("BuyerName", resourceCulture);
      }
    }

    public static string BuyerTaxCode {
      get {
        return ResourceManager.GetString("BuyerTaxCode", resourceCulture);
      }
    }

    public static string ByDiffParties {
      get {
        return ResourceManager.GetString("ByDiffParties", resourceCulture);
      }
    }

    public static string CalculateActiveSheet {
      get {
        return ResourceManager.GetString("CalculateActiveSheet", resourceCulture);
      }
    }

    public static string CalculateAllSheets {
      get {
        return ResourceManager.GetString("CalculateAllSheets", resourceCulture);
      }
    }

    public static string CalculateReport {
      get {
        return ResourceManager.GetString("CalculateReport", resourceCulture);
      }
    }

    public static string Calculation {
      get {
        return ResourceManager.GetString("Calculation", resourceCulture);
      }
    }

    public static string Calculator {
      get {
        return ResourceManager.GetString("Calculator", resourceCulture);
      }
    }

    public static string Calendar {
      get {
        return ResourceManager.GetString("Calendar", resourceCulture);
      }
    }

    public static string Cancel {
      get {
        return ResourceManager.GetString("Cancel", resourceCulture);
      }
    }

    public static string CancellingProcessMsg {
      get {
        return ResourceManager.GetString("CancellingProcessMsg", resourceCulture);
      }
    }

    public static string CannotCloseCurrentConnection {
      get {
        return ResourceManager.GetString("CannotCloseCurrentConnection", resourceCulture);
      }
    }

    public static string CannotCopyAdminUserAccessInfo {
      get {
        return ResourceManager.GetString("CannotCopyAdminUserAccessInfo", resourceCulture);
      }
    }

    public static string CantFindDongle {
      get {
        return ResourceManager.GetString("CantFindDongle", resourceCulture);
      }
    }

    public static string CantRestoreDBFrAnDB {
      get {
        return ResourceManager.GetString("CantRestoreDBFrAnDB", resourceCulture);
      }
    }

    public static string CapsLockIsOn {
      get {
        return ResourceManager.GetString("CapsLockIsOn", resourceCulture);
      }
    }

    public static string CaptionDelete {
      get {
        return ResourceManager.GetString("CaptionDelete", resourceCulture);
      }
    }

    public static string CaptionEdit {
      get {
        return ResourceManager.GetString("CaptionEdit", resourceCulture);
      }
    }

    public static string CaptionLen {
      get {
        return ResourceManager.GetString("CaptionLen", resourceCulture);
      }
    }

    public static string CaptionNew {
      get {
        return ResourceManager.GetString("CaptionNew", resourceCulture);
      }
    }

    public static string CaptionView {
      get {
        return ResourceManager.GetString("CaptionView", resourceCulture);
      }
    }

    public static string CardView {
      get {
        return ResourceManager.GetString("CardView", resourceCulture);
      }
    }

    public static string CaseSensitive {
      get {
        return ResourceManager.GetString("CaseSensitive", resourceCulture);
      }
    }

    public static string Cash {
      get {
        return ResourceManager.GetString("Cash", resourceCulture);
      }
    }

    public static string CashBankReport {
      get {
        return ResourceManager.GetString("CashBankReport", resourceCulture);
      }
    }

    public static string CashDeskExistenceInUserParamsTable {
      get {
        return ResourceManager.GetString("CashDeskExistenceInUserParamsTable", resourceCulture);
      }
    }

    public static string Cashes {
      get {
        return ResourceManager.GetString("Cashes", resourceCulture);
      }
    }

    public static string CashesIntegrity {
      get {
        return ResourceManager.GetString("CashesIntegrity", resourceCulture);
      }
    }

    public static string CashExit {
      get {
        return ResourceManager.GetString("CashExit", resourceCulture);
      }
    }

    public static string Cashier {
      get {
        return ResourceManager.GetString("Cashier", resourceCulture);
      }
    }

    public static string CashIncome {
      get {
        return ResourceManager.GetString("CashIncome", resourceCulture);
      }
    }

    public static string CashInputOrder {
      get {
        return ResourceManager.GetString("CashInputOrder", resourceCulture);
      }
    }

    public static string CashInputOrderVS {
      get {
        return ResourceManager.GetString("CashInputOrderVS", resourceCulture);
      }
    }

    public static string CashOutputOrder {
      get {
        return ResourceManager.GetString("CashOutputOrder", resourceCulture);
      }
    }

    public static string CashOutputOrderVS {
      get {
        return ResourceManager.GetString("CashOutputOrderVS", resourceCulture);
      }
    }

    public static string CashSum {
      get {
        return ResourceManager.GetString("CashSum", resourceCulture);
      }
    }

    public static string Categories {
      get {
        return ResourceManager.GetString("Categories", resourceCulture);
      }
    }

    public static string Category {
      get {
        return ResourceManager.GetString("Category", resourceCulture);
      }
    }

    public static string CBAImportExchangeRates {
      get {
        return ResourceManager.GetString("CBAImportExchangeRates", resourceCulture);
      }
    }

    public static string CBAImportExchangeRatesWarning {
      get {
        return ResourceManager.GetString("CBAImportExchangeRatesWarning", resourceCulture);
      }
    }
  }
}
