/*
 * Describes one calendar day by its type plus an optional free-text comment.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class DayDescription
    {
        public DayType DayType { get; set; }
        public string Comment { get; set; }
    }
}
