/*
 * Holds the extra, metadata-defined values of a document as a name-to-object map, keyed by the
 * DataItem definitions it is built with, and moves them between that map and XML. LoadFromXML and
 * ToXML read and write a `<data>` element with one child per item. FromExchange and ToExchange do
 * the same with loose XmlNode arrays, except that ToExchange leaves out calculated items. The
 * indexer reads and writes single values, falling back to each item's default.
 * ValidateAndCalculate, Store and Delete each call InitHandler first, which may attach a scripted
 * handler that supplies calculated values and its own validate, store and delete steps.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using QuataVik.Core.MetaData;

namespace QuataVik.Core
{
    public class DocumentExtension
    {
        /// <summary>
        /// Item definitions keyed by name. When null, the loaders and Validate return at once,
        /// ToXML gives an empty string, ToExchange gives null and the indexer throws.
        /// </summary>
        private Dictionary<string, DataItem> DataItems;
        /// <summary>
        /// Stored values keyed by DataItem.Name. Null means nothing has been loaded or set, so
        /// every read through the indexer and the writers falls back to DataItem.DefaultValue().
        /// </summary>
        private Dictionary<string, object> mValues;
        /// <summary>
        /// Taken from the definition; EvaluateCalculatedDataItems runs from ValidateAndCalculate
        /// only when this is true.
        /// </summary>
        private bool mHasCalculatedDataItems;

        #region "Members - Handler"
        /// <summary>
        /// InitHandler sets this lazily and does nothing once it is non-null, so a handler assigned
        /// here beforehand is used instead of one looked up from metadata.
        /// </summary>
        public IDocumentExtentionHandler Handler { get; set; }
        #endregion

        public DocumentExtension(DocumentExtensionDefinition Definition)
        {
            if (Definition == null)
            {
                DataItems = null;
            }
            else
            {
                DataItems = Definition.DataItems;
                mHasCalculatedDataItems = Definition.HasCalculatedDataItems;
            }
            mValues = null;
            Handler = null;
        }

        /// <summary>
        /// Used by Clone: the item map is shared by reference, the calculated-items flag keeps its
        /// default of false and Handler starts null.
        /// </summary>
        public DocumentExtension(Dictionary<string, DataItem> DataItems)
        {
            this.DataItems = DataItems;
            mValues = null;
        }

        /// <summary>
        /// Replaces all stored values with those parsed from a `&lt;data&gt;` document, and a blank
        /// string clears them to null so every item reads as its default. Example:
        /// `&lt;data&gt;&lt;Qty&gt;5&lt;/Qty&gt;&lt;/data&gt;` has Qty at depth 1 and text "5" at
        /// depth 2, so mValues["Qty"] = FromBody("5"); an empty `&lt;Qty/&gt;` has no text node and
        /// stores nothing.
        /// </summary>
        public void LoadFromXML(string value)
        {
            if (DataItems == null) return;

            if (string.IsNullOrWhiteSpace(value))
            {
                mValues = null;
                return;
            }

            // Old values are dropped, so items absent from the new XML revert to their defaults.
            if (mValues == null)
            {
                mValues = new Dictionary<string, object>();
            }
            else
            {
                mValues.Clear();
            }

            using (XmlTextReader xr = new XmlTextReader(new StringReader(value)))
            {
                // With no resolver, external resources referenced by the XML are not fetched while
                // reading.
                xr.XmlResolver = null;
                xr.WhitespaceHandling = WhitespaceHandling.None;
                DataItem di = null;
                while (xr.Read())
                {
                    switch (xr.NodeType)
                    {
                        case XmlNodeType.Element:
                            // Only children of the root name an item. An unknown name leaves di
                            // null, and any deeper element resets it, so nested text is ignored.
                            if (xr.Depth == 1)
                            {
                                DataItems.TryGetValue(xr.Name, out di);
                            }
                            else
                            {
                                di = null;
                            }
                            break;
                        case XmlNodeType.Text:
                            if (xr.Depth == 2 && di != null)
                            {
                                // Keyed by di.Name; a second element with the same name makes
                                // Dictionary.Add throw ArgumentException.
                                mValues.Add(di.Name, di.FromBody(xr.Value));
                            }
                            break;
                        default:
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Serialises every item, calculated ones included, as
        /// `&lt;data&gt;&lt;Name&gt;body&lt;/Name&gt;...&lt;/data&gt;` in the order of the item
        /// map, with no declaration or indentation; this is the form LoadFromXML reads back.
        /// </summary>
        public string ToXML()
        {
            if (DataItems == null) return "";
            using (StringWriter str = new StringWriter())
            {
                XmlWriterSettings xws = new XmlWriterSettings();
                xws.Indent = false;
                xws.OmitXmlDeclaration = true;

                using (XmlWriter xw = XmlWriter.Create(str, xws))
                {
                    xw.WriteStartElement("data");
                    foreach (DataItem di in DataItems.Values)
                    {
                        string body = null;
                        object value;
                        // Items with no stored value are written with their default, so the output
                        // covers them even when nothing was loaded.
                        if (mValues == null || !mValues.TryGetValue(di.Name, out value))
                        {
                            body = di.ToBody(di.DefaultValue());
                        }
                        else
                        {
                            body = di.ToBody(value);
                        }

                        // An item whose body is null or whitespace gets no element; after a reload
                        // it is absent and reads as its default again.
                        if (!string.IsNullOrWhiteSpace(body))
                        {
                            xw.WriteStartElement(di.Name);
                            xw.WriteString(body);
                            xw.WriteEndElement();
                        }
                    }
                    xw.WriteEndElement();
                }
                // The string is taken only after the XmlWriter's using block has ended, because
                // disposing the writer emits the closing tag and flushes into the StringWriter.
                return str.ToString();
            }
        }

        /// <summary>
        /// Builds one element in namespace xmlNS per non-calculated item, using the stored value or
        /// the default and skipping blank bodies. The nodes belong to a throwaway XmlDocument, so a
        /// caller must import them before adding them to another document.
        /// </summary>
        public System.Xml.XmlNode[] ToExchange(string xmlNS)
        {
            if (DataItems == null) return null;
            List<System.Xml.XmlNode> nodes = new List<XmlNode>(DataItems.Count);
            System.Xml.XmlDocument xmldoc = new System.Xml.XmlDocument();
            foreach (DataItem di in DataItems.Values)
            {
                if (!di.IsCalculated)
                {
                    string body;
                    object value;
                    if (mValues == null || !mValues.TryGetValue(di.Name, out value))
                    {
                        body = di.ToBody(di.DefaultValue());
                    }
                    else
                    {
                        body = di.ToBody(value);
                    }

                    if (!string.IsNullOrWhiteSpace(body))
                    {
                        System.Xml.XmlElement xe = xmldoc.CreateElement(di.Name, xmlNS);
                        xe.InnerText = body;
                        nodes.Add(xe);
                    }
                }
            }
            return nodes.ToArray();
        }

        /// <summary>
        /// Loads values from loose elements. With edit false, all stored values are cleared first;
        /// with edit true, existing values are kept and overwritten only for names present in data.
        /// Non-element nodes and names not in the item map are skipped, and a null array leaves the
        /// values as just prepared.
        /// </summary>
        public void FromExchange(XmlNode[] data, bool edit)
        {
            if (DataItems == null) return;

            if (mValues == null)
            {
                mValues = new Dictionary<string, object>();
            }
            else if (!edit)
            {
                mValues.Clear();
            }

            if (data != null)
            {
                foreach (System.Xml.XmlNode xn in data)
                {
                    System.Xml.XmlElement xe = xn as System.Xml.XmlElement;
                    if (xe != null && DataItems.ContainsKey(xn.Name))
                    {
                        DataItem di = DataItems[xn.Name];
                        // Outside edit mode, a repeated element name reaches Add a second time and
                        // throws; in edit mode the later element wins.
                        if (edit && mValues.ContainsKey(di.Name))
                        {
                            mValues[di.Name] = di.FromBody(xe.InnerText);
                        }
                        else
                        {
                            mValues.Add(di.Name, di.FromBody(xe.InnerText));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reading returns the stored value, else the item's default, and throws ASException for a
        /// name that is neither. Writing stores the result of DataItem.Assign rather than the raw
        /// value, and throws for names outside the item map.
        /// </summary>
        public object this[string name]
        {
            get
            {
                if (DataItems == null) throw new ASException(string.Format(Resources.DataItemNotExists, name));

                object res;
                if (mValues != null && mValues.TryGetValue(name, out res))
                {
                    return res;
                }
                DataItem di;
                if (DataItems.TryGetValue(name, out di))
                {
                    return di.DefaultValue();
                }
                throw new ASException(string.Format(Resources.DataItemNotExists, name));
            }
            set
            {
                if (mValues == null) mValues = new Dictionary<string, object>();
                if (DataItems == null) throw new ASException(string.Format(Resources.DataItemNotExists, name));

                if (mValues.ContainsKey(name))
                {
                    mValues[name] = DataItems[name].Assign(value);
                }
                else
                {
                    DataItem di;
                    if (DataItems.TryGetValue(name, out di))
                    {
                        mValues.Add(name, di.Assign(value));
                    }
                    else
                    {
                        throw new ASException(string.Format(Resources.DataItemNotExists, name));
                    }
                }
            }
        }

        /// <summary>
        /// Copies the value map into a new dictionary, but the value objects themselves and the
        /// item map are shared with the original.
        /// </summary>
        public DocumentExtension Clone()
        {
            DocumentExtension res = new DocumentExtension(DataItems);
            if (mValues != null)
            {
                res.mValues = new Dictionary<string, object>();
                foreach (KeyValuePair<string, object> kv in mValues)
                {
                    res.mValues.Add(kv.Key, kv.Value);
                }
            }
            return res;
        }

        /// <summary>
        /// Runs in two passes and throws ASException with the first failing message. The first pass
        /// checks each non-calculated item's current value, stored or default, with
        /// DataItem.Validate. The second runs the named custom validator of every item, calculated
        /// ones included, fetched from BOS metadata.
        /// </summary>
        private void Validate(BusinessObjectsServerBase BOS)
        {
            //Стандартная валидация по DataType
            if (DataItems == null)
            {
                return;
            }
            string msg = "";
            foreach (DataItem di in DataItems.Values)
            {
                if (!di.IsCalculated)
                {
                    if (!di.Validate(this[di.Name], out msg))
                    {
                        throw new ASException(msg);
                    }
                }
            }
            //Пользовательская валидация
            string validatorName;
            foreach (DataItem di in DataItems.Values)
            {
                validatorName = di.ValidatorName;
                if (!string.IsNullOrWhiteSpace(validatorName))
                {
                    IValidate validator = BOS.MetaDataInfo.GetValidator(validatorName);

                    if (!validator.Validate(this[di.Name], di, out msg))
                    {
                        throw new ASException(msg);
                    }
                }
            }
        }

        /// <summary>
        /// For each calculated item, calls the public parameterless method named by DataItem.Source
        /// on the handler's inner object via reflection. It stores the result through the indexer,
        /// so Assign applies, then checks it with DataItem.Validate. Without a handler nothing is
        /// computed.
        /// </summary>
        private void EvaluateCalculatedDataItems(PersistableObject document, BusinessObjectsServerBase BOS)
        {
            if (DataItems == null)
            {
                return;
            }

            DocumentExtensionDefinition def = document.ExtensionDefinition;

            if (Handler != null)
            {
                Type t = Handler.InnerHandler.GetType();
                string msg = "";

                foreach (DataItem di in DataItems.Values)
                {
                    if (!di.IsCalculated)
                    {
                        continue;
                    }
                    System.Reflection.MethodInfo method = t.GetMethod(di.Source);
                    this[di.Name] = method.Invoke(Handler.InnerHandler, null);
                    if (!di.Validate(this[di.Name], out msg))
                    {
                        throw new ASException(msg);
                    }
                }
            }
        }

        /// <summary>
        /// Lets the script handler, if one is attached, save its part; without HasScript on the
        /// definition nothing happens.
        /// </summary>
        public void Store(PersistableObject document, BusinessObjectsServerBase BOS, StoreRequest sr)
        {
            InitHandler(document, BOS);
            if (Handler != null)
            {
                Handler.Store(sr);
            }
        }

        /// <summary>
        /// Order matters: InitHandler runs first so the handler exists. Validate then sees
        /// calculated items with the values they had before this call. Calculated items are
        /// computed next, and Handler.Validate runs last, seeing the fresh calculated values.
        /// </summary>
        public void ValidateAndCalculate(PersistableObject document, BusinessObjectsServerBase BOS, StoreRequest sr)
        {
            InitHandler(document, BOS);
            Validate(BOS);
            if (mHasCalculatedDataItems)
            {
                EvaluateCalculatedDataItems(document, BOS);
            }
            
            if (Handler != null)
            {
                Handler.Validate(sr);
            }
        }

        public void Delete(PersistableObject document, BusinessObjectsServerBase BOS)
        {
            InitHandler(document, BOS);
            if (Handler != null)
            {
                Handler.Delete();
            }
        }

        /// <summary>
        /// Calls the parameterless handler method named by readOnlySource and converts its result
        /// with Convert.ToBoolean; returns false when no handler is attached.
        /// </summary>
        public bool EvaluateExtensionUIReadOnly(string readOnlySource)
        {
            if (Handler == null)
            {
                return false;
            }

            Type t = Handler.InnerHandler.GetType();
            System.Reflection.MethodInfo method = t.GetMethod(readOnlySource);
            return Convert.ToBoolean(method.Invoke(Handler.InnerHandler, null));
        }

        /// <summary>
        /// Attaches a handler at most once. Only when the document's extension definition has
        /// HasScript true is a handler looked up by the definition's name and bound to BOS and the
        /// document. Otherwise Handler stays null, and the handler steps in Store, Delete and
        /// ValidateAndCalculate are skipped.
        /// </summary>
        public void InitHandler(PersistableObject document, BusinessObjectsServerBase BOS)
        {
            if (Handler != null)
            {
                return;
            }
            DocumentExtensionDefinition def = document.ExtensionDefinition;
            if (def.HasScript == true)
            {
                Handler = BOS.MetaDataInfo.DocumentExtentionHandler(def.Name);
                Handler.SetBOS(BOS);
                Handler.SetDoc(document);
            }
        }
    }
}
