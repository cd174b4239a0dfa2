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
    public class SignedAccDocData : INotifyPropertyChanged
    {
        private Data dataField;

        private Signature[] signatureField;

        private AccDocMetadata accDocMetadataField;

        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public Data Data
        {
            get
            {
                return this.dataField;
            }
            set
            {
                this.dataField = value;
                RaisePropertyChanged(nameof(Data));
            }
        }

        /// <remarks/>
        [XmlElementAttribute("Signature", Order = 1)]
        public Signature[] Signature
        {
            get
            {
                return this.signatureField;
            }
            set
            {
                this.signatureField = value;
                RaisePropertyChanged(nameof(Signature));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 2)]
        public AccDocMetadata AccDocMetadata
        {
            get
            {
                return this.accDocMetadataField;
            }
            set
            {
                this.accDocMetadataField = value;
                RaisePropertyChanged(nameof(AccDocMetadata));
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

    /// <remarks/>
    [GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public class Data : INotifyPropertyChanged
    {
        private SignableData signableDataField;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public SignableData SignableData
        {
            get
            {
                return this.signableDataField;
            }
            set
            {
                this.signableDataField = value;
                RaisePropertyChanged(nameof(SignableData));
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
