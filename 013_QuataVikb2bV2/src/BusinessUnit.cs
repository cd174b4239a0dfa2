/*
 * Data shapes for business-side catalog entries. Actor and SalesPoint are read results, and
 * ActorRequest and SalesPointRequest are filter objects that BusinessUnitRoutes turns into query
 * parameters. Suggestion is a property/value pair with a status, and its JSON names are set
 * explicitly.
 */
using System;
using System.Collections.Generic;

namespace QuataVik.b2b.V2
{
    public class Actor
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string TaxCode { get; set; }
        public DateTime CreationDate { get; set; }
        /// <summary>
        /// Nullable, so an actor that was never updated reads as null rather than
        /// DateTime.MinValue.
        /// </summary>
        public DateTime? LastUpdateDate { get; set; }
    }
    public class ActorRequest
    {
        public string Name { get; set; }
        public string TaxCode { get; set; }
        public bool IncludeClosed { get; set; }
    }
    public class SalesPoint
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string TaxCode { get; set; }
        /// <summary>
        /// Address here is the full Address type; the request side uses the narrower
        /// AddressRequest.
        /// </summary>
        public Address Address { get; set; }
        public string MailAddress { get; set; }
        public string Description { get; set; }
        public int Space { get; set; }
        public int Sphere { get; set; }
        public StateEnum State { get; set; }
        public List<Contact> Contacts { get; set; }
    }
    public class SalesPointRequest
    {
        public string TaxCode { get; set; }
        public string Name { get; set; }
        public int Spheres { get; set; }
        public AddressRequest Address { get; set; }
        public bool IncludeClosed { get; set; }
        /// <summary>
        /// These Include flags and MaxLimit travel with the other filter fields in the query built
        /// by GetSalesPoints.
        /// </summary>
        public bool IncludeAddress { get; set; }
        public bool IncludeContacts { get; set; }
        /// <summary>
        /// Nullable, so leaving it unset differs from passing 0.
        /// </summary>
        public int? MaxLimit { get; set; }
    }
    public class Suggestion
    {
        /// <summary>
        /// Has no JsonProperty attribute, so Newtonsoft uses the member name Id, matched
        /// case-insensitively when reading.
        /// </summary>
        public int Id { get; set; }
        
        [Newtonsoft.Json.JsonProperty("property")]
        public string Property { get; set; }

        [Newtonsoft.Json.JsonProperty("value")]
        public string Value { get; set; }

        [Newtonsoft.Json.JsonProperty("status")]
        [Newtonsoft.Json.JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public SuggestionStatus Status { get; set; }

        /// <summary>
        /// No converter on this property, so State serializes as its numeric enum value, unlike
        /// Status above.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("state")]
        public AppStateEnum State { get; set; }

        [Newtonsoft.Json.JsonProperty("creationDate")]
        public DateTime CreationDate { get; set; }
    }
}
