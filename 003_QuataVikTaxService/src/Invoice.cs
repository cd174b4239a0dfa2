namespace QuataVik.TaxService {
    using System.Xml.Serialization;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("8E485D4B-D908-4DD8-9ECF-BD96AFF8B316")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class Invoice : SignableData {
        
        private string userField;
        
        private int typeField;
        
        private GeneralInfo generalInfoField;
        
        private SupplierInfo supplierInfoField;
        
        private OnBehalfOfSupplierInfo onBehalfOfSupplierInfoField;
        
        private BuyerInfo buyerInfoField;
        
        private GoodsInfo goodsInfoField;
        
        private string versionField;
        
        public string User {
            get {
                return this.userField;
            }
            set {
                this.userField = value;
            }
        }
        
        public int Type {
            get {
                return this.typeField;
            }
            set {
                this.typeField = value;
            }
        }
        
        public GeneralInfo GeneralInfo {
            get {
                return this.generalInfoField;
            }
            set {
                this.generalInfoField = value;
            }
        }
        
        public SupplierInfo SupplierInfo {
            get {
                return this.supplierInfoField;
            }
            set {
                this.supplierInfoField = value;
            }
        }
        
        public OnBehalfOfSupplierInfo OnBehalfOfSupplierInfo {
            get {
                return this.onBehalfOfSupplierInfoField;
            }
            set {
                this.onBehalfOfSupplierInfoField = value;
            }
        }
        
        public BuyerInfo BuyerInfo {
            get {
                return this.buyerInfoField;
            }
            set {
                this.buyerInfoField = value;
            }
        }
        
        public GoodsInfo GoodsInfo {
            get {
                return this.goodsInfoField;
            }
            set {
                this.goodsInfoField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Version {
            get {
                return this.versionField;
            }
            set {
                this.versionField = value;
            }
        }
    }
}
