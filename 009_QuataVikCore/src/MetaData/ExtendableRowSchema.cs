/*
 * Builds the column list of a report row type from properties of the row type, XML data items,
 * calculated or aggregated expressions, and reference columns. Each Add method creates a column,
 * sets its Index to the number of columns already held, stores it under its name, and raises the
 * flag for its kind, which the Has properties expose. Indexes follow insertion order: two regular
 * columns followed by three XML items get 0 to 4. Clear empties the columns and flags but leaves
 * the caption, script, parameters and handler settings as they are.
 */
using System;
using System.Collections.Generic;

namespace QuataVik.Core.MetaData
{
    public class ExtendableRowSchema
    {
        private Type mRowType;
        /// <summary>
        /// Keyed by column name. A repeated name is rejected: the XML path throws
        /// InvalidOperationException, and the other paths throw Dictionary.Add's ArgumentException.
        /// </summary>
        private Dictionary<string, ExtendableRowColumn> mColumns;
        private bool mHasXMLColumns;
        /// <summary>
        /// Also raised by AddAggregatedColumn, so aggregated columns count as calculated.
        /// </summary>
        private bool mHasCalculatedColumns;
        private bool mHasRegularColumns;
        private bool mHasReferenceColumns;

        public string DataViewExtensionName { get; set; }
        public string Caption { get; set; }
        public string Script { get; set; }
        public Dictionary<string, object> Parameters { get; set; }
        public Dictionary<string, object> ExtendedParameters { get; set; }
        public bool IsUserReport { get; set; }
        public IDataProviderExtentionHandler ExtentionHandler { get; set; }
        public bool ExtentionHandlerEnabled { get; set; }
        
        /// <summary>
        /// ExtendedParameters and Script are left null here; a null Script makes HasScript false.
        /// </summary>
        public ExtendableRowSchema(Type rowType)
        {
            mColumns = new Dictionary<string, ExtendableRowColumn>();
            mRowType = rowType;

            mHasXMLColumns = false;
            mHasCalculatedColumns = false;
            mHasRegularColumns = false;
            mHasReferenceColumns = false;

            DataViewExtensionName = "";
            Parameters = new Dictionary<string, object>();
            IsUserReport = false;

            ExtentionHandler = null;
            ExtentionHandlerEnabled = true;
        }


        public Dictionary<string, ExtendableRowColumn> Columns { get { return mColumns; } }
        public Type RowType { get { return mRowType; } }
        public bool HasXMLColumns { get { return mHasXMLColumns; } }
        public bool HasCalculatedColumns { get { return mHasCalculatedColumns; } }
        public bool HasRegularColumns { get { return mHasRegularColumns; } }
        /// <summary>
        /// Regular columns alone never make a schema dynamic.
        /// </summary>
        public bool HasDynamicColumns { get { return mHasCalculatedColumns || mHasXMLColumns || mHasReferenceColumns; } }
        public bool HasReferenceColumns { get { return mHasReferenceColumns; } }
        public bool HasScript { get { return !string.IsNullOrWhiteSpace(Script); } }

        public void Clear()
        {
            // Indexes restart at 0 for columns added after this.
            mColumns.Clear();
            mHasXMLColumns = false;
            mHasCalculatedColumns = false;
            mHasRegularColumns = false;
            mHasReferenceColumns = false;
        }

        /// <summary>
        /// A null definition, or one without data items, adds nothing and does not throw.
        /// </summary>
        public void AddXMLColumns(DocumentExtensionDefinition ded, string SourcePropertyName, string Prefix = "")
        {
            if (ded != null && ded.DataItems != null)
            {
                AddXMLColumns(ded.DataItems, SourcePropertyName, Prefix);
            }
        }

        /// <summary>
        /// XMLDataItems must not be null, or the foreach throws NullReferenceException. Prefix lets
        /// one dictionary be added more than once under different names: Prefix "B_" turns item
        /// Amount into column B_Amount.
        /// </summary>
        public void AddXMLColumns(Dictionary<string, DataItem> XMLDataItems, string SourcePropertyName, string Prefix = "")
        {
            foreach (DataItem dataItem in XMLDataItems.Values)
            {
                ExtendableRowColumn column = new ExtendableRowColumn();
                column.Name = Prefix + dataItem.Name;
                column.Caption = dataItem.Caption;
                column.SourceType = ColumnSourceType.XML;
                column.Source = SourcePropertyName;

                // The type tests run in this order, so any item that is not a number, boolean or
                // date item becomes a String column with no format.
                if (dataItem is NumberDataItem)
                {
                    column.Type = ColumnType.Decimal;
                    NumberDataItem ndi = (NumberDataItem)dataItem;
                    if (ndi.UseCurrencyFormat)
                    {
                        // Both formats are derived from the item's Length and Precision.
                        column.Format = DecimalExtension.GetCurrencyFormat(ndi.Length, ndi.Precision);
                    }
                    else
                    {
                        column.Format = DecimalExtension.GetNumberFormat(ndi.Length, ndi.Precision);
                    }
                }
                else if (dataItem is BooleanDataItem)
                {
                    column.Type = ColumnType.Boolean;
                    column.Format = "";
                }
                else if (dataItem is DateDataItem)
                {
                    column.Type = ColumnType.Date;
                    if (((DateDataItem)dataItem).UseLongDate)
                    {
                        column.Format = "dd/MM/yyyy";
                    }
                    else
                    {
                        column.Format = "dd/MM/yy";
                    }
                }
                else
                {
                    column.Type = ColumnType.String;
                    column.Format = "";
                }

                // All columns from one call hold the same dictionary reference. Each looks up its
                // value by DataItemName, which is the name without the prefix.
                column.XMLDataItems = XMLDataItems;
                column.DataItemName = dataItem.Name;
                column.Index = mColumns.Count;
                // The check runs per item, so if it throws, items added earlier in the same call
                // stay in the schema with HasXMLColumns already set.
                if (mColumns.ContainsKey(column.Name))
                {
                    throw new InvalidOperationException(string.Format("XML column with {0}.{1} name already exists", SourcePropertyName, column.Name));
                }
                mColumns.Add(column.Name, column);
                mHasXMLColumns = true;
            }
        }

