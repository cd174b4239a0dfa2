/*
 * Plain data shapes for addresses. Address holds a full record with an optional GeoLocation,
 * AddressRequest carries four text fields used as a filter inside SalesPointRequest, and
 * GeoLocation pins its JSON keys to lowercase names through Newtonsoft attributes.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class Address
    {
        public int Id { get; set; }
        public string Country { get; set; }
        public string Region { get; set; }
        public string City { get; set; }
        public string District { get; set; }
        public string Street { get; set; }
        public string House { get; set; }
        public string Apartment { get; set; }
        public string PostCode { get; set; }
        public bool IsCity { get; set; }
        /// <summary>
        /// Reference type, so it stays null when the JSON has no location object.
        /// </summary>
        public GeoLocation Location { get; set; }
        public string FullPath { get; set; }
    }
    public class AddressRequest
    {
        public string Region { get; set; }
        public string City { get; set; }
        public string District { get; set; }
        public string Street { get; set; }
    }
    public class GeoLocation
    {
        /// <summary>
        /// These attributes fix the serialized keys as latitude, longitude and accuracy, whatever
        /// the C# casing.
        /// </summary>
        [JsonProperty("latitude")]
        public double Latitude { get; set; }
        [JsonProperty("longitude")]
        public double Longitude { get; set; }
        [JsonProperty("accuracy")]
        public double Accuracy { get; set; }
    }
}
