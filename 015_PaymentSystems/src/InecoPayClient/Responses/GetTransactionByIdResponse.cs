/*
 * Single-transaction reply: the entity field holds the transaction, beside the inherited
 * errorList.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class GetTransactionByIdResponse : ResponseBase
    {
        [DataMember(Name = "entity")]
        public TransactionInfo Transaction { get; set; }
    }
}
