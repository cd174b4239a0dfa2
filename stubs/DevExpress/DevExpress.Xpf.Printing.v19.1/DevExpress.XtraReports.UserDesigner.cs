// Stand-in for DevExpress.XtraReports.UserDesigner (DevExpress.XtraReports.v19.1.Extensions): the report designer's
// loaded event. There is no designer window here.
using System;

namespace DevExpress.XtraReports.UserDesigner
{
    public class DesignerLoadedEventArgs : EventArgs
    {
        public DesignerLoadedEventArgs(object designerHost) { DesignerHost = designerHost; }
        public object DesignerHost { get; private set; }
    }
    public delegate void DesignerLoadedEventHandler(object sender, DesignerLoadedEventArgs e);
}
