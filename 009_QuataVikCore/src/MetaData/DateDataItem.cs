/*
 * Describes a date field stored in the body as YYYYMMDD text and held in memory as a nullable
 * DateTime. Parse reads Required and UseLongDate after the shared attributes. FromBody and ToBody
 * convert between the text and the value, with empty text standing for no date. Assign and Print
 * both drop the time of day, and Print picks a four- or two-digit-year layout from UseLongDate.
 */
using System;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public class DateDataItem : DataItem
    {
        #region Свойства

        public bool Required { get; set; }
        public bool UseLongDate { get; set; }

        #endregion

        #region Статические методы

        public static DateDataItem Parse(XmlElement Node, Environment Environment)
        {
            var RetVal = new DateDataItem();
            RetVal.InnerParse(Node, Environment);
            foreach (XmlAttribute Attr in Node.Attributes)
            {
                switch (Attr.Name)
                {
                    case "Required":
                        RetVal.Required = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "UseLongDate":
                        RetVal.UseLongDate = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                }
            }
            return RetVal;
        }

        #endregion

        #region Конструкторы

        public DateDataItem()
        {
            Required = false;
            UseLongDate = false;
        }

        #endregion

        #region Общедоступные методы

        public override XmlElement ToXml(XmlDocument xmldoc)
        {
            var RetVal = xmldoc.CreateElement("Date");
            InnerFill(xmldoc, RetVal);
            if (Required)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("Required")).InnerText = "true";
            if (UseLongDate)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("UseLongDate")).InnerText = "true";
            return RetVal;
        }

        /// <summary>
        /// Blank text and "00000000" both mean no date, so they return null before YYYYMMDDToDate
        /// is reached.
        /// </summary>
        public override object FromBody(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return null;
            if (value == "00000000")
                return null;
            return value.YYYYMMDDToDate();
        }

        public override object DefaultValue()
        {
            return null;
        }

        /// <summary>
        /// A null value, or a nullable with no value, becomes an empty string, which FromBody reads
        /// back as null.
        /// </summary>
        public override string ToBody(object value)
        {
            if (value == null)
                return "";

            DateTime? dqv;
            if (value is DateTime)
                dqv = (DateTime)value;
            else
                dqv = (DateTime?)value;
            return dqv.HasValue ? dqv.FormatYYYYMMDD() : "";
        }

        /// <summary>
        /// The value must be null, a DateTime or a DateTime?, or the cast throws; a date that has a
        /// time of day is rebuilt from year, month and day alone, giving midnight of the same day.
        /// </summary>
        public override object Assign(object value)
        {
            DateTime? sdqv = null;
            if (value is DateTime)
                sdqv = (DateTime)value;
            else
                sdqv = (DateTime?)value;
            if (sdqv.HasValue)
                sdqv = new DateTime(((DateTime)sdqv).Year, ((DateTime)sdqv).Month, ((DateTime)sdqv).Day);
            return sdqv;
        }

        public override bool Validate(object value, out string msg)
        {
            msg = string.Empty;
            DateTime? v;
            if (value is DateTime)
                v = (DateTime)value;
            else
                v = (DateTime?)value;
            // A missing date fails only when Required is set; a date that is not required may be
            // empty.
            if (Required && !v.HasValue)
            {
                msg = string.Format(Resources.FieldIsEmpty, Caption);
                return false;
            }
            return true;
        }

        public override string Print(object value)
        {
            DateTime? dqv = null;
            if (value is DateTime)
                dqv = (DateTime)value;
            else
                dqv = (DateTime?)value;
            if (dqv.HasValue)
                dqv = new DateTime(((DateTime)dqv).Year, ((DateTime)dqv).Month, ((DateTime)dqv).Day);
            // UseLongDate selects FormatDDMMYYYY, otherwise FormatDDMMYY is used; no date prints
            // as an empty string.
            return dqv.HasValue ? (UseLongDate ? dqv.FormatDDMMYYYY() : dqv.FormatDDMMYY()) : "";
        }

        #endregion
    }
}
