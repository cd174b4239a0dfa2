/*
 * Transfer request body: amount, binding hash, binding id and local id under snake_case names,
 * plus the merchant_id and token inherited from RequestBase.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.PayXClient.Requests
{
    [DataContract]
    public class AddTransferRequest : RequestBase
    {
        [DataMember(Name = "amount")]
        public decimal Amount { get; set; }

        [DataMember(Name = "binding_hash")]
        public string BindingHash { get; set; }

        [DataMember(Name = "binding_id")]
        public string BindingId { get; set; }

        [DataMember(Name = "local_id")]
        public string LocalId { get; set; }
    }
}
