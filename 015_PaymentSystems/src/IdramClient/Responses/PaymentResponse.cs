/*
 * Payment reply whose value is the payment document id; IsSucceeded also requires that id to be
 * non-blank.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.IdramClient.Responses
{
    [DataContract]
    public class PaymentResponse : ResponseBase
    {
        [DataMember(Name = "value")]
        public string PaymentDocumentId { get; set; }

        public override bool IsSucceeded => base.IsSucceeded && !string.IsNullOrWhiteSpace(PaymentDocumentId);
    }
}
