// Stand-in for DevExpress.Utils.Localization (DevExpress.Data.v19.1): the string table that each control's
// localizer fills by id, with one active localizer per id type.
using System;
using System.Collections.Generic;

namespace DevExpress.Utils.Localization
{
    public abstract class XtraLocalizer<T> where T : struct
    {
        static XtraLocalizer<T> active;
        readonly Dictionary<T, string> table = new Dictionary<T, string>();

        protected XtraLocalizer() { }

        /// <summary>The localizer the controls read their captions from; the default keeps each id's name.</summary>
        public static XtraLocalizer<T> Active
        {
            get { return active ?? (active = new DefaultLocalizer()); }
            set { active = value; if (value != null) value.Reload(); }
        }

        void Reload() { table.Clear(); PopulateStringTable(); }

        /// <summary>Fills the table with the default texts: the id names.</summary>
        protected virtual void PopulateStringTable()
        {
            foreach (T id in Enum.GetValues(typeof(T))) AddString(id, id.ToString());
        }

        protected virtual void AddString(T id, string str) { table[id] = str; }

        public virtual string GetLocalizedString(T id)
        {
            if (table.Count == 0) Reload();
            string s;
            return table.TryGetValue(id, out s) ? s : id.ToString();
        }

        sealed class DefaultLocalizer : XtraLocalizer<T> { }
    }
}
