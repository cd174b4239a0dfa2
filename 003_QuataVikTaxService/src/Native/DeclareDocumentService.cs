namespace QuataVik.TaxService.Native {
    using System.Xml.Serialization;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class BookDeclsListElement : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string dlnField;
        
        private System.DateTime createDateField;
        
        private System.DateTime submissionDateField;
        
        private bool submissionDateFieldSpecified;
        
        private int bookDeclTypeField;
        
        private string tpNameField;
        
        private string tinField;
        
        private string tpAddressField;
        
        private string distNameField;
        
        private TpBookType[] tpBookField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public string Dln {
            get {
                return this.dlnField;
            }
            set {
                this.dlnField = value;
                this.RaisePropertyChanged("Dln");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType = "date", Order = 1)]
        public System.DateTime CreateDate {
            get {
                return this.createDateField;
            }
            set {
                this.createDateField = value;
                this.RaisePropertyChanged("CreateDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 2)]
        public System.DateTime SubmissionDate {
            get {
                return this.submissionDateField;
            }
            set {
                this.submissionDateField = value;
                this.RaisePropertyChanged("SubmissionDate");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SubmissionDateSpecified {
            get {
                return this.submissionDateFieldSpecified;
            }
            set {
                this.submissionDateFieldSpecified = value;
                this.RaisePropertyChanged("SubmissionDateSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 3)]
        public int BookDeclType {
            get {
                return this.bookDeclTypeField;
            }
            set {
                this.bookDeclTypeField = value;
                this.RaisePropertyChanged("BookDeclType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 4)]
        public string TpName {
            get {
                return this.tpNameField;
            }
            set {
                this.tpNameField = value;
                this.RaisePropertyChanged("TpName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 5)]
        public string Tin {
            get {
                return this.tinField;
            }
            set {
                this.tinField = value;
                this.RaisePropertyChanged("Tin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 6)]
        public string TpAddress {
            get {
                return this.tpAddressField;
            }
            set {
                this.tpAddressField = value;
                this.RaisePropertyChanged("TpAddress");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 7)]
        public string DistName {
            get {
                return this.distNameField;
            }
            set {
                this.distNameField = value;
                this.RaisePropertyChanged("DistName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("TpBook", Order = 8)]
        public TpBookType[] TpBook {
            get {
                return this.tpBookField;
            }
            set {
                this.tpBookField = value;
                this.RaisePropertyChanged("TpBook");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class AccDocTotalSumDto : object, System.ComponentModel.INotifyPropertyChanged {
        
        private double totalPriceField;
        
        private double totalExciseField;
        
        private double totalEnvFeeField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public double TotalPrice {
            get {
                return this.totalPriceField;
            }
            set {
                this.totalPriceField = value;
                this.RaisePropertyChanged("TotalPrice");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 1)]
        public double TotalExcise {
            get {
                return this.totalExciseField;
            }
            set {
                this.totalExciseField = value;
                this.RaisePropertyChanged("TotalExcise");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 2)]
        public double TotalEnvFee {
            get {
                return this.totalEnvFeeField;
            }
            set {
                this.totalEnvFeeField = value;
                this.RaisePropertyChanged("TotalEnvFee");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class InvoiceTotalSumDto : object, System.ComponentModel.INotifyPropertyChanged {
        
        private long countField;
        
        private double totalPriceWithoutVatField;
        
        private double totalExciseField;
        
        private double totalVatField;
        
        private double totalEnvFeeField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public long Count {
            get {
                return this.countField;
            }
            set {
                this.countField = value;
                this.RaisePropertyChanged("Count");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 1)]
        public double TotalPriceWithoutVat {
            get {
                return this.totalPriceWithoutVatField;
            }
            set {
                this.totalPriceWithoutVatField = value;
                this.RaisePropertyChanged("TotalPriceWithoutVat");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 2)]
        public double TotalExcise {
            get {
                return this.totalExciseField;
            }
            set {
                this.totalExciseField = value;
                this.RaisePropertyChanged("TotalExcise");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 3)]
        public double TotalVat {
            get {
                return this.totalVatField;
            }
            set {
                this.totalVatField = value;
                this.RaisePropertyChanged("TotalVat");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 4)]
        public double TotalEnvFee {
            get {
                return this.totalEnvFeeField;
            }
            set {
                this.totalEnvFeeField = value;
                this.RaisePropertyChanged("TotalEnvFee");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class AccDocListElement : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int statusField;
        
        private bool statusFieldSpecified;
        
        private InvoiceNumber accDocNumberField;
        
        private int invoiceStatusField;
        
        private bool invoiceStatusFieldSpecified;
        
        private string buyerNameField;
        
        private string buyerTinField;
        
        private string supplierNameField;
        
        private string supplierTinField;
        
        private System.DateTime submissionDateField;
        
        private System.DateTime supplyDateField;
        
        private bool signedByBuyerField;
        
        private System.DateTime buyerSignDateField;
        
        private System.DateTime invalidationDateField;
        
        private int accDocTypeField;
        
        private string additionalDataField;
        
        private string buyerPassportField;
        
        private double totalField;
        
        private string ecrReceiptField;
        
        private int adjustmentDiffFlagField;
        
        private bool adjustmentDiffFlagFieldSpecified;
        
        private AccDocListElement parentInvoiceNumberField;
        
        private AccDocListElement[] returnedInvoiceListField;
        
        private string invalidationReasonField;
        
        private int invalidationTypeField;
        
        private System.DateTime invalidationAcceptOrRejectDateField;
        
        private System.Nullable<int> procedureField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public int Status {
            get {
                return this.statusField;
            }
            set {
                this.statusField = value;
                this.RaisePropertyChanged("Status");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StatusSpecified {
            get {
                return this.statusFieldSpecified;
            }
            set {
                this.statusFieldSpecified = value;
                this.RaisePropertyChanged("StatusSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 1)]
        public InvoiceNumber AccDocNumber {
            get {
                return this.accDocNumberField;
            }
            set {
                this.accDocNumberField = value;
                this.RaisePropertyChanged("AccDocNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 2)]
        public int InvoiceStatus {
            get {
                return this.invoiceStatusField;
            }
            set {
                this.invoiceStatusField = value;
                this.RaisePropertyChanged("InvoiceStatus");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool InvoiceStatusSpecified {
            get {
                return this.invoiceStatusFieldSpecified;
            }
            set {
                this.invoiceStatusFieldSpecified = value;
                this.RaisePropertyChanged("InvoiceStatusSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 3)]
        public string BuyerName {
            get {
                return this.buyerNameField;
            }
            set {
                this.buyerNameField = value;
                this.RaisePropertyChanged("BuyerName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 4)]
        public string BuyerTin {
            get {
                return this.buyerTinField;
            }
            set {
                this.buyerTinField = value;
                this.RaisePropertyChanged("BuyerTin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 5)]
        public string SupplierName {
            get {
                return this.supplierNameField;
            }
            set {
                this.supplierNameField = value;
                this.RaisePropertyChanged("SupplierName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 6)]
        public string SupplierTin {
            get {
                return this.supplierTinField;
            }
            set {
                this.supplierTinField = value;
                this.RaisePropertyChanged("SupplierTin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 7)]
        public System.DateTime SubmissionDate {
            get {
                return this.submissionDateField;
            }
            set {
                this.submissionDateField = value;
                this.RaisePropertyChanged("SubmissionDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType = "date", Order = 8)]
        public System.DateTime SupplyDate {
            get {
                return this.supplyDateField;
            }
            set {
                this.supplyDateField = value;
                this.RaisePropertyChanged("SupplyDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 9)]
        public bool SignedByBuyer {
            get {
                return this.signedByBuyerField;
            }
            set {
                this.signedByBuyerField = value;
                this.RaisePropertyChanged("SignedByBuyer");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 10)]
        public System.DateTime BuyerSignDate {
            get {
                return this.buyerSignDateField;
            }
            set {
                this.buyerSignDateField = value;
                this.RaisePropertyChanged("BuyerSignDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 11)]
        public System.DateTime InvalidationDate {
            get {
                return this.invalidationDateField;
            }
            set {
                this.invalidationDateField = value;
                this.RaisePropertyChanged("InvalidationDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 12)]
        public int AccDocType {
            get {
                return this.accDocTypeField;
            }
            set {
                this.accDocTypeField = value;
                this.RaisePropertyChanged("AccDocType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 13)]
        public string AdditionalData {
            get {
                return this.additionalDataField;
            }
            set {
                this.additionalDataField = value;
                this.RaisePropertyChanged("AdditionalData");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 14)]
        public string BuyerPassport {
            get {
                return this.buyerPassportField;
            }
            set {
                this.buyerPassportField = value;
                this.RaisePropertyChanged("BuyerPassport");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 15)]
        public double Total {
            get {
                return this.totalField;
            }
            set {
                this.totalField = value;
                this.RaisePropertyChanged("Total");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 16)]
        public string EcrReceipt {
            get {
                return this.ecrReceiptField;
            }
            set {
                this.ecrReceiptField = value;
                this.RaisePropertyChanged("EcrReceipt");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 17)]
        public int AdjustmentDiffFlag {
            get {
                return this.adjustmentDiffFlagField;
            }
            set {
                this.adjustmentDiffFlagField = value;
                this.RaisePropertyChanged("AdjustmentDiffFlag");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AdjustmentDiffFlagSpecified {
            get {
                return this.adjustmentDiffFlagFieldSpecified;
            }
            set {
                this.adjustmentDiffFlagFieldSpecified = value;
                this.RaisePropertyChanged("AdjustmentDiffFlagSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 18)]
        public AccDocListElement ParentInvoiceNumber {
            get {
                return this.parentInvoiceNumberField;
            }
            set {
                this.parentInvoiceNumberField = value;
                this.RaisePropertyChanged("ParentInvoiceNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ReturnedInvoiceList", Order = 19)]
        public AccDocListElement[] ReturnedInvoiceList {
            get {
                return this.returnedInvoiceListField;
            }
            set {
                this.returnedInvoiceListField = value;
                this.RaisePropertyChanged("ReturnedInvoiceList");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 20)]
        public string InvalidationReason {
            get {
                return this.invalidationReasonField;
            }
            set {
                this.invalidationReasonField = value;
                this.RaisePropertyChanged("InvalidationReason");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 21)]
        public int InvalidationType {
            get {
                return this.invalidationTypeField;
            }
            set {
                this.invalidationTypeField = value;
                this.RaisePropertyChanged("InvalidationType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 22)]
        public System.DateTime InvalidationAcceptOrRejectDate {
            get {
                return this.invalidationAcceptOrRejectDateField;
            }
            set {
                this.invalidationAcceptOrRejectDateField = value;
                this.RaisePropertyChanged("InvalidationAcceptOrRejectDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true, Order = 23)]
        public System.Nullable<int> Procedure {
            get {
                return this.procedureField;
            }
            set {
                this.procedureField = value;
                this.RaisePropertyChanged("Procedure");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class InvoiceListElement : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int statusField;
        
        private bool statusFieldSpecified;
        
        private int invoiceStatusField;
        
        private bool invoiceStatusFieldSpecified;
        
        private InvoiceNumber invoiceNumberField;
        
        private string buyerNameField;
        
        private string buyerTinField;
        
        private string supplierNameField;
        
        private string supplierTinField;
        
        private double totalWithoutVatField;
        
        private double totalVatField;
        
        private double totalEnvironmentalFeeField;
        
        private double totalExciseField;
        
        private string ecrReceiptField;
        
        private int adjustmentDiffFlagField;
        
        private bool adjustmentDiffFlagFieldSpecified;
        
        private string buyerEmailField;
        
        private System.Nullable<int> procedureField;
        
        private System.DateTime submissionDateField;
        
        private System.DateTime supplyDateField;
        
        private bool signedByBuyerField;
        
        private System.DateTime buyerSignDateField;
        
        private System.DateTime invalidationDateField;
        
        private int invoiceTypeField;
        
        private string additionalDataField;
        
        private string buyerPassportField;
        
        private InvoiceListElement parentInvoiceNumberField;
        
        private InvoiceListElement[] returnedInvoiceListField;
        
        private string invalidationReasonField;
        
        private int invalidationTypeField;
        
        private System.DateTime invalidationAcceptOrRejectDateField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public int Status {
            get {
                return this.statusField;
            }
            set {
                this.statusField = value;
                this.RaisePropertyChanged("Status");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StatusSpecified {
            get {
                return this.statusFieldSpecified;
            }
            set {
                this.statusFieldSpecified = value;
                this.RaisePropertyChanged("StatusSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 1)]
        public int InvoiceStatus {
            get {
                return this.invoiceStatusField;
            }
            set {
                this.invoiceStatusField = value;
                this.RaisePropertyChanged("InvoiceStatus");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool InvoiceStatusSpecified {
            get {
                return this.invoiceStatusFieldSpecified;
            }
            set {
                this.invoiceStatusFieldSpecified = value;
                this.RaisePropertyChanged("InvoiceStatusSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 2)]
        public InvoiceNumber InvoiceNumber {
            get {
                return this.invoiceNumberField;
            }
            set {
                this.invoiceNumberField = value;
                this.RaisePropertyChanged("InvoiceNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 3)]
        public string BuyerName {
            get {
                return this.buyerNameField;
            }
            set {
                this.buyerNameField = value;
                this.RaisePropertyChanged("BuyerName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 4)]
        public string BuyerTin {
            get {
                return this.buyerTinField;
            }
            set {
                this.buyerTinField = value;
                this.RaisePropertyChanged("BuyerTin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 5)]
        public string SupplierName {
            get {
                return this.supplierNameField;
            }
            set {
                this.supplierNameField = value;
                this.RaisePropertyChanged("SupplierName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 6)]
        public string SupplierTin {
            get {
                return this.supplierTinField;
            }
            set {
                this.supplierTinField = value;
                this.RaisePropertyChanged("SupplierTin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 7)]
        public double TotalWithoutVat {
            get {
                return this.totalWithoutVatField;
            }
            set {
                this.totalWithoutVatField = value;
                this.RaisePropertyChanged("TotalWithoutVat");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 8)]
        public double TotalVat {
            get {
                return this.totalVatField;
            }
            set {
                this.totalVatField = value;
                this.RaisePropertyChanged("TotalVat");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 9)]
        public double TotalEnvironmentalFee {
            get {
                return this.totalEnvironmentalFeeField;
            }
            set {
                this.totalEnvironmentalFeeField = value;
                this.RaisePropertyChanged("TotalEnvironmentalFee");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 10)]
        public double TotalExcise {
            get {
                return this.totalExciseField;
            }
            set {
                this.totalExciseField = value;
                this.RaisePropertyChanged("TotalExcise");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 11)]
        public string EcrReceipt {
            get {
                return this.ecrReceiptField;
            }
            set {
                this.ecrReceiptField = value;
                this.RaisePropertyChanged("EcrReceipt");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 12)]
        public int AdjustmentDiffFlag {
            get {
                return this.adjustmentDiffFlagField;
            }
            set {
                this.adjustmentDiffFlagField = value;
                this.RaisePropertyChanged("AdjustmentDiffFlag");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AdjustmentDiffFlagSpecified {
            get {
                return this.adjustmentDiffFlagFieldSpecified;
            }
            set {
                this.adjustmentDiffFlagFieldSpecified = value;
                this.RaisePropertyChanged("AdjustmentDiffFlagSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 13)]
        public string BuyerEmail {
            get {
                return this.buyerEmailField;
            }
            set {
                this.buyerEmailField = value;
                this.RaisePropertyChanged("BuyerEmail");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true, Order = 14)]
        public System.Nullable<int> Procedure {
            get {
                return this.procedureField;
            }
            set {
                this.procedureField = value;
                this.RaisePropertyChanged("Procedure");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 15)]
        public System.DateTime SubmissionDate {
            get {
                return this.submissionDateField;
            }
            set {
                this.submissionDateField = value;
                this.RaisePropertyChanged("SubmissionDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order = 16)]
        public System.DateTime SupplyDate {
            get {
                return this.supplyDateField;
            }
            set {
                this.supplyDateField = value;
                this.RaisePropertyChanged("SupplyDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 17)]
        public bool SignedByBuyer {
            get {
                return this.signedByBuyerField;
            }
            set {
                this.signedByBuyerField = value;
                this.RaisePropertyChanged("SignedByBuyer");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 18)]
        public System.DateTime BuyerSignDate {
            get {
                return this.buyerSignDateField;
            }
            set {
                this.buyerSignDateField = value;
                this.RaisePropertyChanged("BuyerSignDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 19)]
        public System.DateTime InvalidationDate {
            get {
                return this.invalidationDateField;
            }
            set {
                this.invalidationDateField = value;
                this.RaisePropertyChanged("InvalidationDate");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 20)]
        public int InvoiceType {
            get {
                return this.invoiceTypeField;
            }
            set {
                this.invoiceTypeField = value;
                this.RaisePropertyChanged("InvoiceType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 21)]
        public string AdditionalData {
            get {
                return this.additionalDataField;
            }
            set {
                this.additionalDataField = value;
                this.RaisePropertyChanged("AdditionalData");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 22)]
        public string BuyerPassport {
            get {
                return this.buyerPassportField;
            }
            set {
                this.buyerPassportField = value;
                this.RaisePropertyChanged("BuyerPassport");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 23)]
        public InvoiceListElement ParentInvoiceNumber {
            get {
                return this.parentInvoiceNumberField;
            }
            set {
                this.parentInvoiceNumberField = value;
                this.RaisePropertyChanged("ParentInvoiceNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ReturnedInvoiceList", Order = 24)]
        public InvoiceListElement[] ReturnedInvoiceList {
            get {
                return this.returnedInvoiceListField;
            }
            set {
                this.returnedInvoiceListField = value;
                this.RaisePropertyChanged("ReturnedInvoiceList");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 25)]
        public string InvalidationReason {
            get {
                return this.invalidationReasonField;
            }
            set {
                this.invalidationReasonField = value;
                this.RaisePropertyChanged("InvalidationReason");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 26)]
        public int InvalidationType {
            get {
                return this.invalidationTypeField;
            }
            set {
                this.invalidationTypeField = value;
                this.RaisePropertyChanged("InvalidationType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 27)]
        public System.DateTime InvalidationAcceptOrRejectDate {
            get {
                return this.invalidationAcceptOrRejectDateField;
            }
            set {
                this.invalidationAcceptOrRejectDateField = value;
                this.RaisePropertyChanged("InvalidationAcceptOrRejectDate");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetBookDeclsCountResponse))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetBookDeclsResponse))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetAccDocListCountResponse))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetListCountResponse))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetAccDocsResponse))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetInvoicesResponse))]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class GenericResponse : object, System.ComponentModel.INotifyPropertyChanged {
        
        private Status statusField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public Status Status {
            get {
                return this.statusField;
            }
            set {
                this.statusField = value;
                this.RaisePropertyChanged("Status");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class GetBookDeclsCountResponse : GenericResponse {
        
        private long countField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public long Count {
            get {
                return this.countField;
            }
            set {
                this.countField = value;
                this.RaisePropertyChanged("Count");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class GetBookDeclsResponse : GenericResponse {
        
        private BookDeclsListElement[] bookDeclsListElementField;
        
        [System.Xml.Serialization.XmlElementAttribute("BookDeclsListElement", Order = 0)]
        public BookDeclsListElement[] BookDeclsListElement {
            get {
                return this.bookDeclsListElementField;
            }
            set {
                this.bookDeclsListElementField = value;
                this.RaisePropertyChanged("BookDeclsListElement");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class GetAccDocListCountResponse : GenericResponse {
        
        private AccDocTotalSumDto accDocTotalSumDtoField;
        
        private long countField;
        
        private double totalField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public AccDocTotalSumDto AccDocTotalSumDto {
            get {
                return this.accDocTotalSumDtoField;
            }
            set {
                this.accDocTotalSumDtoField = value;
                this.RaisePropertyChanged("AccDocTotalSumDto");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 1)]
        public long Count {
            get {
                return this.countField;
            }
            set {
                this.countField = value;
                this.RaisePropertyChanged("Count");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 2)]
        public double Total {
            get {
                return this.totalField;
            }
            set {
                this.totalField = value;
                this.RaisePropertyChanged("Total");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public partial class GetListCountResponse : GenericResponse {
        
        private InvoiceTotalSumDto invoiceTotalSumDtoField;
        
        private long countField;
        
        private double totalField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public InvoiceTotalSumDto InvoiceTotalSumDto {
            get {
                return this.invoiceTotalSumDtoField;
            }
            set {
                this.invoiceTotalSumDtoField = value;
                this.RaisePropertyChanged("InvoiceTotalSumDto");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 1)]
        public long Count {
            get {
                return this.countField;
            }
            set {
                this.countField = value;
                this.RaisePropertyChanged("Count");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order = 2)]
        public double Total {
            get {
                return this.totalField;
            }
            set {
                this.totalField = value;
                this.RaisePropertyChanged("Total");
            }
        }
    }
}
