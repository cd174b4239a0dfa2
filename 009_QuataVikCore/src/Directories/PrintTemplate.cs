/*
 * Describes a print template by name, caption and file extension, and classifies it from the
 * extension alone. FileTypeName returns the first kind that matches, testing in the order inner
 * template, Word, Excel, XSD and XML. All extension checks are case-sensitive and expect the
 * leading dot, such as ".repx".
 */
using System;

namespace QuataVik.Core.Directories
{
  public class PrintTemplate
  {
    #region Fields

    private string mName;
    private string mCaption;
    private string mFileExtension;

    #endregion

    #region Constructors

    public PrintTemplate(string Name, string Caption, string FileExtension)
    {
      mName = Name;
      mCaption = Caption;
      mFileExtension = FileExtension;
      SubstituteInMemory = false;
    }

    #endregion

    #region Public

    public string Name
    {
      get { return mName; }
    }

    public string Caption
    {
      get { return mCaption; }
    }

    public string FileExtension
    {
      get { return mFileExtension; }
    }

    public bool SubstituteInMemory
    {
      get;
      set;
    }

    /// <summary>
    /// The name of the template that a copy is made from.
    /// </summary>
    public string Source
    {
      get;
      set;
    }

    public string FileTypeName
    {
      get
      {
        if (IsInnerTemplate) return Resources.InnerPrintTemplate;
        if (IsWordTemplate) return "Word Document";
        if (IsExcelTemplate) return "Excel Worksheet";
        if (IsXSD) return "XSD Schema";
        if (IsInnerXml) return "XML File";
        return Resources.Unknown;
      }
    }

    public bool IsInnerTemplate
    {
      get { return FileExtension == ".repx" || FileExtension == ".xml"; }
    }

    public bool IsExcelTemplate
    {
      // StartsWith accepts ".xls", ".xlsx" and ".xlsm" alike; IsWordTemplate does the same for
      // ".doc", ".docx" and ".docm".
      get { return FileExtension.StartsWith(".xls"); }
    }

    public bool IsWordTemplate
    {
      get { return FileExtension.StartsWith(".doc"); }
    }

    public bool IsInnerXml
    {
      get { return FileExtension == ".xml"; }
    }

    public bool IsXSD
    {
      get { return FileExtension == ".xsd"; }
    }

    #endregion
  }
}
