/*
 * Pairs a waybill type's numeric Id with its Name.
 */
namespace QuataVik.Core.GE.eWayBills
{
    public class WayBillType
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }
}
