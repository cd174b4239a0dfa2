/*
 * Holds one barcode's code, name and unit; the constructor starts ExciseId at -1 rather than 0.
 */
namespace QuataVik.Core.GE.eWayBills
{
    public class Barcode
    {
        public string Code { get; set; }
        public string Name { get; set; }
        public int UnitId { get; set; }
        public string UnitText { get; set; }
        public int ExciseId { get; set; }

        public Barcode()
        {
            ExciseId = -1;
        }
    }
}
