/*
 * Holds one user's saved layout of a named data view: visible columns, sort order, nested group-by
 * lists, a filter string and a caption. The settings move to and from the DATAVIEWSETTINGS table
 * as an XML definition, which StoreToXMLDocument writes and Parse reads back, in rows keyed by id,
 * owner user, view name and group. An Id of -1 marks settings not yet stored, so StoreInDB first
 * allocates the next id and then updates or inserts. Id 0 is the row LoadDefaultFromDB reads, and
 * LoadDataViewSettings and RemoveAllFromDB both leave it out. Loading replaces the lists only when
 * a definition is found.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Xml;
using System.Data;
using QuataVik.Core.MetaData;

namespace QuataVik.Core 
{
  /// <summary>Provide informations about data view settings old</summary>
  public class DataViewSettings
  {
    /// <summary>Get the id</summary>
    public Int16 Id { get; set; }
    private string mViewName;
    /// <summary>Get the data view name</summary>
    public string ViewName { get { return mViewName; }}
    private string mGroupName;
    /// <summary>Get the data view group name</summary>
    public string GroupName { get { return mGroupName; }}

    /// <summary>Get the data view caption</summary>
    public string Caption { get; set; }

    /// <summary>Returns List of columns used in overridable table</summary>
    public List<string> Columns {get { return mColumns;}}
    private List<string> mColumns;

    /// <summary>Returns List of columns used to sort data</summary>
    public List<ColumnOrder> SortOrder { get { return mSortOrder;}}
    private List<ColumnOrder> mSortOrder;

    /// <summary>Returns List of columns used to group data</summary>
    public List<List<string>> GroupBy { get { return mGroupBy;}}
    private List<List<string>> mGroupBy;

    /// <summary>Data view filter string</summary>
    public string FilterString { get; set; }


    /// <summary>The constructor of class DataViewSettings</summary>
    /// <param name="dataViewName">Data view name</param>
    /// <param name="dataViewGroupName">Data view group name</param>
    public DataViewSettings(string dataViewName, string dataViewGroupName)
    {
      // Id -1 means the settings have no database row yet; StoreInDB and RemoveFromDB test for it.
      Id = -1;
      mViewName = dataViewName;
      mGroupName = dataViewGroupName;
      mColumns = new List<string>();
      mSortOrder = new List<ColumnOrder>();
      mGroupBy = new List<List<string>>();
      FilterString = "";
      Caption = "";
    }

    /// <summary>Creates data view settings copy</summary>
    public DataViewSettings Clone()
    {
      // The clone is built through the constructor, so its Id is -1 and storing it allocates a new
      // row instead of overwriting this one.
      DataViewSettings Cln = new DataViewSettings(mViewName, mGroupName);
      Cln.Caption = Caption;
      foreach(string Column in Columns)
        Cln.Columns.Add(Column);
      foreach(ColumnOrder Order in SortOrder)
        Cln.SortOrder.Add(Order);
      // Group lists are rebuilt one by one so that editing a clone's group leaves the original's
      // group unchanged.
      foreach(List<string> Group in GroupBy)
      {
        List<string> LNewGroup = new List<string>();
        foreach(string ColumnName in Group)
          LNewGroup.Add(ColumnName);
        Cln.GroupBy.Add(LNewGroup);
      }
      Cln.FilterString = FilterString;
      
      return Cln;
    }

    /// <summary>Clear settings</summary>
    public void Clear()
    {
      // Caption, Id, name and group are kept; only the layout and the filter are reset.
      Columns.Clear();
      SortOrder.Clear();
      mGroupBy.Clear();
      FilterString = "";
    }

    public void LoadDefaultFromDB(BusinessObjectsServerBase bos)
    {
      // Id 0 selects the row that the list and remove-all queries exclude with their not fID = 0
      // condition.
      Id = 0;
      InnerLoad(bos);
    }

    /// <summary>Load data from DB</summary>
    public void LoadFromDB(BusinessObjectsServerBase BOS, Int16 id)
    {
      Id = id;
      InnerLoad(BOS);
    }

    /// <summary>Store data view settings to DB</summary>
    public void StoreInDB(BusinessObjectsServerBase BOS)
    {
      // The name must be set, and a non-blank group must be among the metadata's data view groups,
      // before anything is written.
      if(string.IsNullOrWhiteSpace(ViewName))
        throw new ASException(string.Format(Resources.FieldIsEmpty, "ViewName"));

      if(!string.IsNullOrWhiteSpace(GroupName) && !BOS.MetaDataInfo.DataViewGroups.ContainsKey(GroupName))
        throw new InvalidOperationException("View group name '" + GroupName + "' not supported.");

      // New settings take the next id for this user and name before the update runs.
      if(Id == -1)
        Id = GenerateNewIdByColumn(BOS);

      // Update
      using (var cmd = new SqlCommand())
      {
        cmd.Connection = BOS.Connection();
        // The update runs first and the insert runs only when no row matched all of id, owner,
        // name and group, so storing the same settings a second time overwrites their row.
        cmd.CommandText = @"update DATAVIEWSETTINGS set fDEFINITION = @Definition, fCAPTION = @Caption where fID = @Id and fOWNERUSERID = @OwnerUserId " +
          "  and fNAME = @Name and fGROUP = @Group ";

        var p = cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenDataViewName);
        p.Value = ViewName;

        p = cmd.Parameters.Add("@Group", SqlDbType.NVarChar, CommonConstants.LenDataViewGroup);
        p.Value = GroupName;

        p = cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 50);
        p.Value = Caption;

        p = cmd.Parameters.Add("@Id", SqlDbType.SmallInt);
        p.Value = Id;

        p = cmd.Parameters.Add("@OwnerUserId", SqlDbType.SmallInt);
        p.Value = BOS.UserId;

        // The definition parameter is sized to the serialized XML's own length.
        string ss = StoreToXMLDocument().OuterXml;

        p = cmd.Parameters.Add("@Definition", SqlDbType.NVarChar, ss.Length);
        p.Value = ss;

        if (cmd.ExecuteNonQuery() == 0)
        {
          cmd.CommandText = @"insert into DATAVIEWSETTINGS(fID, fNAME, fGROUP, fCAPTION, fOWNERUSERID, fDEFINITION) " +
            "                      values(@Id, @Name, @Group, @Caption, @OwnerUserId, @Definition) ";
          cmd.ExecuteNonQuery();
        }
      }
    }
    
    /// <summary>Remove data view settings from DB</summary>
    public void RemoveFromDB(BusinessObjectsServerBase bos)
    {
      if(string.IsNullOrWhiteSpace(ViewName))
        throw new ASException(string.Format(Resources.FieldIsEmpty, "ViewName"));

      if(!string.IsNullOrWhiteSpace(GroupName) && !bos.MetaDataInfo.DataViewGroups.ContainsKey(GroupName))
        throw new InvalidOperationException("View group name '" + GroupName + "' not supported.");

      // Settings never stored have no row to delete, so the method returns after the name and
      // group checks.
      if(Id == -1)
        return;

      using (var cmd = new SqlCommand())
      {
        cmd.Connection = bos.Connection();
        cmd.CommandText = @"delete from DATAVIEWSETTINGS where fID = @Id and fOWNERUSERID = @OwnerUserId " +
          "  and fNAME = @Name and fGROUP = @Group ";

        var p = cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenDataViewName);
        p.Value = ViewName;

        p = cmd.Parameters.Add("@Group", SqlDbType.NVarChar, CommonConstants.LenDataViewGroup);
        p.Value = GroupName;

        p = cmd.Parameters.Add("@Id", SqlDbType.SmallInt);
        p.Value = Id;

        p = cmd.Parameters.Add("@OwnerUserId", SqlDbType.SmallInt);
        p.Value = bos.UserId;

        cmd.ExecuteNonQuery();
      }
    }

    /// <summary>Generates new id by column</summary>
    /// <returns>New Id</returns>
    private Int16 GenerateNewIdByColumn(BusinessObjectsServerBase bos)
    {
      Int16 Id = 1;

      using (var cmd = new SqlCommand())
      {
        cmd.Connection = bos.Connection();
        cmd.CommandText = "select max(fID) from DATAVIEWSETTINGS where fOWNERUSERID = @OwnerUserId and fNAME = @Name ";

        var p = cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenDataViewName);
        p.Value = ViewName;

        p = cmd.Parameters.Add("@OwnerUserId", SqlDbType.SmallInt);
        p.Value = bos.UserId;

        // The group narrows the search only when it is non-blank; with a blank group the maximum
        // spans every group of this view name.
        if (!string.IsNullOrWhiteSpace(GroupName))
        {
          cmd.CommandText += " and fGROUP = @Group ";

          p = cmd.Parameters.Add("@Group", SqlDbType.NVarChar, CommonConstants.LenDataViewGroup);
          p.Value = GroupName;
        }

        // An empty match gives NULL, which arrives as DBNull and keeps Id at 1; otherwise ids 1, 2
        // and 5 give 6. The sum is computed as int inside checked, so a maximum of 32767 yields
        // 32768 and Convert.ToInt16 throws OverflowException instead of wrapping.
        object maxId = cmd.ExecuteScalar();
        if (maxId != DBNull.Value)
          Id = Convert.ToInt16(checked(Convert.ToInt32(maxId) + 1));
      }

      return Id;
    }

    /// <summary>
    /// Reads the definition matching this object's name, group, Id and the current user; if no row
    /// or only a blank definition is found, the lists, filter and caption keep their current
    /// values.
    /// </summary>
    private void InnerLoad(BusinessObjectsServerBase bos)
    {
      string LXML = "";

      using (var cmd = new SqlCommand())
      {
        cmd.Connection = bos.Connection();
        cmd.CommandText = " select fDEFINITION from DATAVIEWSETTINGS " +
          " where fNAME = @Name and fGROUP = @Group and fID = @Id and fOWNERUSERID = @OwnerUserId ";

        var p = cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenDataViewName);
        p.Value = ViewName;

        p = cmd.Parameters.Add("@Group", SqlDbType.NVarChar, CommonConstants.LenDataViewGroup);
        p.Value = GroupName;

        p = cmd.Parameters.Add("@Id", SqlDbType.SmallInt);
        p.Value = Id;

        p = cmd.Parameters.Add("@OwnerUserId", SqlDbType.SmallInt);
        p.Value = bos.UserId;

        using (var reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess))
        {
          if (reader.Read())
            LXML = SettingsHelper.ColumnToString(reader, 0);
        }
      }

      if (!string.IsNullOrWhiteSpace(LXML))
        Parse(LXML);
    }

    /// <summary>Checks if exists duplicates caption in DB</summary>
    /// <returns>True - exists, False - otherwise</returns>
    public bool ExistsDuplicateCaption(BusinessObjectsServerBase bos)
    {
      using (var cmd = new SqlCommand())
      {
        cmd.Connection = bos.Connection();
        // The T-SQL is built in pieces: the optional group filter is appended inside the exists
        // clause, and the closing text selects 1 or 0, which becomes the boolean result.
        cmd.CommandText = @"if exists(select * from DATAVIEWSETTINGS " +
          @" where fOWNERUSERID = @OwnerUserId " + 
          @"             and fNAME = @Name and fCAPTION = @Caption";

        var p = cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenDataViewName);
        p.Value = ViewName;

        p = cmd.Parameters.Add("@OwnerUserId", SqlDbType.SmallInt);
        p.Value = bos.UserId;

        p = cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 50);
        p.Value = Caption;

        if (!string.IsNullOrWhiteSpace(GroupName))
        {
          cmd.CommandText += " and fGROUP = @Group ";

          p = cmd.Parameters.Add("@Group", SqlDbType.NVarChar, CommonConstants.LenDataViewGroup);
          p.Value = GroupName;
        }

        cmd.CommandText += " ) select 1 else select 0";
        return Convert.ToInt16(cmd.ExecuteScalar()) > 0;
      }
    }

    /// <summary>Loads list of DataViewSettings from DB</summary>
    /// <param name="bos">Business objects server</param>
    /// <param name="dataViewName">Data view name</param>
    /// <param name="dataViewGroupName">Data view group name</param>
    /// <returns>List of DataViewSettings</returns>
    public static List<DataViewSettings> LoadDataViewSettings(
      BusinessObjectsServerBase bos, string dataViewName, string dataViewGroupName)
    {
      // Returns the current user's stored settings for the view name, except id 0, ordered by id;
      // a blank group name returns rows from all groups.
      List<DataViewSettings> Settings = new List<DataViewSettings>();

      using (var cmd = new SqlCommand())
      {
        cmd.Connection = bos.Connection();
        cmd.CommandText = @"select fDEFINITION, fID, fCAPTION, fGROUP from DATAVIEWSETTINGS " +
          @" where fNAME = @Name and fOWNERUSERID = @OwnerUserId and not fID = 0 ";

        if (!string.IsNullOrWhiteSpace(dataViewGroupName))
        {
          cmd.CommandText += " and fGROUP = @Group ";
          var p = cmd.Parameters.Add("@Group", SqlDbType.NVarChar, CommonConstants.LenDataViewGroup);
          p.Value = dataViewGroupName;
        }

        cmd.CommandText += " order by fID ";

        var pp = cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenDataViewName);
        pp.Value = dataViewName;

        pp = cmd.Parameters.Add("@OwnerUserId", SqlDbType.SmallInt);
        pp.Value = bos.UserId;

        // Columns are read strictly in order 0, 1, 2, 3 as SequentialAccess demands.
        using (var reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess))
        {
          while (reader.Read())
          {
            // Each entry takes its group from fGROUP rather than from the argument, which matters
            // when the argument is blank and rows from several groups come back.
            var ViewSettings = new DataViewSettings(dataViewName, dataViewGroupName);
            string XML = SettingsHelper.ColumnToString(reader, 0);
            ViewSettings.Id = reader.GetInt16(1);
            ViewSettings.Caption = reader.GetString(2);
            ViewSettings.mGroupName = reader.GetString(3);

            // A blank definition leaves the new entry with empty lists and filter.
            if (!string.IsNullOrWhiteSpace(XML))
              ViewSettings.Parse(XML);

            Settings.Add(ViewSettings);
          }
        }
      }

      return Settings;
    }

    /// <summary>Removes data view settings from DB</summary>
    /// <param name="bos">Business objects server</param>
    /// <param name="dataViewName">Data view name</param>
    /// <param name="dataViewGroupName">Data view group name</param>
    public static void RemoveAllFromDB(BusinessObjectsServerBase bos, string dataViewName, string dataViewGroupName)
    {
      // Same checks as RemoveFromDB; the id 0 row survives, and a blank group deletes the view's
      // rows in every group.
      if(string.IsNullOrWhiteSpace(dataViewName))
        throw new ASException(string.Format(Resources.FieldIsEmpty, "ViewName"));

      if(!string.IsNullOrWhiteSpace(dataViewGroupName) && !bos.MetaDataInfo.DataViewGroups.ContainsKey(dataViewGroupName))
        throw new InvalidOperationException("View group name '" + dataViewGroupName + "' not supported.");

      using (var cmd = new SqlCommand())
      {
        cmd.Connection = bos.Connection();
        cmd.CommandText = @"delete from DATAVIEWSETTINGS where fOWNERUSERID = @OwnerUserId " +
          @"and fNAME = @Name and not fID = 0 ";

        var p = cmd.Parameters.Add("@OwnerUserId", SqlDbType.SmallInt);
        p.Value = bos.UserId;

        p = cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenDataViewName);
        p.Value = dataViewName;

        if (!string.IsNullOrWhiteSpace(dataViewGroupName))
        {
          cmd.CommandText += " and fGROUP = @Group ";

          p = cmd.Parameters.Add("@Group", SqlDbType.NVarChar, CommonConstants.LenDataViewGroup);
          p.Value = dataViewGroupName;
        }

        cmd.ExecuteNonQuery();
      }
    }

    /// <summary>Parse XML string</summary>
    private void Parse(string Xml)
    {
      // LoadXml throws XmlException on text that is not well-formed, before any list is cleared.
      var xmlDoc = new XmlDocument();
      xmlDoc.LoadXml(Xml);
      XmlElement mainNode = null;
      // Only a top-level element named ViewSetting is used; without one, the lists end up empty.
      foreach (var Node in xmlDoc.ChildNodes)
      {
        var Elem = Node as XmlElement;
        if (Elem != null && Elem.Name == "ViewSetting")
        {
          mainNode = Elem;
          break;
        }
      }

      // Clearing first makes the parsed layout replace the previous one instead of adding to it;
      // Caption is not cleared and changes only if the XML carries a Caption attribute.
      Columns.Clear();
      SortOrder.Clear();
      GroupBy.Clear();
      FilterString = "";
      if (mainNode != null)
        InnerParse(mainNode);
    }

    /// <summary>Parse XML Node</summary>
    private void InnerParse(XmlElement Node)
    {
      // Caption and FilterString are taken, trimmed, from the root element's attributes.
      foreach (XmlAttribute Attribute in Node.Attributes)
      {
        switch (Attribute.Name)
        {
          case "Name":
            string LName = Attribute.InnerText.Trim();
            break;
          case "Caption":
            Caption = Attribute.InnerText.Trim();
            break;
          case "Group":
            string LGroup = Attribute.InnerText.Trim();
            break;
          case "FilterString":
            FilterString = Attribute.InnerText.Trim();
            break;
        }
      }

      // Sections may appear in any order, unknown elements are skipped, and repeated sections
      // append to the same lists.
      foreach (var cNode in Node.ChildNodes)
      {
        var Elem = cNode as XmlElement;
        if (Elem == null) continue;

        switch (Elem.Name)
        {
          case "Columns":
            ParseColumns(Elem);
            break;
          case "SortOrder":
            ParseSortOrder(Elem);
            break;
          case "GroupBy":
            ParseGroupBy(Elem);
            break;
        }
      }
    }

    /// <summary>Parse Columns</summary>
    private void ParseColumns(XmlElement Node)
    {
      foreach (var cNode in Node.ChildNodes)
      {
        var Elem = cNode as XmlElement;
        if (Elem == null) continue;

        var LName = Elem.Name;
        if (LName == "Column")
          ParseColumn(Elem);
      }
    }

    /// <summary>Parse sort order</summary>
    private void ParseSortOrder(XmlElement Node)
    {
      foreach (var cNode in Node.ChildNodes)
      {
        var Elem = cNode as XmlElement;
        if (Elem == null) continue;

        var LName = Elem.Name;
        if (LName == "ColumnOrder")
          ParseColumnOrder(Elem);
      }
    }

    /// <summary>Parse group by</summary>
    private void ParseGroupBy(XmlElement Node)
    {
      foreach (var cNode in Node.ChildNodes)
      {
        var Elem = cNode as XmlElement;
        if (Elem == null) continue;

        var LName = Elem.Name;
        if (LName == "Group")
        {
          // Each Group element becomes one inner list, so the order of Group elements in the XML
          // is kept.
          List<string> LGroup = ParseGroup(Elem);
          GroupBy.Add(LGroup);
        }
      }
    }

    /// <summary>Parse group</summary>
    private List<string> ParseGroup(XmlElement Node)
    {
      List<string> LGroup = new List<string>();

      foreach (var cNode in Node.ChildNodes)
      {
        var Elem = cNode as XmlElement;
        if (Elem == null) continue;

        var LName = Elem.Name;
        if (LName == "Column")
          LGroup.Add(ParseGroupColumn(Elem));
      }

      return LGroup;
    }

    /// <summary>Parse group column</summary>
    private string ParseGroupColumn(XmlElement Node)
    {
      // A Column element without a Name attribute yields an empty string, which is still added;
      // ParseColumn treats it the same way.
      string LName = "";

      foreach (XmlAttribute Attribute in Node.Attributes)
      {
        var LAttName = Attribute.Name;
        if (LAttName == "Name")
          LName = Attribute.InnerText.Trim();
      }

      return LName;
    }

    /// <summary>Parse column</summary>
    private void ParseColumn(XmlElement Node)
    {
      string LName = "";

      foreach (XmlAttribute Attribute in Node.Attributes)
      {
        var LAttName = Attribute.Name;
        if (LAttName == "Name")
          LName = Attribute.InnerText.Trim();
      }

      Columns.Add(LName);
    }

    /// <summary>Parse column order</summary>
    private void ParseColumnOrder(XmlElement Node)
    {
      // Descending stays false unless its text is exactly true or 1, since ParseBoolean compares
      // case-sensitively; StoreSortOrder writes true, so stored settings read back the same.
      ColumnOrder LOrder = new ColumnOrder();

      foreach (XmlAttribute Attribute in Node.Attributes)
      {
        switch (Attribute.Name)
        {
          case "Name":
            LOrder.Name = Attribute.InnerText.Trim();
            break;
          case "Descending":
            LOrder.Descending = ParseBoolean(Attribute.InnerText.Trim());
            break;
        }
      }
      SortOrder.Add(LOrder);
    }

    /// <summary>Store settings to XML</summary>
    private XmlDocument StoreToXMLDocument()
    {
      // For example, one column A sorted descending yields a ViewSetting root with Name, Caption
      // and Group attributes, a Columns element holding one Column named A, and a SortOrder
      // element holding one ColumnOrder named A with Descending true. Empty sections and a blank
      // filter are left out, and Parse reads them back as empty.
      XmlDocument xmlDoc = new XmlDocument();

      XmlNode mainNode = xmlDoc.AppendChild(xmlDoc.CreateElement("ViewSetting"));
      XmlAttribute xmlAtt = mainNode.Attributes.Append(xmlDoc.CreateAttribute("Name"));
      xmlAtt.InnerText = ViewName;
      xmlAtt = mainNode.Attributes.Append(xmlDoc.CreateAttribute("Caption"));
      xmlAtt.InnerText = Caption;
      xmlAtt = mainNode.Attributes.Append(xmlDoc.CreateAttribute("Group"));
      xmlAtt.InnerText = GroupName;

      if (!string.IsNullOrWhiteSpace(FilterString))
      {
        xmlAtt = mainNode.Attributes.Append(xmlDoc.CreateAttribute("FilterString"));
        xmlAtt.InnerText = FilterString;
      }

      if (Columns.Count > 0)
        StoreColumns(xmlDoc, mainNode);

      if (SortOrder.Count > 0)
        StoreSortOrder(xmlDoc, mainNode);

      if (GroupBy.Count > 0)
        StoreGroupBy(xmlDoc, mainNode);

      return xmlDoc;
    }

    /// <summary>Store columns</summary>
    private void StoreColumns(XmlDocument xmlDoc, XmlNode RootXmlNode)
    {
      XmlNode LColumns = RootXmlNode.AppendChild(xmlDoc.CreateElement("Columns"));
      foreach (string Column in Columns)
      {
        XmlElement LElement = xmlDoc.CreateElement("Column");
        XmlAttribute xmlAtt = LElement.Attributes.Append(xmlDoc.CreateAttribute("Name"));
        xmlAtt.InnerText = Column;
        LColumns.AppendChild(LElement);
      }
    }

    /// <summary>Store sort order</summary>
    private void StoreSortOrder(XmlDocument xmlDoc, XmlNode RootXmlNode)
    {
      XmlNode LSort = RootXmlNode.AppendChild(xmlDoc.CreateElement("SortOrder"));
      foreach (ColumnOrder Order in SortOrder)
      {
        XmlElement LElement = xmlDoc.CreateElement("ColumnOrder");
        XmlAttribute xmlAtt = LElement.Attributes.Append(xmlDoc.CreateAttribute("Name"));
        xmlAtt.InnerText = Order.Name;
        // Ascending order is stored by omitting the attribute, which ParseColumnOrder reads as
        // false.
        if (Order.Descending)
        {
          xmlAtt = LElement.Attributes.Append(xmlDoc.CreateAttribute("Descending"));
          xmlAtt.InnerText = "true";
        }
        LSort.AppendChild(LElement);
      }
    }

    /// <summary>Store group by</summary>
    private void StoreGroupBy(XmlDocument xmlDoc, XmlNode RootXmlNode)
    {
      XmlNode LGroupBy = RootXmlNode.AppendChild(xmlDoc.CreateElement("GroupBy"));
      foreach (List<string> Group in GroupBy)
      {
        XmlElement LGroup = xmlDoc.CreateElement("Group");
        // Each inner list becomes one Group element with a Column child per name, the shape
        // ParseGroup reads.
        LGroupBy.AppendChild(LGroup);

        foreach (string ColumnName in Group)
        {
          XmlElement LColumn = xmlDoc.CreateElement("Column");
          LGroup.AppendChild(LColumn);
          XmlAttribute xmlAtt = LColumn.Attributes.Append(xmlDoc.CreateAttribute("Name"));
          xmlAtt.InnerText = ColumnName;
        }
      }
    }

    private static bool ParseBoolean(string str)
    {
      return str == "true" || str == "1";
    }
  }
}
