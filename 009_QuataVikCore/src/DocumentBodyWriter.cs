/*
 * Builds the body text that DocumentBodyReader parses, appending each value as "\r\nNAME:value"
 * with the name upper-cased. Values the reader would map to its empty default (blank strings,
 * false, zero, no date) are skipped, so an absent line and a default value round-trip the same
 * way.
 */
using System;
using System.Linq;
using System.Text;

namespace QuataVik.Core
{
    public class DocumentBodyWriter
    {
        private StringBuilder sb;
        public DocumentBodyWriter()
        {
            sb = new StringBuilder();
        }
        public string Body()
        {
            // The closing "\r\n" terminates the last entry; the reader cuts each value at the next
            // "\r\n" and reads an unterminated one as empty.
            return sb.ToString() + "\r\n";
        }

        public void WriteString(string RekvName, string Value)
        {
            if (!string.IsNullOrWhiteSpace(Value))
            {
                RekvName = RekvName.ToUpper();
                // The leading "\r\n" on every entry lets the reader's "\n"+NAME key match, the
                // first entry included; TrimEnd drops trailing whitespace from the value.
                sb.Append("\r\n" + RekvName + ":" + Value.TrimEnd());
            }
        }

        public void WriteStringMemo(string RekvName, string Value)
        {
            if (!string.IsNullOrWhiteSpace(Value))
            {
                RekvName = RekvName.ToUpper();
                // Platform newlines become bare "\n" so a multi-line value stays inside one
                // "\r\n"-delimited entry.
                sb.Append("\r\n" + RekvName + ":" + Value.Replace(Environment.NewLine, "\n").TrimEnd());
            }
        }

        public void WriteDate(string RekvName, Nullable<DateTime> value)
        {
            // A value equal to the constant date in this comparison is treated like a missing date
            // and not written.
            if (value.HasValue && value.Value != new DateTime(1899, 12, 30))
            {
                RekvName = RekvName.ToUpper();
                sb.Append("\r\n" + RekvName + ":" + value.FormatYYYYMMDD());
            }
        }

        public void WriteBoolean(string RekvName, bool Value)
        {
            if (Value)
            {
                RekvName = RekvName.ToUpper();
                sb.Append("\r\n" + RekvName + ":1");
            }
        }

        public void WriteInteger(string RekvName, int Value)
        {
            if (Value != 0)
            {
                RekvName = RekvName.ToUpper();
                // The number text comes from the GetNumberFormat extension with the arguments
                // shown.
                sb.Append("\r\n" + RekvName + ":" + Value.ToString(8.GetNumberFormat(0)));
            }
        }

        public void WriteDecimal(string RekvName, decimal Value)
        {
            if (Value != 0)
            {
                RekvName = RekvName.ToUpper();
                sb.Append("\r\n" + RekvName + ":" + Value.ToString(18.GetNumberFormat(4)));
            }
        }

    }
}
