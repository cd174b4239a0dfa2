/*
 * Filters a product query by actor and says whether closed products and units are included.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class ProductRequest
    {
        public int ActorId { get; set; }

        public bool IncludeClosed { get; set; }

        public bool IncludeUnits { get; set; }
    }
}
