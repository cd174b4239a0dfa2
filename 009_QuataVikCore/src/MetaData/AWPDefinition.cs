/*
 * Reads an AWP definition from XML into a name, a caption and a tree of nodes, writes it back to
 * XML, and saves it to or loads it from the database. Both constructors end in InnerParse.
 * InnerParse checks the attributes and passes each AWPNode or AWPLeaf child to AWPNode.Parse,
 * along with a shared node list whose first entry is the root. StoreToXMLDocument walks the root's
 * children recursively to rebuild an Extensions/AWP document, and StoreInDB saves that text.
 * LoadFromDB feeds the stored text back through the string constructor.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public class AWPDefinition
    {
        public string Name { get; set; }
        public string CaptionId { get; set; }
        public string Caption { get; set; }
        public bool System { get; set; }

        public List<AWPTreeNode> AWPNodes { get; set; }


        public AWPDefinition(XmlElement Node, Environment Environment)
        {
            InnerParse(Node, Environment, false);
        }

        /// <summary>
        /// Parses a whole XML text and uses the first AWP element it finds. LoadXml throws
        /// XmlException on malformed text. When no AWP element exists, no property is set and
        /// AWPNodes stays null.
        /// </summary>
        public AWPDefinition(string Xml, Environment Environment)
        {
            XmlDocument XMLDoc = new XmlDocument();
            XmlNodeList ChildNodes = null;
            XmlElement ExtensionElement = null;
           
            XMLDoc.LoadXml(Xml);

            if (XMLDoc.ChildNodes != null && XMLDoc.ChildNodes.Count > 0)
            {
                // Only the first top-level node is inspected; if it is not named Extensions, the
                // search runs over the top-level nodes themselves.
                if (XMLDoc.ChildNodes[0].Name == "Extensions")
                {
                    ChildNodes = XMLDoc.ChildNodes[0].ChildNodes;
                }
                else
                {
                    //backward compatible
                    ChildNodes = XMLDoc.ChildNodes;
                }
            }
            else
            {
                return;
            }
 
            foreach (object n in ChildNodes)
            {
                XmlElement e;
                if ((e = n as XmlElement) != null && e.Name == "AWP")
                {
                    ExtensionElement = e;
                    break;
                }
            }

            if (ExtensionElement != null)
            {
                InnerParse(ExtensionElement, Environment, true);
            }
        }

        /// <summary>
        /// Attribute names are matched case-sensitively and unknown ones are skipped. An absent
        /// attribute leaves its property at its default, so System stays false and Name or
        /// CaptionId stay null going into the checks below.
        /// </summary>
        private void InnerParse(XmlElement Node, Environment Environment, bool StrongCheck)
        {
            foreach (XmlAttribute a in Node.Attributes)
            {
                switch (a.Name)
                {
                    case "Name":
                        Name = a.InnerText.Trim();
                        break;
                    case "CaptionId":
                        CaptionId = a.InnerText.Trim();
                        break;        
                    case "System":
                        System = Environment.ParseBoolean(a.InnerText.Trim());
                        break;
                    default:
                        break;
                }
            }

            if (!Environment.IsIdentifier(Name))
            {
                throw new ASException(string.Format(Resources.InvalidIdentifier, Name));
            }
            // The 20-character limit matches the NVarChar(20) size used for @Name in StoreInDB and
            // LoadFromDB.
            if (Name.Length > 20)
            {
                throw new ASException(string.Format(Resources.FieldLengthExceeded, "AWP" + " - " + "Name", Name, 20));
            }
            if (!Environment.IsIdentifier(CaptionId))
            {
                throw new ASException(string.Format(Resources.InvalidIdentifier, CaptionId));
            }
           
            Caption = Environment.GetStringResource(CaptionId);
          
             
            // j numbers every child in document order; nodeId counts only AWPNode entries and is
            // passed by ref to the parser.
            int j = 0;
            short nodeId = 0;
            AWPNodes = new List<AWPTreeNode>();
            // The root at index 0 is only a container. StoreToXMLDocument starts from
            // AWPNodes[0].AWPTreeNodes, so nothing may be inserted before it.
            AWPTreeNode rootNode = new AWPTreeNode();
            AWPNodes.Add(rootNode);

            foreach (object n in Node.ChildNodes)
            {
               
                XmlElement e;
                if ((e = n as XmlElement) != null)
                {
                    switch (e.Name)
                    {
                        case "AWPNode":
                            // checked makes an overflow throw OverflowException instead of
                            // wrapping, and nodeId is a short. Example: children AWPNode, AWPLeaf,
                            // AWPNode get j = 1, 2, 3. The first call sees nodeId 1, while the
                            // leaf sees whatever value the first call left in nodeId.
                            j = checked(j + 1);
                            nodeId = checked((short)(nodeId+1));
                            AWPNode.Parse(e, Environment, AWPNodes, rootNode, j, false, ref nodeId);
                            break;
                        case "AWPLeaf":
                            j = checked(j + 1);
                            AWPNode.Parse(e, Environment, AWPNodes, rootNode, j, true, ref nodeId);
                            break;
                        default:
                            break;
                    }
                }
            
            }
        }

        /// <summary>
        /// Requires AWPNodes to be populated, since it reads AWPNodes[0]. System is written only
        /// when true, and InnerParse reads it back the same way because an absent attribute leaves
        /// it false.
        /// </summary>
        public XmlDocument StoreToXMLDocument()
        {
            XmlDocument xmlDoc = new XmlDocument();
            XmlNode ExtensionsNode = xmlDoc.AppendChild(xmlDoc.CreateElement("Extensions"));
            XmlNode AWPNode = ExtensionsNode.AppendChild(xmlDoc.CreateElement("AWP"));
            AWPNode.Attributes.Append(xmlDoc.CreateAttribute("Name")).InnerText = Name;
            AWPNode.Attributes.Append(xmlDoc.CreateAttribute("CaptionId")).InnerText = CaptionId;
            if (System)
            {
                AWPNode.Attributes.Append(xmlDoc.CreateAttribute("System")).InnerText = "true";
            }

            AppendChildNode(AWPNodes[0].AWPTreeNodes, xmlDoc, AWPNode);  
             

            return xmlDoc;
        }


        /// <summary>
        /// Writes one level sorted by Order; OrderBy is stable, so entries with equal Order keep
        /// their list order. An entry with children gets a new AWPNode element, which is passed to
        /// NodeToXml and then filled by the recursive call. A childless entry goes through
        /// LeafToXml.
        /// </summary>
        private void AppendChildNode(List<AWPTreeNode> AWPNodes, XmlDocument xmlDoc, XmlNode rootNode)
        {
            var listOrder = from t in AWPNodes select t;
                
            foreach (var data in listOrder.OrderBy(t=>t.Order))
            {
                if (data.AWPTreeNodes.Count > 0)
                {
                    XmlElement node = xmlDoc.CreateElement("AWPNode");
                    
                    rootNode.AppendChild(data.treeNode.NodeToXml(xmlDoc, node, data.treeNode.Id));
                    AppendChildNode(data.AWPTreeNodes, xmlDoc, node);
                }
                else
                {
                    rootNode.AppendChild(data.treeNode.LeafToXml(xmlDoc));
                }
            }
        }


        /// <summary>
        /// Runs asp_AddAWP on the connection from BOS.Connection(), which ExecuteNonQuery needs to
        /// be open already. Only the command is disposed here.
        /// </summary>
        public void StoreInDB(BusinessObjectsServerBase BOS)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_AddAWP";
            
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
                cmd.Parameters.Add("@CaptionId", SqlDbType.NVarChar, 50).Value = CaptionId;
                string xml = StoreToXMLDocument().OuterXml;
                cmd.Parameters.Add("@System", SqlDbType.Bit).Value = System;
                // The size is the XML's own length, so the whole text fits the parameter.
                cmd.Parameters.Add("@Definition", SqlDbType.NVarChar, xml.Length).Value = xml;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Returns null when no row has this name or when the stored definition is empty or
        /// whitespace. Only the first row and its first column are read, and a fresh Environment
        /// from BOS parses the text.
        /// </summary>
        public static AWPDefinition LoadFromDB(string Name, BusinessObjectsServerBase BOS)
        {
            string Def = "";
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandText =
                " SELECT fDEFINITION" +
                " FROM AWP " +
                " WHERE fNAME = @Name ";
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
                using (SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess))
                {
                    if (reader.Read())
                    {
                        Def = SettingsHelper.ColumnToString(reader, 0);
                    }
                }
            }
            if (!string.IsNullOrWhiteSpace(Def))
            {
                Environment Env = BOS.CreateEnvironment();
                return new AWPDefinition(Def, Env);
            }

            return null;
        }

    }
}
