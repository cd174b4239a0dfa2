/*
 * Describes a text field with a maximum Length and options to trim leading blanks, pad with
 * trailing spaces and require a value. Parse reads these after the shared attributes, checks
 * Length and shortens the default to fit. Format is the single shaping step behind FromBody,
 * Assign and Print, so text read from the body, assigned or printed is trimmed, cut and padded in
 * the same way. ToBody and Print strip the trailing padding again.
 */
using System;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public class StringDataItem : DataItem
    {
        #region Свойства

        public bool Required { get; set; }
        public short Length { get; set; }
        public bool LeftAlign { get; set; }
        public bool AddTrailingSpaces { get; set; }
        public string OverridenDefaultValue { get; set; }

        #endregion

        #region Статические методы

        public static StringDataItem Parse(XmlElement Node, Environment Environment)
        {
            var RetVal = new StringDataItem();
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
                    case "LeftAlign":
                        RetVal.LeftAlign = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "AddTrailingSpaces":
                        RetVal.AddTrailingSpaces = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "DefaultValue":
                        RetVal.OverridenDefaultValue = Attr.InnerText;
                        break;
                }
            }
            // Length must be 1 to 512; the constructor sets 0, so an element without a Length
            // attribute fails here. A DefaultValue longer than Length is cut with Left to fit.
            if ((RetVal.Length < 1) || (RetVal.Length > 512))
                throw new ASException(string.Format(Resources.InvalidStringLength, RetVal.Name, 1, 512));
            if (RetVal.OverridenDefaultValue.Length > RetVal.Length)
                RetVal.OverridenDefaultValue = RetVal.OverridenDefaultValue.Left(RetVal.Length);
            return RetVal;
        }

        #endregion

        #region Конструкторы

        public StringDataItem()
        {
            Required = false;
            Length = 0;
            // LeftAlign defaults to true, so ToXml writes the attribute only when it is false.
            LeftAlign = true;
            AddTrailingSpaces = false;
            OverridenDefaultValue = "";
        }

        /// <summary>
        /// Length is not range-checked here as it is in Parse.
        /// </summary>
        public StringDataItem(string Name, string Caption, short Length)
        {
            this.Name = Name;
            this.Caption = Caption;
            this.Length = Length;
            Required = false;
            LeftAlign = true;
            AddTrailingSpaces = false;
            OverridenDefaultValue = "";
        }

        #endregion

        #region Общедоступные методы

        public override XmlElement ToXml(XmlDocument xmldoc)
        {
            var RetVal = xmldoc.CreateElement("String");
            InnerFill(xmldoc, RetVal);
            if (Required)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("Required")).InnerText = "true";
            if (!LeftAlign)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("LeftAlign")).InnerText = "false";
            if (AddTrailingSpaces)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("AddTrailingSpaces")).InnerText = "true";
            RetVal.Attributes.Append(xmldoc.CreateAttribute("Length")).InnerText = Length.ToString();
            if (!string.IsNullOrWhiteSpace(OverridenDefaultValue))
                RetVal.Attributes.Append(xmldoc.CreateAttribute("DefaultValue")).InnerText = OverridenDefaultValue;
            return RetVal;
        }


        public override object FromBody(string value)
        {
            return Format(value);
        }

        /// <summary>
        /// Null becomes an empty string, LeftAlign strips leading whitespace, longer text is cut to
        /// Length, and AddTrailingSpaces pads shorter text to exactly Length. Example: with Length
        /// 5 and both options on, "  ab" becomes "ab" and then "ab   ".
        /// </summary>
        public string Format(string value)
        {
            if(value == null) value = string.Empty;

            if (LeftAlign)
                value = value.TrimStart();

            if (value.Length > Length)
                value = value.Left(Length);

            if (AddTrailingSpaces && value.Length < Length)
                value = value + new string(' ', checked(Length - value.Length));

            return value;
        }

        /// <summary>
        /// Trailing spaces, such as the padding from Format, are removed before storing; null stays
        /// null.
        /// </summary>
        public override string ToBody(object value)
        {
            return value == null ? null : ((string)value).TrimEnd();
        }

        public override object DefaultValue()
        {
            return OverridenDefaultValue;
        }

        /// <summary>
        /// Null gives an empty string; any other object is converted with ToString and then shaped
        /// by Format.
        /// </summary>
        public override object Assign(object value)
        {
            return value == null ? string.Empty : Format(value?.ToString());
        }

        /// <summary>
        /// Whitespace-only text counts as empty when Required is set.
        /// </summary>
        public override bool Validate(object value, out string msg)
        {
            string v = (string)value;
            msg = string.Empty;
            if (Required && string.IsNullOrWhiteSpace(v))
            {
                msg = string.Format(Resources.FieldIsEmpty, Caption);
                return false;
            }
            return true;
        }

        public override string Print(object value)
        {
            return value == null ? string.Empty : Format(value?.ToString()).TrimEnd();
        }

        #endregion

    }
}
