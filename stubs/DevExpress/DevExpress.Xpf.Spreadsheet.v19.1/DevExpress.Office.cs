// Stand-in for the DevExpress.Office namespace (DevExpress.Office.v19.1.Core): the converter from points to layout units.
namespace DevExpress.Office
{
    /// <summary>Layout units are device-independent pixels (96 per inch).</summary>
    public class DocumentLayoutUnitConverter
    {
        public float PointsToLayoutUnitsF(float points) { return points * 96f / 72f; }
    }
}
