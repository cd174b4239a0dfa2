/*
 * Transaction search reply; the matching transactions arrive as a JSON list beside the inherited
 * errorList.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class GetTransactionsResponse : ResponseBase
    {
        [DataMember(Name = "list")]
        public List<TransactionInfo> Transactions { get; set; }
    }
}
