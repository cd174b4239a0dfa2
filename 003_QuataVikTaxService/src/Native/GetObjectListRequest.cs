namespace QuataVik.TaxService.Native
{
    using System;
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Xml.Serialization;


    [GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetObjectListRequest : GenericAuthenticatedRequest
    {
        
        private ObjectFilter objectFilterField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public ObjectFilter ObjectFilter
        {
            get
            {
                return this.objectFilterField;
            }
            set
            {
                this.objectFilterField = value;
                this.RaisePropertyChanged("ObjectFilter");
            }
        }
    }
}
