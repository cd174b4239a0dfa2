/*
 * Transaction record used by the list, single, history and update replies. Json.NET maps only
 * these DataMember names; the JSON id and paymentOrderId must fit an int, and orderDate is parsed
 * into DateTime.
 */
using System;
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class TransactionInfo
    {
        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "paymentOrderId")]
        public int PaymentOrderId { get; set; }

        [DataMember(Name = "amount")]
        public decimal Amount { get; set; }

        [DataMember(Name = "orderDate")]
        public DateTime OrderDate { get; set; }

        [DataMember(Name = "state")]
        public string State { get; set; }

        [DataMember(Name = "notes")]
        public string Notes { get; set; }

        [DataMember(Name = "externalId")]
        public string ExternalId { get; set; }
    }
}
