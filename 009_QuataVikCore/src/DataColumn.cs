/*
 * Defines named data columns and a name-keyed collection of them. The DataColumn constructors
 * reject blank names, trim the name, and replace a null caption or source with an empty string.
 * DataColumnsCollection builds columns through its Add overloads, stores them in a dictionary
 * under the trimmed name and refuses duplicates.
 */
using System;
using System.Collections.Generic;

namespace QuataVik.Core
{
    public class DataColumn
    {
        public string Name { get; set; }

        public string Caption { get; set; }

        public string Source { get; set; }

        public string Format { get; set; }

        public DataColumnType Type { get; set; }

        public string Group { get; set; }

        /// <summary>
        /// Whitespace-only names throw. For example, Name " Id " is stored as "Id", while Type
        /// defaults to Unknown and Group to an empty string.
        /// </summary>
        public DataColumn(string Name, string Caption, string Source)
        {
            if (string.IsNullOrWhiteSpace(Name))
                throw new InvalidOperationException("Column name is Empty.");
            this.Name = Name.Trim();
            this.Caption = Caption == null ? string.Empty : Caption;
            this.Source = Source == null ? string.Empty : Source;
            Type = DataColumnType.Unknown;
            Group = string.Empty;
        }

        /// <summary>
        /// Unlike Caption and Source, Group is stored exactly as passed, so an explicit null stays
        /// null.
        /// </summary>
        public DataColumn(string Name, string Caption, string Source, DataColumnType Type, string Group = "")
        {
            if (string.IsNullOrWhiteSpace(Name))
                throw new InvalidOperationException("Column name is Empty.");
            this.Name = Name.Trim();
            this.Caption = Caption == null ? string.Empty : Caption;
            this.Source = Source == null ? string.Empty : Source;
            this.Type = Type;
            this.Group = Group;
        }
    }

    public class DataColumnsCollection
    {
        private Dictionary<string, DataColumn> ColumnsDictionary;

        public DataColumnsCollection()
        {
            ColumnsDictionary = new Dictionary<string, DataColumn>();
        }

        /// <summary>
        /// The untrimmed name is also used as Source, so Add(" Id ") yields Name "Id", Caption ""
        /// and Source " Id ".
        /// </summary>
        public DataColumn Add(string Name)
        {
            return Add(Name, "", Name);
        }

        public DataColumn Add(string Name, string Caption)
        {
            return Add(Name, Caption, Name);
        }

        public DataColumn Add(string Name, string Caption, string Source)
        {
            DataColumn dataColumn = new DataColumn(Name, Caption, Source);
            Add(dataColumn);
            return dataColumn;
        }

        /// <summary>
        /// The key is the column's Name, already trimmed by the constructor. The default dictionary
        /// comparer makes keys case-sensitive, so "id" and "Id" are distinct columns. A repeated
        /// name throws InvalidOperationException and leaves the collection unchanged.
        /// </summary>
        public void Add(DataColumn item)
        {
            if (ColumnsDictionary.ContainsKey(item.Name))
                throw new InvalidOperationException("Column " + item.Name + " already exists.");
            ColumnsDictionary.Add(item.Name, item);
        }

        /// <summary>
        /// An unknown name throws KeyNotFoundException from the dictionary, so use Contains or
        /// TryGetValue to probe first. Lookups are not trimmed, so " Id " does not find "Id".
        /// </summary>
        public DataColumn this[string Name]
        {
            get
            {
                return ColumnsDictionary[Name];
            }
        }

        public bool Contains(string Name)
        {
            return ColumnsDictionary.ContainsKey(Name);
        }

        public bool TryGetValue(string Name, out DataColumn dataColumn)
        {
            return ColumnsDictionary.TryGetValue(Name, out dataColumn);
        }

        /// <summary>
        /// Returns a new list, so adding or removing entries in it does not change the collection.
        /// </summary>
        public List<DataColumn> List()
        {
            List<DataColumn> list = new List<DataColumn>();
            foreach (DataColumn item in ColumnsDictionary.Values)
                list.Add(item);
            return list;
        }

        /// <summary>
        /// The new collection gets its own dictionary but shares the same DataColumn objects.
        /// Editing a column's Caption or Format through one collection therefore shows in the
        /// other.
        /// </summary>
        public DataColumnsCollection Clone()
        {
            DataColumnsCollection newCollection = new DataColumnsCollection();
            foreach (DataColumn item in ColumnsDictionary.Values)
                newCollection.Add(item);
            return newCollection;
        }
    }
}
