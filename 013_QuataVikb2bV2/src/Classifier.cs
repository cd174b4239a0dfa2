/*
 * A code-and-name entry flagged as either a service or not.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class Classifier : CodeName
    {
        public bool IsService { get; set; }
    }
}
