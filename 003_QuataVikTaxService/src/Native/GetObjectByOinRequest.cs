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
    public class GetObjectByOinRequest : GenericAuthenticatedRequest
    {
        
        private long oinField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public long Oin
        {
            get
            {
                return this.oinField;
            }
            set
            {
                this.oinField = value;
                this.RaisePropertyChanged("Oin");
            }
        }
    }
}
