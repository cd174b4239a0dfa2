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
    public class GetParentDocByInvoiceNumberResponse : GenericResponse {
        
        private byte[] parentDocField;
        
        private int parentStatusField;
        
        private bool parentStatusFieldSpecified;
        
        private Child[] childrenDocListField;
        
        /// <remarks/>
        [XmlElementAttribute(DataType="base64Binary", Order=0)]
        public byte[] ParentDoc {
            get {
                return this.parentDocField;
            }
            set {
                this.parentDocField = value;
                this.RaisePropertyChanged("ParentDoc");
            }
        }
        
        /// <remarks/>
        [XmlElementAttribute(Order=1)]
        public int ParentStatus {
            get {
                return this.parentStatusField;
            }
            set {
                this.parentStatusField = value;
                this.RaisePropertyChanged("ParentStatus");
            }
        }
        
        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool ParentStatusSpecified {
            get {
                return this.parentStatusFieldSpecified;
            }
            set {
                this.parentStatusFieldSpecified = value;
                this.RaisePropertyChanged("ParentStatusSpecified");
            }
        }
        
        /// <remarks/>
        [XmlArrayAttribute(Order=2)]
        [XmlArrayItemAttribute(IsNullable=false)]
        public Child[] ChildrenDocList {
            get {
                return this.childrenDocListField;
            }
            set {
                this.childrenDocListField = value;
                this.RaisePropertyChanged("ChildrenDocList");
            }
        }
    }
}
