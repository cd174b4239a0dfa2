/*
 * Pairs a transport type's numeric Id with its display Name.
 */
namespace QuataVik.Core.GE.eWayBills
{
    public class TransportType
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }
}
