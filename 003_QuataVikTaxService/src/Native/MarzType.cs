using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;
using System.ComponentModel;

namespace QuataVik.TaxService.Native
{

    /// <remarks/>
    [GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public class MarzType : INotifyPropertyChanged
    {
        private string marzCodeField;
        private string marzNameField;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public string MarzCode
        {
            get
            {
                return this.marzCodeField;
            }
            set
            {
                this.marzCodeField = value;
                RaisePropertyChanged(nameof(MarzCode));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 1)]
        public string MarzName
        {
            get
            {
                return this.marzNameField;
            }
            set
            {
                this.marzNameField = value;
                RaisePropertyChanged(nameof(MarzName));
            }
        }
        public new event PropertyChangedEventHandler PropertyChanged;
        protected void RaisePropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
