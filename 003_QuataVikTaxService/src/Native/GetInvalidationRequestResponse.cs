using System;
using System.ComponentModel;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace QuataVik.TaxService.Native {
    /// <remarks/>
    [GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlType(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetInvalidationRequestResponse : GenericResponse {
        
        private byte[] docField;
        
        /// <remarks/>
        [XmlElementAttribute(DataType="base64Binary", Order=0)]
        public byte[] Doc {
            get {
                return this.docField;
            }
            set {
                this.docField = value;
                this.RaisePropertyChanged("Doc");
            }
        }
    }
}
