// Stand-in for DevExpress.Xpf.Spreadsheet.Automation (DevExpress.Xpf.Spreadsheet.v19.1): UI automation of row and column headers.
using System.Windows;
using System.Windows.Automation.Peers;

namespace DevExpress.Xpf.Spreadsheet.Automation
{
    public class HeaderItemAutomationPeer : FrameworkElementAutomationPeer
    {
        public HeaderItemAutomationPeer(FrameworkElement owner) : base(owner) { }
        protected override string GetClassNameCore() { return "HeaderItem"; }
        protected override AutomationControlType GetAutomationControlTypeCore() { return AutomationControlType.HeaderItem; }
    }
}
