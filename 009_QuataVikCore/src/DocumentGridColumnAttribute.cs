/*
 * Marks a single public property, without inheritance, with a grid column name held in Name.
 */
using System;

namespace QuataVik.Core
{
    [AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
    public class DocumentGridColumnAttribute : Attribute
    {
        public DocumentGridColumnAttribute(string Name)
        {
            this.Name = Name;
        }

        public string Name
        {
            get; set;
        }
    }
}
