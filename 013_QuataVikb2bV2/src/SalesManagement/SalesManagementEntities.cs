/*
 * Declares the JSON shapes for database records. Database is what GetDatabase and GetDatabases
 * read, DatabaseUpdateRequest is the PUT body for EditDatabase, and DatabaseState supplies the
 * state for both, written as text through StringEnumConverter.
 */
using System;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace QuataVik.b2b.V2.SalesManagement
{
    /// <summary>
    /// The values step 0, 1, 2, 4, 8, so Trial is 4 and Closed is 8, not 3 and 4.
    /// </summary>
    public enum DatabaseState
    {
        [EnumMember(Value = "Undefined")]
        Undefined = 0,
        [EnumMember(Value = "Proposed")]
        Proposed = 1,
        [EnumMember(Value = "Active")]
        Active = 2,
        [EnumMember(Value = "Trial")]
        Trial = 4,
        [EnumMember(Value = "Closed")]
        Closed = 8
    }
    public class Database
    {
        [JsonProperty(PropertyName = "dbId")]
        public string DBId { get; set; }
        [JsonProperty(PropertyName = "dbInnerId")]
        public int DBInnerId { get; set; }
        [JsonProperty(PropertyName = "name")]
        public string Name { get; set; }
        [JsonProperty(PropertyName = "actorId")]
        public int? ActorId { get; set; }
        /// <summary>
        /// The two sync dates are dropped from the output JSON when null, while ActorId and the
        /// string fields are written as null.
        /// </summary>
        [JsonProperty(PropertyName = "customersLastSyncDate", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? CustomersLastSyncDate { get; set; }
        [JsonProperty(PropertyName = "routesLastSyncDate", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? RoutesLastSyncDate { get; set; }
        /// <summary>
        /// The C# name AppKey differs from its JSON name appKeyCode; DatabaseUpdateRequest names
        /// the same field AppKeyCode.
        /// </summary>
        [JsonProperty(PropertyName = "appKeyCode")]
        public string AppKey { get; set; }
        /// <summary>
        /// StringEnumConverter writes the EnumMember text, here the same as the member name,
        /// instead of the number.
        /// </summary>
        [JsonProperty(PropertyName = "state")]
        [JsonConverter(typeof(StringEnumConverter))]
        public DatabaseState State { get; set; }
        }
    /// <summary>
    /// Carries only the editable fields, with no ids or sync dates; the database id travels in the
    /// EditDatabase path instead.
    /// </summary>
    public class DatabaseUpdateRequest
    {
        [JsonProperty(PropertyName = "name")]
        public string Name { get; set; }
        [JsonProperty(PropertyName = "actorId")]
        public int? ActorId { get; set; }
        [JsonProperty(PropertyName = "appKeyCode")]
        public string AppKeyCode { get; set; }
        [JsonProperty(PropertyName = "state")]
        [JsonConverter(typeof(StringEnumConverter))]
        public DatabaseState State { get; set; }
    }
   
}
