/*
 * A code-and-name bank entry that also has a SWIFT code, an optional sales point and a state.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class Bank : CodeName
    {
        public string SwiftCode { get; set; }

        /// <summary>
        /// This is null when no sales point is linked.
        /// </summary>
        public int? SalesPointId { get; set; }

        public StateEnum State { get; set; }
    }
}
