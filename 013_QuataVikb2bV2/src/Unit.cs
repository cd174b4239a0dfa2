/*
 * A product unit of measure with fraction and default flags and its barcodes.
 */
using System.Collections.Generic;

namespace QuataVik.b2b.V2
{
    public class Unit : IdName
    {
        public bool HasFraction { get; set; }

        public bool IsDefault { get; set; }

        public List<string> BarCodes { get; set; }
    }
}
