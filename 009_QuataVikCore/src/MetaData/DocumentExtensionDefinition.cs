/*
 * Turns an XML definition of a tree or document extension into data items, UI elements, tabs,
 * print substitutions and script text. It can also write the definition back to XML and read or
 * save it in the database. The string constructor finds the root element and hands it to
 * InnerParse, which resets every collection and sends each known child element to its parser. UI
 * parsing looks fields up in DataItems, so a Data element must come before any UI that uses it;
 * StoreToXMLDocument writes Data first, so saved text parses back in that order. StoreInDB checks
 * the name and validators against BOS metadata before any write.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.CodeDom.Compiler;
using Microsoft.CSharp;
using System.Dynamic;
using System.Data.SqlClient;
using System.Data;
using System.Xml;

namespace QuataVik.Core.MetaData
{
  public class DocumentExtensionDefinition
  {
    public bool IsTreeExtension { get; set; }
    public string Name { get; set; }
    public string Script { get; set; }
    public Dictionary<string, DataItem> DataItems { get; set; }
    public List<UIElement> Elements { get; set; }
    public List<UITab> Tabs { get; set; }
    public Dictionary<string, PrintSubstitution> PrintSubstitutions { get; set; }

    public bool HasScript
    {
      get { return !string.IsNullOrWhiteSpace(Script); }
    }

    /// <summary>
    /// Only the first root element named TreeExtension or DocumentExtension is used; if there is
    /// none, InnerParse is not called and Name, Script and all collections stay null. Parsing from
    /// a string runs with StrongCheck true.
    /// </summary>
    public DocumentExtensionDefinition(string Xml, Environment Environment)
    {
      XmlDocument xmldoc = new XmlDocument();
      xmldoc.LoadXml(Xml);
      XmlElement Node = null;
      foreach (XmlNode n in xmldoc.ChildNodes)
      {
        XmlElement Elem = n as XmlElement;
        if (Elem != null)
        {
          if (Elem.Name == "TreeExtension")
          {
            Node = Elem;
            IsTreeExtension = true;
            break;
          }
          else if (Elem.Name == "DocumentExtension")
          {
            Node = Elem;
            IsTreeExtension = false;
            break;
          }
        }
      }
      if (Node != null)
      {
        InnerParse(Node, Environment, IsTreeExtension, true);
      }
    }

    /// <summary>
    /// Parses an element taken from a larger document, with the kind chosen by the caller;
    /// StrongCheck is false here, and it only reaches TreeNode data item parsing.
    /// </summary>
    public DocumentExtensionDefinition(System.Xml.XmlElement Node, Environment Environment, bool IsTreeExtension)
    {
      InnerParse(Node, Environment, IsTreeExtension, false);
    }

    /// <summary>
    /// True as soon as one data item is calculated; false when DataItems is null or empty.
    /// </summary>
    public bool HasCalculatedDataItems
    {
      get
      {
        if (DataItems == null)
        {
          return false;
        }
        foreach (DataItem di in DataItems.Values)
        {
          if (di.IsCalculated)
          {
            return true;
          }
        }
        return false;
      }
    }

    /// <summary>
    /// Attributes are read before child elements, so a script child replaces text loaded through
    /// ScriptFile: with a ScriptFile attribute and a script element, Script ends up as the
    /// element's text. Name is checked only after all children are parsed, so an error in a child
    /// is raised before an invalid Name.
    /// </summary>
    private void InnerParse(System.Xml.XmlElement Node, Environment Environment, bool IsTreeExtension, bool StrongCheck)
    {
      // Fresh collections on every call, so a definition never keeps items from an earlier parse.
      DataItems = new Dictionary<string, DataItem>();
      Elements = new List<UIElement>();
      Tabs = new List<UITab>();
      PrintSubstitutions = new Dictionary<string, PrintSubstitution>();

      this.IsTreeExtension = IsTreeExtension;
      Script = "";

      foreach (XmlAttribute a in Node.Attributes)
      {
        switch (a.Name)
        {
          case "Name":
            Name = a.InnerText.Trim();
            break;
          case "ScriptFile":
            Script = Environment.LoadScriptFromFile(a.InnerText.Trim());
            break;
        }
      }

      // Unknown child elements and non-element nodes such as XML comments are skipped.
      foreach (XmlNode n in Node.ChildNodes)
      {
        XmlElement Elem = n as XmlElement;
        if (Elem != null)
        {
          switch (Elem.Name)
          {
            case "Data":
              ParseData(Elem, Environment, DataItems, StrongCheck);
              continue;
            case "UI":
              ParseUI(Elem, Environment, DataItems, Elements);
              continue;
            case "TabedUI":
              ParseTabedUI(Elem, Environment);
              continue;
            case "PrintSubstitutions":
              ParsePrintSubstitutionsI(Elem, Environment);
              continue;
            case "script":
              Script = Elem.InnerText;
              continue;
          }
        }
      }
      if (!Environment.IsIdentifier(Name))
      {
        throw new ASException(string.Format(Resources.InvalidIdentifier, Name));
      }

      // The limits match the parameter sizes used when saving, 8 characters for TREEDEF and 32 for
      // DOCUMENTEXTENSIONS, so a 9-character tree name is rejected here rather than at the
      // database.
      if (IsTreeExtension && (Name.Length > 8))
      {
        throw new ASException(string.Format(Resources.FieldLengthExceeded, "TreeExtension - Name", Name, 8));
      }
      if (!IsTreeExtension && (Name.Length > 32))
      {
        throw new ASException(string.Format(Resources.FieldLengthExceeded, "DocumentExtension - Name", Name, 32));
      }

    }

    /// <summary>
    /// Each UITab is parsed against this definition's DataItems, so tabs also depend on Data being
    /// parsed first; any other element is ignored.
    /// </summary>
    private void ParseTabedUI(System.Xml.XmlElement Node, Environment Environment)
    {
      foreach (XmlNode n in Node.ChildNodes)
      {
        XmlElement Elem = n as XmlElement;
        if (Elem != null)
        {
          switch (Elem.Name)
          {
            case "UITab":
              UITab newTab = UITab.Parse(Elem, Environment, this.DataItems);
              Tabs.Add(newTab);
              continue;
          }
        }
      }
    }

    /// <summary>
    /// Static so other parsers can fill their own collections; it appends to Elements without
    /// clearing it, and both field and group parsers resolve data item names against DataItems.
    /// </summary>
    internal static void ParseUI(System.Xml.XmlElement Node, Environment Environment, Dictionary<string, DataItem> DataItems, List<UIElement> Elements)
    {
      foreach (XmlNode n in Node.ChildNodes)
      {
        XmlElement Elem = n as XmlElement;
        if (Elem != null)
        {
          UIElement newElem = null;
          switch (Elem.Name)
          {
            case "UIField":
              newElem = UIField.Parse(Elem, Environment, DataItems);
              break;
            case "UIGroup":
              newElem = UIGroup.Parse(Elem, Environment, DataItems);
              break;
          }
          if (newElem != null)
          {
            Elements.Add(newElem);
          }
        }
      }
    }
    /// <summary>
    /// A second print substitution with the same name makes Dictionary.Add throw ArgumentException.
    /// </summary>
    private void ParsePrintSubstitutionsI(System.Xml.XmlElement Node, Environment Environment)
    {
      foreach (XmlNode n in Node.ChildNodes)
      {
        XmlElement Elem = n as XmlElement;
        if (Elem != null)
        {
          PrintSubstitution newElem = null;
          switch (Elem.Name)
          {
            case "PrintSubstitution":
              newElem = PrintSubstitution.Parse(Elem, Environment);
              break;
          }
          if (newElem != null)
          {
            PrintSubstitutions.Add(newElem.Name, newElem);
          }
        }
      }
    }
    
    /// <summary>
    /// Unknown element names are skipped; a name defined twice throws before the second item is
    /// added, so DataItems keeps only the first definition.
    /// </summary>
    internal static void ParseData(System.Xml.XmlElement Node, Environment Environment, Dictionary<string, DataItem> DataItems, bool StrongCheck)
    {
      foreach (XmlNode n in Node.ChildNodes)
      {
        XmlElement Elem = n as XmlElement;
        if (Elem != null)
        {
          DataItem newElem = null;
          switch (Elem.Name)
          {
            case "String":
              newElem = StringDataItem.Parse(Elem, Environment);
              break;
            case "Number":
              newElem = NumberDataItem.Parse(Elem, Environment);
              break;
            case "Date":
              newElem = DateDataItem.Parse(Elem, Environment);
              break;
            case "Boolean":
              newElem = BooleanDataItem.Parse(Elem, Environment);
              break;
            case "Time":
              newElem = TimeDataItem.Parse(Elem, Environment);
              break;
            case "TreeNode":
              newElem = TreeNodeDataItem.Parse(Elem, Environment, StrongCheck);
              break;
          }
          if (newElem != null)
          {
            if (DataItems.ContainsKey(newElem.Name))
            {
              throw new ASException(string.Format(Resources.DataItemHasMultipleDefinitions, newElem.Name));
            }
            DataItems.Add(newElem.Name, newElem);
          }
        }
      }
    }

    /// <summary>
    /// Writes the root with its Name, an always present Data element, then UI, TabedUI and
    /// PrintSubstitutions only when non-empty, and last the script as CDATA. No ScriptFile
    /// attribute is written, so a script read from a file is stored inline after a save.
    /// </summary>
    public XmlDocument StoreToXMLDocument()
    {
      XmlDocument xmldoc = new XmlDocument();
      var root = xmldoc.AppendChild(xmldoc.CreateElement(IsTreeExtension ? "TreeExtension" : "DocumentExtension"));
      root.Attributes.Append(xmldoc.CreateAttribute("Name")).InnerText = Name;
      var nodeData = root.AppendChild(xmldoc.CreateElement("Data"));
      foreach (var di in DataItems.Values)
      {
        nodeData.AppendChild(di.ToXml(xmldoc));
      }
      if (Elements.Count > 0)
      {
        var nodeUI = root.AppendChild(xmldoc.CreateElement("UI"));
        foreach (var ue in Elements)
        {
          nodeUI.AppendChild(ue.ToXml(xmldoc));
        }
      }
      if (Tabs.Count > 0)
      {
        var tabsUI = root.AppendChild(xmldoc.CreateElement("TabedUI"));
        foreach (var ue in Tabs)
        {
          tabsUI.AppendChild(ue.ToXml(xmldoc));
        }
      }
      if (PrintSubstitutions.Count > 0)
      {
        var nodePS = root.AppendChild(xmldoc.CreateElement("PrintSubstitutions"));
        foreach (var ps in PrintSubstitutions.Values)
        {
          nodePS.AppendChild(ps.ToXml(xmldoc));
        }
      }
      if (!string.IsNullOrWhiteSpace(Script))
      {
        var nodeScript = root.AppendChild(xmldoc.CreateElement("script"));
        var Cdata = xmldoc.CreateCDataSection(Script);
        nodeScript.AppendChild(Cdata);
      }
      return xmldoc;
    }

    /// <summary>
    /// Returns null when no row matches or the stored text is blank; otherwise only the first row
    /// is parsed, with a new environment from BOS, and parse errors propagate to the caller.
    /// </summary>
    public static DocumentExtensionDefinition LoadFromDB(string Name, BusinessObjectsServerBase BOS)
    {
      string docDef = "";
      using (SqlCommand cmd = new SqlCommand())
      {
        cmd.Connection = BOS.Connection();
        cmd.CommandText = "SELECT fEXTENSION FROM DOCUMENTEXTENSIONS WHERE fNAME = @Name";
        cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 32).Value = Name;
        // SequentialAccess streams the column data instead of buffering the whole row.
        using (SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess))
        {
          if (reader.Read())
          {
            docDef = reader.ColumnToString(0);
          }
        }
      }
      if (!string.IsNullOrWhiteSpace(docDef))
      {
        var Env = BOS.CreateEnvironment();
        return new DocumentExtensionDefinition(docDef, Env);
      }
      else
        return null;
    }

    /// <summary>
    /// All checks run before any database write, so an unsupported document name or unknown
    /// validator leaves the tables unchanged.
    /// </summary>
    public void StoreInDB(BusinessObjectsServerBase BOS)
    {
      // Only document extensions must match a known extendable document type; tree extensions skip
      // this check.
      if (!IsTreeExtension && !BOS.MetaDataInfo.ExtendableDocuments.ContainsKey(Name))
      {
        throw new System.InvalidOperationException("Extension for document type '" + Name + "' not supported.");
      }
      foreach (DataItem di in this.DataItems.Values)
      {
        if (!string.IsNullOrWhiteSpace(di.ValidatorName))
        {
          if (!BOS.MetaDataInfo.Validators.ContainsKey(di.ValidatorName))
          {
            throw new System.InvalidOperationException(string.Format("Validator '{0}' for {1} type(DataItem) '{2}'({3}) not supported."
              , di.ValidatorName, IsTreeExtension ? "tree" : "document", Name, di.Name));
          }
        }
      }

      string docDef = StoreToXMLDocument().OuterXml;
      // A tree extension only updates an existing TREEDEF row and throws if the tree is not there;
      // a document extension is updated or, when no row changed, inserted.
      if (IsTreeExtension)
      {
        using (SqlCommand cmd = new SqlCommand())
        {
          cmd.Connection = BOS.Connection();
          cmd.CommandText = "UPDATE TREEDEF SET fEXTENSION = @Extension WHERE fNAME = @Name";
          cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 8).Value = Name;
          // The parameter size is taken from the text's own length so the whole XML is sent.
          cmd.Parameters.Add("@Extension", SqlDbType.NVarChar, docDef.Length).Value = docDef;
          if (cmd.ExecuteNonQuery() == 0)
          {
            throw new ASException(string.Format(Resources.TreeNotExists, Name));
          }
        }
      }
      else
        using (SqlCommand cmd = new SqlCommand())
        {
          cmd.Connection = BOS.Connection();
          cmd.CommandText = "UPDATE DOCUMENTEXTENSIONS SET fEXTENSION = @Extension WHERE fNAME = @Name";
          cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 32).Value = Name;
          cmd.Parameters.Add("@Extension", SqlDbType.NVarChar, docDef.Length).Value = docDef;
          if (cmd.ExecuteNonQuery() == 0)
          {
            // The same command and parameters are reused, so only the SQL text changes for the
            // insert.
            cmd.CommandText = @"INSERT INTO DOCUMENTEXTENSIONS(fNAME, fEXTENSION)
                        VALUES(@Name, @Extension) ";
            cmd.ExecuteNonQuery();
          }
        }
    }

    /// <summary>
    /// Builds one field per data item, typed from the item's kind, followed by one string field per
    /// print substitution.
    /// </summary>
    public List<CalculatedFieldInfo> GetPrintCalculatedFields()
    {
      var res = new List<CalculatedFieldInfo>();
      foreach (var di in this.DataItems.Values)
      {
        var cf = new CalculatedFieldInfo() { Name = di.Name, Caption = di.Caption };
        if (di is StringDataItem)
        {
          cf.FieldType = typeof(string);
        }
        else if (di is NumberDataItem)
        {
          var ndi = di as NumberDataItem;
          // Numbers of up to 9 digits with no decimals become int, for example length 9 precision
          // 0; length 10, or any precision above 0, becomes decimal.
          if ((ndi.Length <= 9) && (ndi.Precision == 0))
          {
            cf.FieldType = typeof(int);
          }
          else
          {
            cf.FieldType = typeof(decimal);
          }
        }
        else if (di is BooleanDataItem)
        {
          cf.FieldType = typeof(bool);
        }
        else if (di is DateDataItem)
        {
          cf.FieldType = typeof(DateTime);
        }
        else if (di is TimeDataItem)
        {
          // Time values are exposed as text, as are TreeNode items and any other kind reaching the
          // final else.
          cf.FieldType = typeof(string);
        }
        else
          cf.FieldType = typeof(string);
        res.Add(cf);
      }
      foreach (var ps in this.PrintSubstitutions.Values)
      {
        var cf = new CalculatedFieldInfo() { Name = ps.Name, Caption = ps.Caption, FieldType = typeof(string) };
        res.Add(cf);
      }

      return res;
    }
    /// <summary>
    /// Reads every stored extension text first and closes the reader before parsing, so no reader
    /// is open while the constructors run; all definitions share one environment. Blank rows are
    /// skipped, and a parse error in any row stops the whole load.
    /// </summary>
    public static List<DocumentExtensionDefinition> LoadFromDBScripted(BusinessObjectsServerBase BOS)
    {
      List<string> sl = new List<string>();
      using (SqlCommand cmd = new SqlCommand())
      {
        cmd.Connection = BOS.Connection();
        cmd.CommandText = "SELECT fEXTENSION FROM DOCUMENTEXTENSIONS ";
        using (SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess))
        {
          while (reader.Read())
          {
            sl.Add(reader.ColumnToString(0));
          }
        }
      }

      var Env = BOS.CreateEnvironment();

      List<DocumentExtensionDefinition> lf = new List<DocumentExtensionDefinition>();
      foreach (var ss in sl)
      {
        if (!string.IsNullOrWhiteSpace(ss))
        {
          DocumentExtensionDefinition newDoc = new DocumentExtensionDefinition(ss, Env);
          if (!string.IsNullOrWhiteSpace(newDoc.Script)) // scripted doc exts only
            lf.Add(newDoc);
        }
      }
      return lf;
    }
  }

}
