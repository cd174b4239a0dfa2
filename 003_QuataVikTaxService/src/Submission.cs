using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Xml.Serialization;

namespace QuataVik.TaxService
{
  [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
  [SerializableAttribute()]
  [DebuggerStepThroughAttribute()]
  [DesignerCategoryAttribute("code")]
  [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
  [XmlRootAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions", IsNullable = false)]
  [ComVisible(true)]
  [Guid("76932947-1A03-4B49-B847-E78BBF722435")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class SignedData
  {
    private Data dataField;

    private Signature[] signatureField;

    private InvoiceMetadata invoiceMetadataField;

    public Data Data
    {
      get
      {
        return this.dataField;
      }
      set
      {
        this.dataField = value;
      }
    }

    [XmlElementAttribute("Signature")]
    public Signature[] Signature
    {
      get
      {
        return this.signatureField;
      }
      set
      {
        this.signatureField = value;
      }
    }

    public InvoiceMetadata InvoiceMetadata
    {
      get
      {
        return this.invoiceMetadataField;
      }
      set
      {
        this.invoiceMetadataField = value;
      }
    }
  }

  [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
  [SerializableAttribute()]
  [DebuggerStepThroughAttribute()]
  [DesignerCategoryAttribute("code")]
  [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
  [XmlRootAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions", IsNullable = false)]
  [ComVisible(true)]
  [Guid("E35162CB-574E-44E6-9A57-D27B4951596F")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class Data
  {
    private SignableData signableDataField;

    public SignableData SignableData
    {
      get
      {
        return this.signableDataField;
      }
      set
      {
        this.signableDataField = value;
      }
    }
  }

  [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
  [SerializableAttribute()]
  [DebuggerStepThroughAttribute()]
  [DesignerCategoryAttribute("code")]
  [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
  [XmlIncludeAttribute(typeof(InvalidationRequest))]
  [XmlIncludeAttribute(typeof(InvalidationBatch))]
  [XmlIncludeAttribute(typeof(Invoice))]
  [XmlIncludeAttribute(typeof(InvoiceBatch))]
  [ComVisible(true)]
  [Guid("D843ECDA-BA93-48B6-8196-A5D122CC40CC")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class SignableData
  {
  }

  [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
  [SerializableAttribute()]
  [DebuggerStepThroughAttribute()]
  [DesignerCategoryAttribute("code")]
  [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
  [ComVisible(true)]
  [Guid("88017682-81E2-4A17-B573-57F1BF25E263")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class BatchInfo
  {
    private int batchIdField;

    public int BatchId
    {
      get
      {
        return this.batchIdField;
      }
      set
      {
        this.batchIdField = value;
      }
    }
  }

  [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
  [SerializableAttribute()]
  [DebuggerStepThroughAttribute()]
  [DesignerCategoryAttribute("code")]
  [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
  [ComVisible(true)]
  [Guid("758F7C62-1FF4-432A-9B45-668869078184")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class InvoiceMetadata
  {
    private System.DateTime submissionDateField;

    private bool submissionDateFieldSpecified;

    private System.DateTime coSignDateField;

    private bool coSignDateFieldSpecified;

    private BatchInfo batchInfoField;

    private int invoiceDocStatusField;

    private bool invoiceDocStatusFieldSpecified;

    public System.DateTime SubmissionDate
    {
      get
      {
        return this.submissionDateField;
      }
      set
      {
        this.submissionDateField = value;
      }
    }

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
      }
    }

    public System.DateTime CoSignDate
    {
      get
      {
        return this.coSignDateField;
      }
      set
      {
        this.coSignDateField = value;
      }
    }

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
      }
    }

    public BatchInfo BatchInfo
    {
      get
      {
        return this.batchInfoField;
      }
      set
      {
        this.batchInfoField = value;
      }
    }

    public int InvoiceDocStatus
    {
      get
      {
        return this.invoiceDocStatusField;
      }
      set
      {
        this.invoiceDocStatusField = value;
      }
    }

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
      }
    }
  }

  [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
  [SerializableAttribute()]
  [DebuggerStepThroughAttribute()]
  [DesignerCategoryAttribute("code")]
  [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
  [ComVisible(true)]
  [Guid("501C3338-9364-4270-A915-26AF7D4903D1")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class Signature
  {
    private string signatureTypeField;

    private byte[] signatureValueField;

    public string SignatureType
    {
      get
      {
        return this.signatureTypeField;
      }
      set
      {
        this.signatureTypeField = value;
      }
    }

    [XmlElementAttribute(DataType = "base64Binary")]
    public byte[] SignatureValue
    {
      get
      {
        return this.signatureValueField;
      }
      set
      {
        this.signatureValueField = value;
      }
    }
  }

  [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
  [SerializableAttribute()]
  [DebuggerStepThroughAttribute()]
  [DesignerCategoryAttribute("code")]
  [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
  [ComVisible(true)]
  [Guid("0B2E8F68-B3CA-4E2E-9645-F2488DB155BD")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class InvalidationBatchEntry
  {
    private InvoiceNumber invoiceNumberField;

    private string reasonField;

    public InvoiceNumber InvoiceNumber
    {
      get
      {
        return this.invoiceNumberField;
      }
      set
      {
        this.invoiceNumberField = value;
      }
    }

    public string Reason
    {
      get
      {
        return this.reasonField;
      }
      set
      {
        this.reasonField = value;
      }
    }
  }

  [GeneratedCodeAttribute("xsd", "4.6.1055.0")]
  [SerializableAttribute()]
  [DebuggerStepThroughAttribute()]
  [DesignerCategoryAttribute("code")]
  [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
  [ComVisible(true)]
  [Guid("B7408838-CBBF-4FAA-AD87-E13E79C95F45")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class InvoiceNumber
  {
    private string numberField;

    private string seriesField;

    public string Number
    {
      get
      {
        return this.numberField;
      }
      set
      {
        this.numberField = value;
      }
    }

    public string Series
    {
      get
      {
        return this.seriesField;
      }
      set
      {
        this.seriesField = value;
      }
    }
  }
}
