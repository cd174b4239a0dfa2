/*
 * Holds the shared behaviour of exchange records that a DataContractSerializer reads from and
 * writes to exchange XML. After deserialization, a hook replaces missing optional strings with ""
 * on the record and on each row of its data-contract lists. Before import, DoAttributeValidations
 * walks the public properties by reflection and reads their StringValidator, DateValidator and
 * NumberValidator attributes. It trims strings in place and throws ASException at the first broken
 * rule, and DoListRowValidation checks each list row the same way. ToXml writes the record through
 * the serializer an ExchangeProcessorBase has registered for its type, and AddExtensionValue edits
 * the record's Extension XML nodes.
 */
using System;
using System.IO;
using System.Xml;
using System.Collections;
using System.Reflection;
using System.Text;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;
using System.Linq;

namespace QuataVik.Core.Exchange
{
    /// <summary>
    /// Abstract root of every exchange record; it is visible to COM, while the members marked
    /// ComVisible(false) stay hidden from COM callers.
    /// </summary>
    [ComVisible(true)]
    [DataContractAttribute(Namespace = "http://www.quatavik.am/Accountant/6.0")]
    public abstract class ExchangeBase
    {
        /// <summary>
        /// The namespace of the exchange file's root element, the one the data contracts use.
        /// </summary>
        public const string NamespaceURI = "http://www.quatavik.am/Accountant/6.0";

        protected ExchangeBase()
        {
        }

