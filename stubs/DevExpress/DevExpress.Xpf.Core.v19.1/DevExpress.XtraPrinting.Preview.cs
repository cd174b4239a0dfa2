// Stand-in for DevExpress.XtraPrinting.Preview (DevExpress.XtraPrinting.v19.1): the WinForms print preview form.
// It shows the printing system it is given; no pages are drawn.
namespace DevExpress.XtraPrinting.Preview
{
    public class PrintPreviewFormEx : System.Windows.Forms.Form
    {
        public PrintPreviewFormEx() { Text = "Print Preview"; }
        public PrintingSystemBase PrintingSystem { get; set; }
    }
}
