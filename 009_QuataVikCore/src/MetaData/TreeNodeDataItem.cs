/*
 * Describes a field whose value is the code of a node in a named Tree, kept as text no longer than
 * that tree's code length. Parse reads the tree name and options after the shared attributes, and
 * only with StrongCheck does it resolve the tree through Environment.Tree. Format, used by
 * FromBody, Assign and Print, reads Tree.CodeLen, and Validate looks codes up in Tree. For these,
 * Tree must be set by a strong-checked Parse or through the property. Validate checks that a
 * non-empty code exists and, with LeafsOnly, that it names a leaf.
 */
using System;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public class TreeNodeDataItem : DataItem
    {
        #region Свойства

        public bool Required { get; set; }
        public bool LeafsOnly { get; set; }
        public string TreeName { get; set; }
        public string OverridenDefaultValue { get; set; }
        public Tree Tree { get; set; }
        public bool AllowAdditionButtons { get; set; }

        #endregion

        #region Статические методы

        public static TreeNodeDataItem Parse(XmlElement Node, Environment Environment, bool StrongCheck)
        {
            var RetVal = new TreeNodeDataItem();
            RetVal.InnerParse(Node, Environment);
            foreach (XmlAttribute Attr in Node.Attributes)
            {
                switch (Attr.Name)
                {
                    case "Tree":
                        RetVal.TreeName = Attr.InnerText.Trim();
                        break;
                    case "Required":
                        RetVal.Required = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "LeafsOnly":
                        RetVal.LeafsOnly = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                    case "DefaultValue":
                        RetVal.OverridenDefaultValue = Attr.InnerText;
                        break;
                    case "AllowAdditionButtons":
                        RetVal.AllowAdditionButtons = Environment.ParseBoolean(Attr.InnerText.Trim());
                        break;
                }
            }
            // TreeName is required and must be an identifier, or ASException is thrown; without
            // StrongCheck, Tree stays null.
            if (!Environment.IsIdentifier(RetVal.TreeName))
                throw new ASException(string.Format(Resources.InvalidIdentifier, RetVal.Name));
            if (StrongCheck)
                RetVal.Tree = Environment.Tree(RetVal.TreeName);
            return RetVal;
        }

        #endregion

        #region Конструкторы

        public TreeNodeDataItem()
        {
            Required = false;
            // LeafsOnly defaults to true, so ToXml writes it only when it is false.
            LeafsOnly = true;
            OverridenDefaultValue = "";
            AllowAdditionButtons = false;
        }

        #endregion

        #region Общедоступные методы

        public override object FromBody(string value)
        {
            return Format(value);
        }

        /// <summary>
        /// Null becomes an empty string; other text loses leading whitespace and is cut to
        /// Tree.CodeLen. Example: with CodeLen 3, "  01234" becomes "01234" and then "012".
        /// </summary>
        public string Format(string value)
        {
            if (value == null)
                value = string.Empty;
            else
                value = value.TrimStart();
            if (value.Length > Tree.CodeLen)
                value = value.Left(Tree.CodeLen);
            return value;
        }

        public override object DefaultValue()
        {
            return OverridenDefaultValue;
        }

        public override object Assign(object value)
        {
            return value == null ? string.Empty : Format(value?.ToString());
        }

        /// <summary>
        /// Trailing spaces are removed before storing; null stays null.
        /// </summary>
        public override string ToBody(object value)
        {
            return value == null ? null : ((string)value).TrimEnd();
        }

        public override XmlElement ToXml(XmlDocument xmldoc)
        {
            var RetVal = xmldoc.CreateElement("TreeNode");
            InnerFill(xmldoc, RetVal);
            RetVal.Attributes.Append(xmldoc.CreateAttribute("Tree")).InnerText = TreeName;
            if (Required)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("Required")).InnerText = "true";
            if (!LeafsOnly)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("LeafsOnly")).InnerText = "false";
            if (!string.IsNullOrWhiteSpace(OverridenDefaultValue))
                RetVal.Attributes.Append(xmldoc.CreateAttribute("DefaultValue")).InnerText = OverridenDefaultValue;
            if (AllowAdditionButtons)
                RetVal.Attributes.Append(xmldoc.CreateAttribute("AllowAdditionButtons")).InnerText = "true";
            return RetVal;
        }

        /// <summary>
        /// Blank text fails only when Required is set. A non-blank code is looked up with
        /// Tree.GetRowByCode, and Multilevel picks the message for a code that is not found. With
        /// LeafsOnly, a node that is not a leaf gets its own message. Only the required-empty case
        /// returns false; the other cases report only through msg.
        /// </summary>
        public override bool Validate(object value, out string msg)
        {
            var v = (string)value;
            msg = string.Empty;
            if (string.IsNullOrWhiteSpace(v))
            {
                if (Required)
                {
                    msg = string.Format(Resources.FieldIsEmpty, Caption);
                    return false;
                }
            }
            else
            {
                TreeNode tn = Tree.GetRowByCode(v);
                if (tn == null)
                {
                    string msgF = Tree.Multilevel ? Resources.NodeNotExistTree : Resources.CodeNotExistDir;
                    msg = string.Format(msgF, v, Tree.Caption);
                }
                else if (LeafsOnly && !tn.Leaf)
                    msg = string.Format(Resources.CodeIsNorLeaf, v, Tree.Caption);
            }
            return true;
        }

        /// <summary>
        /// The value goes through Assign first, so null prints as an empty string and other values
        /// are trimmed and cut by Format.
        /// </summary>
        public override string Print(object value)
        {
            value = Assign(value);
            return value.ToString();
        }

        #endregion
    }
}
