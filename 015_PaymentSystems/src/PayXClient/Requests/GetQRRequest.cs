/*
 * Body asking for a QR by transfer_id, plus the inherited merchant_id and token.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.PayXClient.Requests
{
    [DataContract]
    public class GetQRRequest : RequestBase
    {
        [DataMember(Name ="transfer_id")]
        public string TransferId { get; set; }
    }
}
