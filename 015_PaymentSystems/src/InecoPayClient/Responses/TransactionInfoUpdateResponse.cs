/*
 * Reply to a state update; entity holds the transaction record returned by the update call.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class TransactionInfoUpdateResponse : ResponseBase
    {
        [DataMember(Name = "entity")]
        public TransactionInfo Transaction { get; set; }
    }
}
