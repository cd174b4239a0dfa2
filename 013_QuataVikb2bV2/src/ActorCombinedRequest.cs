/*
 * Carries the search filters and load flags for an actor query, serialized under its default
 * property names.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class ActorCombinedRequest
    {
        public string Name { get; set; }

        public string TaxCode { get; set; }

        public bool IncludeConnectedOnly { get; set; }

        public bool IncludeAll { get; set; }

        public bool LoadLogo { get; set; }

        public bool LoadDescription { get; set; }
    }
}
