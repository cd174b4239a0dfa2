/*
 * Collects the fields of a new-invoice request through write-only setters that encode the value as
 * they store it. The issuer id and description are stored as Base64 of UTF-8, and the sum as
 * invariant decimal text without trailing zeros. ToDictionary returns the seven fields plus a
 * checksum, which is the MD5 hex of the token followed by every value joined together.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PaymentSystems.TelcellClient.Requests
{
    public class CreateNewInvoiceRequest
    {
        private string _issuer;
        private string _issuerId;
        private string _buyerId;
        private string _sum;
        private string _description;

        public string Issuer
        {
            set
            {
                _issuer = value;
            }
        }

        public string IssuerId
        {
            set
            {
                _issuerId = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(value));
            }
        }

        public string BuyerId
        {
            set
            {
                _buyerId = value;
            }
        }

        public decimal Sum
        {
            set
            {
                // 12.50 is stored as "12.5" and 100.00 as "100".
                _sum = Helper.RemoveTrailingZerosAfterPoint(value);
            }
        }

        public string Description
        {
            set
            {
                _description = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(value));
            }
        }

        public Dictionary<string, string> ToDictionary(string token)
        {
            // Values are joined in the order the dictionary enumerates them, so reordering these
            // entries changes the checksum.
            var keyValuePairs = new Dictionary<string, string>
        {
            { "bill:issuer", _issuer },
            { "buyer", _buyerId },
            { "currency", "51" },
            { "sum", _sum },
            { "description", _description },
            { "valid_days", "1" },
            { "issuer_id", _issuerId },
        };
            // A setter that was never called leaves its field null, and string concatenation
            // treats null as empty, so that field adds nothing to the checksum text.
            var checksumStr = token + keyValuePairs.Values.Aggregate((first, second) => first + second);
            // The checksum is added after it is computed, so it covers only the seven fields.
            keyValuePairs["checksum"] = Helper.GetMD5Hash(checksumStr);
            return keyValuePairs;
        }
    }
}
