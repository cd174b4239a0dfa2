// Stand-in for DevExpress.Data.Filtering.Helpers (DevExpress.Data.v19.1): evaluates a criterion against row
// objects, reading the columns through the property descriptors it is given.
using System;
using System.ComponentModel;
using System.Globalization;

namespace DevExpress.Data.Filtering.Helpers
{
    public class ExpressionEvaluator
    {
        readonly PropertyDescriptorCollection properties;
        readonly CriteriaOperator criteria;
        readonly bool caseSensitive;

        public ExpressionEvaluator(PropertyDescriptorCollection properties, CriteriaOperator criteria) : this(properties, criteria, true) { }
        public ExpressionEvaluator(PropertyDescriptorCollection properties, CriteriaOperator criteria, bool caseSensitive)
        {
            this.properties = properties; this.criteria = criteria; this.caseSensitive = caseSensitive;
        }
        public ExpressionEvaluator(PropertyDescriptorCollection properties, string criteria, bool caseSensitive)
            : this(properties, CriteriaOperator.Parse(criteria), caseSensitive) { }

        public object Evaluate(object row) { return criteria == null ? null : criteria.Evaluate(name => Read(row, name), caseSensitive); }

        /// <summary>True when the row meets the criterion (an empty criterion fits every row).</summary>
        public bool Fit(object row) { return criteria == null || CriteriaOperator.Truth(Evaluate(row)); }

        object Read(object row, string name)
        {
            var pd = properties.Find(name, true) ?? (row == null ? null : TypeDescriptor.GetProperties(row).Find(name, true));
            if (pd == null) throw new InvalidOperationException("No column " + name);
            var v = pd.GetValue(row);
            return v is DBNull ? null : v;
        }
    }
}
