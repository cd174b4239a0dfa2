/*
 * Turns an XML document extension into a dictionary from item name to value, using the extension's
 * DataItem definitions from metadata. Text held directly inside a child of the root element is
 * converted with the matching item's FromBody. Every item still missing afterwards receives its
 * DefaultValue, so the result has an entry for each defined item's Name.
 */
using QuataVik.Core.MetaData;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace QuataVik.Core
{
    /// <summary>
    /// Represents a parser for XML based document extensions.
    /// </summary>
    public class XMLExtensionParser
    {
        /// <summary>
        /// Source of the metadata used to look up extension definitions by name.
        /// </summary>
        BusinessObjectsServerBase BOS;

        /// <summary>
        /// Initializes a new <see cref="XMLExtensionParser"/> instance.
        /// </summary>
        /// <param name="BOS">Business objects server.</param>
        public XMLExtensionParser(BusinessObjectsServerBase BOS)
        {
            this.BOS = BOS;
        }

        /// <summary>
        /// Parses specified XML based document extension.
        /// </summary>
        /// <param name="ExtensionName">Document extension to parse.</param>
        /// <param name="XmlStr">XML source to parse.</param>
        public Dictionary<string, object> Parse(string ExtensionName, string XmlStr)
        {
            DocumentExtensionDefinition ded = BOS.MetaDataInfo.GetDocumentExtensionDefinition(ExtensionName);
            if (ded == null)
            {
                throw new InvalidOperationException(string.Format("Invalid document extension name {0}", ExtensionName));
            }
            return Parse(ded, XmlStr);
        }


        public Dictionary<string, object> Parse(DocumentExtensionDefinition ded, string XmlStr)
        {
            Dictionary<string, object> dResult = new Dictionary<string, object>();
            if (!string.IsNullOrWhiteSpace(XmlStr))
            {
                using (XmlTextReader reader = new XmlTextReader(new StringReader(XmlStr)))
                {
                    // External resources referenced by the XML are not resolved, and
                    // whitespace-only nodes are skipped.
                    reader.XmlResolver = null;
                    reader.WhitespaceHandling = WhitespaceHandling.None;
                    DataItem diFound = null;
                    while (reader.Read())
                    {
                        switch (reader.NodeType)
                        {
                            case XmlNodeType.Element:
                                // Depth 0 is the root, and each child at depth 1 selects the
                                // DataItem of the same name; TryGetValue leaves diFound null for
                                // unknown names. Deeper elements clear it, so their text is
                                // ignored.
                                if (reader.Depth == 1)
                                {
                                    ded.DataItems.TryGetValue(reader.Name, out diFound);
                                }
                                else
                                {
                                    diFound = null;
                                }
                                break;
                            case XmlNodeType.Text:
                                if (reader.Depth == 2 && diFound != null)
                                {
                                    // Text of a selected element sits at depth 2, and the entry is
                                    // keyed by the item's Name. A repeated element makes Add throw
                                    // ArgumentException.
                                    dResult.Add(diFound.Name, diFound.FromBody(reader.Value));
                                }
                                break;
                        }
                    }
                }
            }

            // Also runs for blank input, in which case every item gets its default.
            foreach (DataItem item in ded.DataItems.Values)
            {
                if (!dResult.ContainsKey(item.Name))
                {
                    dResult.Add(item.Name, item.DefaultValue());
                }
            }
            return dResult;
        }
    }
}
