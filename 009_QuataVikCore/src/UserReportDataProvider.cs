/*
 * Wraps another data provider, created by name from metadata, and reshapes its rows into a user
 * report. The constructor adds the report's calculated columns to the inner schema and infers
 * column types from the inner row properties. It then either reuses the inner schema and columns
 * or builds a new schema holding GroupId plus one column per grouped or group-calculated report
 * column. FillData runs the inner provider and passes the rows through the report handler. For
 * grouped reports it collapses them, with GetGroupObject as the grouping key and GetGroupRows as
 * the per-group aggregator, before sorting and storing them.
 */
using QuataVik.Core.MetaData;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;

namespace QuataVik.Core
{
    public class UserReportDataProvider : DataProviderBase<ExtendableRow, BusinessObjectsServerBase>
    {
        /// <summary>
        /// Provider whose rows feed the report; it runs the query and receives all parameters.
        /// </summary>
        private IDataProvider mInnerProvider;
        private UserReportDefinition mUserRepDef;

        public UserReportDataProvider(BusinessObjectsServerBase bos, string ProviderName, UserReportDefinition UserRepDef)
            : base(bos)
        {
            mInnerProvider = bos.MetaDataInfo.CreateDataProvider(ProviderName);
            mUserRepDef = UserRepDef;
            // Add UserReport Calculated Columns to Inner provider
            foreach (var item in UserRepDef.CalculatedColumns.Keys)
            {
                // Report-defined calculated columns go into the inner schema so the detail rows it
                // produces carry them.
                var col = UserRepDef.CalculatedColumns[item];
                mInnerProvider.Schema.AddCalculatedColumn(col);
            }

            // Types come from the row's property named by each column's Source, and columns
            // without such a property keep their type. Nullable DateTime, decimal and int map like
            // their plain forms, long maps to Integer, and unlisted types become String.
            var rowtype = mInnerProvider.RowType;
            foreach (var col in mInnerProvider.Columns.List())
            {
                PropertyInfo prop = rowtype.GetProperty(col.Source);
                var fieldType = prop?.PropertyType;
                if (prop != null)
                {
                    if (fieldType == typeof(string))
                        col.Type = DataColumnType.String;
                    else if (fieldType == typeof(DateTime) || fieldType == typeof(DateTime?))
                        col.Type = DataColumnType.Date;
                    else if (fieldType == typeof(decimal) || fieldType == typeof(decimal?))
                        col.Type = DataColumnType.Decimal;
                    else if (fieldType == typeof(int) || fieldType == typeof(int?) || fieldType == typeof(long))
                        col.Type = DataColumnType.Integer;
                    else if (fieldType == typeof(bool))
                        col.Type = DataColumnType.Boolean;
                    else if (fieldType == typeof(byte[])) //button tooltip column
                        col.Type = DataColumnType.ButtonToolTip;
                    else
                        col.Type = DataColumnType.String;
                }
            }

            //Prepare columns
            mInnerProvider.Schema.IsUserReport = true;
            mInnerProvider.Schema.DataViewExtensionName = UserRepDef.Name;

            //fill script, some parts may be from user report definition 
            mInnerProvider.Schema.Script = UserRepDef.Script;
            mInnerProvider.Schema.ExtentionHandler = UserRepDef.Handler.DataProviderHandler;


            // A report with no group-by columns shows the inner rows unchanged, so it shares the
            // inner schema object and its columns.
            if (UserRepDef.GroupByColumns == null || UserRepDef.GroupByColumns.Count == 0)
            {
                //If  UserReport is non grouped, copy meta data from no userreport dataprovider.
                Schema = mInnerProvider.Schema;
                foreach (var item in mInnerProvider.Columns.List())
                {
                    Columns.Add(item);
                }
            }
            else
            {
                //We need one extra calculated colunm named GroupId for grouped reports. To identify row groups in the rows.
                Schema = new ExtendableRowSchema(typeof(ExtendableRow));
                Schema.IsUserReport = true;
                Schema.DataViewExtensionName = UserRepDef.Name;
                QuataVik.Core.MetaData.CalculatedColumn CalcCol = new CalculatedColumn() { Caption = "GroupId", Name = "GroupId", Type = ColumnType.Integer };
                Schema.AddAggregatedColumn(CalcCol);
                //Group User report columns to get order of columns and columns search each column in GroupByColumns dictionary to get aggragate functions
                foreach (var item in UserRepDef.UserReportColumns)
                {
                    QuataVik.Core.MetaData.GroupByColumn gbc;
                    // Report columns are visited in report order, so the grouped schema's column
                    // order follows the report. A column found in neither GroupByColumns nor
                    // GroupByCalculatedColumns gets no column.
                    if (UserRepDef.GroupByColumns.TryGetValue(item.Name, out gbc))
                    {
                        DataColumn srccol = null;
                        // Data column aggregation
                        if (mInnerProvider.Columns.TryGetValue(gbc.Source, out srccol))
                        {
                            // For a source that is a data column of the inner provider, the type
                            // comes from the row property. Only non-nullable decimal, DateTime,
                            // int, bool and Int16 are recognised; anything else, including a
                            // missing property, stays String.
                            PropertyInfo prop = mInnerProvider.RowType.GetProperty(srccol.Source);
                            ColumnType ct = ColumnType.String;
                            if (prop == null || prop.PropertyType == typeof(string))
                                ct = ColumnType.String;
                            else if (prop.PropertyType == typeof(decimal))
                                ct = ColumnType.Decimal;
                            else if (prop.PropertyType == typeof(DateTime))
                                ct = ColumnType.Date;
                            else if (prop.PropertyType == typeof(int))
                                ct = ColumnType.Integer;
                            else if (prop.PropertyType == typeof(bool))
                                ct = ColumnType.Boolean;
                            else if (prop.PropertyType == typeof(Int16))
                                ct = ColumnType.Integer;

                            string format = srccol.Format;
                            if (gbc.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Count)
                            {
                                //Count return integer columntype s
                                ct = ColumnType.Integer;
                                format = "";
                            }
                            else if (gbc.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Avg)
                            {
                                //Avg return decimal ca
                                ct = ColumnType.Decimal;
                                format = "";
                            }

                            // The aggregated column takes the group-by entry's Name and a caption
                            // resolved from CaptionId; its Expression is empty because
                            // GetGroupRows writes its value directly.
                            CalcCol = new CalculatedColumn() { Caption = bos.GetStringResourceIncludeUserDefined(gbc.CaptionId), CaptionId = gbc.CaptionId, Expression = "", Format = format, Name = gbc.Name, Type = ct };
                            Schema.AddAggregatedColumn(CalcCol);
                            continue;
                        }
                        QuataVik.Core.MetaData.ExtendableRowColumn provcol;
                        // Otherwise the source may be a calculated column of the inner schema,
                        // whose type and format are used; a source in neither collection adds no
                        // column.
                        if (mInnerProvider.Schema.Columns.TryGetValue(gbc.Source, out provcol))
                        {
                            ColumnType ct = provcol.Type;
                            string format = provcol.Format;
                            if (gbc.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Count)
                            {
                                //Count return integer columntype s
                                ct = ColumnType.Integer;
                                format = "";
                            }
                            else if (gbc.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Avg)
                            {
                                //Avg return decimal ca
                                ct = ColumnType.Decimal;
                                format = "";
                            }                            
                            CalcCol = new CalculatedColumn() { Caption = bos.GetStringResourceIncludeUserDefined(gbc.CaptionId), CaptionId = gbc.CaptionId, Expression = "", Format = format, Name = gbc.Name, Type = ct };
                            Schema.AddAggregatedColumn(CalcCol);
                        }
                        continue;
                    }

                    // Report columns calculated on the grouped rows themselves are added as
                    // calculated columns of the new schema.
                    if (mUserRepDef.GroupByCalculatedColumns != null && UserRepDef.GroupByCalculatedColumns.TryGetValue(item.Name, out CalculatedColumn calccol))
                    {
                        Schema.AddCalculatedColumn(calccol);
                        continue;
                    }
                }



            }
            // Both branches end with the report's script and handler on the outer schema; in the
            // ungrouped branch this is the inner schema, already set above.
            Schema.Script = UserRepDef.Script;
            Schema.ExtentionHandler = UserRepDef.Handler.DataProviderHandler;

        }

