using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;
using System.ComponentModel;

namespace QuataVik.TaxService.Native
{

    /// <remarks/>
    [Serializable()]
    [XmlIncludeAttribute(typeof(BatchResponse))]
    [XmlIncludeAttribute(typeof(InvoiceNumberBatch))]
    [XmlIncludeAttribute(typeof(InvoiceNumberRequest))]
    [XmlIncludeAttribute(typeof(AccDocInvalidationRequest))]
    [XmlIncludeAttribute(typeof(InvalidationRequest))]
    [XmlIncludeAttribute(typeof(InvalidationBatch))]
    [XmlIncludeAttribute(typeof(InvoiceBatch))]
    [XmlIncludeAttribute(typeof(AccDocBatch))]
    [XmlIncludeAttribute(typeof(AccountingDocument))]
    [XmlIncludeAttribute(typeof(BookDecl))]
    [XmlIncludeAttribute(typeof(Invoice))]
    [GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public class SignableData : INotifyPropertyChanged
    {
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
    public class BatchResponse : SignableData
    {
        private int batchIdField;
        private BatchError[] batchErrorsField;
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

        /// <remarks/>
        [XmlArrayAttribute(Order = 1)]
        [XmlArrayItemAttribute(IsNullable = false)]
        public BatchError[] BatchErrors
        {
            get
            {
                return this.batchErrorsField;
            }
            set
            {
                this.batchErrorsField = value;
                RaisePropertyChanged(nameof(BatchErrors));
            }
        }
    }
}
