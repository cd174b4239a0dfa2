/*
 * Wire shapes for recorded routes in sales management. ActualRoute links a customer and an agent
 * on a date with a start time, an optional end time and an optional location. ActualRouteDate
 * pairs the same dbInnerId key with a date alone.
 */
using Newtonsoft.Json;
using System;

namespace QuataVik.b2b.V2.SalesManagement
{
    public class ActualRoute
    {
        [JsonProperty("date")]
        public DateTime Date { get; set; }

        [JsonProperty("customerId")]
        public int CustomerId { get; set; }

        [JsonProperty("agentId")]
        public int AgentId { get; set; }

        [JsonProperty("startTime")]
        public DateTime StartTime { get; set; }

        /// <summary>
        /// When null, the key is left out of serialized JSON, and Required.Default lets the key be
        /// absent when reading.
        /// </summary>
        [JsonProperty("endTime", NullValueHandling = NullValueHandling.Ignore, Required = Required.Default)]
        public DateTime? EndTime { get; set; }

        /// <summary>
        /// Same omit-when-null handling as EndTime, for the GeoLocation object.
        /// </summary>
        [JsonProperty("location", NullValueHandling = NullValueHandling.Ignore, Required = Required.Default)]
        public GeoLocation Location { get; set; }

        [JsonProperty("id")]
        public int Id { get; set; }
        
        /// <summary>
        /// The C# name is DBId, but on the wire it is dbInnerId, the same key ActualRouteDate uses
        /// for DBInnerId.
        /// </summary>
        [JsonProperty("dbInnerId")]
        public int DBId { get; set; }
    }
    public class ActualRouteDate
    {
        [JsonProperty("dbInnerId")]
        public int DBInnerId { get; set; }

        [JsonProperty("date")]
        public DateTime Date { get; set; }
    }
}
