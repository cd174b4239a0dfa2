/*
 * Status query body: a transfer_id together with the inherited merchant_id and token.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.PayXClient.Requests
{
    [DataContract]
    public class CheckStatusRequest : RequestBase
    {
        [DataMember(Name = "transfer_id")]
        public string TransferId { get; set; }
    }
}
