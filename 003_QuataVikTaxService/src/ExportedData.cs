namespace QuataVik.TaxService {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.GuidAttribute("4D9A812A-E751-4A45-96C7-C836FD5B3ADC")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", IsNullable=false)]
    public class ExportedData {
        
        private object[] itemsField;
        
        [System.Xml.Serialization.XmlElementAttribute("Invoice", typeof(Invoice))]
        [System.Xml.Serialization.XmlElementAttribute("SignedData", typeof(SignedData))]
        public object[] Items {
            get {
                return this.itemsField;
            }
            set {
                this.itemsField = value;
            }
        }
    }
}
