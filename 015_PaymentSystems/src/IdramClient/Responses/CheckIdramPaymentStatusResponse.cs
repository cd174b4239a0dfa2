/*
 * Status reply whose value is a status string; only the exact string "8" counts as paid.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.IdramClient.Responses
{
    [DataContract]
    public class CheckIdramPaymentStatusResponse : ResponseBase
    {
        [DataMember(Name = "value")]
        public string PaymentStatus { get; set; }

        public bool IsPaid => PaymentStatus == "8";
    }
}
