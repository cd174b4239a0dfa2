/*
 * QR generation body: only an amount beside the inherited merchant_id and token.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.PayXClient.Requests
{
    [DataContract]
    public class GenerateQRRequest : RequestBase
    {
        [DataMember(Name = "amount")]
        public decimal Amount { get; set; }
    }
}
