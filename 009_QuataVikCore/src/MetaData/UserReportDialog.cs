/*
 * Holds the definition objects of a user report: the dialog with its data items, elements and
 * validation text, the Excel output settings, the report columns and the group-by columns. Most
 * classes only set defaults in their constructors. GroupByColumn also reads itself from an XML
 * element, checks its identifiers and resolves its caption through an Environment. It writes
 * itself back in the same attribute form that Parse reads.
 */
namespace QuataVik.Core.MetaData {
    using System;
    using System.Collections.Generic;
    using System.Xml;


    public class UserReportDialog {

        public String CaptionId { get; set; }

        public String Caption { get; set; }

        public Dictionary<String, DataItem> DataItems { get; set; }

        public List<UIElement> Elements { get; set; }

        public string OnValidate { get; set; }
      
        /// <summary>
        /// DataItems and Elements are not created here and stay null until assigned. The text
        /// properties start empty.
        /// </summary>
        public UserReportDialog() : base() {
            Caption = "";
            CaptionId = "";
            OnValidate = "";
        }

        /// <summary>
        /// Returns true at the first data item with IsCalculated set. A null or empty DataItems
        /// gives false.
        /// </summary>
        public bool HasCalculatedDataItems {
            get {
                if (DataItems == null) {
                    return false;
                }
                foreach (DataItem di in DataItems.Values) {
                    if (di.IsCalculated) {
                        return true;
                    }
                }
                return false;
            }
        }
    }

    public class ExcelTransformation {
      public UserRepExcelShowMode Mode { get; set; }
    
      public String OutputFile { get; set; }

      public String CopyFile { get; set; }

      public String TemplateCode { get; set; }

      public bool AddTimeToOutputFile { get; set; }

      public String Worksheet { get; set; }

      public String Range { get; set; }

      public bool InsertRows { get; set; }

      public bool ShowCaption { get; set; }

      public bool ShowColumnCaptions { get; set; }

      public bool ShowBorders { get; set; }

      /// <summary>
      /// Mode defaults to CreateNew, every text setting is empty and every option is off.
      /// </summary>
      public ExcelTransformation() {
          Mode = UserRepExcelShowMode.CreateNew;
          OutputFile = "";
          CopyFile = "";
          TemplateCode = "";
          AddTimeToOutputFile = false;
          Worksheet = "";
          Range = "";
          InsertRows = false;
          ShowCaption = false;
          ShowColumnCaptions = false;
          ShowBorders = false;
      }
    }

    public class UserReportColumn {
        public String Name { get; set; }

        public String CaptionId { get; set; }
        
        public String Caption { get; set; }

        public bool FooterSum { get; set; }

        public bool Visible { get; set; }

        /// <summary>
        /// Columns start visible, with no footer sum and empty texts.
        /// </summary>
        public UserReportColumn() {
            Name = "";
            CaptionId = "";
            Caption = "";
            FooterSum = false;
            Visible = true;
        }
    }
    public class GroupByColumn {
        public string Name { get; set; }
        public string Source { get; set; }
        public string CaptionId { get; set; }
        public string Caption { get; set; }
        public AggregateFunctionType Aggregate { get; set; }

        public GroupByColumn() {
            Name = "";
            Source = "";
            CaptionId = "";
            Caption = "";
            Aggregate = AggregateFunctionType.GroupBy;
        }

        /// <summary>
        /// Reads attributes by exact, case-sensitive name, trims each value and ignores any other
        /// attribute. Aggregate goes through Enum.Parse, which throws on a value it cannot match;
        /// when the attribute is absent it stays GroupBy. After the loop, Name and Source must pass
        /// IsIdentifier, and so must a non-blank CaptionId. In that case the resource text replaces
        /// any Caption attribute, whatever the attribute order.
        /// </summary>
        public static GroupByColumn Parse(System.Xml.XmlElement Node, Environment Environment) {
            GroupByColumn res = new GroupByColumn();
            res.Aggregate = AggregateFunctionType.GroupBy;
            foreach (XmlAttribute attr in Node.Attributes) {
                switch (attr.Name) {
                    case "Name":
                        res.Name = attr.InnerText.Trim();
                        break;
                    case "Source":
                        res.Source = attr.InnerText.Trim();
                        break;
                    case "CaptionId":
                        res.CaptionId = attr.InnerText.Trim();
                        break;
                    case "Caption":
                        res.Caption = attr.InnerText.Trim();
                        break;
                    case "Aggregate":
                        res.Aggregate = (AggregateFunctionType)Enum.Parse(typeof(AggregateFunctionType), attr.InnerText.Trim());
                        break;
                }
            }
            if (!Environment.IsIdentifier(res.Name)) {
                throw new ASException(string.Format(Resources.InvalidIdentifier, res.Name));
            }
            if (!Environment.IsIdentifier(res.Source)) {
                throw new ASException(string.Format(Resources.InvalidIdentifier, res.Source));
            }
            if (!string.IsNullOrWhiteSpace(res.CaptionId)) {
                if (!Environment.IsIdentifier(res.CaptionId)) {
                    throw new ASException(string.Format(Resources.InvalidIdentifier, res.CaptionId));
                }
                res.Caption = Environment.GetStringResource(res.CaptionId);
            }
            return res;
        }

        /// <summary>
        /// Writes the form Parse reads. CaptionId is written in preference to Caption, so a
        /// resolved caption is dropped and rebuilt from the resource on the next Parse. Aggregate
        /// is left out when it is GroupBy, which Parse restores as its default. The element is
        /// created by xmldoc but not appended, so the caller places it.
        /// </summary>
        public System.Xml.XmlElement ToXml(System.Xml.XmlDocument xmldoc) {
            XmlElement result = xmldoc.CreateElement("GroupByColumn");
            result.Attributes.Append(xmldoc.CreateAttribute("Name")).InnerText = Name;
            result.Attributes.Append(xmldoc.CreateAttribute("Source")).InnerText = Source;
            if (!string.IsNullOrWhiteSpace(CaptionId)) {
                result.Attributes.Append(xmldoc.CreateAttribute("CaptionId")).InnerText = CaptionId;
            } else if (!string.IsNullOrWhiteSpace(Caption)) {
                result.Attributes.Append(xmldoc.CreateAttribute("Caption")).InnerText = Caption;
            }
            if (Aggregate != AggregateFunctionType.GroupBy) {
                result.Attributes.Append(xmldoc.CreateAttribute("Aggregate")).InnerText = Aggregate.ToString();
            }
            return result;
        }
    }
  
}
