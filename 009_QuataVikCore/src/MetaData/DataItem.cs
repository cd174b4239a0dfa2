/*
 * Abstract base for the typed field descriptions, holding the name, caption, validator name, data
 * source and expression that every field shares. Each subclass's Parse calls InnerParse before it
 * reads its own attributes. Each ToXml calls InnerFill on the new element before it adds its own,
 * so the common part is read and written in one place. The abstract members split the work on a
 * value: FromBody and ToBody convert to and from the stored text, Assign coerces an incoming
 * object, Validate checks it, and Print gives display text.
 */
using System;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public abstract class DataItem
    {
        #region Свойства

        public string Name { get; set; }
        public string CaptionId { get; set; }
        public string Caption { get; set; }
        public string Expression { get; set; }
        /// <summary>
        /// Источник данных для поля.
        /// </summary>
        public string Source { get; set; }
        public string ValidatorName { get; set; }

        /// <summary>
        /// A field counts as calculated when either Source or Expression holds non-blank text.
        /// </summary>
        public bool IsCalculated => !string.IsNullOrWhiteSpace(Source) || !string.IsNullOrWhiteSpace(Expression);

        #endregion

        #region Общедоступные методы

        public abstract XmlElement ToXml(XmlDocument xmldoc);

        public abstract object FromBody(string value);
        public abstract object DefaultValue();
        public abstract string ToBody(object value);
        public abstract object Assign(object value);
        public abstract bool Validate(object value, out string msg);
        public abstract string Print(object value);

        #endregion

        #region Защищенные методы

        /// <summary>
        /// Attributes not listed here are skipped, so a subclass reads its own ones in a separate
        /// pass.
        /// </summary>
        protected void InnerParse(XmlElement Node, Environment Environment)
        {
            foreach (XmlAttribute Attr in Node.Attributes)
            {
                switch (Attr.Name)
                {
                    case "Name":
                        Name = Attr.InnerText.Trim();
                        break;
                    case "CaptionId":
                        CaptionId = Attr.InnerText.Trim();
                        break;
                    case "Caption":
                        Caption = Attr.InnerText.Trim();
                        break;
                    case "Validator":
                        ValidatorName = Attr.InnerText.Trim();
                        break;
                    case "Source":
                        Source = Attr.InnerText.Trim();
                        break;
                }
            }
            // Only element children are looked at; if several Expression elements exist, the last
            // one wins.
            foreach (var chld in Node.ChildNodes)
            {
                if (chld is XmlElement)
                {
                    switch (((XmlElement)chld).Name)
                    {
                        case "Expression":
                            Expression = ((XmlElement)chld).InnerText.Trim();
                            break;
                    }
                }
            }
            // Name must pass Environment.IsIdentifier, so a missing or blank Name attribute also
            // throws ASException here.
            if (!Environment.IsIdentifier(Name))
                throw new ASException(string.Format(Resources.InvalidIdentifier, Name));
            // A CaptionId must itself be an identifier, and the caption is then loaded from the
            // string resources, replacing any Caption attribute; without a CaptionId, a blank
            // Caption falls back to Name.
            if (string.IsNullOrWhiteSpace(CaptionId))
            {
                if (string.IsNullOrWhiteSpace(Caption))
                    Caption = Name;
            }
            else
            {
                if (!Environment.IsIdentifier(CaptionId))
                    throw new ASException(string.Format(Resources.InvalidIdentifier, CaptionId));
                Caption = Environment.GetStringResource(CaptionId);
            }
        }

        /// <summary>
        /// CaptionId is written in preference to Caption, matching InnerParse, where a CaptionId
        /// overrides the caption; blank optional values produce no attribute.
        /// </summary>
        protected void InnerFill(XmlDocument xmldoc, XmlElement xmlEl)
        {
            xmlEl.Attributes.Append(xmldoc.CreateAttribute("Name")).InnerText = Name;
            if (!string.IsNullOrWhiteSpace(CaptionId))
                xmlEl.Attributes.Append(xmldoc.CreateAttribute("CaptionId")).InnerText = CaptionId;
            else if (!string.IsNullOrWhiteSpace(Caption))
                xmlEl.Attributes.Append(xmldoc.CreateAttribute("Caption")).InnerText = Caption;
            if (!string.IsNullOrWhiteSpace(ValidatorName))
                xmlEl.Attributes.Append(xmldoc.CreateAttribute("Validator")).InnerText = ValidatorName;
            if (!string.IsNullOrWhiteSpace(Source))
                xmlEl.Attributes.Append(xmldoc.CreateAttribute("Source")).InnerText = Source;
            if (!string.IsNullOrWhiteSpace(Expression))
                xmlEl.AppendChild(xmldoc.CreateElement("Expression")).InnerText = Expression;
        }

        #endregion

    }
}