        /// <summary>
        /// Parameters go to the inner provider, since it runs the query; the wrapper holds none of
        /// its own.
        /// </summary>
        public void SetParameter(string sName, object value)
        {
            mInnerProvider[sName] = value;
        }

        /// <summary>
        /// Reports this provider as not SQL based, since its rows come from the inner provider
        /// rather than a SqlCommand of its own.
        /// </summary>
        public override bool IsSSQLBased
        {
            get { return false; }
        }

        /// <summary>
        /// The extension handler is switched on for the fill and switched off again on both return
        /// paths.
        /// </summary>
        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            Schema.IsUserReport = true;
            mUserRepDef.Handler.GroupMode = false;// Grouoing done in SQL side
            Schema.ExtentionHandlerEnabled = true;
            List<ExtendableRow> ldsDetails = mInnerProvider.Execute();
            // Detail rows pass through the handler's EditRows first, and the list it returns is
            // what gets sorted or grouped.
            List<ExtendableRow> lds = mUserRepDef.Handler.EditRows(ldsDetails, Schema);

            if (mUserRepDef.GroupByColumns == null || mUserRepDef.GroupByColumns.Count == 0)
            {
                if (mUserRepDef.SortOrder != null)
                {
                    if (lds.Count > 0)
                    {
                        lds.Sort(new ExtendableRowComparer(mUserRepDef.SortOrder));
                    }
                }
                SetRows(lds);
                Schema.ExtentionHandlerEnabled = false;
                return;
            }
            mUserRepDef.Handler.GroupMode = true;//Grouping done in here
            // The key is a tuple of the group-by values, so rows fall into one group exactly
            // when their group-by values are equal.
            var result = lds.GroupBy(a => GetGroupObject(a)).Select(group => GetGroupRows(group));
            List<ExtendableRow> groupedrows = new List<ExtendableRow>();
            // GroupBy and Select are lazy, so GetGroupObject and GetGroupRows run while this loop
            // enumerates result.
            foreach (ExtendableRow item in result)
            {
                // A grouped row whose dynamic values do not calculate is left out of the report.
                if (item.CalculateDynamicValues())
                    groupedrows.Add(item);
            }
            // Group rows pass through EditGroupRows before sorting, so SortOrder applies to the
            // handler's output.
            groupedrows = mUserRepDef.Handler.EditGroupRows(groupedrows, Schema);
            if (mUserRepDef.SortOrder != null)
            {
                groupedrows.Sort(new ExtendableRowComparer(mUserRepDef.SortOrder));
            }
            SetRows(groupedrows);
            Schema.ExtentionHandlerEnabled = false;
        }

