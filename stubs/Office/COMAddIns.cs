// Stand-in for the COM add-ins list of the Office core library (Microsoft.Office.Core.COMAddIns, COMAddIn): the
// add-ins loaded in the host, each with the automation object it publishes to workbooks and macros.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Core
{
    public class COMAddIn
    {
        public COMAddIn(string progId) { ProgId = progId; }
        public string ProgId { get; private set; }
        public bool Connect { get; set; }
        public object Object { get; set; }
    }

    public class COMAddIns : IEnumerable
    {
        private readonly List<COMAddIn> items = new List<COMAddIn>();

        public int Count { get { return items.Count; } }

        /// <summary>A 1-based position or a ProgId.</summary>
        public COMAddIn Item(object Index)
        {
            if (Index is string)
            {
                COMAddIn found = items.Find(a => string.Equals(a.ProgId, (string)Index, StringComparison.OrdinalIgnoreCase));
                if (found == null) throw new ArgumentException("No COM add-in " + Index + ".");
                return found;
            }
            return items[Convert.ToInt32(Index) - 1];
        }

        /// <summary>The host's side: registers a loaded add-in.</summary>
        public COMAddIn Add(string progId)
        {
            var addIn = new COMAddIn(progId);
            items.Add(addIn);
            return addIn;
        }

        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }
}
