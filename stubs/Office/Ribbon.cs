// Stand-in for the ribbon part of the Office core library (Microsoft.Office.Core): the interfaces an add-in's ribbon
// implements or is handed, and RibbonHost, the host's side: it asks the add-in for its ribbon XML, calls the onLoad
// callback and runs a control's onAction callback, as Office does when the user presses a button.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace Microsoft.Office.Core
{
    public interface IRibbonExtensibility
    {
        string GetCustomUI(string RibbonID);
    }

    public interface IRibbonUI
    {
    }

    public interface IRibbonControl
    {
        string Id { get; }
    }

    public sealed class RibbonHost : IRibbonUI
    {
        private readonly IRibbonExtensibility ribbon;
        private readonly Dictionary<string, string> actions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Loads the add-in's ribbon: reads its XML, keeps each control's onAction and calls onLoad.</summary>
        public RibbonHost(IRibbonExtensibility ribbon, string ribbonID = "Microsoft.Excel.Workbook")
        {
            this.ribbon = ribbon;
            string xml = ribbon.GetCustomUI(ribbonID);
            if (string.IsNullOrEmpty(xml)) throw new InvalidOperationException("The add-in gave no ribbon XML for " + ribbonID + ".");
            XElement root = XElement.Parse(xml);
            foreach (XElement control in root.Descendants())
            {
                var id = (string)control.Attribute("id");
                var onAction = (string)control.Attribute("onAction");
                if (id != null && onAction != null) actions[id] = onAction;
            }
            var onLoad = (string)root.Attribute("onLoad");
            if (onLoad != null) Callback(onLoad).Invoke(ribbon, new object[] { this });
        }

        /// <summary>The ids of the controls that have an action, in the order of the XML.</summary>
        public IEnumerable<string> ControlIds { get { return actions.Keys.ToList(); } }

        /// <summary>Presses a control: its onAction callback gets the control.</summary>
        public void Execute(string controlId)
        {
            string onAction;
            if (!actions.TryGetValue(controlId, out onAction)) throw new ArgumentException("The ribbon has no control " + controlId + ".");
            Callback(onAction).Invoke(ribbon, new object[] { new RibbonControl(controlId) });
        }

        private MethodInfo Callback(string name)
        {
            MethodInfo m = ribbon.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.IgnoreCase);
            if (m == null) throw new MissingMethodException(ribbon.GetType().FullName, name);
            return m;
        }

        private sealed class RibbonControl : IRibbonControl
        {
            public RibbonControl(string id) { Id = id; }
            public string Id { get; private set; }
        }
    }
}
