/*
 * Loads an XML extensions file, checks it against an XSD schema embedded in the assembly, and
 * turns it into definition objects that are then written to the database in one transaction.
 * ExtensionsProcessor.Load validates the file and hands the document to the constructor, which
 * sends each child of an Extensions element to a parser or definition class. Environment is shared
 * by all of these parsers: it holds the named constants that Resources elements declare, checks
 * identifiers, parses attribute values and resolves string resources and script files. UITab is
 * one node of the UI description tree; it reads itself from XML and writes itself back.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml;
using System.Data.SqlClient;
using System.Xml.Schema;

namespace QuataVik.Core.MetaData
{
    /// <summary>
    /// A tab in the UI description: a caption plus an ordered list of child fields and groups.
    /// </summary>
    public class UITab : UIElement
    {
        public string CaptionId { get; set; }
        public string Caption { get; set; }
        public List<UIElement> Elements { get; set; }

        public UITab()
        {
            this.Elements = new List<UIElement>();
        }

        /// <summary>
        /// Reads the Caption and CaptionId attributes and then the child elements in document
        /// order. Only UIField and UIGroup children are kept; any other element is skipped without
        /// an error. When CaptionId is present it must be a valid identifier, and the string
        /// resource it names replaces any Caption attribute. A CaptionId that is not an identifier
        /// throws.
        /// </summary>
        public static UITab Parse(XmlElement Node, Environment Environment, Dictionary<string, DataItem> DataItems)
        {
            var nct = new UITab();

            foreach (XmlAttribute attr in Node.Attributes)
            {
                switch (attr.Name)
                {
                    case "CaptionId": nct.CaptionId = attr.InnerText.Trim(); break;
                    case "Caption": nct.Caption = attr.InnerText.Trim(); break;
                }
            }

            foreach (var itm in Node.ChildNodes)
            {
                if (itm is XmlElement)
                {
                    UIElement t = null;

                    switch ((itm as XmlElement).Name)
                    {
                        case "UIField": t = UIField.Parse(itm as XmlElement, Environment, DataItems); break;
                        case "UIGroup": t = UIGroup.Parse(itm as XmlElement, Environment, DataItems); break;
                    }

                    if (t != null)
                        nct.Elements.Add(t);
                }
            }

            // This check runs after the children are parsed, so an invalid CaptionId is reported
            // only once every child has parsed without error.
            if (!string.IsNullOrWhiteSpace(nct.CaptionId))
            {
                if (Environment.IsIdentifier(nct.CaptionId))
                    nct.Caption = Environment.GetStringResource(nct.CaptionId);
                else throw new ASException(string.Format(Resources.InvalidIdentifier, nct.CaptionId));
            }

            return nct;
        }

        /// <summary>
        /// Writes at most one caption attribute: CaptionId wins when it is set, and Caption is
        /// written only when there is no CaptionId. A resolved caption therefore round-trips as its
        /// resource id, not as its text.
        /// </summary>
        public override System.Xml.XmlElement ToXml(System.Xml.XmlDocument xmldoc)
        {
            XmlElement nElem = xmldoc.CreateElement("UITab");

            if (!string.IsNullOrWhiteSpace(CaptionId))
                nElem.Attributes.Append(xmldoc.CreateAttribute("CaptionId")).InnerText = CaptionId;
            else if (!string.IsNullOrWhiteSpace(Caption))
                nElem.Attributes.Append(xmldoc.CreateAttribute("Caption")).InnerText = Caption;

            if (Elements.Count > 0)
            {
                foreach (UIElement ui in Elements)
                    nElem.AppendChild(ui.ToXml(xmldoc));
            }

            return nElem;
        }
    }

    /// <summary>
    /// Parsing context shared by all extension parsers. It holds the constant table, validates
    /// identifiers, wraps the business-objects server for string resources and trees, and keeps the
    /// base folder that script file names are resolved against.
    /// </summary>
    public class Environment
    {
        System.Text.RegularExpressions.Regex mConstRegex;
        System.Text.RegularExpressions.Regex mIDRegex;
        Dictionary<string, string> mConstants;
        BusinessObjectsServerBase mBOS;

        public string CurrentDirectory { get; set; }

        public Environment(BusinessObjectsServerBase BOS)
        {
            // Finds every '@' followed by an identifier, anywhere in a string; this is the pattern
            // that SubstituteConstants replaces.
            mConstRegex = new System.Text.RegularExpressions.Regex("@[A-Za-z_][A-Za-z_0-9]*", System.Text.RegularExpressions.RegexOptions.Compiled | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            // Anchored at both ends, so the whole string must be one identifier: "Tree_1" matches,
            // but "1Tree" and "a b" do not.
            mIDRegex = new System.Text.RegularExpressions.Regex("^[A-Za-z_][A-Za-z_0-9]*$", System.Text.RegularExpressions.RegexOptions.Compiled | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            mConstants = new Dictionary<string, string>();
            mBOS = BOS;
            CurrentDirectory = "";
        }

        /// <summary>
        /// Returns the live dictionary, not a copy; ExtensionsProcessor.ParseResources adds
        /// constants straight into it.
        /// </summary>
        public Dictionary<string, string> Constants
        {
            get { return mConstants; }
        }

        public bool IsIdentifier(string str)
        {
            return mIDRegex.IsMatch(str);
        }

        /// <summary>
        /// Replaces each @-token through SubstituteConstant; any other text in the string is left
        /// as it is.
        /// </summary>
        public string SubstituteConstants(string str)
        {
            return mConstRegex.Replace(str, new System.Text.RegularExpressions.MatchEvaluator(SubstituteConstant));
        }

        /// <summary>
        /// When the key is not a declared constant, the matched text is returned unchanged, so
        /// unknown @-tokens stay in the output and no error is raised here.
        /// </summary>
        string SubstituteConstant(System.Text.RegularExpressions.Match m)
        {
            string Key = m.ToString().Mid(2);
            string Value;
            if (mConstants.TryGetValue(Key, out Value))
                return Value;
            else return m.ToString();
        }

        /// <summary>
        /// Accepts a literal number first. If that fails, it substitutes constants and tries again,
        /// so a value that becomes a number only after @-constants are replaced is still accepted.
        /// When both attempts fail, the exception names the original text, not the substituted one.
        /// </summary>
        public short ParseShort(string str)
        {
            string origStr = str;
            short r;
            if (short.TryParse(str, out r))
                return r;
            else
            {
                str = SubstituteConstants(str);
                if (short.TryParse(str, out r))
                    return r;
                else throw new ASException(string.Format(Resources.InvalidIntegerExpression, origStr));
            }
        }

        /// <summary>
        /// Exact, case-sensitive match: "true" and "1" give true, while "True", "yes", "0" and any
        /// other text give false without an error.
        /// </summary>
        public bool ParseBoolean(string str)
        {
            return str == "true" || str == "1";
        }

        /// <summary>
        /// Функция конвертирует строку в decimal и не генерирует ошибок при неуспешной конвертации. В этом случае результатом будет 0.
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public decimal ParseDecimal(string str)
        {
            decimal result = 0;

            if (!String.IsNullOrWhiteSpace(str))
                Decimal.TryParse(str, out result);
            
            return result;
        }

        /// <summary>
        /// Parses a space-separated list of flag names into a combined AttachType. For example,
        /// "File Link" gives File | Link. "All" returns at once and ignores every other token.
        /// "None" tokens are skipped, an empty string gives None, and any other token throws, with
        /// the token named in the message.
        /// </summary>
        public AttachType ParseAttachType(string str)
        {
            AttachType r = AttachType.None;
            var strs = str.Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var aStr in strs)
            {
                var ss = aStr.Trim();
                if (ss == AttachType.All.ToString())
                    return AttachType.All;
                else if (ss == AttachType.File.ToString())
                    r |= AttachType.File;
                else if (ss == AttachType.Link.ToString())
                    r |= AttachType.Link;
                else if (ss == AttachType.Doc.ToString())
                    r |= AttachType.Doc;
                else if (ss != AttachType.None.ToString())
                    throw new ASException(string.Format(Resources.InvalidIdentifier, "AttachmentsTypes - " + ss));
            }
            return r;
        }

        public string GetStringResource(string ResourceName)
        {
            return mBOS.GetStringResourceIncludeUserDefined(ResourceName);
        }

        public void ResetStringResources()
        {
            mBOS.ResetStringResources();
        }

        /// <summary>
        /// Relative names are combined with CurrentDirectory, which Load sets to the extension
        /// file's folder. With the default empty directory, the name is resolved against the
        /// process working directory.
        /// </summary>
        public string LoadScriptFromFile(string FileRelativeName)
        {
            string fullPath = Path.Combine(CurrentDirectory, FileRelativeName);
            if (!File.Exists(fullPath))
                throw new ASException(string.Format(Resources.FileDoesNotExist, fullPath));

            return File.ReadAllText(fullPath);
        }

        public QuataVik.Core.Tree Tree(string name)
        {
            return mBOS.GetTree(name);
        }
    }

    /// <summary>
    /// Parses one extensions document into in-memory definitions grouped by kind, then writes them
    /// with Store. Constants declared in Resources elements go into the shared Environment, while
    /// string resources stay local to this instance until Store runs.
    /// </summary>
    public class ExtensionsProcessor
    {
        /// <summary>
        /// A named string with one value per culture; Values maps each child element name to that
        /// element's text.
        /// </summary>
        class StringResource
        {
            public string Name { get; set; }
            public bool System { get; set; }
            public Dictionary<string, string> Values { get; set; }

            public StringResource()
            {
                this.Values = new Dictionary<string, string>();
            }
        }

        Dictionary<string, StringResource> StringResources;
        Dictionary<string, TreeDefinition> Trees;
        List<DocumentExtensionDefinition> TreeExtensions;
        List<DocumentExtensionDefinition> DocumentExtensions;
        Dictionary<string, DataViewDefinition> ViewDefinitions;
        Dictionary<string, UserReportDefinition> UserReportsDefinitions;
        Dictionary<string, AWPDefinition> AWPsDefinitions;
        Dictionary<string, UserScriptDefinition> UserScriptsDefinitions;

        Environment Environment;

        /// <summary>
        /// Clears the cached string resources before parsing, so captions resolved during parsing
        /// are fetched again from the server. Elements are handled in document order, so a constant
        /// is available only to elements that come after its Resources element. Children with
        /// unrecognized names are ignored. Views, reports, AWPs and user scripts are keyed by name,
        /// and Dictionary.Add throws when two of them share a name.
        /// </summary>
        internal ExtensionsProcessor(XmlDocument xmlDoc, Environment env)
        {
            env.ResetStringResources();

            // Инициализация переменных
            StringResources = new Dictionary<string, StringResource>();
            Trees = new Dictionary<string, TreeDefinition>();
            TreeExtensions = new List<DocumentExtensionDefinition>();
            DocumentExtensions = new List<DocumentExtensionDefinition>();
            ViewDefinitions = new Dictionary<string, DataViewDefinition>();
            UserReportsDefinitions = new Dictionary<string, UserReportDefinition>();
            AWPsDefinitions = new Dictionary<string, AWPDefinition>();
            UserScriptsDefinitions = new Dictionary<string, UserScriptDefinition>();


            Environment = env;

            foreach (var itm in xmlDoc.ChildNodes)
            {
                if (itm is XmlElement)
                {
                    XmlElement AnElement = itm as XmlElement;

                    if (AnElement.Name == "Extensions")
                    {
                        foreach (var itm2 in AnElement.ChildNodes)
                        {
                            if (itm2 is XmlElement)
                            {
                                XmlElement e = itm2 as XmlElement;

                                switch (e.Name)
                                {
                                    case "Resources": ParseResources(e); break;
                                    case "Tree": ParseTree(e); break;
                                    case "TreeExtension":
                                        var TreeEx = new DocumentExtensionDefinition(e, Environment, true);
                                        TreeExtensions.Add(TreeEx);
                                        break;
                                    case "DocumentExtension":
                                        var DocEx = new DocumentExtensionDefinition(e, Environment, false);
                                        DocumentExtensions.Add(DocEx);
                                        break;
                                    case "View":
                                        var vd = new DataViewDefinition(e, Environment, false);
                                        ViewDefinitions.Add(vd.Name, vd);
                                        break;
                                    case "UserReport":
                                        var urd = new UserReportDefinition(e, Environment);
                                        UserReportsDefinitions.Add(urd.Name, urd);
                                        break;
                                    case "AWP":
                                        var awpd = new AWPDefinition(e, Environment);
                                        AWPsDefinitions.Add(awpd.Name, awpd);
                                        break;
                                    case "UserScript":
                                        var usrd = new UserScriptDefinition(e, Environment);
                                        UserScriptsDefinitions.Add(usrd.Name, usrd);
                                        break;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Opens a transaction, writes string resources first and then each kind of definition in a
        /// fixed order, and commits. If any step throws, CommitTrans is not reached. The result is
        /// true when at least one item of any kind was parsed, even if every write only updated
        /// existing rows.
        /// </summary>
        public bool Store(BusinessObjectsServerBase BOS)
        {
            // Обрабатываем строковые ресурсы
            BOS.BeginTrans();

            if (StringResources.Values.Count > 0)
            {
                // One stored-procedure call per resource and culture: a resource with values for
                // two cultures runs the procedure twice. The parameter objects are created once
                // and reused, and only their values change on each pass.
                using (var command = new SqlCommand())
                {
                    command.Connection = BOS.Connection();
                    command.CommandType = System.Data.CommandType.StoredProcedure;
                    command.CommandText = "asp_AddStringResource";
                    // These sizes limit what is sent: up to 50 characters for the name, 6 for the
                    // culture and 500 for the value.
                    command.Parameters.Add("@Name", System.Data.SqlDbType.NVarChar, 50);
                    command.Parameters.Add("@Culture", System.Data.SqlDbType.NVarChar, 6);
                    command.Parameters.Add("@System", System.Data.SqlDbType.Bit);
                    command.Parameters.Add("@Value", System.Data.SqlDbType.NVarChar, 500);
                    foreach (var sr in StringResources.Values)
                    {
                        foreach (var kv in sr.Values)
                        {
                            command.Parameters["@Name"].Value = sr.Name;
                            command.Parameters["@Culture"].Value = kv.Key;
                            command.Parameters["@System"].Value = sr.System;
                            command.Parameters["@Value"].Value = kv.Value;

                            command.ExecuteNonQuery();
                        }
                    }
                }
            }

            // Обрабатываем деревья
            foreach (var tree in Trees.Values)
                tree.StoreInDB(BOS);

            // Обрабатываем убъекты дерева
            foreach (var te in TreeExtensions)
                te.StoreInDB(BOS);

            // Обрабатываем расширения документов
            foreach (var de in DocumentExtensions)
                de.StoreInDB(BOS);

            // Обрабатываем представления данных
            foreach (var vd in ViewDefinitions.Values)
                vd.StoreInDB(BOS);

            // Обрабатываем определиния отчетов
            foreach (var urd in UserReportsDefinitions.Values)
                urd.StoreInDB(BOS);

            // Обрабатываем определиния АРМов рабочих мест
            foreach (var awpd in AWPsDefinitions.Values)
                awpd.StoreInDB(BOS);

            // Обрабатываем определиния универсальных функций
            foreach (var usr in UserScriptsDefinitions.Values)
                usr.StoreInDB(BOS);

            BOS.CommitTrans();

            return (StringResources.Values.Count > 0 || Trees.Values.Count > 0
                || TreeExtensions.Count > 0 || DocumentExtensions.Count > 0
                || ViewDefinitions.Values.Count > 0
                || UserReportsDefinitions.Values.Count > 0
                || AWPsDefinitions.Values.Count > 0
                || UserScriptsDefinitions.Values.Count > 0);
        }

        /// <summary>
        /// Handles Constant and StringResource children; any other element is ignored. Both kinds
        /// must be named with a valid identifier, and a name declared twice throws.
        /// </summary>
        void ParseResources(XmlElement rootNode)
        {
            foreach (var itm in rootNode.ChildNodes)
            {
                if (itm is XmlElement)
                {
                    XmlElement e = itm as XmlElement;

                    switch (e.Name)
                    {
                        case "Constant":
                            string ConstantName = e.Attributes["Name"].InnerText.Trim();

                            if (!Environment.IsIdentifier(ConstantName))
                                throw new ASException(string.Format(Resources.InvalidIdentifier, ConstantName));

                            if (Environment.Constants.ContainsKey(ConstantName))
                                throw new ASException(string.Format(Resources.ConstantHasMultipleDefinitions, ConstantName));

                            // The name is trimmed but the value is stored exactly as written,
                            // including any surrounding whitespace.
                            Environment.Constants.Add(ConstantName, e.Attributes["Value"].InnerText);
                            break;

                        case "StringResource":
                            var sr = new StringResource()
                            {
                                Name = e.Attributes["Name"].InnerText.Trim()
                            };

                            if (!Environment.IsIdentifier(sr.Name))
                                throw new ASException(string.Format(Resources.InvalidIdentifier, sr.Name));

                            foreach (var itm2 in e.ChildNodes)
                            {
                                if (itm2 is XmlElement)
                                {
                                    var e2 = itm2 as XmlElement;

                                    // The child element name is the culture key. A second child
                                    // with the same name makes Dictionary.Add throw.
                                    sr.Values.Add(e2.Name.Trim(), e2.InnerText);
                                }
                            }

                            // The duplicate check comes after the values are parsed, so a repeated
                            // culture inside a resource is reported before a repeated resource
                            // name.
                            if (StringResources.ContainsKey(sr.Name))
                                throw new ASException(string.Format(Resources.StringHasMultipleDefinitions, sr.Name));

                            StringResources.Add(sr.Name, sr);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Builds a TreeDefinition from the element's attributes, checks it against fixed limits
        /// and registers it under its name. Numeric attributes go through ParseShort, so they may
        /// refer to constants declared in an earlier Resources element.
        /// </summary>
        void ParseTree(XmlElement Node)
        {
            TreeDefinition t = new TreeDefinition();

            foreach (XmlAttribute attr in Node.Attributes)
            {
                switch (attr.Name)
                {
                    case "Name": t.Name = attr.InnerText.Trim(); break;
                    case "CaptionId": t.CaptionId = attr.InnerText.Trim(); break;
                    case "NodeCaptionId": t.NodeCaptionId = attr.InnerText.Trim(); break;
                    case "CodeCaptionId": t.CodeCaptionId = attr.InnerText.Trim(); break;
                    case "Multilevel": t.Multilevel = Environment.ParseBoolean(attr.InnerText.Trim()); break;
                    case "PrefixBased": t.PrefixBased = Environment.ParseBoolean(attr.InnerText.Trim()); break;
                    case "DocumentBased": t.DocumentBased = Environment.ParseBoolean(attr.InnerText.Trim()); break;
                    case "System": t.System = Environment.ParseBoolean(attr.InnerText.Trim()); break;
                    case "IsLogAvailable": t.IsLogAvailable = Environment.ParseBoolean(attr.InnerText.Trim()); break;
                    case "IsClosedAvailable": t.IsClosedAvailable = Environment.ParseBoolean(attr.InnerText.Trim()); break;
                    case "AttachmentsTypes": t.AttachmentsTypes = Environment.ParseAttachType(attr.InnerText.Trim()); break;
                    case "CodeLen": t.CodeLen = Environment.ParseShort(attr.InnerText.Trim()); break;
                    case "CaptionLen": t.CaptionLen = Environment.ParseShort(attr.InnerText.Trim()); break;
                }
            }

            if (!Environment.IsIdentifier(t.Name))
                throw new ASException(string.Format(Resources.InvalidIdentifier, t.Name));

            // Names are limited to 8 characters: "Products" passes, but "Products1" throws.
            if (t.Name.Length > 8)
                throw new ASException(string.Format(Resources.InvalidTreeNameLength, t.Name, 1, 8));

            if (!Environment.IsIdentifier(t.CaptionId))
                throw new ASException(string.Format(Resources.InvalidIdentifier, t.CaptionId));

            if (!Environment.IsIdentifier(t.NodeCaptionId))
                throw new ASException(string.Format(Resources.InvalidIdentifier, t.NodeCaptionId));

            // CodeCaptionId is optional; it is validated only when it is present.
            if (!string.IsNullOrWhiteSpace(t.CodeCaptionId) && !Environment.IsIdentifier(t.CodeCaptionId))
                throw new ASException(string.Format(Resources.InvalidIdentifier, t.CodeCaptionId));

            // Allowed ranges: CodeLen from 1 to 20 and CaptionLen from 1 to 150. For example,
            // CodeLen="25" throws, with the tree name and both bounds in the message.
            if (t.CodeLen < 1 || t.CodeLen > 20)
                throw new ASException(string.Format(Resources.InvalidTreeCodeLength, t.Name, 1, 20));

            if (t.CaptionLen < 1 || t.CaptionLen > 150)
                throw new ASException(string.Format(Resources.InvalidTreeCaptionLength, t.Name, 1, 150));

            // A prefix-based tree must be multilevel, so on a single-level tree the flag is
            // cleared without an error.
            if (!t.Multilevel && t.PrefixBased)
                t.PrefixBased = false;

            if (Trees.ContainsKey(t.Name))
                throw new ASException(string.Format(Resources.TreeHasMultipleDefinitions, t.Name));

            Trees.Add(t.Name, t);
        }

        /// <summary>
        /// Validates the file against the embedded schema while it loads. validationErr records
        /// only problems reported while reading the schema itself; if there are any, that exception
        /// is thrown after the document loads. The file's folder becomes
        /// Environment.CurrentDirectory before parsing starts, so the definitions built from this
        /// Environment resolve relative script names against that folder.
        /// </summary>
        public static ExtensionsProcessor Load(string filename, Environment Environment)
        {
            XmlReaderSettings f = new XmlReaderSettings();
            XmlDocument xmlDoc = null;

            ValidationEventArgs validationErr = null;
            XmlSchema schema;
            using (Stream STR = GetXmlSchemaStream())
            {
                schema = XmlSchema.Read(STR, (object sender, ValidationEventArgs e) => validationErr = e);
            }

            f.Schemas.Add(schema);
            f.ValidationType = ValidationType.Schema;

            // With ValidationType.Schema and no handler on the settings, a document that breaks
            // the schema throws during Load instead of being recorded.
            using (XmlReader x = XmlReader.Create(filename, f))
            {
                xmlDoc = new XmlDocument();
                xmlDoc.Load(x);
            };

            if (validationErr == null)
            {
                Environment.CurrentDirectory = Path.GetDirectoryName(filename);
                return new ExtensionsProcessor(xmlDoc, Environment);
            }
            else throw validationErr.Exception;
        }

        internal static Stream GetXmlSchemaStream()
        {
            return Assembly.GetExecutingAssembly().GetManifestResourceStream("QuataVik.Core.MetaData.SysDefs.xsd");
        }

        /// <summary>
        /// Reads the embedded schema with a null handler, so an error in the schema itself throws
        /// instead of being collected.
        /// </summary>
        internal static XmlSchema GetXmlSchema()
        {
            XmlSchema schema;
            using (Stream STR = GetXmlSchemaStream())
            {
                schema = XmlSchema.Read(STR, null);
            }
            return schema;
        }
    }


}
