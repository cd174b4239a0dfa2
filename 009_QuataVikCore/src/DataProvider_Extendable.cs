/*
 * Rows of an extendable table hold their ordinary properties plus dynamic column values, kept in
 * an array sized and indexed by the schema's columns. CalculateDynamicValues fills that array in a
 * fixed order. First come XML columns parsed from a string property of the row, then Reference
 * columns through ReferenceValue. Last, when the schema's extension handler is enabled, the
 * handler's per-row check runs, followed by Calculated columns obtained by invoking handler
 * methods. The string indexer returns either a property read by reflection or a computed slot, and
 * GroupByColumnsDataProvider exposes a ready list of such rows with columns mapped from the same
 * schema.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Xml;
using QuataVik.Core.MetaData;

namespace QuataVik.Core
{
  /// <summary>Base class of every extendable table row</summary>
  [DataContract(Namespace = "http://www.quatavik.am/Accountant/6.0")]
  public class ExtendableRow : IDynamicValue
  {
    /// <summary>Values of dynamic columns</summary>
    protected object[] Values = null;
    /// <summary>Table schema object</summary>
    private ExtendableRowSchema mSchema;

    /// <summary>
    /// A row type whose schema has Reference columns must override this, or CalculateDynamicValues
    /// throws here for the first such column; it receives the column name and Source string and
    /// returns a raw value that SetValue then converts.
    /// </summary>
    public virtual object ReferenceValue(string Name, string Source)
    {
      throw new NotImplementedException();
    }

    /// <summary>Table schema</summary>
    public ExtendableRowSchema Schema
    {
      get { return mSchema; }
    }

    /// <summary>
    /// The schema is stored without a check, so a null schema only surfaces later, when calculation
    /// or the indexer throws InvalidOperationException.
    /// </summary>
    public ExtendableRow(ExtendableRowSchema schema)
    {
      mSchema = schema;
    }

    /// <summary>Calculate values of dynamic columns</summary>
    public void CalculateXMLColumnsValues()
    {
      if (Schema == null)
        throw new InvalidOperationException("Schema is not defined");

      // Values is allocated lazily with one slot per schema column, addressed by each column's
      // Index; with no columns it stays null.
      if (Values == null && Schema.Columns.Count > 0)
        Values = new object[Schema.Columns.Count];

      // Only XML columns are filled here; Reference and Calculated columns are left to
      // CalculateDynamicValues.
      if (Schema.HasXMLColumns)
        InnerCalculateXMLColumnsValues();
    }

    /// <summary>
    /// Converts the raw value to the column's declared type with Convert, so "12.5" becomes 12.5m
    /// for Decimal, and null becomes 0 for Decimal or Integer, false for Boolean and an empty
    /// string in the default case; Values must already be allocated.
    /// </summary>
    public void SetValue(ExtendableRowColumn Column, object value)
    {
      switch (Column.Type)
      {
        case ColumnType.Decimal:
          Values[Column.Index] = Convert.ToDecimal(value);
          break;
        case ColumnType.Integer:
          Values[Column.Index] = Convert.ToInt32(value);
          break;
        case ColumnType.Date:
          // A null date leaves the slot as it was instead of storing DateTime.MinValue, which
          // Convert.ToDateTime returns for null.
          if (value != null)
            Values[Column.Index] = Convert.ToDateTime(value);
          break;
        case ColumnType.Boolean:
          Values[Column.Index] = Convert.ToBoolean(value);
          break;
        default:
          Values[Column.Index] = Convert.ToString(value);
          break;
      }
    }

    /// <summary>Calculate values of dynamic columns</summary>
    public bool CalculateDynamicValues()
    {
      if (Schema == null)
        throw new InvalidOperationException("Schema is not defined");

      if (Values == null && Schema.Columns.Count > 0)
        Values = new object[Schema.Columns.Count];

      if (Schema.HasXMLColumns)
        InnerCalculateXMLColumnsValues();

      if (Schema.HasReferenceColumns)
        InnerCalculateReferenceColumns();

      // Without an enabled handler the row is accepted and Calculated columns are not evaluated.
      bool Result = true;
      if (Schema.ExtentionHandler != null && Schema.ExtentionHandlerEnabled)
      {
        // The handler is bound to this row before OnEachRow and the calculated-column methods run,
        // and unbound afterwards so it holds no row between calls.
        Schema.ExtentionHandler.SetRow(this);
        Result = Schema.ExtentionHandler.OnEachRow();
        // Calculated columns are evaluated only for rows the handler accepts, and its verdict is
        // returned as the method's result.
        if (Result && Schema.HasCalculatedColumns)
          EvaluateCalculateColumnsValues();
        Schema.ExtentionHandler.SetRow(null);
      }
      
      return Result;
    }

    /// <summary>
    /// Each Calculated column names in Source a public parameterless method of the handler's
    /// InnerHandler; the MethodInfo is looked up once and cached on the shared schema column, so
    /// later rows reuse it without reflection.
    /// </summary>
    private void EvaluateCalculateColumnsValues()
    {
      object Value = null;
      foreach (ExtendableRowColumn Column in Schema.Columns.Values)
      {
        if (Column.SourceType == ColumnSourceType.Calculated)
        {
          var o = Schema.ExtentionHandler.InnerHandler;
          if (Column.SourceMI == null)
          {
            Column.SourceMI = o.GetType().GetMethod(Column.Source);
            if (Column.SourceMI == null)
            {
              throw new InvalidOperationException(
                        string.Format("Invalid medhod name {0} in type {1}",
                                      Column.Source, o.GetType().Name));
            }
          }
          Value = Column.SourceMI.Invoke(o, null);
          SetValue(Column, Value);
        }
      }
    }

    private void InnerCalculateReferenceColumns()
    {
      foreach (ExtendableRowColumn Column in Schema.Columns.Values)
      {
        if (Column.SourceType == ColumnSourceType.Reference)
        {
          object Value = ReferenceValue(Column.Name, Column.Source);
          SetValue(Column, Value);
        }
      }
    }

    /// <summary>
    /// A column whose slot is already non-null is skipped, because parsing one XML property fills
    /// every column sharing its Source and data item dictionary; with columns A and B both sourced
    /// from property Data, processing A sets B as well. The property must hold a string or the cast
    /// throws.
    /// </summary>
    private void InnerCalculateXMLColumnsValues()
    {
      string XmlStr = null;
      foreach (var Column in Schema.Columns.Values)
      {
        if (Column.SourceType == ColumnSourceType.XML && Values[Column.Index] == null)
        {
          PropertyInfo PI = Schema.RowType.GetProperty(Column.Source);
          if (PI == null)
            throw new InvalidOperationException("Property '" + Column.Source + "' is not found");
          XmlStr = (string)PI.GetValue(this, null);
          CalculateXMLColumnsValues(Column.XMLDataItems, XmlStr, Column.Source);
        }
      }
    }

    /// <summary>
    /// Every matching column is first reset to its data item's default, so items missing from the
    /// XML still get a value before the text is read.
    /// </summary>
    private void CalculateXMLColumnsValues(Dictionary<string, DataItem> XMLDataItems, string XmlStr, string Source)
    {
      foreach (var Column in Schema.Columns.Values)
      {
        if (Column.XMLDataItems == XMLDataItems && Column.Source == Source)
          SetValue(Column, Column.XMLDataItems[Column.DataItemName].DefaultValue());
      }

      if (!string.IsNullOrWhiteSpace(XmlStr))
      {
        // Only one level is read: the root is depth 0, item elements at depth 1 are matched by
        // name in the dictionary, and their text at depth 2 is the value, while deeper elements
        // clear Item so their text is ignored. For example, the text 5 inside an Amount element
        // under the root goes through the Amount item's FromBody.
        using (var xmlReader = new XmlTextReader(new System.IO.StringReader(XmlStr)))
        {
          xmlReader.WhitespaceHandling = WhitespaceHandling.None;
          DataItem Item = null;

          while (xmlReader.Read())
          {
            switch (xmlReader.NodeType)
            {
              case XmlNodeType.Element:
                if (xmlReader.Depth == 1)
                  XMLDataItems.TryGetValue(xmlReader.Name, out Item);
                else
                  Item = null;
                break;
              case XmlNodeType.Text:
                if (xmlReader.Depth == 2 && Item != null) // Sub tree elements not allowed yet
                {
                  foreach (ExtendableRowColumn Column in Schema.Columns.Values)
                    if (Column.XMLDataItems == XMLDataItems
                      && Column.DataItemName == Item.Name && Column.Source == Source)
                    {
                      // The break stores the parsed value in the first matching column only.
                      SetValue(Column, Item.FromBody(xmlReader.Value));
                      break;
                    }
                }
                break;
            }
          }
        }
      }
    }

    public object Value(string name)
    {
      return this[name];
    }

    /// <summary>
    /// Regular columns and names outside the schema are read from properties by reflection, using
    /// the column's cached PropertyInfo when it has one; dynamic columns come from Values, which
    /// must have been calculated first.
    /// </summary>
    public object this[string name]
    {
      get
      {
        if (Schema == null)
          throw new InvalidOperationException("Schema is not defined");

        ExtendableRowColumn Column;
        if (Schema.Columns.TryGetValue(name, out Column))
        {
          if (Column.SourceType == ColumnSourceType.Regular)
            return GetPropertyValue(name, Column.SourcePI);
          
          if (Values == null)
            throw new InvalidOperationException(
              string.Format("Value for dynamic column '{0}' not calculated.", name));
          return Values[Column.Index];
        }

        return GetPropertyValue(name, null);
      }
      // Only schema columns can be set; the value is converted by SetValue into its Values slot,
      // allocating the array when needed.
      set
      {
        if (Schema == null)
          throw new InvalidOperationException("Schema is not defined");

        ExtendableRowColumn Column;

        if (Schema.Columns == null || !Schema.Columns.TryGetValue(name, out Column))
          throw new InvalidOperationException(string.Format("Column '{0}' is not defined", name));

        if (Values == null)
          Values = new object[Schema.Columns.Count];

        SetValue(Column, value);
      }
    }

    /// <summary>
    /// Without a cached PropertyInfo the property is found by name on the runtime type; a name
    /// matching no public property throws InvalidOperationException.
    /// </summary>
    private object GetPropertyValue(string name, PropertyInfo pi)
    {
      if (pi == null)
        pi = this.GetType().GetProperty(name);
      if (pi == null)
        throw new InvalidOperationException(string.Format("Invalid column name '{0}'.", name));
      return pi.GetValue(this, null);
    }

    object IDynamicValue.GetDynamicValue(string name)
    {
      return this[name];
    }
  }

  [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
  /// <summary>Data view settings</summary>
  public class DataViewSettingsAttribute : Attribute
  {
    private string _Group;

    /// <summary>Create data view attribute</summary>
    public DataViewSettingsAttribute(string Group)
    {
      // A null group throws NullReferenceException from Trim.
      _Group = Group.Trim();
    }

    /// <summary>Get the group where belongs view</summary>
    public string Group
    {
      get { return _Group; }
    }
  }

  /// <summary>
  /// Its columns copy each schema column's name and caption, with the five known types mapped one
  /// to one and any other type shown as String.
  /// </summary>
  public class GroupByColumnsDataProvider : DataProviderBase<ExtendableRow, BusinessObjectsServerBase>
  {
    private List<ExtendableRow> SourceRows;

    public GroupByColumnsDataProvider(BusinessObjectsServerBase bos, ExtendableRowSchema Schm, List<ExtendableRow> Source) : base(bos)
    {
      Schema = Schm;
      SourceRows = Source;
      foreach (var Column in this.Schema.Columns.Values)
      {
        var c = this.Columns.Add(Column.Name, Column.Caption);
        switch (Column.Type)
        {
          case ColumnType.String:
            c.Type = DataColumnType.String;
            break;
          case ColumnType.Boolean:
            c.Type = DataColumnType.Boolean;
            break;
          case ColumnType.Date:
            c.Type = DataColumnType.Date;
            break;
          case ColumnType.Decimal:
            c.Type = DataColumnType.Decimal;
            break;
          case ColumnType.Integer:
            c.Type = DataColumnType.Integer;
            break;
          default:
            c.Type = DataColumnType.String;
            break;
        }
      }
    }

    public override bool IsSSQLBased => false;

    /// <summary>
    /// The given rows are handed over as they are; the callback and TS are left untouched.
    /// </summary>
    protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
    {
      SetRows(SourceRows);
    }
  }
}
