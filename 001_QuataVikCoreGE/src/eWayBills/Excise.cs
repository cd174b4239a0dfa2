/*
 * Holds one excise entry's id, name, measurement text, code and decimal Rate.
 */
namespace QuataVik.Core.GE.eWayBills
{
    public class Excise
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string Measurement { get; set; }
        public string Code { get; set; }
        public decimal Rate { get; set; }
    }
}