        /// <summary>
        /// DataContractSerializer calls this private method after it fills an object, because of
        /// the [OnDeserialized] attribute. It changes a string only when it is still null and has
        /// exactly one StringValidator whose IsRequired is false; required strings stay null, so
        /// validation later reports them as empty. Lists are visited one level deep: row properties
        /// are filled, but lists inside rows are not.
        /// </summary>
        [OnDeserialized()]
        void OnDeserialized(StreamingContext context)
        {
            //աունմի չվալիդուպնայից խուսափելու համար պարապ, required=false տողերի նշանակվում է ''
            foreach (PropertyInfo p in this.GetType().GetProperties())
            {
                // Only properties declared exactly as string are filled; nullable value types and
                // other reference types keep whatever the serializer left.
                if (p.PropertyType == typeof(System.String))
                {
                    if (p.GetValue(this, null) == null)
                    {
                        object[] AT = p.GetCustomAttributes(typeof(StringValidatorAttribute), false);
                        if (AT.Length == 1)
                        {
                            // DoListRowValidation trims row strings without checking for null, so
                            // for rows this pass is what gives an absent optional cell a value to
                            // trim and measure.
                            if (((StringValidatorAttribute)AT[0]).IsRequired == false)
                            {
                                p.SetValue(this, "", null);
                            }
                        }
                    }
                }
                else if (IsSerialaizableListOF(p.PropertyType))
                {
                    // The list property itself may be absent from the XML and stay null, in which
                    // case there are no rows to fill.
                    IEnumerable L = (IEnumerable)p.GetValue(this, null);
                    if (L != null)
                    {
                        foreach (object row in L)
                        {
                            foreach (PropertyInfo rp in row.GetType().GetProperties())
                            {
                                if (rp.PropertyType == typeof(System.String))
                                {
                                    if (rp.GetValue(row, null) == null)
                                    {
                                        object[] AT = rp.GetCustomAttributes(typeof(StringValidatorAttribute), false);
                                        if (AT.Length == 1)
                                        {
                                            if (((StringValidatorAttribute)AT[0]).IsRequired == false)
                                            {
                                                rp.SetValue(row, "", null);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each record type turns itself into a business object through BOS here; the method is
        /// kept out of the COM interface.
        /// </summary>
        [ComVisible(false)]
        public abstract void Import(BusinessObjectsServerBase BOS, ImportMode mode);

        /// <summary>
        /// Builds the record's XML text in memory, with indentation and UTF-8 encoding. The writer
        /// is disposed before reading, so all buffered output reaches the stream.
        /// </summary>
        [ComVisible(false)]
        public string ToXml(ExchangeProcessorBase EP)
        {
            string xml = null;
            using (MemoryStream ms = new MemoryStream())
            {
                XmlWriterSettings s = new XmlWriterSettings();
                s.Encoding = Encoding.UTF8;
                // A namespace declaration already in scope is not written again on child elements.
                s.NamespaceHandling = NamespaceHandling.OmitDuplicates;
                s.Indent = true;

                using (XmlWriter wr = XmlWriter.Create(ms, s))
                {
                    // EP looks up the serializer by this record's type name and calls WriteObject
                    // on the result, so the type must be registered with EP.
                    EP.Serialize(this, wr);
                    wr.Flush();
                }
                // With Encoding.UTF8 the writer puts a byte order mark first; the StreamReader
                // detects it and leaves it out of the returned text.
                StreamReader sr = new StreamReader(ms);

                // After writing, the position is at the end of the stream, so without this rewind
                // ReadToEnd would return an empty string.
                ms.Seek(0, SeekOrigin.Begin);
                xml = sr.ReadToEnd();
            }
            return xml;
        }

        /// <summary>
        /// Checks every attributed property of the record and throws ASException, naming the
        /// property, at the first failure. Strings may be rewritten trimmed. Passing true skips
        /// only the required checks on the record's own properties; rows of its lists are always
        /// checked for required cells.
        /// </summary>
        protected virtual void DoAttributeValidations(bool IsNotCheckRequireds = false)
        {
            foreach (PropertyInfo p in this.GetType().GetProperties())
            {
                if (p.PropertyType == typeof(System.String))
                {
                    object[] AT = p.GetCustomAttributes(typeof(StringValidatorAttribute), false);
                    if (AT.Length == 1)
                    {
                        StringValidatorAttribute sa = (StringValidatorAttribute)AT[0];
                        string Value = (string)p.GetValue(this, null);
                        // A required string that is null, empty or only whitespace counts as
                        // missing.
                        if (!IsNotCheckRequireds && sa.IsRequired)
                        {
                            if (string.IsNullOrWhiteSpace(Value))
                            {
                                throw new ASException(String.Format(Resources.FieldIsEmpty, p.Name));
                            }
                        }
                        // A null optional string has nothing to trim or measure, so it is left as
                        // it is.
                        if (Value == null)
                        {
                            continue;
                        }
                        string NewValue = null;
                        // For example, with TrimMode.All the value "  AB1  " becomes "AB1", and
                        // the length limit is then applied to those 3 characters, not the original
                        // 7.
                        switch (sa.TrimMode)
                        {
                            case TrimMode.Left:
                                NewValue = Value.TrimStart();
                                break;
                            case TrimMode.Right:
                                NewValue = Value.TrimEnd();
                                break;
                            case TrimMode.All:
                                NewValue = Value.Trim();
                                break;
                            default:
                                NewValue = Value;
                                break;
                        }
                        if (NewValue != Value)
                        {
                            // The trimmed text is stored back on the object, so the record that is
                            // imported carries the cleaned value.
                            p.SetValue(this, NewValue, null); //ձևափոխում հենց օբյեկտի մեջ
                            Value = NewValue;
                        }
                        // A Length of zero or less means there is no length limit for the field.
                        if (sa.Length > 0)
                        {
                            if (Value.Length > sa.Length)
                            {
                                throw new ASException(string.Format(Resources.FieldLengthExceeded, p.Name, Value, sa.Length));
                            }
                        }

                    }
                }
                else if (p.PropertyType == typeof(DateTime) || p.PropertyType == typeof(DateTime?))
                {
                    object[] AT = p.GetCustomAttributes(typeof(DateValidatorAttribute), false);
                    if (AT.Length == 1)
                    {
                        DateValidatorAttribute sa = (DateValidatorAttribute)AT[0];
                        DateTime? Value = (DateTime?)p.GetValue(this, null);
                        if (Value != null)
                        {
                            if (!sa.AllowTime)
                            {
                                // Without AllowTime, only a value at exactly midnight passes; any
                                // hour, minute, second or tick after midnight makes Date differ
                                // from the value.
                                if (Value.Value.Date != Value.Value)
                                {
                                    throw new ASException(string.Format(Resources.FieldValueContainsTime, p.Name, Value.Value));
                                }
                            }
                        }
                    }
                }
                else if (p.PropertyType == typeof(decimal))
                {
                    object[] AT = p.GetCustomAttributes(typeof(NumberValidatorAttribute), false);
                    if (AT.Length == 1)
                    {
                        NumberValidatorAttribute na = (NumberValidatorAttribute)AT[0];
                        decimal Value = (decimal)p.GetValue(this, null);
                        if (!IsNotCheckRequireds && na.IsRequired)
                        {
                            // A decimal can't be null, so for a required number zero is treated as
                            // the missing value.
                            if (Value == 0)
                            {
                                throw new ASException(string.Format(Resources.FieldIsEmpty, p.Name));
                            }
                        }
                        if (!na.AllowNegative)
                        {
                            if (Value < 0)
                            {
                                throw new ASException(string.Format(Resources.FieldValueNegative, p.Name, Value));
                            }
                        }
                        // The format is built from the attribute's Length and Precision. The value
                        // must survive formatting unchanged and fit the length.
                        string format = DecimalExtension.GetNumberFormat(na.Length, na.Precision);

                        string xf = Value.ToString(format);
                        // Parse and ToString both use the current culture, so the round trip is
                        // consistent. If formatting rounds away digits, the parsed value differs
                        // and the field fails. For example, with Length 5 and a formatted text of
                        // 6 characters, a positive value fails but a negative one passes, because
                        // its leading minus sign gets one extra character.
                        if (decimal.Parse(xf) != Value
                            || (xf.Length > na.Length && Value >= 0)
                            || (xf.Length > na.Length+1 && Value < 0))
                        {
                            throw new ASException(string.Format(Resources.FieldValueNotMatchFormat, p.Name, Value, format));
                        }
                    }
                }
                else if (IsSerialaizableListOF(p.PropertyType))
                {
                    // Rows are numbered from 1 in the order the list enumerates them, and that
                    // number appears in the error message for the bad cell.
                    string ListName = p.Name;
                    int RowNumber = 0;
                    IEnumerable L = (IEnumerable)p.GetValue(this, null);
                    if (L != null)
                    {
                        foreach (object row in L)
                        {
                            RowNumber++;
                            DoListRowValidation(row, ListName, RowNumber);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same string, date and number rules to one list row. Its errors name the
        /// list, the 1-based row number and the cell property. Required cells are always checked
        /// here, whatever the caller's flag.
        /// </summary>
        private static void DoListRowValidation(object row, string ListName, int RowNumber)
        {
            foreach (PropertyInfo rp in row.GetType().GetProperties())
            {
                if (rp.PropertyType == typeof(System.String))
                {
                    object[] AT = rp.GetCustomAttributes(typeof(StringValidatorAttribute), false);
                    if (AT.Length == 1)
                    {
                        StringValidatorAttribute sa = (StringValidatorAttribute)AT[0];
                        string Value = (string)rp.GetValue(row, null);
                        if (sa.IsRequired)
                        {
                            if (string.IsNullOrWhiteSpace(Value))
                            {
                                throw new ASException(string.Format(Resources.TableCellValueIsEmpty, ListName, RowNumber, rp.Name));
                            }
                        }

                        string NewValue = null;
                        switch (sa.TrimMode)
                        {
                            case TrimMode.Left:
                                NewValue = Value.TrimStart();
                                break;
                            case TrimMode.Right:
                                NewValue = Value.TrimEnd();
                                break;
                            case TrimMode.All:
                                NewValue = Value.Trim();
                                break;
                            default:
                                NewValue = Value;
                                break;
                        }
                        if (NewValue != Value)
                        {
                            rp.SetValue(row, NewValue, null); //ձևափոխում հենց օբյեկտի մեջ
                            Value = NewValue;
                        }

                        // The trimmed length is compared with the attribute's Length as it stands.
                        if (Value.Length > sa.Length)
                        {
                            throw new ASException(string.Format(Resources.TableCellValueExceeded, ListName, RowNumber, rp.Name, Value, sa.Length));
                        }
                    }
                }
                else if (rp.PropertyType == typeof(DateTime) || rp.PropertyType == typeof(DateTime?))
                {
                    object[] AT = rp.GetCustomAttributes(typeof(DateValidatorAttribute), false);
                    if (AT.Length == 1)
                    {
                        DateValidatorAttribute sa = (DateValidatorAttribute)AT[0];
                        DateTime? Value = (DateTime?)rp.GetValue(row, null);
                        if (Value != null)
                        {
                            if (!sa.AllowTime)
                            {
                                if (Value.Value.Date != Value.Value)
                                {
                                    throw new ASException(string.Format(Resources.TableCellValueContainsTime, ListName, RowNumber, rp.Name, Value.Value));
                                }
                            }
                        }
                    }
                }
                else if (rp.PropertyType == typeof(decimal))
                {
                    object[] AT = rp.GetCustomAttributes(typeof(NumberValidatorAttribute), false);
                    if (AT.Length == 1)
                    {
                        NumberValidatorAttribute na = (NumberValidatorAttribute)AT[0];
                        decimal Value = (decimal)rp.GetValue(row, null);
                        if (na.IsRequired)
                        {
                            if (Value == 0)
                            {
                                throw new ASException(string.Format(Resources.TableCellValueIsEmpty, ListName, RowNumber, rp.Name));
                            }
                        }
                        if (!na.AllowNegative)
                        {
                            if (Value < 0)
                            {
                                throw new ASException(string.Format(Resources.TableCellValueNegative, ListName, RowNumber, rp.Name, Value));
                            }
                        }
                        string format = DecimalExtension.GetNumberFormat(na.Length, na.Precision);

                        string xf = Value.ToString(format);
                        // Same round-trip and length test as for the record's own decimals: the
                        // text may be one character longer when the value is negative.
                        if (decimal.Parse(xf) != Value
                            || (xf.Length > na.Length && Value >= 0)
                            || (xf.Length > na.Length + 1 && Value < 0))
                        {
                            throw new ASException(string.Format(Resources.TableCellValueNotMatchFormat, ListName, RowNumber, rp.Name, Value, format));
                        }

                    }
                }
            }

        }

        /// <summary>
        /// True for a generic type that implements the non-generic IEnumerable and whose first type
        /// argument carries DataContractAttribute directly, for example a List of a data-contract
        /// row class. Only such properties are treated as row lists by the fill and validation
        /// passes.
        /// </summary>
        private static bool IsSerialaizableListOF(Type xType)
        {
            return xType.IsGenericType &&
               xType.GetGenericArguments()[0].GetCustomAttributes(typeof(DataContractAttribute), false).Length == 1 &&
               xType.GetInterface(typeof(IEnumerable).Name) != null;
        }

        /// <summary>
        /// Sets the text of a named element in the record's Extension array, or appends a new
        /// element if none has that name.
        /// </summary>
        public void AddExtensionValue(string Name, string Value)
        {
            // The record type must declare a property named Extension of type XmlNode[]; otherwise
            // InvalidOperationException is thrown before any argument is checked.
            PropertyInfo extensinProp = this.GetType().GetProperty("Extension", typeof(XmlNode[]));
            if (extensinProp == null)
            {
                throw new InvalidOperationException(String.Format("The type \"{0}\"  dose not contains property named \"Extension\"", this.GetType().Name));
            }

            if (string.IsNullOrWhiteSpace(Name))
            {
                throw new InvalidOperationException("Name is empty");
            }
            // A blank value is ignored, so this method can't clear or remove an existing extension
            // element.
            if (string.IsNullOrWhiteSpace(Value))
            {
                return;
            }
            // The name is trimmed before matching, so " Note " finds or creates the element Note.
            Name = Name.Trim();

            XmlNode[] ExtensionArr = (XmlNode[])extensinProp.GetValue(this, null);
            if (ExtensionArr == null)
            {
                ExtensionArr = new XmlNode[0];
            }
            // Only elements are matched, on their Name, and the first match is overwritten and the
            // method returns, so a name appears at most once after additions made here.
            foreach (var node in ExtensionArr)
            {
                if (node is XmlElement && node.Name == Name)
                {
                    node.InnerText = Value;
                    return;
                }
            }

            XmlDocument doc = null;
            // New elements are created in the document that owns the existing nodes, so all nodes
            // in the array share one owner document; an empty array starts a new one.
            if (ExtensionArr.Count() > 0)
            {
                doc = ExtensionArr[0].OwnerDocument;
            }
            else
            {
                doc = new XmlDocument();
            }
            // The element goes into the same namespace as NamespaceURI, the one the data contracts
            // use.
            XmlElement newElem = doc.CreateElement(Name, "http://www.quatavik.am/Accountant/6.0");
            newElem.InnerText = Value;

            // Array.Resize copies into a new array one slot longer, for example 2 nodes become 3
            // with the new element at index 2. The property is then set again, because the new
            // array is a different object from the one the record held.
            Array.Resize(ref ExtensionArr, ExtensionArr.Count() + 1);
            ExtensionArr[ExtensionArr.Count() - 1] = newElem;
            extensinProp.SetValue(this, ExtensionArr, null);
        }
    }
}
