/*
 * Describes a decimal field with a digit Length, a Precision and flags for required, negative and
 * currency display. Parse reads these after the shared attributes and then checks that Length and
 * Precision fit together, throwing ASException if they do not. In the body a zero is written as
 * empty text, and empty or unreadable text reads back as zero, so zero also serves as the empty
 * value that Required rejects. Print formats through CurrencyFormat or NumberFormat according to
 * UseCurrencyFormat.
 */
using System;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public class NumberDataItem : DataItem
    {
        #region Свойства

        public bool Required { get; set; }
        public short Length { get; set; }
        public short Precision { get; set; }
        public bool AllowNegativeNumbers { get; set; }
        public bool UseCurrencyFormat { get; set; }
        public decimal OverridenDefaultValue { get; set; }

        #endregion

        #region Статические методы

        public static NumberDataItem Parse(XmlElement Node, Environment Environment)
        {
            var RetVal = new NumberDataItem();
            RetVal.InnerParse(Node, Environment);
            foreach (XmlAttribute Attr in Node.Attributes)
            {
                switch (Attr.Name)
                {
                    case "Required":
                        RetVal.Required = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "Length":
                        RetVal.Length = Environment.ParseShort(Attr.InnerText.Trim());
                        break;
                    case "Precision":
                        RetVal.Precision = Environment.ParseShort(Attr.InnerText.Trim());
                        break;
                    case "AllowNegativeNumbers":
                        RetVal.AllowNegativeNumbers = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "UseCurrencyFormat":
                        RetVal.UseCurrencyFormat = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "DefaultValue":
                        RetVal.OverridenDefaultValue = Environment.ParseDecimal(Attr.InnerText.Trim());
                        break;
                }
            }
            // These checks run after the attribute loop, so an element without Length keeps 0 and
            // fails here. Length must be 1 to 28, Precision 0 to 6, and Precision plus 2 must not
            // exceed Length: Length 5 with Precision 4 gives 6 > 5 and throws, while Length 6 with
            // Precision 4 passes.
            if ((RetVal.Length < 1) || (RetVal.Length > 28))
                throw new ASException(string.Format(Resources.InvalidNumberLength, RetVal.Name, 1, 28));
            if ((RetVal.Precision < 0) || (RetVal.Precision > 6))
                throw new ASException(string.Format(Resources.InvalidNumberPrecision, RetVal.Name, 0, 6));
            if (checked(RetVal.Precision + 2) > RetVal.Length)
                throw new ASException(string.Format(Resources.InvalidNumberPrecisionForLength, RetVal.Name, RetVal.Length, RetVal.Precision));
            return RetVal;
        }

        #endregion

        #region Конструкторы

        /// <summary>
        /// Currency format is on by default, which is why ToXml writes UseCurrencyFormat only when
        /// it is false.
        /// </summary>
        public NumberDataItem()
        {
            Required = false;
            AllowNegativeNumbers = false;
            UseCurrencyFormat = true;
            OverridenDefaultValue = decimal.Zero;
        }

        /// <summary>
        /// This constructor applies none of the range checks that Parse applies to Length and
        /// Precision.
        /// </summary>
        public NumberDataItem(string Name, string Caption, short Length, short Precision)
        {
            this.Name = Name;
            this.Caption = Caption;
            this.Length = Length;
            this.Precision = Precision;
            Required = false;
            AllowNegativeNumbers = false;
            UseCurrencyFormat = true;
            OverridenDefaultValue = decimal.Zero;
        }

        #endregion

        #region Общедоступные методы

        /// <summary>
        /// Only values that differ from the constructor defaults are written, except Length, which
        /// is always written because Parse rejects a missing one.
        /// </summary>
        public override XmlElement ToXml(XmlDocument xmldoc)
        {
            var RetVal = xmldoc.CreateElement("Number");
            InnerFill(xmldoc, RetVal);
            if (Required)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("Required")).InnerText = "true";
            RetVal.Attributes.Append(xmldoc.CreateAttribute("Length")).InnerText = Length.ToString();
            if (Precision > 0)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("Precision")).InnerText = Precision.ToString();
            if (AllowNegativeNumbers)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("AllowNegativeNumbers")).InnerText = "true";
            if (!UseCurrencyFormat)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("UseCurrencyFormat")).InnerText = "false";
            if (OverridenDefaultValue != decimal.Zero)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("DefaultValue")).InnerText = DefaultValue().ToString();
            return RetVal;
        }

        /// <summary>
        /// Blank text returns zero, and so does text that decimal.TryParse rejects, since TryParse
        /// sets its result to zero on failure; parsing follows the current culture.
        /// </summary>
        public override object FromBody(string value)
        {
            decimal RetVal = decimal.Zero;
            if (!string.IsNullOrWhiteSpace(value))
                decimal.TryParse(value, out RetVal);
            return RetVal;
        }

        /// <summary>
        /// Zero is written as an empty string, which FromBody reads back as zero; Convert.ToDecimal
        /// accepts any convertible value type here.
        /// </summary>
        public override string ToBody(object value)
        {
            decimal dv = Convert.ToDecimal(value);
            if (dv == decimal.Zero)
                return "";
            else
                return Convert.ToString(dv);
        }

        public override object DefaultValue()
        {
            return OverridenDefaultValue;
        }


        public override object Assign(object value)
        {
            return Convert.ToDecimal(value);
        }

        /// <summary>
        /// The value must be a boxed decimal, as Assign returns, or the cast throws. With Required
        /// set, zero counts as empty and fails. A negative value fails unless AllowNegativeNumbers
        /// is set, so -5 with it off returns false with the FieldValueNegative message.
        /// </summary>
        public override bool Validate(object value, out string msg)
        {
            decimal v = (decimal)value;
            msg = string.Empty;
            if (Required && v == decimal.Zero)
            {
                msg = string.Format(Resources.FieldIsEmpty, Caption);
                return false;
            }
            if ((!AllowNegativeNumbers) && (v < decimal.Zero))
            {
                msg = string.Format(Resources.FieldValueNegative, Caption, v);
                return false;
            }
            return true;
        }

        public override string Print(object value)
        {
            decimal v = Convert.ToDecimal(value);
            return UseCurrencyFormat ? v.CurrencyFormat(Length, Precision) : v.NumberFormat(Length, Precision);
        }

        #endregion

    }
}
