/*
 * Builds the signed form fields for a clear_bill request on one issuer id. The issuer is stored as
 * given and the id as Base64 of its UTF-8 bytes. ToDictionary adds the MD5 checksum of the token
 * followed by both values.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PaymentSystems.TelcellClient.Requests
{
    public class CancelInvoiceForRepeatRequest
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
                // The property is write-only, and the setter stores Base64 of the UTF-8 bytes, so
                // "42" is kept as "NDI=".
                _issuerId = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(value));
            }
        }

        public Dictionary<string, string> ToDictionary(string token)
        {
            var keyValuePairs = new Dictionary<string, string>
        {
            { "clear_bill:issuer", _issuer },
            { "issuer_id", _issuerId }
        };
            var checksumStr = token + keyValuePairs.Values.Aggregate((first, second) => first + second);
            // The checksum is added after it is computed, so it is not part of its own input.
            keyValuePairs["checksum"] = Helper.GetMD5Hash(checksumStr);
            return keyValuePairs;
        }
    }
}
