/*
 * Shared static helpers for the payment clients: a temp-file path builder, decimal-to-text
 * formatting, a URL query encoder, an MD5 hex digest, a result-code check, and a reflection-based
 * serializer that turns attributed properties into a query string. The request classes use the
 * decimal formatter and the digest to build signed field sets. The encoder turns such field sets
 * into bytes. The serializer merges object properties into an existing query. None of the methods
 * read or write shared state, so calls are independent of each other.
 */
using Newtonsoft.Json;
using PaymentSystems.ArcusClient;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Web;

namespace PaymentSystems
{
    public static class Helper
    {
        public static string GenerateFileInTemp(string extension = "tmp", string prefix = "")
        {
            var path = Path.Combine(Path.GetTempPath(), "PaymentSystems");
            // CreateDirectory does nothing when the folder already exists, so repeated calls reuse
            // the same PaymentSystems subfolder.
            Directory.CreateDirectory(path);
            // Only a path is returned; no file is created here. GetRandomFileName already contains
            // a dot, so prefix "Telcell" with extension "png" gives a name like
            // Telcell_k3b2f1q0.x2z.png. With the empty default prefix the name starts with an
            // underscore.
            return Path.Combine(path, $"{prefix}_{Path.GetRandomFileName()}.{extension}");
        }

        public static string RemoveTrailingZerosAfterPoint(decimal value)
        {
            // Keeps at most four decimals and drops trailing zeros, so 12.50 becomes "12.5" and
            // 100.00 becomes "100". The decimal separator is always a dot.
            return value.ToString("0.####", CultureInfo.InvariantCulture);
        }

        public static byte[] FormUrlQuery(IEnumerable<KeyValuePair<string, string>> data)
        {
            var queryStringBuilder = new StringBuilder();
            // Tracks the first pair so the & separator goes only between pairs, never before the
            // first one.
            var isFirst = true;
            foreach (var entry in data)
            {
                if (isFirst)
                {
                    isFirst = false;
                }
                else
                {
                    queryStringBuilder.Append("&");
                }
                // Only values are percent-escaped and keys go in as given, so pairs ("a","x y")
                // and ("b","1") give a=x%20y&b=1. Pair order follows the enumeration of data.
                queryStringBuilder.AppendFormat("{0}={1}", entry.Key, Uri.EscapeDataString(entry.Value));
            }
            var queryString = queryStringBuilder.ToString();
            // Returned as UTF-8 bytes rather than a string because TelcellClient puts these bytes
            // straight into a QR code.
            return Encoding.UTF8.GetBytes(queryString);
        }

        public static string GetMD5Hash(string input)
        {
            var stringBuilder = new StringBuilder();
            using (var md5 = MD5.Create())
            {
                var hexArray = md5.ComputeHash(Encoding.UTF8.GetBytes(input));
                foreach (var hex in hexArray)
                {
                    // Each hash byte becomes two lowercase hex digits, so the result is always 32
                    // characters; the request classes store it as their checksum field.
                    stringBuilder.Append(hex.ToString("x2"));
                }
            }
            return stringBuilder.ToString();
        }

        public static byte[] ExchangeToCoinsAndConvertToBytes(decimal value)
        {
            // Multiplies by 100 before formatting, so 12.34 gives "1234" and 12.345 gives
            // "1234.5". A fractional result keeps up to four decimals instead of being rounded to
            // whole coins.
            var exchangedValue = RemoveTrailingZerosAfterPoint(value * 100);
            return Encoding.ASCII.GetBytes(exchangedValue);
        }

        public static bool Arcus2TransactionAccepted(int code)
        {
            // The int is cast with no range check, so a code with no matching enum member just
            // compares unequal and yields false; only the four Accepted members give true.
            var responseCode = (Constants.Arcus2ResponseCode)code;
            return responseCode == Constants.Arcus2ResponseCode.Accepted1 ||
                responseCode == Constants.Arcus2ResponseCode.Accepted2 ||
                responseCode == Constants.Arcus2ResponseCode.Accepted3 ||
                responseCode == Constants.Arcus2ResponseCode.Accepted4;
        }

        /// <summary>
        /// Marks a property for ParamSerialization; Call is the query key that the property's value
        /// is written under.
        /// </summary>
        [AttributeUsage(AttributeTargets.Property)]
        public class UriParamValue : Attribute
        {
            public UriParamValue(string call)
            {
                Call = call;
            }
            public string Call { get; set; }
        }

        /// <summary>
        /// Query key names are kept as const strings so they can be used where constants are
        /// required, such as the UriParamValue attribute argument.
        /// </summary>
        public struct IdramUriParam
        {
            public const string BranchId = "branchId";
            public const string Cashier = "cashier";
        }
        public struct InecoPayUriParam
        {
            public const string Page = "page";
            public const string Count = "count";
            public const string State = "state";
            public const string ExternalId = "externalId";
            public const string OrderDateFrom = "orderDateFrom";
            public const string OrderDateTo = "orderDateTo";
            public const string AmountFrom = "amountFrom";
            public const string AmountTo = "amountTo";
        }

        /// <summary>
        /// Only properties carrying exactly one UriParamValue are written, and only string, int,
        /// double and decimal are handled. A zero number or a blank string is left out, so zero can
        /// never be sent. A key already in the query is overwritten. Numbers are formatted in the
        /// invariant culture.
        /// </summary>
        public static string ParamSerialization(this object obj, string query = "")
        {
            var type = obj.GetType();
            // Starting from the parsed query keeps its existing pairs. Given query "a=1" and a
            // property Page = 2 marked UriParamValue("page"), the result is a=1&page=2.
            var queryParams = HttpUtility.ParseQueryString(query);
            foreach (var prop in type.GetProperties())
            {
                var attrs = prop.GetCustomAttributes(typeof(UriParamValue), false);
                if (attrs.Length == 1)
                {
                    var uri = (UriParamValue)attrs.First();
                    string strValue = string.Empty;
                    // Property types are matched exactly, so int?, long or float properties fall
                    // through with strValue still empty and are skipped.
                    if (prop.PropertyType == typeof(string))
                    {
                        strValue = (string)prop.GetValue(obj, null);
                    }
                    else if (prop.PropertyType == typeof(int))
                    {
                        var value = (int)prop.GetValue(obj, null);
                        if (value != 0)
                        {
                            strValue = value.ToString();
                        }
                    }
                    else if (prop.PropertyType == typeof(double))
                    {
                        var value = (double)prop.GetValue(obj, null);
                        if (value != 0)
                        {
                            strValue = value.ToString(CultureInfo.InvariantCulture);
                        }
                    }
                    else if (prop.PropertyType == typeof(decimal))
                    {
                        var value = (decimal)prop.GetValue(obj, null);
                        if (value != 0)
                        {
                            strValue = value.ToString(CultureInfo.InvariantCulture);
                        }
                    }
                    if (!string.IsNullOrWhiteSpace(strValue))
                    {
                        queryParams[uri.Call] = strValue;
                    }
                }
            }
            // ToString on the collection that ParseQueryString returns URL-encodes keys and
            // values, so a value "a b" comes out as a+b.
            return queryParams.ToString();
        }
    }
}
