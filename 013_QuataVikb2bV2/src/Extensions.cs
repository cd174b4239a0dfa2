/*
 * Turns objects into URL query strings and fills route templates held in a StringBuilder.
 * ToQueryString flattens an object's non-null readable properties through ToListOfProperties and
 * joins them as escaped key=value pairs. AddQueryParameter appends the result after "?". The
 * AddPathParameterValue overloads swap a placeholder for an escaped value. GetProps lists the
 * member names of an anonymous-type expression.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Text;

namespace QuataVik.b2b.V2
{
    public static class Extensions
    {
        /// <summary>
        /// Pairs are joined with "&amp;", and both the key and the value are escaped. For example,
        /// a ProductRequest with ActorId 5 and only IncludeUnits true gives
        /// "ActorId=5&amp;IncludeClosed=False&amp;IncludeUnits=True".
        /// </summary>
        public static string ToQueryString(this object source, string separator = ";")
        {
            if (source == null)
                throw new ArgumentNullException("source");

            IEnumerable<KeyValuePair<string, object>> parameters = ToListOfProperties(source);
            return string.Join("&", parameters.Select(x => Uri.EscapeDataString(x.Key) + "=" + Uri.EscapeDataString(x.Value.ToString())));
        }

        /// <summary>
        /// Skips null properties. A nested object is flattened with its property name as prefix, so
        /// an Address property's City becomes "Address.City".
        /// </summary>
        private static List<KeyValuePair<string, object>> ToListOfProperties(this object source, string parentObjectName = "")
        {
            var propertyDictionary = source.GetType().GetProperties().Where(x => x.CanRead)
                .Where(x => x.GetValue(source, null) != null)
                .ToDictionary(x => x.Name, x => x.GetValue(source, null));

            List<string> keys = propertyDictionary.Select(x => x.Key).ToList();
            List<KeyValuePair<string, object>> results = new List<KeyValuePair<string, object>>();

            foreach (var key in keys)
            {
                string currentObjectName = string.IsNullOrEmpty(parentObjectName) ? key : parentObjectName + "." + key;
                Type type = propertyDictionary[key].GetType();
                // Strings are not generic and have no element type, so they fall through to the
                // scalar branch instead of being split into characters.
                Type enumType = type.IsGenericType ? type.GetGenericArguments()[0] : type.GetElementType();
                if (enumType != null && (enumType.IsPrimitive || enumType == typeof(string)))
                {
                    IEnumerable enumerable = propertyDictionary[key] as IEnumerable;
                    // Every item of a primitive or string list becomes its own pair under the same
                    // key, for example "Ids=1&Ids=2".
                    foreach (object value in enumerable)
                    {
                        results.Add(new KeyValuePair<string, object>(currentObjectName, value));
                    }
                    continue;
                }
                // Booleans and enums are written with ToString, as "True" or the enum member's
                // name.
                if (type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(DateTime))
                {
                    results.Add(new KeyValuePair<string, object>(currentObjectName, propertyDictionary[key]));
                }
                else
                {
                    results.AddRange(ToListOfProperties(propertyDictionary[key], key));
                }
            }
            return results;
        }

        /// <summary>
        /// For x =&gt; new { x.Id, x.Name } this gives "Id,Name," with a trailing comma. Any body
        /// that is not a new-expression gives "".
        /// </summary>
        public static string GetProps<T>(Expression<Func<T, Object>> parameters)
        {
            StringBuilder sb = new StringBuilder();
            if (parameters != null && parameters.Body != null)
            {
                NewExpression body = parameters.Body as NewExpression;
                if (body != null && body.Members != null && body.Members.Any())
                {
                    foreach(var prop in body.Members)
                    {
                        sb.Append(prop.Name + ",");
                    }
                }
            }
            return sb.ToString();
        }

        public static void AddPathParameterValue(this StringBuilder uriBuilder, string pathParameterName, string pathParameterValue)
        {
            // StringBuilder.Replace swaps every occurrence of the placeholder, and an absent
            // placeholder leaves the text unchanged.
            uriBuilder.Replace(pathParameterName, Uri.EscapeDataString(pathParameterValue));
        }

        public static void AddPathParameterValue(this StringBuilder uriBuilder, string pathParameterName, int pathParameterValue)
        {
            uriBuilder.Replace(pathParameterName, Uri.EscapeDataString(Convert.ToString(pathParameterValue, CultureInfo.InvariantCulture)));
        }

        public static void AddPathParameterValue(this StringBuilder uriBuilder, string pathParameterName, DateTime pathParameterValue)
        {
            // Uses the sortable "s" pattern with the invariant culture, so the text does not
            // depend on local settings.
            uriBuilder.Replace(pathParameterName, Uri.EscapeDataString(pathParameterValue.ToString("s", CultureInfo.InvariantCulture)));
        }

        /// <summary>
        /// This always adds "?", so call it only once, on a URL that has no query yet.
        /// </summary>
        public static void AddQueryParameter(this StringBuilder uriBuilder, object queryParameter)
        {
            uriBuilder.Append("?" + queryParameter.ToQueryString());
        }
    }
}
