/*
 * Shapes the dynamic QR search reply. OpCode 0 means success; otherwise OpDesc becomes the
 * IdramException message. Result holds the matching transactions, and PostRequestDynamicQRAsync
 * parses their TR_DATE with a day-first date converter.
 */
using System;
using System.Runtime.Serialization;

namespace PaymentSystems.IdramClient.Responses
{
    [DataContract]
    public class PaymentConfirmationResponse
    {
        [DataMember(Name = "Result")]
        public PaymentConfirmationContent[] Content { get; set; }

        [DataMember(Name = "OpCode")]
        public int OperationCode { get; set; }

        [DataMember(Name = "OpDesc")]
        public string OperationDescription { get; set; }

        public bool IsSucceeded => OperationCode == 0;
    }

    [DataContract]
    public class PaymentConfirmationContent
    {
        [DataMember(Name = "TRANSACTION_ID")] 
        public string TransactionId { get; set; }

        [DataMember(Name = "TR_DATE")]
        public DateTime TransactionDate { get; set; }

        [DataMember(Name = "SRC_STATUS")]
        public int Status { get; set; }

        [DataMember(Name = "COR_ACCOUNT_ID")]
        public string CorrespondingAccountId { get; set; }
        [DataMember(Name = "REF_NUM")]
        public string RefNum { get; set; }

        [DataMember(Name = "DEBIT")]
        public decimal Debit { get; set; }

        [DataMember(Name = "CREDIT")]
        public decimal Credit { get; set; }

        [DataMember(Name = "COMM")]
        public decimal Comm { get; set; }

        [DataMember(Name = "OPERATION_NAME")]
        public string OperationName { get; set; }

        [DataMember(Name = "COR_ACCOUNT_NAME")]
        public string CorrespondingAccountName { get; set; }

        [DataMember(Name = "MEMBER_CODE")]
        public string MemberCode { get; set; }

        /// <summary>
        /// Paid means a status of 0 and a debit equal to the expected amount. Decimal equality
        /// ignores scale, so a debit of 1500.00 matches an amount of 1500, while 1499.99 does not.
        /// </summary>
        public bool IsPaid(decimal amount)
        {
            return Status == 0 && Debit == amount;
        }
    }
}
