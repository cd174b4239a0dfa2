/*
 * Wraps a payment document id as the single docId form field sent when checking a static QR
 * payment's status.
 */
using System.Collections.Generic;

namespace PaymentSystems.IdramClient.Requests
{
    public class CheckIdramPaymentStatusRequest : IDictionary
    {
        public string PaymentDocumentId { get; set; }

        public Dictionary<string, string> ToDictionary()
        {
            return new Dictionary<string, string>
            {
                {"docId", PaymentDocumentId}
            };
        }
    }
}
