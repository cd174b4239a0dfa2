/*
 * Builds the signed check_bill fields used to look up the state of a payment for one issuer id,
 * which is stored as Base64 of its UTF-8 bytes. ToDictionary appends the MD5 checksum of the token
 * and the values.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PaymentSystems.TelcellClient.Requests
{
    public class SearchForPaymentRequest
    {
        private string _issuer;
        private string _issuerId;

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

        public Dictionary<string, string> ToDictionary(string token)
        {
            // The invoice field is sent empty, so it adds nothing to the checksum text, which
            // reduces to the token, the issuer and the Base64 id.
            var queryDictionary = new Dictionary<string, string>
        {
            { "check_bill:issuer", _issuer },
            { "invoice", "" },
            { "issuer_id", _issuerId },
        };
            var checksum = token + queryDictionary.Values.Aggregate((first, second) => first + second);
            queryDictionary["checksum"] = Helper.GetMD5Hash(checksum);
            return queryDictionary;
        }
    }
}
