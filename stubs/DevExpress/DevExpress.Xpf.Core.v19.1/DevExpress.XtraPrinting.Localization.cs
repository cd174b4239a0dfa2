// Stand-in for DevExpress.XtraPrinting.Localization (DevExpress.Printing.v19.1.Core): the print preview's captions.
namespace DevExpress.XtraPrinting.Localization
{
    public enum PreviewStringId { Export_Confirmation, Export_Reverse, Export_Settings }
    public class PreviewLocalizer : DevExpress.Utils.Localization.XtraLocalizer<PreviewStringId> { }
}