        /// <summary>
        /// Builds one output row per group, where each GroupByColumns entry writes the aggregate of
        /// its Source values across the group. For amounts 10, 20 and 30, Sum gives 60, Count 3,
        /// Avg 20, Max 30 and Min 10. GroupBy and any other aggregate copy the first row's value.
        /// </summary>
        private object GetGroupRows(IGrouping<object, ExtendableRow> r)
        {
            ExtendableRow Row = new ExtendableRow(Schema);
            // GroupId is the decimal text of the group key's hash code.
            Row["GroupId"] = Convert.ToString(r.Key.GetHashCode());
            foreach (string item in mUserRepDef.GroupByColumns.Keys)
            {
                QuataVik.Core.MetaData.GroupByColumn itm = mUserRepDef.GroupByColumns[item];
                // The result type is read from the outer schema column, which the constructor set
                // from the source type, or to Integer for Count and Decimal for Avg.
                QuataVik.Core.MetaData.ColumnType ct = Schema.Columns[itm.Name].Type;

                if (itm.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Sum)
                {
                    // Sum handles only Decimal and Integer; for other column types the value is
                    // left unset on the row.
                    switch (ct)
                    {
                        case ColumnType.Decimal:
                            Row[Convert.ToString(item)] = r.Sum(f => Convert.ToDecimal(f[itm.Source]));
                            break;
                        case ColumnType.Integer:
                            Row[Convert.ToString(item)] = r.Sum(f => Convert.ToInt32(f[itm.Source]));
                            break;
                    }
                    continue;
                }

                if (itm.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Count)
                {
                    Row[Convert.ToString(item)] = Convert.ToInt32(r.Count(f => true));
                    continue;
                }

                if (itm.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Max)
                {
                    switch (ct)
                    {
                        case ColumnType.Decimal:
                            Row[Convert.ToString(item)] = r.Max(f => Convert.ToDecimal(f[itm.Source]));
                            break;
                        case ColumnType.Integer:
                            Row[Convert.ToString(item)] = r.Max(f => Convert.ToInt32(f[itm.Source]));
                            break;
                        case ColumnType.Date:
                            Row[Convert.ToString(item)] = r.Max(f => Convert.ToDateTime(f[itm.Source]));
                            break;
                        case ColumnType.String:
                            Row[Convert.ToString(item)] = r.Max(f => Convert.ToString(f[itm.Source]));
                            break;
                    }
                    continue;
                }

                if (itm.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Min)
                {
                    switch (ct)
                    {
                        case ColumnType.Decimal:
                            Row[Convert.ToString(item)] = r.Min(f => Convert.ToDecimal(f[itm.Source]));
                            break;
                        case ColumnType.Integer:
                            Row[Convert.ToString(item)] = r.Min(f => Convert.ToInt32(f[itm.Source]));
                            break;
                        case ColumnType.Date:
                            Row[Convert.ToString(item)] = r.Min(f => Convert.ToDateTime(f[itm.Source]));
                            break;
                        case ColumnType.String:
                            Row[Convert.ToString(item)] = r.Min(f => Convert.ToString(f[itm.Source]));
                            break;
                    }
                    continue;
                }

                if (itm.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.Avg)
                {
                    // The average is computed in decimal whatever the source type, matching the
                    // Decimal type the constructor gives Avg columns.
                    Row[Convert.ToString(item)] = r.Average(f => Convert.ToDecimal(f[itm.Source]));
                    continue;
                }
                Row[Convert.ToString(item)] = r.First<ExtendableRow>()[itm.Source];
            }
            return Row;
        }

        /// <summary>
        /// Builds a nested Tuple key from the GroupBy entries' values, read from the detail row by
        /// each entry's Name; entries with other aggregates do not affect the key. With GroupBy
        /// columns A = "X" and B = 5 the key is Tuple(Tuple(1, Tuple("X")), Tuple(5)). With no
        /// GroupBy entries, every row gets the key 1 and the report collapses to a single group.
        /// </summary>
        private object GetGroupObject(ExtendableRow a)
        {
            object value = 1;
            foreach (string item in mUserRepDef.GroupByColumns.Keys)
            {
                QuataVik.Core.MetaData.GroupByColumn itm = mUserRepDef.GroupByColumns[item];
                if (itm.Aggregate == QuataVik.Core.MetaData.AggregateFunctionType.GroupBy)
                {
                    if (value == null)
                        value = Tuple.Create(a[itm.Name]);

                    value = Tuple.Create(value, Tuple.Create(a[itm.Name]));
                }
            }
            return value;
        }
    }
}
