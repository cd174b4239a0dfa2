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
    public class AccDocMetadata : INotifyPropertyChanged
    {
        private System.DateTime submissionDateField;
        private bool submissionDateFieldSpecified;
        private System.DateTime coSignDateField;
        private bool coSignDateFieldSpecified;
        private BatchInfo batchInfoField;
        private int invoiceDocStatusField;
        private bool invoiceDocStatusFieldSpecified;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public System.DateTime SubmissionDate
        {
            get
            {
                return this.submissionDateField;
            }
            set
            {
                this.submissionDateField = value;
                RaisePropertyChanged(nameof(SubmissionDate));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool SubmissionDateSpecified
        {
            get
            {
                return this.submissionDateFieldSpecified;
            }
            set
            {
                this.submissionDateFieldSpecified = value;
                RaisePropertyChanged(nameof(SubmissionDateSpecified));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 1)]
        public System.DateTime CoSignDate
        {
            get
            {
                return this.coSignDateField;
            }
            set
            {
                this.coSignDateField = value;
                RaisePropertyChanged(nameof(CoSignDate));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool CoSignDateSpecified
        {
            get
            {
                return this.coSignDateFieldSpecified;
            }
            set
            {
                this.coSignDateFieldSpecified = value;
                RaisePropertyChanged(nameof(CoSignDateSpecified));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 2)]
        public BatchInfo BatchInfo
        {
            get
            {
                return this.batchInfoField;
            }
            set
            {
                this.batchInfoField = value;
                RaisePropertyChanged(nameof(BatchInfo));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 3)]
        public int InvoiceDocStatus
        {
            get
            {
                return this.invoiceDocStatusField;
            }
            set
            {
                this.invoiceDocStatusField = value;
                RaisePropertyChanged(nameof(InvoiceDocStatus));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool InvoiceDocStatusSpecified
        {
            get
            {
                return this.invoiceDocStatusFieldSpecified;
            }
            set
            {
                this.invoiceDocStatusFieldSpecified = value;
                RaisePropertyChanged(nameof(InvoiceDocStatusSpecified));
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
    public class BatchInfo : INotifyPropertyChanged
    {
        private int batchIdField;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public int BatchId
        {
            get
            {
                return this.batchIdField;
            }
            set
            {
                this.batchIdField = value;
                RaisePropertyChanged(nameof(BatchId));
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
