namespace QuataVik.TaxService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("D2521076-E857-45FD-9DF1-9B30919E0D85")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class Total {
        
        private decimal priceField;
        
        private bool priceFieldSpecified;
        
        private decimal exciseField;
        
        private bool exciseFieldSpecified;
        
        private decimal vATField;
        
        private bool vATFieldSpecified;
        
        private decimal totalPriceField;
        
        private bool totalPriceFieldSpecified;
        
        private decimal totalEnvironmentalFeeField;
        
        private bool totalEnvironmentalFeeFieldSpecified;
        
        public decimal Price {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.priceField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.priceField = value;
            }
        }
        
        public decimal TotalPrice {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.totalPriceField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.totalPriceField = value;
            }
        }
        
        public decimal Excise {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.exciseField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.exciseField = value;
            }
        }
        
        public decimal VAT {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.vATField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.vATField = value;
            }
        }
        
        public decimal TotalEnvironmentalFee {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.totalEnvironmentalFeeField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.totalEnvironmentalFeeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool PriceSpecified {
            get {
                return this.priceFieldSpecified;
            }
            set {
                this.priceFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ExciseSpecified {
            get {
                return this.exciseFieldSpecified;
            }
            set {
                this.exciseFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool VATSpecified {
            get {
                return this.vATFieldSpecified;
            }
            set {
                this.vATFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalPriceSpecified {
            get {
                return this.totalPriceFieldSpecified;
            }
            set {
                this.totalPriceFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalEnvironmentalFeeSpecified {
            get {
                return this.totalEnvironmentalFeeFieldSpecified;
            }
            set {
                this.totalEnvironmentalFeeFieldSpecified = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("2759D6EC-E368-45D3-96EE-D2415BF3D76D")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class Good {
        
        private string descriptionField;
        
        private string classificationField;
        
        private string unitField;
        
        private decimal volumeField;
        
        private bool volumeFieldSpecified;
        
        private decimal amountField;
        
        private bool amountFieldSpecified;
        
        private decimal pricePerUnitField;
        
        private bool pricePerUnitFieldSpecified;
        
        private decimal priceField;
        
        private decimal discountField;
        
        private bool discountFieldSpecified;
        
        private decimal exciseTaxField;
        
        private bool exciseTaxFieldSpecified;
        
        private decimal tarePriceField;
        
        private bool tarePriceFieldSpecified;
        
        private decimal exciseRateField;
        
        private bool exciseRateFieldSpecified;
        
        private decimal exciseField;
        
        private bool exciseFieldSpecified;
        
        private decimal vATRateField;
        
        private bool vATRateFieldSpecified;
        
        private decimal vATField;
        
        private bool vATFieldSpecified;
        
        private decimal environmentalFeeField;
        
        private bool environmentalFeeFieldSpecified;
        
        private bool isVatEditableInAdjustingAccountField;
        
        private bool isVatEditableInAdjustingAccountFieldSpecified;
        
        private decimal totalPriceField;
        
        private bool totalPriceFieldSpecified;
        
        public decimal Volume {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.volumeField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.volumeField = value;
            }
        }
        
        public decimal Amount {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.amountField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.amountField = value;
            }
        }
        
        public decimal PricePerUnit {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.pricePerUnitField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.pricePerUnitField = value;
            }
        }
        
        public decimal Price {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.priceField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.priceField = value;
            }
        }
        
        public decimal Discount {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.discountField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.discountField = value;
            }
        }
        
        public decimal ExciseTax {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.exciseTaxField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.exciseTaxField = value;
            }
        }
        
        public decimal TarePrice {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.tarePriceField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.tarePriceField = value;
            }
        }
        
        public decimal ExciseRate {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.exciseRateField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.exciseRateField = value;
            }
        }
        
        public decimal Excise {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.exciseField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.exciseField = value;
            }
        }
        
        public decimal VATRate {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.vATRateField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.vATRateField = value;
            }
        }
        
        public decimal VAT {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.vATField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.vATField = value;
            }
        }
        
        public decimal EnvironmentalFee {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.environmentalFeeField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.environmentalFeeField = value;
            }
        }
        
        public decimal TotalPrice {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            get {
                return this.totalPriceField;
            }
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Currency)]
            set {
                this.totalPriceField = value;
            }
        }
        
        public string Description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
            }
        }
        
        public string Classification {
            get {
                return this.classificationField;
            }
            set {
                this.classificationField = value;
            }
        }
        
        public string Unit {
            get {
                return this.unitField;
            }
            set {
                this.unitField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool VolumeSpecified {
            get {
                return this.volumeFieldSpecified;
            }
            set {
                this.volumeFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AmountSpecified {
            get {
                return this.amountFieldSpecified;
            }
            set {
                this.amountFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool PricePerUnitSpecified {
            get {
                return this.pricePerUnitFieldSpecified;
            }
            set {
                this.pricePerUnitFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool DiscountSpecified {
            get {
                return this.discountFieldSpecified;
            }
            set {
                this.discountFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ExciseTaxSpecified {
            get {
                return this.exciseTaxFieldSpecified;
            }
            set {
                this.exciseTaxFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TarePriceSpecified {
            get {
                return this.tarePriceFieldSpecified;
            }
            set {
                this.tarePriceFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ExciseRateSpecified {
            get {
                return this.exciseRateFieldSpecified;
            }
            set {
                this.exciseRateFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ExciseSpecified {
            get {
                return this.exciseFieldSpecified;
            }
            set {
                this.exciseFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool VATRateSpecified {
            get {
                return this.vATRateFieldSpecified;
            }
            set {
                this.vATRateFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool VATSpecified {
            get {
                return this.vATFieldSpecified;
            }
            set {
                this.vATFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool EnvironmentalFeeSpecified {
            get {
                return this.environmentalFeeFieldSpecified;
            }
            set {
                this.environmentalFeeFieldSpecified = value;
            }
        }
        
        public bool IsVatEditableInAdjustingAccount {
            get {
                return this.isVatEditableInAdjustingAccountField;
            }
            set {
                this.isVatEditableInAdjustingAccountField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IsVatEditableInAdjustingAccountSpecified {
            get {
                return this.isVatEditableInAdjustingAccountFieldSpecified;
            }
            set {
                this.isVatEditableInAdjustingAccountFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalPriceSpecified {
            get {
                return this.totalPriceFieldSpecified;
            }
            set {
                this.totalPriceFieldSpecified = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("13746156-DF9F-4A58-A51C-B4813E74BB07")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GoodsInfo {
        
        private Good[] goodField;
        
        private Total totalField;
        
        [System.Xml.Serialization.XmlElementAttribute("Good")]
        public Good[] Good {
            get {
                return this.goodField;
            }
            set {
                this.goodField = value;
            }
        }
        
        public Total Total {
            get {
                return this.totalField;
            }
            set {
                this.totalField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("B9E0749B-3E1F-4403-8BE2-C17E4CEDA369")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class Mediator {
        
        private string nameField;
        
        private string licenseNumberField;
        
        private System.DateTime licenseDateField;
        
        private bool licenseDateFieldSpecified;
        
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        public string LicenseNumber {
            get {
                return this.licenseNumberField;
            }
            set {
                this.licenseNumberField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date")]
        public System.DateTime LicenseDate {
            get {
                return this.licenseDateField;
            }
            set {
                this.licenseDateField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool LicenseDateSpecified {
            get {
                return this.licenseDateFieldSpecified;
            }
            set {
                this.licenseDateFieldSpecified = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("64343367-0AFA-466C-A34F-A192D2B5AD1B")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class BuyerInfo {
        
        private string vATNumberField;
        
        private TaxpayerInfo taxpayerField;
        
        private string buyerEmailField;
        
        private Mediator mediatorField;
        
        private string deliveryMethodField;
        
        private string deliveryLocationField;
        
        public string VATNumber {
            get {
                return this.vATNumberField;
            }
            set {
                this.vATNumberField = value;
            }
        }
        
        public TaxpayerInfo Taxpayer {
            get {
                return this.taxpayerField;
            }
            set {
                this.taxpayerField = value;
            }
        }
        
        public string BuyerEmail {
            get {
                return this.buyerEmailField;
            }
            set {
                this.buyerEmailField = value;
            }
        }
        
        public Mediator Mediator {
            get {
                return this.mediatorField;
            }
            set {
                this.mediatorField = value;
            }
        }
        
        public string DeliveryMethod {
            get {
                return this.deliveryMethodField;
            }
            set {
                this.deliveryMethodField = value;
            }
        }
        
        public string DeliveryLocation {
            get {
                return this.deliveryLocationField;
            }
            set {
                this.deliveryLocationField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("A4AE7F97-37FF-4598-95FE-08A0EE4837F9")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class TaxpayerInfo {
        
        private string itemField;
        
        private ItemChoiceType itemElementNameField;
        
        private string nameField;
        
        private string supplierNameSurnameField;
        
        private string countryField;
        
        private string addressField;
        
        private BankAccount bankAccountField;
        
        private string additionalDataField;
        
        private string organizationalTypeField;
        
        private string credentialsNumberField;
        
        private ContractInfo contractInfoField;
        
        private bool tinNotRequiredField;
        
        private bool tinNotRequiredFieldSpecified;
        
        private string statusField;
        
        [System.Xml.Serialization.XmlElementAttribute("Passport", typeof(string))]
        [System.Xml.Serialization.XmlElementAttribute("TIN", typeof(string))]
        [System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")]
        public string Item {
            get {
                return this.itemField;
            }
            set {
                this.itemField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public ItemChoiceType ItemElementName {
            get {
                return this.itemElementNameField;
            }
            set {
                this.itemElementNameField = value;
            }
        }
        
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        public string SupplierNameSurname {
            get {
                return this.supplierNameSurnameField;
            }
            set {
                this.supplierNameSurnameField = value;
            }
        }
        
        public string Country {
            get {
                return this.countryField;
            }
            set {
                this.countryField = value;
            }
        }
        
        public string Address {
            get {
                return this.addressField;
            }
            set {
                this.addressField = value;
            }
        }
        
        public BankAccount BankAccount {
            get {
                return this.bankAccountField;
            }
            set {
                this.bankAccountField = value;
            }
        }
        
        public string AdditionalData {
            get {
                return this.additionalDataField;
            }
            set {
                this.additionalDataField = value;
            }
        }
        
        public string OrganizationalType {
            get {
                return this.organizationalTypeField;
            }
            set {
                this.organizationalTypeField = value;
            }
        }
        
        public string CredentialsNumber {
            get {
                return this.credentialsNumberField;
            }
            set {
                this.credentialsNumberField = value;
            }
        }
        
        public ContractInfo ContractInfo {
            get {
                return this.contractInfoField;
            }
            set {
                this.contractInfoField = value;
            }
        }
        
        public bool TinNotRequired {
            get {
                return this.tinNotRequiredField;
            }
            set {
                this.tinNotRequiredField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TinNotRequiredSpecified {
            get {
                return this.tinNotRequiredFieldSpecified;
            }
            set {
                this.tinNotRequiredFieldSpecified = value;
            }
        }
        
        public string Status {
            get {
                return this.statusField;
            }
            set {
                this.statusField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("C65CC062-8DA7-47AB-8774-0D494A04BBF1")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class BankAccount {
        
        private string bankNameField;
        
        private string bankAccountNumberField;
        
        public string BankName {
            get {
                return this.bankNameField;
            }
            set {
                this.bankNameField = value;
            }
        }
        
        public string BankAccountNumber {
            get {
                return this.bankAccountNumberField;
            }
            set {
                this.bankAccountNumberField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("8597D778-452F-4623-8159-785F0D89182C")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ContractInfo {
        
        private System.DateTime contractDateField;
        
        private bool contractDateFieldSpecified;
        
        private string contractNumberField;
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date")]
        public System.DateTime ContractDate {
            get {
                return this.contractDateField;
            }
            set {
                this.contractDateField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ContractDateSpecified {
            get {
                return this.contractDateFieldSpecified;
            }
            set {
                this.contractDateFieldSpecified = value;
            }
        }
        
        public string ContractNumber {
            get {
                return this.contractNumberField;
            }
            set {
                this.contractNumberField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("C136A3C8-63C8-4F74-93B5-FADCB76345E2")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class OnBehalfOfSupplierInfo {
        
        private string vATNumberField;
        
        private TaxpayerInfo taxpayerField;
        
        public string VATNumber {
            get {
                return this.vATNumberField;
            }
            set {
                this.vATNumberField = value;
            }
        }
        
        public TaxpayerInfo Taxpayer {
            get {
                return this.taxpayerField;
            }
            set {
                this.taxpayerField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("7B54B831-8E26-46C3-B06D-CD2F2AA49D5E")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class SupplierInfo {
        
        private string vATNumberField;
        
        private TaxpayerInfo taxpayerField;
        
        private string supplyLocationField;
        
        public string VATNumber {
            get {
                return this.vATNumberField;
            }
            set {
                this.vATNumberField = value;
            }
        }
        
        public TaxpayerInfo Taxpayer {
            get {
                return this.taxpayerField;
            }
            set {
                this.taxpayerField = value;
            }
        }
        
        public string SupplyLocation {
            get {
                return this.supplyLocationField;
            }
            set {
                this.supplyLocationField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("BC7EC4F3-4260-43C4-B73D-BC4F0AD072F2")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class DealInfo {
        
        private System.DateTime dealDateField;
        
        private bool dealDateFieldSpecified;
        
        private string dealNumberField;
        
        private int deliveryBookPageField;
        
        private bool deliveryBookPageFieldSpecified;
        
        private int deliveryBookLineField;
        
        private bool deliveryBookLineFieldSpecified;
        
        private int deliveryBookNumberField;
        
        private bool deliveryBookNumberFieldSpecified;
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date")]
        public System.DateTime DealDate {
            get {
                return this.dealDateField;
            }
            set {
                this.dealDateField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool DealDateSpecified {
            get {
                return this.dealDateFieldSpecified;
            }
            set {
                this.dealDateFieldSpecified = value;
            }
        }
        
        public string DealNumber {
            get {
                return this.dealNumberField;
            }
            set {
                this.dealNumberField = value;
            }
        }
        
        public int DeliveryBookPage {
            get {
                return this.deliveryBookPageField;
            }
            set {
                this.deliveryBookPageField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool DeliveryBookPageSpecified {
            get {
                return this.deliveryBookPageFieldSpecified;
            }
            set {
                this.deliveryBookPageFieldSpecified = value;
            }
        }
        
        public int DeliveryBookLine {
            get {
                return this.deliveryBookLineField;
            }
            set {
                this.deliveryBookLineField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool DeliveryBookLineSpecified {
            get {
                return this.deliveryBookLineFieldSpecified;
            }
            set {
                this.deliveryBookLineFieldSpecified = value;
            }
        }
        
        public int DeliveryBookNumber {
            get {
                return this.deliveryBookNumberField;
            }
            set {
                this.deliveryBookNumberField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool DeliveryBookNumberSpecified {
            get {
                return this.deliveryBookNumberFieldSpecified;
            }
            set {
                this.deliveryBookNumberFieldSpecified = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("5F6D8D2A-9B67-4CFF-9E28-66D279F667FE")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GeneralInfo {
        
        private string parentInvoiceNumberField;
        
        private string ecrReceiptField;
        
        private int adjustmentDiffFlagField;
        
        private bool adjustmentDiffFlagFieldSpecified;
        
        private System.DateTime parentInvoiceSubmitDateField;
        
        private bool parentInvoiceSubmitDateFieldSpecified;
        
        private InvoiceNumber invoiceNumberField;
        
        private System.DateTime supplyDateField;
        
        private bool supplyDateFieldSpecified;
        
        private int procedureField;
        
        private bool procedureFieldSpecified;
        
        private DealInfo dealInfoField;
        
        private string additionalDataField;
        
        public string ParentInvoiceNumber {
            get {
                return this.parentInvoiceNumberField;
            }
            set {
                this.parentInvoiceNumberField = value;
            }
        }
        
        public string EcrReceipt {
            get {
                return this.ecrReceiptField;
            }
            set {
                this.ecrReceiptField = value;
            }
        }
        
        public int AdjustmentDiffFlag {
            get {
                return this.adjustmentDiffFlagField;
            }
            set {
                this.adjustmentDiffFlagField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AdjustmentDiffFlagSpecified {
            get {
                return this.adjustmentDiffFlagFieldSpecified;
            }
            set {
                this.adjustmentDiffFlagFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date")]
        public System.DateTime ParentInvoiceSubmitDate {
            get {
                return this.parentInvoiceSubmitDateField;
            }
            set {
                this.parentInvoiceSubmitDateField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ParentInvoiceSubmitDateSpecified {
            get {
                return this.parentInvoiceSubmitDateFieldSpecified;
            }
            set {
                this.parentInvoiceSubmitDateFieldSpecified = value;
            }
        }
        
        public InvoiceNumber InvoiceNumber {
            get {
                return this.invoiceNumberField;
            }
            set {
                this.invoiceNumberField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date")]
        public System.DateTime SupplyDate {
            get {
                return this.supplyDateField;
            }
            set {
                this.supplyDateField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SupplyDateSpecified {
            get {
                return this.supplyDateFieldSpecified;
            }
            set {
                this.supplyDateFieldSpecified = value;
            }
        }
        
        public int Procedure {
            get {
                return this.procedureField;
            }
            set {
                this.procedureField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ProcedureSpecified {
            get {
                return this.procedureFieldSpecified;
            }
            set {
                this.procedureFieldSpecified = value;
            }
        }
        
        public DealInfo DealInfo {
            get {
                return this.dealInfoField;
            }
            set {
                this.dealInfoField = value;
            }
        }
        
        public string AdditionalData {
            get {
                return this.additionalDataField;
            }
            set {
                this.additionalDataField = value;
            }
        }
    }
}
