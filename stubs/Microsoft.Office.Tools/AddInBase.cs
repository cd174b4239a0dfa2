// Stand-in for the Visual Studio Tools for Office runtime's add-in base (Microsoft.Office.Tools.AddInBase): the entry
// class of an add-in derives from it; Start is the runtime's side, which in the host's order hands the add-in its host
// application, asks for its ribbon and publishes its automation object, then raises Startup.
using System;
using Microsoft.Office.Core;

namespace Microsoft.Office.Tools
{
    public abstract class AddInBase
    {
        public event EventHandler Startup;
        public event EventHandler Shutdown;

        /// <summary>The host application the add-in runs in (for Excel, its Application).</summary>
        public object Application { get; private set; }

        protected virtual IRibbonExtensibility CreateRibbonExtensibilityObject() { return null; }

        protected virtual object RequestComAddInAutomationService() { return null; }

        /// <summary>The runtime's side: starts the add-in in its host and returns the ribbon it gives, or null.</summary>
        public IRibbonExtensibility Start(object application, COMAddIn entry)
        {
            Application = application;
            IRibbonExtensibility ribbon = CreateRibbonExtensibilityObject();
            if (entry != null)
            {
                entry.Object = RequestComAddInAutomationService();
                entry.Connect = true;
            }
            Startup?.Invoke(this, EventArgs.Empty);
            return ribbon;
        }

        /// <summary>The runtime's side when the host closes or unloads the add-in.</summary>
        public void Stop()
        {
            Shutdown?.Invoke(this, EventArgs.Empty);
            Application = null;
        }
    }
}
