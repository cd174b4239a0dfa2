namespace QuataVik.TaxService.Native
{
    using System;
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Xml.Serialization;
    using System.Diagnostics;


    [GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [SerializableAttribute()]
    [XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    public class GetTpBookListResponse : GenericResponse
    {
        
        private TpBookListElement[] tpBookListElementField;
        
        [XmlElementAttribute("TpBookListElement", Order=0)]
        public TpBookListElement[] TpBookListElement
        {
            get
            {
                return this.tpBookListElementField;
            }
            set
            {
                this.tpBookListElementField = value;
                this.RaisePropertyChanged("TpBookListElement");
            }
        }
    }
}
