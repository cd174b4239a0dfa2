/*
 * Builds the signed field set that is encoded into a payment QR code. The fields are the issuer, a
 * fixed currency code, the sum, a Base64 description, an expiry time and a Base64 issuer id. An
 * MD5 checksum of the token followed by those values is added last. The expiry is read from the
 * clock on each ToDictionary call, so two calls give different valid_time and checksum values.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PaymentSystems.TelcellClient.Requests
{
    public class GetQRRequest
    {
        private string _issuer;
        private string _issuerId;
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

        public decimal Sum
        {
            set
            {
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
            // Entry order fixes the order of the checksum input. Unlike the invoice request, this
            // set has no buyer field.
            var keyValuePirs = new Dictionary<string, string>
        {
            { "bill:issuer", _issuer },
            { "currency", "51" },
            { "sum", _sum },
            { "description", _description },
            { "valid_time", ValidTill() },
            { "issuer_id", _issuerId },
        };

            var checksumStr = token + keyValuePirs.Values.Aggregate((first, second) => first + second);
            keyValuePirs["checksum"] = Helper.GetMD5Hash(checksumStr);
            return keyValuePirs;
        }

        /// <summary>
        /// Returns local time ten minutes ahead as 14-digit text. At 23:55 the result already
        /// carries the next day's date, with 0005 as the hour and minute.
        /// </summary>
        private static string ValidTill()
        {
            DateTime d1 = DateTime.Now;
            d1 = d1.AddMinutes(10.0);
            return d1.ToString("yyyyMMddHHmmss");
        }
    }
}
