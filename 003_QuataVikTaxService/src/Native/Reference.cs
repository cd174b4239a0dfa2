namespace QuataVik.TaxService.Native {
    
    
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetBookDeclsRequest))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetAccDocsRequest))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GetInvoicesRequest))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GenericAuthenticatedRequest : object, System.ComponentModel.INotifyPropertyChanged {
        
        private AuthToken authTokenField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public AuthToken AuthToken {
            get {
                return this.authTokenField;
            }
            set {
                this.authTokenField = value;
                this.RaisePropertyChanged("AuthToken");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class AuthToken : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string valueField;
        
        [System.Xml.Serialization.XmlTextAttribute()]
        public string Value {
            get {
                return this.valueField;
            }
            set {
                this.valueField = value;
                this.RaisePropertyChanged("Value");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetBookDeclsRequest : GenericAuthenticatedRequest {
        
        private BookDeclFilter bookDeclFilterField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public BookDeclFilter BookDeclFilter {
            get {
                return this.bookDeclFilterField;
            }
            set {
                this.bookDeclFilterField = value;
                this.RaisePropertyChanged("BookDeclFilter");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class BookDeclFilter : object, System.ComponentModel.INotifyPropertyChanged {
        
        private SortCondition sortConditionField;
        
        private int startPositionField;
        
        private bool startPositionFieldSpecified;
        
        private int countField;
        
        private bool countFieldSpecified;
        
        private System.DateTime submitDateStartField;
        
        private bool submitDateStartFieldSpecified;
        
        private System.DateTime submitDateEndField;
        
        private bool submitDateEndFieldSpecified;
        
        private int typeField;
        
        private bool typeFieldSpecified;
        
        private string tinField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public SortCondition SortCondition {
            get {
                return this.sortConditionField;
            }
            set {
                this.sortConditionField = value;
                this.RaisePropertyChanged("SortCondition");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public int StartPosition {
            get {
                return this.startPositionField;
            }
            set {
                this.startPositionField = value;
                this.RaisePropertyChanged("StartPosition");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StartPositionSpecified {
            get {
                return this.startPositionFieldSpecified;
            }
            set {
                this.startPositionFieldSpecified = value;
                this.RaisePropertyChanged("StartPositionSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public int Count {
            get {
                return this.countField;
            }
            set {
                this.countField = value;
                this.RaisePropertyChanged("Count");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool CountSpecified {
            get {
                return this.countFieldSpecified;
            }
            set {
                this.countFieldSpecified = value;
                this.RaisePropertyChanged("CountSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order=3)]
        public System.DateTime SubmitDateStart {
            get {
                return this.submitDateStartField;
            }
            set {
                this.submitDateStartField = value;
                this.RaisePropertyChanged("SubmitDateStart");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SubmitDateStartSpecified {
            get {
                return this.submitDateStartFieldSpecified;
            }
            set {
                this.submitDateStartFieldSpecified = value;
                this.RaisePropertyChanged("SubmitDateStartSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order=4)]
        public System.DateTime SubmitDateEnd {
            get {
                return this.submitDateEndField;
            }
            set {
                this.submitDateEndField = value;
                this.RaisePropertyChanged("SubmitDateEnd");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SubmitDateEndSpecified {
            get {
                return this.submitDateEndFieldSpecified;
            }
            set {
                this.submitDateEndFieldSpecified = value;
                this.RaisePropertyChanged("SubmitDateEndSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public int Type {
            get {
                return this.typeField;
            }
            set {
                this.typeField = value;
                this.RaisePropertyChanged("Type");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TypeSpecified {
            get {
                return this.typeFieldSpecified;
            }
            set {
                this.typeFieldSpecified = value;
                this.RaisePropertyChanged("TypeSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string Tin {
            get {
                return this.tinField;
            }
            set {
                this.tinField = value;
                this.RaisePropertyChanged("Tin");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetAccDocsRequest : GenericAuthenticatedRequest {
        
        private AccDocFilter accDocFilterField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public AccDocFilter AccDocFilter {
            get {
                return this.accDocFilterField;
            }
            set {
                this.accDocFilterField = value;
                this.RaisePropertyChanged("AccDocFilter");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class AccDocFilter : object, System.ComponentModel.INotifyPropertyChanged {
        
        private SortCondition sortConditionField;
        
        private int startPositionField;
        
        private bool startPositionFieldSpecified;
        
        private int countField;
        
        private bool countFieldSpecified;
        
        private System.DateTime submitDateStartField;
        
        private bool submitDateStartFieldSpecified;
        
        private System.DateTime submitDateEndField;
        
        private bool submitDateEndFieldSpecified;
        
        private string accDocNumberField;
        
        private string supplierTinField;
        
        private string supplierNameField;
        
        private decimal totalMinimumField;
        
        private bool totalMinimumFieldSpecified;
        
        private decimal totalMaximumField;
        
        private bool totalMaximumFieldSpecified;
        
        private string buyerTinField;
        
        private string buyerNameField;
        
        private int adjustingTypeField;
        
        private bool adjustingTypeFieldSpecified;
        
        private bool resignNeededField;
        
        private bool resignNeededFieldSpecified;
        
        private int[] nonPermittedAccDocTypeListField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public SortCondition SortCondition {
            get {
                return this.sortConditionField;
            }
            set {
                this.sortConditionField = value;
                this.RaisePropertyChanged("SortCondition");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public int StartPosition {
            get {
                return this.startPositionField;
            }
            set {
                this.startPositionField = value;
                this.RaisePropertyChanged("StartPosition");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StartPositionSpecified {
            get {
                return this.startPositionFieldSpecified;
            }
            set {
                this.startPositionFieldSpecified = value;
                this.RaisePropertyChanged("StartPositionSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public int Count {
            get {
                return this.countField;
            }
            set {
                this.countField = value;
                this.RaisePropertyChanged("Count");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool CountSpecified {
            get {
                return this.countFieldSpecified;
            }
            set {
                this.countFieldSpecified = value;
                this.RaisePropertyChanged("CountSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order=3)]
        public System.DateTime SubmitDateStart {
            get {
                return this.submitDateStartField;
            }
            set {
                this.submitDateStartField = value;
                this.RaisePropertyChanged("SubmitDateStart");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SubmitDateStartSpecified {
            get {
                return this.submitDateStartFieldSpecified;
            }
            set {
                this.submitDateStartFieldSpecified = value;
                this.RaisePropertyChanged("SubmitDateStartSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order=4)]
        public System.DateTime SubmitDateEnd {
            get {
                return this.submitDateEndField;
            }
            set {
                this.submitDateEndField = value;
                this.RaisePropertyChanged("SubmitDateEnd");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SubmitDateEndSpecified {
            get {
                return this.submitDateEndFieldSpecified;
            }
            set {
                this.submitDateEndFieldSpecified = value;
                this.RaisePropertyChanged("SubmitDateEndSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public string AccDocNumber {
            get {
                return this.accDocNumberField;
            }
            set {
                this.accDocNumberField = value;
                this.RaisePropertyChanged("AccDocNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string SupplierTin {
            get {
                return this.supplierTinField;
            }
            set {
                this.supplierTinField = value;
                this.RaisePropertyChanged("SupplierTin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string SupplierName {
            get {
                return this.supplierNameField;
            }
            set {
                this.supplierNameField = value;
                this.RaisePropertyChanged("SupplierName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public decimal TotalMinimum {
            get {
                return this.totalMinimumField;
            }
            set {
                this.totalMinimumField = value;
                this.RaisePropertyChanged("TotalMinimum");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalMinimumSpecified {
            get {
                return this.totalMinimumFieldSpecified;
            }
            set {
                this.totalMinimumFieldSpecified = value;
                this.RaisePropertyChanged("TotalMinimumSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=9)]
        public decimal TotalMaximum {
            get {
                return this.totalMaximumField;
            }
            set {
                this.totalMaximumField = value;
                this.RaisePropertyChanged("TotalMaximum");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalMaximumSpecified {
            get {
                return this.totalMaximumFieldSpecified;
            }
            set {
                this.totalMaximumFieldSpecified = value;
                this.RaisePropertyChanged("TotalMaximumSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=10)]
        public string BuyerTin {
            get {
                return this.buyerTinField;
            }
            set {
                this.buyerTinField = value;
                this.RaisePropertyChanged("BuyerTin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=11)]
        public string BuyerName {
            get {
                return this.buyerNameField;
            }
            set {
                this.buyerNameField = value;
                this.RaisePropertyChanged("BuyerName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=12)]
        public int AdjustingType {
            get {
                return this.adjustingTypeField;
            }
            set {
                this.adjustingTypeField = value;
                this.RaisePropertyChanged("AdjustingType");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AdjustingTypeSpecified {
            get {
                return this.adjustingTypeFieldSpecified;
            }
            set {
                this.adjustingTypeFieldSpecified = value;
                this.RaisePropertyChanged("AdjustingTypeSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=13)]
        public bool ResignNeeded {
            get {
                return this.resignNeededField;
            }
            set {
                this.resignNeededField = value;
                this.RaisePropertyChanged("ResignNeeded");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ResignNeededSpecified {
            get {
                return this.resignNeededFieldSpecified;
            }
            set {
                this.resignNeededFieldSpecified = value;
                this.RaisePropertyChanged("ResignNeededSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("NonPermittedAccDocTypeList", Order=14)]
        public int[] NonPermittedAccDocTypeList {
            get {
                return this.nonPermittedAccDocTypeListField;
            }
            set {
                this.nonPermittedAccDocTypeListField = value;
                this.RaisePropertyChanged("NonPermittedAccDocTypeList");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetInvoicesRequest : GenericAuthenticatedRequest {
        
        private InvoiceFilter invoiceFilterField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public InvoiceFilter InvoiceFilter {
            get {
                return this.invoiceFilterField;
            }
            set {
                this.invoiceFilterField = value;
                this.RaisePropertyChanged("InvoiceFilter");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class InvoiceFilter : object, System.ComponentModel.INotifyPropertyChanged {
        
        private SortCondition sortConditionField;
        
        private int startPositionField;
        
        private bool startPositionFieldSpecified;
        
        private int countField;
        
        private bool countFieldSpecified;
        
        private System.DateTime submitDateStartField;
        
        private bool submitDateStartFieldSpecified;
        
        private System.DateTime submitDateEndField;
        
        private bool submitDateEndFieldSpecified;
        
        private string invoiceNumberField;
        
        private string supplierTinField;
        
        private string supplierNameField;
        
        private string buyerTinField;
        
        private string buyerNameField;
        
        private decimal totalWithoutVatMinimumField;
        
        private bool totalWithoutVatMinimumFieldSpecified;
        
        private decimal totalWithoutVatMaximumField;
        
        private bool totalWithoutVatMaximumFieldSpecified;
        
        private decimal totalVatMinimumField;
        
        private bool totalVatMinimumFieldSpecified;
        
        private decimal totalVatMaximumField;
        
        private bool totalVatMaximumFieldSpecified;
        
        private System.DateTime supplyDateStartField;
        
        private bool supplyDateStartFieldSpecified;
        
        private System.DateTime supplyDateEndField;
        
        private bool supplyDateEndFieldSpecified;
        
        private int adjustingTypeField;
        
        private bool adjustingTypeFieldSpecified;
        
        private bool resignNeededField;
        
        private bool resignNeededFieldSpecified;
        
        private int[] nonPermittedInvoiceTypeListField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public SortCondition SortCondition {
            get {
                return this.sortConditionField;
            }
            set {
                this.sortConditionField = value;
                this.RaisePropertyChanged("SortCondition");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public int StartPosition {
            get {
                return this.startPositionField;
            }
            set {
                this.startPositionField = value;
                this.RaisePropertyChanged("StartPosition");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StartPositionSpecified {
            get {
                return this.startPositionFieldSpecified;
            }
            set {
                this.startPositionFieldSpecified = value;
                this.RaisePropertyChanged("StartPositionSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public int Count {
            get {
                return this.countField;
            }
            set {
                this.countField = value;
                this.RaisePropertyChanged("Count");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool CountSpecified {
            get {
                return this.countFieldSpecified;
            }
            set {
                this.countFieldSpecified = value;
                this.RaisePropertyChanged("CountSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order=3)]
        public System.DateTime SubmitDateStart {
            get {
                return this.submitDateStartField;
            }
            set {
                this.submitDateStartField = value;
                this.RaisePropertyChanged("SubmitDateStart");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SubmitDateStartSpecified {
            get {
                return this.submitDateStartFieldSpecified;
            }
            set {
                this.submitDateStartFieldSpecified = value;
                this.RaisePropertyChanged("SubmitDateStartSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order=4)]
        public System.DateTime SubmitDateEnd {
            get {
                return this.submitDateEndField;
            }
            set {
                this.submitDateEndField = value;
                this.RaisePropertyChanged("SubmitDateEnd");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SubmitDateEndSpecified {
            get {
                return this.submitDateEndFieldSpecified;
            }
            set {
                this.submitDateEndFieldSpecified = value;
                this.RaisePropertyChanged("SubmitDateEndSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public string InvoiceNumber {
            get {
                return this.invoiceNumberField;
            }
            set {
                this.invoiceNumberField = value;
                this.RaisePropertyChanged("InvoiceNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string SupplierTin {
            get {
                return this.supplierTinField;
            }
            set {
                this.supplierTinField = value;
                this.RaisePropertyChanged("SupplierTin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string SupplierName {
            get {
                return this.supplierNameField;
            }
            set {
                this.supplierNameField = value;
                this.RaisePropertyChanged("SupplierName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public string BuyerTin {
            get {
                return this.buyerTinField;
            }
            set {
                this.buyerTinField = value;
                this.RaisePropertyChanged("BuyerTin");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=9)]
        public string BuyerName {
            get {
                return this.buyerNameField;
            }
            set {
                this.buyerNameField = value;
                this.RaisePropertyChanged("BuyerName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=10)]
        public decimal TotalWithoutVatMinimum {
            get {
                return this.totalWithoutVatMinimumField;
            }
            set {
                this.totalWithoutVatMinimumField = value;
                this.RaisePropertyChanged("TotalWithoutVatMinimum");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalWithoutVatMinimumSpecified {
            get {
                return this.totalWithoutVatMinimumFieldSpecified;
            }
            set {
                this.totalWithoutVatMinimumFieldSpecified = value;
                this.RaisePropertyChanged("TotalWithoutVatMinimumSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=11)]
        public decimal TotalWithoutVatMaximum {
            get {
                return this.totalWithoutVatMaximumField;
            }
            set {
                this.totalWithoutVatMaximumField = value;
                this.RaisePropertyChanged("TotalWithoutVatMaximum");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalWithoutVatMaximumSpecified {
            get {
                return this.totalWithoutVatMaximumFieldSpecified;
            }
            set {
                this.totalWithoutVatMaximumFieldSpecified = value;
                this.RaisePropertyChanged("TotalWithoutVatMaximumSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=12)]
        public decimal TotalVatMinimum {
            get {
                return this.totalVatMinimumField;
            }
            set {
                this.totalVatMinimumField = value;
                this.RaisePropertyChanged("TotalVatMinimum");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalVatMinimumSpecified {
            get {
                return this.totalVatMinimumFieldSpecified;
            }
            set {
                this.totalVatMinimumFieldSpecified = value;
                this.RaisePropertyChanged("TotalVatMinimumSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=13)]
        public decimal TotalVatMaximum {
            get {
                return this.totalVatMaximumField;
            }
            set {
                this.totalVatMaximumField = value;
                this.RaisePropertyChanged("TotalVatMaximum");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TotalVatMaximumSpecified {
            get {
                return this.totalVatMaximumFieldSpecified;
            }
            set {
                this.totalVatMaximumFieldSpecified = value;
                this.RaisePropertyChanged("TotalVatMaximumSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order=14)]
        public System.DateTime SupplyDateStart {
            get {
                return this.supplyDateStartField;
            }
            set {
                this.supplyDateStartField = value;
                this.RaisePropertyChanged("SupplyDateStart");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SupplyDateStartSpecified {
            get {
                return this.supplyDateStartFieldSpecified;
            }
            set {
                this.supplyDateStartFieldSpecified = value;
                this.RaisePropertyChanged("SupplyDateStartSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="date", Order=15)]
        public System.DateTime SupplyDateEnd {
            get {
                return this.supplyDateEndField;
            }
            set {
                this.supplyDateEndField = value;
                this.RaisePropertyChanged("SupplyDateEnd");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SupplyDateEndSpecified {
            get {
                return this.supplyDateEndFieldSpecified;
            }
            set {
                this.supplyDateEndFieldSpecified = value;
                this.RaisePropertyChanged("SupplyDateEndSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=16)]
        public int AdjustingType {
            get {
                return this.adjustingTypeField;
            }
            set {
                this.adjustingTypeField = value;
                this.RaisePropertyChanged("AdjustingType");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AdjustingTypeSpecified {
            get {
                return this.adjustingTypeFieldSpecified;
            }
            set {
                this.adjustingTypeFieldSpecified = value;
                this.RaisePropertyChanged("AdjustingTypeSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=17)]
        public bool ResignNeeded {
            get {
                return this.resignNeededField;
            }
            set {
                this.resignNeededField = value;
                this.RaisePropertyChanged("ResignNeeded");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ResignNeededSpecified {
            get {
                return this.resignNeededFieldSpecified;
            }
            set {
                this.resignNeededFieldSpecified = value;
                this.RaisePropertyChanged("ResignNeededSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("NonPermittedInvoiceTypeList", Order=18)]
        public int[] NonPermittedInvoiceTypeList {
            get {
                return this.nonPermittedInvoiceTypeListField;
            }
            set {
                this.nonPermittedInvoiceTypeListField = value;
                this.RaisePropertyChanged("NonPermittedInvoiceTypeList");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class OnlineUserPermissionDTO : object, System.ComponentModel.INotifyPropertyChanged {
        
        private long userIdField;
        
        private OnlineContentPermissionDTO[] contentPermissionListField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public long userId {
            get {
                return this.userIdField;
            }
            set {
                this.userIdField = value;
                this.RaisePropertyChanged("userId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ContentPermissionList", Order=1)]
        public OnlineContentPermissionDTO[] ContentPermissionList {
            get {
                return this.contentPermissionListField;
            }
            set {
                this.contentPermissionListField = value;
                this.RaisePropertyChanged("ContentPermissionList");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class OnlineContentPermissionDTO : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string contentCodeField;
        
        private string descField;
        
        private string permissionCodeField;
        
        private string typeField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string ContentCode {
            get {
                return this.contentCodeField;
            }
            set {
                this.contentCodeField = value;
                this.RaisePropertyChanged("ContentCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string Desc {
            get {
                return this.descField;
            }
            set {
                this.descField = value;
                this.RaisePropertyChanged("Desc");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string PermissionCode {
            get {
                return this.permissionCodeField;
            }
            set {
                this.permissionCodeField = value;
                this.RaisePropertyChanged("PermissionCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string Type {
            get {
                return this.typeField;
            }
            set {
                this.typeField = value;
                this.RaisePropertyChanged("Type");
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
}
