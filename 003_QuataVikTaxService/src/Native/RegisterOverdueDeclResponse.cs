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
    public class RegisterOverdueDeclResponse : GenericResponse
    {
        
        private string dlnField;
        
        [XmlElementAttribute(Order=0)]
        public string dln
        {
            get
            {
                return this.dlnField;
            }
            set
            {
                this.dlnField = value;
                this.RaisePropertyChanged("dln");
            }
        }
    }
}
