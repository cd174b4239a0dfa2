/*
 * Describes a time field whose value is kept and stored as plain text, with no parsing or
 * formatting. Parse reads Required and ShowSeconds after the shared attributes, and ToXml writes
 * each back only when it is true. FromBody, ToBody, Assign and Print pass the value through
 * unchanged, so Validate's blank test under Required is the only check made on it here.
 */
using System;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public class TimeDataItem : DataItem
    {
        #region Свойства

        public bool Required { get; set; }
        public bool ShowSeconds { get; set; }

        #endregion

        #region Статические методы

        public static TimeDataItem Parse(XmlElement Node, Environment Environment)
        {
            var RetVal = new TimeDataItem();
            RetVal.InnerParse(Node, Environment);
            foreach (XmlAttribute Attr in Node.Attributes)
            {
                switch (Attr.Name)
                {
                    case "Required":
                        RetVal.Required = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "ShowSeconds":
                        RetVal.ShowSeconds = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                }
            }
            return RetVal;
        }

        #endregion

        #region Конструкторы

        public TimeDataItem()
        {
            Required = false;
            ShowSeconds = false;
        }

        #endregion

        #region Общедоступные методы

        public override XmlElement ToXml(XmlDocument xmldoc)
        {
            var RetVal = xmldoc.CreateElement("Time");
            InnerFill(xmldoc, RetVal);
            if (Required)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("Required")).InnerText = "true";
            if (ShowSeconds)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("ShowSeconds")).InnerText = "true";
            return RetVal;
        }

        public override object FromBody(string value)
        {
            return value;
        }

        /// <summary>
        /// The default is an empty string, which Validate treats as empty when Required is set.
        /// </summary>
        public override object DefaultValue()
        {
            return "";
        }

        /// <summary>
        /// The value must be a string or null, or the cast throws.
        /// </summary>
        public override string ToBody(object value)
        {
            return (string)value;
        }

        public override object Assign(object value)
        {
            return value;
        }

        /// <summary>
        /// Blank or whitespace-only text fails only when Required is set.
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
            return (string)value;
        }

        #endregion

    }
}
