/*
 * merchant_id and token fields shared by the request bodies derived from it; each subclass adds
 * its own DataMember fields.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.PayXClient.Requests
{
    [DataContract]
    public class RequestBase
    {
        [DataMember(Name = "merchant_id")]
        public string MerchantId { get; set; }

        [DataMember(Name = "token")]
        public string Token { get; set; }
    }
}
