/*
 * JSON body for the state-update POST; Json.NET writes only these DataMember properties, as state,
 * notes and externalId.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Requests
{
    [DataContract]
    public class TransactionInfoUpdateRequest
    {
        [DataMember(Name = "state")]
        public string State { get; set; }

        [DataMember(Name = "notes")]
        public string Notes { get; set; }

        [DataMember(Name = "externalId")]
        public string ExternalId { get; set; }
    }
}
