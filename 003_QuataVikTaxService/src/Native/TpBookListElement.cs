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
    public class TpBookListElement : INotifyPropertyChanged
    {
        private string tpBookNumberField;
        private string tpStumpNumberField;
        private long oinField;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public string TpBookNumber
        {
            get
            {
                return this.tpBookNumberField;
            }
            set
            {
                this.tpBookNumberField = value;
                RaisePropertyChanged(nameof(TpBookNumber));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 1)]
        public string TpStumpNumber
        {
            get
            {
                return this.tpStumpNumberField;
            }
            set
            {
                this.tpStumpNumberField = value;
                RaisePropertyChanged(nameof(TpStumpNumber));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 2)]
        public long Oin
        {
            get
            {
                return this.oinField;
            }
            set
            {
                this.oinField = value;
                RaisePropertyChanged(nameof(Oin));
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
