/*
 * Describes one column of an extendable row. ExtendableRowSchema fills it, setting Index to the
 * column's insertion position, SourcePI for property columns, and XMLDataItems with DataItemName
 * for XML columns.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace QuataVik.Core.MetaData
{
    public class ExtendableRowColumn
    {
        public string Name { get; set; }
        public string Caption { get; set; }
        public ColumnSourceType SourceType { get; set; }
        public string Source { get; set; }
        public ColumnType Type { get; set; }
        public string Format { get; set; }
        public Dictionary<string, DataItem> XMLDataItems { get; set; }
        public string DataItemName { get; set; }
        public MethodInfo SourceMI { get; set; }
        public PropertyInfo SourcePI { get; set; }
        public int Index { get; set; }
    }
}
