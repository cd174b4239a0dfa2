/*
 * Json.NET honours the DataMember name, so PaymentId is serialized as Detail.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.IdramClient.Requests
{
    [DataContract]
    public class PaymentConfirmationRequest
    {
        [DataMember(Name = "Detail")]
        public string PaymentId { get; set; }
    }
}
