/*
 * History reply for one transaction: a list of entries, each pairing an action and time with
 * transaction data.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class GetTransactionHistoryResponse : ResponseBase
    {
        [DataMember(Name = "list")]
        public List<TransactionHistory> TransactionHistories { get; set; }
    }
}
