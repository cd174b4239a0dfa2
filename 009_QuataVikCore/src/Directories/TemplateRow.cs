/*
 * Holds one template record that cannot change after construction, and derives file information
 * from the extension of the File path. Each extension-based property lowercases the extension
 * first, so ".DOCX" and ".docx" are treated alike. Each also catches any exception from
 * Path.GetExtension and falls back to its default. Matched lets keyed lookups find a row by Name.
 */
using System.IO;

namespace QuataVik.Core.Directories
{

	public class TemplateRow : IMatchedUpdateKey
	{
		public string Name
		{
			get { return _Name; }
		}
		public string Caption
		{
			get { return _Caption; }
		}
		public string File
		{
			get { return _File; }
		}
		public byte DocType
		{
			get { return _DocType; }
		}		
		public string DocTypeName
		{
			get { return _DocTypeName; }
		}		
		public bool Enabled
		{
			get { return _Enabled; }
		}	
		public bool IsSystem
		{
			get { return _IsSystem; }
		}
    /// <summary>
    /// Maps the extension to a display name. An empty path, an unrecognised extension or a failed
    /// extension lookup all give Resources.Unknown. Example: "Invoice.XLSM" yields ".xlsm" and so
    /// "Excel Worksheet".
    /// </summary>
    public string FileTypeName
    {
      get
      {
        string fileTypeName = Resources.Unknown;
        if (!string.IsNullOrWhiteSpace(File))
        {
          try
          {
            var fileExtension = System.IO.Path.GetExtension(File).ToLower();
            switch (fileExtension)
            {
              case ".repx":
                fileTypeName = Resources.InnerPrintTemplate;
                break;
              case ".doc":
              case ".docx":
              case ".docm":
                fileTypeName = "Word Document";
                break;
              case ".xls":
              case ".xlsx":
              case ".xlsm":
                fileTypeName = "Excel Worksheet";
                break;
              case ".xsd":
                fileTypeName = "XSD Schema";
                break;
              case ".xml":
                fileTypeName = "XML File";
                break;
            }
          }
          catch{}
        }
        return fileTypeName;
      }

    }

    /// <summary>
    /// True only for the nine extensions FileTypeName names; a blank path or one without an
    /// extension gives false.
    /// </summary>
    public bool IsValidFileExtension
    {
      get
      {
        bool result = false;
        if (!string.IsNullOrWhiteSpace(File))
        {
          try
          {
            var fileExtension = System.IO.Path.GetExtension(File).ToLower();
            switch (fileExtension)
            {
              case ".repx":
              case ".doc":
              case ".docx":
              case ".docm":
              case ".xls":
              case ".xlsx":
              case ".xlsm":
              case ".xsd":
              case ".xml":
                result = true;
                break;
            }
          }
          catch { }
        }
        return result;
      }
    }

    /// <summary>
    /// Accepts only .repx, .xsd and .xml, a subset of the extensions IsValidFileExtension allows.
    /// </summary>
    public bool IsValidReportFileExtension
    {
      get
      {
        bool result = false;
        if (!string.IsNullOrWhiteSpace(File))
        {
          try
          {
            var fileExtension = System.IO.Path.GetExtension(File).ToLower();
            switch (fileExtension)
            {
              case ".repx":
              case ".xsd":
              case ".xml":
                result = true;
                break;
            }
          }
          catch { }
        }
        return result;
      }
    }

    /// <summary>
    /// Returns the lowercased extension with its dot, or an empty string when File is blank, has no
    /// extension or the lookup throws.
    /// </summary>
    public string FileExtension
    {
      get
      {
        string file = "";
        if (!string.IsNullOrWhiteSpace(File))
        {
          try
          {
            file = System.IO.Path.GetExtension(File);
          }
          catch { }
        }
        return file.ToLower();
      }
    }

    public byte[] TS
		{
			get { return _TS; }
		}

		public bool Matched(object key)
		{
			return (string)key == Name;
		}
		
		private string _Name;
		private string _Caption;
		private string _File;
		private byte _DocType;
		private string _DocTypeName;
		private bool _Enabled;
		private bool _IsSystem;
		private byte[] _TS;
		
		public TemplateRow(string Name, string Caption, string File, byte DocType, string DocTypeName, bool Enabled, bool IsSystem, byte[] TS)
		{
			this._Name = Name;
			this._Caption = Caption;
			this._File = File;
			this._DocType = DocType;
			this._DocTypeName = DocTypeName;
			this._Enabled = Enabled;
			this._IsSystem = IsSystem;
			this._TS = TS;
		}

	}
}
