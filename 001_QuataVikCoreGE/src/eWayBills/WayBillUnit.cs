/*
 * Pairs a waybill unit's numeric Id with its Name.
 */
namespace QuataVik.Core.GE.eWayBills
{
    public class WayBillUnit
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }
}
