/*
 * Describes a yes/no field that is parsed from XML and written back with ToXml, and whose body
 * value is the text "1" or "0". The shared attributes go through the base InnerParse and InnerFill
 * first, and the DefaultValue attribute is read on top of them. Assign converts incoming values to
 * bool, and Print turns them into the Yes or No resource text.
 */
using System;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public class BooleanDataItem : DataItem
    {
        #region Свойства

        public bool OverridenDefaultValue { get; set; }

        #endregion

        #region Статические методы

        /// <summary>
        /// This second pass over the attributes ignores all but DefaultValue, because InnerParse
        /// has already read the common ones.
        /// </summary>
        public static BooleanDataItem Parse(XmlElement Node, Environment Environment)
        {
            var RetVal = new BooleanDataItem();
            RetVal.InnerParse(Node, Environment);
            foreach (XmlAttribute Attr in Node.Attributes)
            {
                switch (Attr.Name)
                {
                    case "DefaultValue":
                        RetVal.OverridenDefaultValue = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                }
            }
            return RetVal;
        }

        #endregion

        #region Конструкторы

        public BooleanDataItem() => OverridenDefaultValue = false;

        public BooleanDataItem(string Name, string Caption)
        {
            this.Name = Name;
            this.Caption = Caption;
            OverridenDefaultValue = false;
        }

        #endregion

        #region Общедоступные методы

        public override XmlElement ToXml(XmlDocument xmldoc)
        {
            var RetVal = xmldoc.CreateElement("Boolean");
            InnerFill(xmldoc, RetVal);
            // Only a true default is written, because a missing attribute already parses back as
            // false.
            if (OverridenDefaultValue)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("DefaultValue")).InnerText = "true";
            return RetVal;
        }

        /// <summary>
        /// Only the exact text "1" gives true; "0", an empty string, null or "true" all give false.
        /// </summary>
        public override object FromBody(string value)
        {
            return value == "1";
        }

        public override object DefaultValue()
        {
            return OverridenDefaultValue;
        }

        public override string ToBody(object value)
        {
            return (bool)value ? "1" : "0";
        }

        public override object Assign(object value)
        {
            return Convert.ToBoolean(value);
        }

        /// <summary>
        /// Every bool is accepted, but the value must be a boxed bool or the cast throws.
        /// </summary>
        public override bool Validate(object value, out string msg)
        {
            var v = (bool)value;
            msg = string.Empty;
            return true;
        }

        public override string Print(object value)
        {
            return Convert.ToBoolean(value) ? Resources.Yes : Resources.No;
        }

        #endregion

    }
}
