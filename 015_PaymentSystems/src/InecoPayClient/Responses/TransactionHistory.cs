/*
 * One history entry: when an action was executed, the action's name, and the transaction data
 * attached under transactionData.
 */
using System;
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class TransactionHistory
    {
        [DataMember(Name = "executionDate")]
        public DateTime ExecutionDate { get; set; }

        [DataMember(Name = "action")]
        public string Action { get; set; }

        [DataMember(Name = "transactionData")]
        public TransactionInfo Transaction { get; set; }
    }
}
