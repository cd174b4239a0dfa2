/*
 * Reads typed values back out of a line-oriented text body. Each scalar is stored as
 * "\r\nNAME:value", and grids follow a ":BeginGrids:" marker as row-indexed "NAME:row:value"
 * lines. Every scalar getter goes through GetStringByKey, which upper-cases the name, finds its
 * line and cuts the value up to the next "\r\n". The getter then converts that text, and a missing
 * or empty value becomes "", false, 0, 0m or null. GetList reads a grid's row count from its BEGIN
 * header and fills one factory-made object per row by reflecting over properties marked with
 * DocumentGridColumnAttribute.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace QuataVik.Core
{
    public class DocumentBodyReader
    {
        /// <summary>
        /// Marker that separates scalar lines from grid lines; scalar lookups treat any match past
        /// it as absent.
        /// </summary>
        const string BeginGrids = ":BeginGrids:\r\n";
        public string Body { get; set; }
        /// <summary>
        /// Cached position of BeginGrids: -2 means not yet searched and -1 means the body has no
        /// grid section; it is computed on the first lookup only.
        /// </summary>
        int iGridStart;
        public DocumentBodyReader(string Body)
        {
            this.Body = Body;
            iGridStart = -2;
        }


        public string GetString(string rekvName)
        {
            return GetStringByKey(rekvName);
        }

        public string GetStringMemo(string rekvName)
        {
            // Memo values are stored with line breaks reduced to "\n" so they cannot end the
            // "\r\n"-delimited entry early; this restores the platform newline.
            return GetStringByKey(rekvName).Replace("\n", Environment.NewLine);
        }
        public Nullable<DateTime> GetDate(string rekvName)
        {
            string value = GetStringByKey(rekvName);
            if (string.IsNullOrEmpty(value))
            {
                return null;
            }
            else
            {
                return StringExtension.YYYYMMDDToDate(value);
            }
        }

        public bool GetBoolean(string rekvName)
        {
            string value = GetStringByKey(rekvName);
            if (string.IsNullOrEmpty(value))
            {
                return false;
            }
            else
            {
                // Only the exact text "1" counts as true; any other non-empty value is false.
                return value == "1";
            }
        }

        public int GetInteger(string rekvName)
        {
            string value = GetStringByKey(rekvName);
            if (string.IsNullOrEmpty(value))
            {
                return 0;
            }
            else
            {
                // Convert uses the current culture and throws FormatException on non-numeric text.
                return Convert.ToInt32(value);
            }
        }

        public decimal GetDecimal(string rekvName)
        {
            string value = GetStringByKey(rekvName);
            if (string.IsNullOrEmpty(value))
            {
                return 0m;
            }
            else
            {
                // Decimal parsing also follows the current culture; an empty value has already
                // returned 0m above.
                return Convert.ToDecimal(value);
            }
        }

        /// <summary>
        /// The grid header line is "BEGIN:&lt;grid&gt;:&lt;count&gt;", and each cell is looked up
        /// as "\n&lt;COLUMN&gt;:&lt;row&gt;:" with rows numbered from 0, so a grid of 3 rows reads
        /// indices 0, 1 and 2.
        /// </summary>
        public List<T> GetList<T>(string gridName, Func<T> factory)
        {
            List<T> list = new List<T>();
            const string TagBegin = "BEGIN:";
            int idx;
            int cnt;
            string key = TagBegin + gridName + ":";
            idx = Body.IndexOf(key);
            if (idx >= 0)
            {
                Type type = typeof(T);
                // Length of the count text between the header key and the end of its line.
                cnt = Body.IndexOf("\r\n", idx) - idx - key.Length;
                if (cnt > 0)
                {
                    key = Body.Substring(idx + key.Length, cnt);
                }
                else
                {
                    key = "";
                }
                int row = Convert.ToInt32(key);
                int i = 0;
                while (list.Count < row)
                {
                    T item = factory();
                    list.Add(item);
                    // Only properties carrying exactly one DocumentGridColumnAttribute are filled;
                    // the attribute's Name, upper-cased, forms the cell key.
                    foreach (PropertyInfo pi in type.GetProperties())
                    {
                        object[] attributes = pi.GetCustomAttributes(typeof(DocumentGridColumnAttribute), false);
                        if (attributes.Length == 1)
                        {
                            DocumentGridColumnAttribute gdc = (DocumentGridColumnAttribute)attributes[0];
                            key = "\n" + gdc.Name.ToUpper() + ":" + i.ToString() + ":";
                            idx = Body.IndexOf(key);
                            // A missing cell gets the same empty value the scalar getters return;
                            // properties of other types keep whatever the factory set.
                            if (idx == -1)
                            {
                                if (pi.PropertyType == typeof(string))
                                    pi.SetValue(item, "", null);
                                else if (pi.PropertyType == typeof(bool))
                                    pi.SetValue(item, false, null);
                                else if (pi.PropertyType == typeof(int))
                                    pi.SetValue(item, 0, null);
                                else if (pi.PropertyType == typeof(decimal))
                                    pi.SetValue(item, 0m, null);
                                else if (pi.PropertyType == typeof(short))
                                    pi.SetValue(item, (short)0, null);
                                else if (pi.PropertyType == typeof(DateTime?))
                                    pi.SetValue(item, null, null);
                            }
                            else
                            {
                                // Same cut as in GetStringByKey: from the end of the key to the
                                // next "\r\n".
                                cnt = Body.IndexOf("\r\n", idx) - idx - key.Length;
                                if (cnt > 0)
                                {
                                    key = Body.Substring(idx + key.Length, cnt);
                                }
                                else
                                {
                                    key = "";
                                }

                                if (pi.PropertyType == typeof(string))
                                    pi.SetValue(item, key, null);
                                else if (pi.PropertyType == typeof(bool))
                                    pi.SetValue(item, key == "1", null);
                                else if (pi.PropertyType == typeof(int))
                                    pi.SetValue(item, Convert.ToInt32(key), null);
                                else if (pi.PropertyType == typeof(decimal))
                                    pi.SetValue(item, Convert.ToDecimal(key), null);
                                else if (pi.PropertyType == typeof(short))
                                    pi.SetValue(item, Convert.ToInt16(key), null);
                                else if (pi.PropertyType == typeof(DateTime?))
                                    pi.SetValue(item, StringExtension.YYYYMMDDToDate(key), null);
                            }
                        }
                    }
                    i++;
                }
            }
            return list;
        }

        /// <summary>
        /// Example: for body "\r\nQTY:5\r\n" and name "qty", key "\nQTY:" is found at 1 and the
        /// next "\r\n" at 7. That gives cnt = 7 - 1 - 5 = 1, and the result is "5".
        /// </summary>
        private string GetStringByKey(string rekvName)
        {
            string key;
            int idx;
            int cnt;
            rekvName = rekvName.ToUpper();
            // Starting the key with "\n" and ending it with ":" stops "QTY" from matching inside a
            // longer name such as "XQTY".
            key = "\n" + rekvName + ":";
            idx = Body.IndexOf(key);
            if (iGridStart == -2)
            {
                iGridStart = Body.IndexOf(BeginGrids);
            }
            // Hits past the grid marker count as absent, so a scalar lookup never picks up a grid
            // cell line "NAME:0:..." of the same name.
            if (idx == -1 || (iGridStart != -1 && idx > iGridStart))
            {
                return "";
            }
            // If no "\r\n" follows the key, IndexOf returns -1, cnt turns negative and the value
            // is read as "".
            cnt = Body.IndexOf("\r\n", idx) - idx - key.Length;
            if (cnt > 0)
            {
                return Body.Substring(idx + key.Length, cnt);
            }
            else
            {
                return "";
            }

        }
    }
}
