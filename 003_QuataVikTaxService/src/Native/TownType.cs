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
    public class TownType : INotifyPropertyChanged
    {
        private long townIdField;
        private string townNameField;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public long TownId
        {
            get
            {
                return this.townIdField;
            }
            set
            {
                this.townIdField = value;
                RaisePropertyChanged(nameof(TownId));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 1)]
        public string TownName
        {
            get
            {
                return this.townNameField;
            }
            set
            {
                this.townNameField = value;
                RaisePropertyChanged(nameof(TownName));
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
