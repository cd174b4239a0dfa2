/*
 * JSON wire shapes for sales-management customers. Customer is the full record and embeds a list
 * of CustomerContact, CustomerSuggestion groups Suggestion items under a customer, and
 * CustomerSyncRow carries only the id and ts pair that Customer also holds. The attributes decide
 * which keys are omitted when serializing: null references and some zero-valued ints are dropped,
 * and everything else is always written.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace QuataVik.b2b.V2.SalesManagement
{
    public class Customer
    {
        /// <summary>
        /// NullValueHandling has no effect on a non-nullable int, so id is always written, even
        /// when it is 0.
        /// </summary>
        [JsonProperty("id", NullValueHandling = NullValueHandling.Ignore, Required = Required.Default)]
        public int Id { get; set; }

        /// <summary>
        /// DefaultValueHandling.Ignore drops dbInnerId from the output when it is 0; reading JSON
        /// without the key also leaves it at 0.
        /// </summary>
        [JsonProperty("dbInnerId", DefaultValueHandling = DefaultValueHandling.Ignore, NullValueHandling = NullValueHandling.Ignore, Required = Required.Default)]
        public int DBInnerId { get; set; }

        [JsonProperty("itId")]
        public int ITId { get; set; }
        
        [JsonProperty("actorId")]
        public int ActorId { get; set; }

        /// <summary>
        /// Also omitted when 0, so a customer without an inner id sends no innerId key.
        /// </summary>
        [JsonProperty("innerId", DefaultValueHandling = DefaultValueHandling.Ignore)]
        public int InnerId { get; set; }

        [JsonProperty("code")]
        public string Code { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("fullName")]
        public string FullName { get; set; }

        [JsonProperty("taxCode")]
        public string TaxCode { get; set; }

        /// <summary>
        /// Addresses here are plain strings, unlike the structured Address used by Organization.
        /// </summary>
        [JsonProperty("legalAddress")]
        public string LegalAddress { get; set; }

        [JsonProperty("businessAddress")]
        public string BusinessAddress { get; set; }
        
        /// <summary>
        /// Left out of the JSON when null; on read, a missing key leaves it null.
        /// </summary>
        [JsonProperty("location", NullValueHandling = NullValueHandling.Ignore, Required = Required.Default)]
        public GeoLocation Location { get; set; }

        [JsonProperty("manager")]
        public string Manager { get; set; }
        
        [JsonProperty("managerPost")]
        public string ManagerPost { get; set; }
        
        [JsonProperty("accountant")]
        public string Accountant { get; set; }
        
        [JsonProperty("accountantPost")]
        public string AccountantPost { get; set; }

        [JsonProperty("phoneNumber")]
        public string PhoneNumber { get; set; }

        [JsonProperty("mailAddress")]
        public string MailAddress { get; set; }

        [JsonProperty("passport")]
        public string Passport { get; set; }

        [JsonProperty("ssn")]
        public string SSN { get; set; }

        [JsonProperty("isVatPayer")]
        public bool IsVatPayer { get; set; }
        
        [JsonProperty("isQRActivated")]
        public bool IsQRActivated { get; set; }

        [JsonProperty("isPublic")]
        public bool IsPublic { get; set; }

        [JsonProperty("isClosed")]
        public bool IsClosed { get; set; }

        /// <summary>
        /// An unsigned 64-bit value; CustomerSyncRow carries the same ts key next to the id.
        /// </summary>
        [JsonProperty("ts")]
        public UInt64 TS { get; set; }

        /// <summary>
        /// Nullable and skipped when null, so an unmodified record sends no modifiedDate key.
        /// </summary>
        [JsonProperty("modifiedDate", NullValueHandling = NullValueHandling.Ignore, Required = Required.Default)]
        public DateTime? ModifiedDate { get; set; }
        
        /// <summary>
        /// Only a null list is omitted; an empty list is still written as [].
        /// </summary>
        [JsonProperty("contacts", NullValueHandling = NullValueHandling.Ignore)]
        public List<CustomerContact> Contacts { get; set; }
    }
    public class CustomerSuggestion
    {
        /// <summary>
        /// Typed as string, while the other db ids in these types are ints.
        /// </summary>
        [JsonProperty("dbId")]
        public string DbId { get; set; }

        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("customerInnerId")]
        public int CustomerInnerId { get; set; }

        /// <summary>
        /// Skipped when null. Each Suggestion inside uses its own attribute-mapped names.
        /// </summary>
        [JsonProperty("suggestions", NullValueHandling = NullValueHandling.Ignore)]
        public List<Suggestion> Suggestions { get; set; }
    }

    public class CustomerContact
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("phoneNumber")]
        public string PhoneNumber { get; set; }

        [JsonProperty("mailAddress")]
        public string MailAddress { get; set; }

        [JsonProperty("isAvailableOnline")]
        public bool IsAvailableOnline { get; set; }
        
        /// <summary>
        /// Nullable with the default null handling, so a null value is written as an explicit null.
        /// </summary>
        [JsonProperty("notificationTypes")]
        public int? NotificationTypes { get; set; }
    }
    /// <summary>
    /// A minimal pair of id and ts, the same two keys Customer carries.
    /// </summary>
    public class CustomerSyncRow
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("ts")]
        public UInt64 TS { get; set; }
    }
}
