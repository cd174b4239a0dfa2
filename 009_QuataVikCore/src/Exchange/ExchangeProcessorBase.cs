/*
 * Maps element names to exchange record types and reads an exchange file into a list of records.
 * Subclasses call Register for each record type. Parse then walks an XML file whose root must be
 * Exchange and reads each child element through the serializer registered under its name. If the
 * type has an Attachments property, Parse gives those attachments the file's directory. The same
 * registry supplies the serializers that Serialize, and through it ExchangeBase.ToXml, use for
 * writing. ParseResult carries one parsed record with its position in the file and can turn an
 * attached exception into text.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Xml;
using System.IO;
using System.Runtime.Serialization;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using System.Collections.Specialized;
using System.Security.Principal;
using System.Security;

namespace QuataVik.Core.Exchange
{
    public abstract class ExchangeProcessorBase
    {
        /// <summary>
        /// Describes one registered record type: its caption and whether it has an Attachments
        /// array.
        /// </summary>
        public class ExchangeItemDesc
        {
            private DataContractSerializer _Serializer = null;
            public Type Type { get; set; }
            public string Caption { get; set; }
            public bool ContainsAttachments { get; set; }

            public ExchangeItemDesc(Type Type, string Caption)
            {
                this.Type = Type;
                this.Caption = Caption;

                // Attachments is detected once here, and Parse uses the flag to decide whether
                // each record read needs its attachments pointed at the base directory.
                PropertyInfo P = Type.GetProperty("Attachments", typeof(Attachment[]));
                ContainsAttachments = P != null;

            }

            public DataContractSerializer Serializer
            {
                get
                {
                    // The serializer is created on first use and then reused for every record of
                    // this type.
                    if (_Serializer == null)
                    {
                        _Serializer = new DataContractSerializer(Type);
                    }
                    return _Serializer;
                }
            }
            
        }

        /// <summary>
        /// Keyed by the short type name, which must equal the XML element name of the record in the
        /// exchange file.
        /// </summary>
        protected Dictionary<string, ExchangeItemDesc> RegistredTypes;
        
        public ExchangeProcessorBase()
        {
            RegistredTypes = new Dictionary<string, ExchangeItemDesc>();
            BaseDirectory = "";
        }

        protected void Register(Type t, string Caption)
        {
            // Dictionary.Add throws if another type with the same short name, even from another
            // namespace, is already registered.
            RegistredTypes.Add(t.Name, new ExchangeItemDesc(t, Caption));
        }

        /// <summary>
        /// Directory of the last parsed file that existed on disk; it starts empty and is copied
        /// into each Attachment read by Parse.
        /// </summary>
        public string BaseDirectory { get; set; }
        /// <summary>
        /// Reads the file as a small state machine. It starts before the root, moves into the
        /// Exchange element, and stops at its end tag. It throws ASException, with line and
        /// position, on a wrong root, an unregistered element, or any node other than an element,
        /// comment or closing Exchange tag. Text after the closing tag is not read.
        /// </summary>
        public List<ParseResult> Parse(string filename)
        {
            const int SECTION_INITIAL = 0;
            const int SECTION_PARENT = 1;
            const int SECTION_FINAL = 2;
            int Section = 0;
            List<ParseResult> Ret = new List<ParseResult>();
            // When the name isn't an existing file, BaseDirectory keeps its previous value.
            if (File.Exists(filename))
            {
                BaseDirectory = Path.GetDirectoryName(filename);
            }
            using (XmlTextReader reader = new XmlTextReader(filename))
            {
                // With no resolver, external entities and DTDs referenced by the file are not
                // fetched.
                reader.XmlResolver = null;
                // Whitespace nodes are dropped, so between records the reader stops only on
                // elements, comments and end tags, which the switch below handles.
                reader.WhitespaceHandling = WhitespaceHandling.None;
                reader.Read();

                while (reader.EOF == false && reader.ReadState != ReadState.Error && Section != SECTION_FINAL)
                {
                    switch (Section)
                    {
                        case SECTION_INITIAL:
                            // Nodes before the first element, such as the XML declaration or
                            // comments, are skipped; the first element decides whether the file is
                            // accepted.
                            if (reader.NodeType == XmlNodeType.Element)
                            {
                                if (reader.Name == "Exchange")
                                {
                                    Section = SECTION_PARENT;
                                }
                                else
                                {
                                    throw new ASException(string.Format(Resources.XMLRootElementMustBeExchange
                                        , reader.LineNumber
                                        , reader.LinePosition));
                                }
                            }
                            // Moves onto the first child of Exchange. For an empty <Exchange/>
                            // this reaches end of file, and the loop ends with an empty list.
                            reader.Read();
                            break;
                        case SECTION_PARENT:
                            switch (reader.NodeType)
                            {
                                case XmlNodeType.Element:
                                    ExchangeItemDesc ED;
                                    if (RegistredTypes.TryGetValue(reader.Name, out ED))
                                    {
                                        ParseResult pr = new ParseResult();
                                        pr.LineNumber = reader.LineNumber;
                                        pr.LinePosition = reader.LinePosition;
                                        pr.Caption = ED.Caption;
                                        // ReadObject reads the whole element and leaves the reader
                                        // on the node after it, so the loop continues without
                                        // another Read.
                                        pr.Item = (ExchangeBase)ED.Serializer.ReadObject(reader);
                                        Ret.Add(pr);
                                        // Records without attachments go straight to the next
                                        // node; the break below is reached only after attachments
                                        // were given the base directory.
                                        if (ED.ContainsAttachments == false) continue;
                                        //Համար %AttchFiles%
                                        SetBaseDirectoryForAttachments(pr.Item);
                                    }
                                    else
                                    {
                                        throw new ASException(String.Format(Resources.UnknownImportXMLElement
                                            , reader.LineNumber
                                            , reader.LinePosition
                                            , reader.Name));
                                    }
                                    break;
                                case XmlNodeType.Comment:
                                    reader.Read();
                                    break;
                                case XmlNodeType.EndElement:
                                    if (reader.Name == "Exchange")
                                    {
                                        Section = SECTION_FINAL;
                                    }
                                    else
                                    {
                                        throw new ASException(string.Format(Resources.UnexpectedXMLConstruction
                                            , reader.LineNumber
                                            , reader.LinePosition
                                            , reader.Name));
                                    };
                                    break;
                                default:
                                    throw new ASException(string.Format(Resources.UnexpectedXMLConstruction
                                        , reader.LineNumber
                                        , reader.LinePosition
                                        , reader.Name));
                            }
                            break;
                        // The loop condition stops before this state, so this branch does nothing.
                        case SECTION_FINAL:
                            break;
                    }
                }
            }
            return Ret;
        }

        /// <summary>
        /// Looks up the type by its short name; an unregistered type gives null.
        /// </summary>
        public DataContractSerializer GetSerializer(Type t)
        {
            ExchangeItemDesc ED;
            if (RegistredTypes.TryGetValue(t.Name, out ED))
            {
                return ED.Serializer;
            }

            return null;
        }
        public DataContractSerializer GetSerializer(ExchangeBase t)
        {
            // A null record gives a null serializer instead of an exception.
            if (t == null) return null;
            return GetSerializer(t.GetType());
        }

        /// <summary>
        /// The record's type must be registered, because the serializer from GetSerializer is used
        /// without a null check.
        /// </summary>
        public void Serialize(ExchangeBase Obj, XmlWriter writer)
        {
            DataContractSerializer serializer = GetSerializer(Obj);
            serializer.WriteObject(writer, Obj);
        }

        /// <summary>
        /// Եթե օբեկտը տվյալների փոխանակման, և ունի Attchments հատկությունը, սկզբնական թղթապանակը 
        /// նշանակում է Attachment օբյեկտների BaseDirectory հատկության համար
        /// </summary>
        /// <param name="obj"></param>
        public void SetBaseDirectoryForAttachments(ExchangeBase obj)
        {
            // Each attachment in the record's Attachments array gets the processor's current
            // BaseDirectory; a null array is skipped.
            PropertyInfo P = obj.GetType().GetProperty("Attachments", typeof(Attachment[]));
            if (P != null)
            {
                Attachment[] AtchArr = null;
                AtchArr = (Attachment[])P.GetValue(obj, null);
                if (AtchArr != null)
                {
                    foreach (Attachment A in AtchArr)
                    {
                        A.BaseDirectory = BaseDirectory;
                    }
                }
            }
        }
   
    }

    /// <summary>
    /// One record read by Parse, with the caption of its type and the line and position of its
    /// element.
    /// </summary>
    public class ParseResult
    {
        public Exception Exception;
        public ExchangeBase Item { get; set; }
        public string Caption { get; set; }
        public int LineNumber { get; set; }
        public int LinePosition { get; set; }

        /// <summary>
        /// Returns null when there is no exception. For an ASException it returns just the message,
        /// since those carry user-facing text. For any other exception it returns the Enterprise
        /// Library formatter's full report, headed by the message, machine name, local time and
        /// Windows account.
        /// </summary>
        public string ExceptionToString()
        {
            if(Exception == null) 
            {
                return null;
            }
            if (Exception is ASException)
            {
                return Exception.Message;
            }
            ExceptionFormatter ef = new ExceptionFormatter(new NameValueCollection
                                                    {
                                                        {"HEADER",Exception.Message},
                                                        {"MachineName:", "MachineName: " + GetMachineName()},
                                                        {"TimeStamp:", "TimeStamp: " + DateTime.Now.ToString()},
                                                        {"WindowsIdentity:", "WindowsIdentity: " +  GetWindowsIdentity()}
                                                    }, string.Empty);
            return ef.GetMessage(Exception);
        }


        /// <summary>
        /// Reading the machine name can throw SecurityException when permission is lacking; the
        /// report then shows "Permission Denied" instead of failing.
        /// </summary>
        private static string GetMachineName()
        {
            string result = null;
            try
            {
                result = Environment.MachineName;
            }
            catch (SecurityException)
            {
                result = "Permission Denied";
            }
            return result;
        }
        /// <summary>
        /// As with the machine name, a SecurityException while reading the current Windows identity
        /// becomes "Permission Denied" in the report.
        /// </summary>
        private static string GetWindowsIdentity()
        {
            string result = null;
            try
            {
                result = WindowsIdentity.GetCurrent().Name;
            }
            catch (SecurityException)
            {
                result = "Permission Denied";
            }
            return result;
        }
    }

}