        public void AddCalculatedColumn(CalculatedColumn CalColumn)
        {
            ExtendableRowColumn column = new ExtendableRowColumn();
            column.Name = CalColumn.Name;
            column.Caption = CalColumn.Caption;
            column.SourceType = ColumnSourceType.Calculated;
            // Falls back to the Expression when Source is null, empty or whitespace.
            column.Source = string.IsNullOrWhiteSpace(CalColumn.Source) ? CalColumn.Expression : CalColumn.Source;
            column.Type = CalColumn.Type;
            column.Format = CalColumn.Format;
            column.XMLDataItems = null;
            column.DataItemName = "";
            column.Index = mColumns.Count;
            mColumns.Add(column.Name, column);
            mHasCalculatedColumns = true;
        }

        public void AddReferenceColumn(DataColumn CalColumn)
        {
            ExtendableRowColumn column = new ExtendableRowColumn();
            column.Name = CalColumn.Name;
            column.Caption = CalColumn.Caption;
            column.SourceType = ColumnSourceType.Reference;
            column.Source = CalColumn.Source;
            // There is no default branch, so a type outside these five leaves Type at the enum's
            // default value.
            switch (CalColumn.Type)
            {
                case DataColumnType.String:
                    column.Type = ColumnType.String;
                    break;
                case DataColumnType.Boolean:
                    column.Type = ColumnType.Boolean;
                    break;
                case DataColumnType.Date:
                    column.Type = ColumnType.Date;
                    break;
                case DataColumnType.Decimal:
                    column.Type = ColumnType.Decimal;
                    break;
                case DataColumnType.Integer:
                    column.Type = ColumnType.Integer;
                    break;
            }
            column.Format = CalColumn.Format;
            column.XMLDataItems = null;
            column.DataItemName = "";
            column.Index = mColumns.Count;
            mColumns.Add(column.Name, column);
            mHasReferenceColumns = true;
        }

        public void AddAggregatedColumn(CalculatedColumn CalColumn)
        {
            ExtendableRowColumn column = new ExtendableRowColumn();
            column.Name = CalColumn.Name;
            column.Caption = CalColumn.Caption;
            column.SourceType = ColumnSourceType.Aggregate;
            // Aggregated columns carry no source and are flagged as calculated.
            column.Source = "";
            column.Type = CalColumn.Type;
            column.Format = CalColumn.Format;
            column.XMLDataItems = null;
            column.DataItemName = "";
            column.Index = mColumns.Count;
            mColumns.Add(column.Name, column);
            mHasCalculatedColumns = true;
        }

        public void AddRegularColumn(string Name, string Caption, string SourcePropertyName, string Format = "")
        {
            ExtendableRowColumn column = new ExtendableRowColumn();
            column.Name = Name;
            column.Caption = Caption;
            column.SourceType = ColumnSourceType.Regular;
            column.Source = SourcePropertyName;
            // SourcePropertyName must name a public property of RowType. Otherwise GetProperty
            // returns null and the type test below throws NullReferenceException.
            column.SourcePI = RowType.GetProperty(SourcePropertyName);
            // Only exact types match. int and short both map to Integer, while nullable types such
            // as DateTime? fall through to the InvalidOperationException.
            if (column.SourcePI.PropertyType == typeof(string))
            {
                column.Type = ColumnType.String;
            }
            else if (column.SourcePI.PropertyType == typeof(decimal))
            {
                column.Type = ColumnType.Decimal;
            }
            else if (column.SourcePI.PropertyType == typeof(DateTime))
            {
                column.Type = ColumnType.Date;
            }
            else if (column.SourcePI.PropertyType == typeof(int))
            {
                column.Type = ColumnType.Integer;
            }
            else if (column.SourcePI.PropertyType == typeof(bool))
            {
                column.Type = ColumnType.Boolean;
            }
            else if (column.SourcePI.PropertyType == typeof(short))
            {
                column.Type = ColumnType.Integer;
            }
            else
            {
                throw new InvalidOperationException("Property type " + column.SourcePI.PropertyType.Name + " not supported");
            }
            column.Format = Format;
            column.XMLDataItems = null;
            column.DataItemName = "";
            column.Index = mColumns.Count;
            mColumns.Add(column.Name, column);
            mHasRegularColumns = true;
        }
    }
}
