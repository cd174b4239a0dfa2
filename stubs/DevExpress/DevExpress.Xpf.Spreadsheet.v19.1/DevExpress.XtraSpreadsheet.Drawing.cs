// Stand-in for DevExpress.XtraSpreadsheet.Drawing (DevExpress.XtraSpreadsheet.v19.1.Core): the surface a painter draws on.
namespace DevExpress.XtraSpreadsheet.Drawing
{
    public interface IDrawingSurface { }
}
