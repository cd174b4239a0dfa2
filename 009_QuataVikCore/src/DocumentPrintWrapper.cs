using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Collections;
using QuataVik.Core;
using QuataVik.Core.Directories;
using QuataVik.Core.MetaData;
using QuataVik.Core.PrintTemplatesSubstitution;


namespace QuataVik.Core
{
    /// <summary>
    /// Базовый класс обертки документа. Содержит ссылку на печатный шаблон и сам документ
    /// </summary>
    public abstract class DocumentPrintWrapper
    {
        /// <summary>
        /// Wrapped document; the wrapper's own public properties are what the reflection walk turns
        /// into substitutions.
        /// </summary>
        protected PersistableObject po;
        protected Dictionary<string, object> ValuesOfCalculatedFields;
        protected PrintTemplate mTemplate;

        public DocumentPrintWrapper(PersistableObject po, PrintTemplate template)
        {
            this.po = po;
            this.mTemplate = template;
        }

        /// <summary>
        /// Печатный шаблон
        /// </summary>
        public PrintTemplate Template { get { return this.mTemplate; } }

        /// <summary>
        /// Вычисляет все поля расчета шаблона. Заполняет значения полей данных расширения объекта
        /// и пустые значения печатных подстановок, после чего при наличии скрипта расширения
        /// передает ему заполнение печатных подстановок
        /// </summary>
        protected void CalculateFieldsValues(BusinessObjectsServerBase BOS)
        {
            // Without an extension the dictionary stays null, and GetCalculatedFieldValue would
            // then fail on it.
            if (!po.HasExtension)
                return;

            if (ValuesOfCalculatedFields == null)
                ValuesOfCalculatedFields = new Dictionary<string, object>();
            else
                ValuesOfCalculatedFields.Clear();
            MetaData.DocumentExtensionDefinition ext = po.ExtensionDefinition;
            // Data items are keyed by name first and substitutions second; a substitution sharing
            // a data item's name makes Add throw.
            foreach (DataItem table in ext.DataItems.Values)
                ValuesOfCalculatedFields.Add(table.Name, po[table.Name]);
            foreach (PrintSubstitution ps in ext.PrintSubstitutions.Values)
                ValuesOfCalculatedFields.Add(ps.Name, "");

            // Defaults must be in place before the script runs, since the script only overwrites
            // names that already exist.
            if (po.ExtensionDefinition.HasScript)
            {
                po.Extension.InitHandler(po, BOS);
                po.Extension.Handler.MakePrintSubstitutions(this);
            }
        }

        public void SetPrintSubstitutionValue(string Name, object Value)
        {
            // Only declared substitution names are accepted, so a script cannot add new keys.
            if (!po.ExtensionDefinition.PrintSubstitutions.ContainsKey(Name))
                throw new InvalidOperationException("Invalid print substitution " + Name);

            ValuesOfCalculatedFields[Name] = Value;
        }

        public object GetCalculatedFieldValue(string Name)
        {
            object val;
            if (ValuesOfCalculatedFields.TryGetValue(Name, out val))
                return val;
            
            throw new InvalidOperationException("Invalid calculated field " + Name);
        }

        /// <summary>
        /// Построение печатной подстановки на основании данных и шаблона документа
        /// </summary>
        public PrintTemplatesSubstitution.PrintTemplateSubstition GetPrintSubstitution()
        {
            PrintTemplatesSubstitution.PrintTemplateSubstition pts = new PrintTemplatesSubstitution.PrintTemplateSubstition();
            // Top-level properties get no prefix and no row (-1), so they become plain atomic
            // substitutions.
            DoRecursive(pts, GetType(), this, "", -1); // строим отчет на основании созданного объекта

            // Extension values are added after the reflection walk; each one requires
            // CalculateFieldsValues to have run first, or indexing fails.
            if (po.HasExtension)
            {
                MetaData.DocumentExtensionDefinition ext = po.ExtensionDefinition;
                PrintTemplatesSubstitution.AtomicSubstitutions asubs = pts.AtomicSubstitutions;
                foreach (DataItem di in ext.DataItems.Values)
                    asubs.Add(di.Name, di.Print(ValuesOfCalculatedFields[di.Name]));
                foreach (PrintSubstitution ps in ext.PrintSubstitutions.Values)
                    asubs.Add(ps.Name, Convert.ToString(ValuesOfCalculatedFields[ps.Name]));
            }

            return pts;
        }

        /// <summary>
        /// Построение печатной подстановки на основании данных и шаблона документа
        /// </summary>
        /// <param name="pts">Подстановка, которая должна быть заполнена</param>
        /// <param name="tType">Тип объекта</param>
        /// <param name="sourceDoc">Источник данных для документа</param>
        /// <param name="sTypePrephix">Префикс названия класса для обработки свойств вложенных объектов</param>
        /// <param name="RowNum">Номер строки таблицы для вложенных объектов</param>
        private void DoRecursive(PrintTemplatesSubstitution.PrintTemplateSubstition pts, Type tType, object sourceDoc, 
                                                                       string sTypePrephix, int RowNum)
        {
            Type t = sourceDoc.GetType();
            string sPrephix = null;
            foreach (PropertyInfo pi in t.GetProperties())
            {
                sPrephix = pi.Name;
                // Sealed types, which include string and all value types, are treated as single
                // values; this check runs before the IEnumerable one so that string is not treated
                // as a collection.
                if (pi.PropertyType.IsSealed)
                {
                    AddAtomicSubstitution(pts, sPrephix, pi.GetValue(sourceDoc, null), sTypePrephix, RowNum, pi.PropertyType);
                }
                else if (typeof(IEnumerable).IsAssignableFrom(pi.PropertyType))
                {
                    // The collection is wrapped by Cast, so its own generic argument (object for
                    // non-generic sources) is what the grid columns are read from below; a null
                    // collection is treated as empty.
                    IEnumerable ObjCollection = ((IEnumerable)pi.GetValue(sourceDoc, null) ?? new List<object>()).Cast<object>();
                    int num = 0;
                    if (!string.IsNullOrEmpty(sTypePrephix))
                        sPrephix = sTypePrephix + "." + sPrephix;
                    // Columns are defined only on the first occurrence of a grid name.
                    if (!pts.GridSubstitutions.Contains(sPrephix))
                    {
                        Type btt = ObjCollection.GetType().GetGenericArguments()[0];
                        pts.GridSubstitutions.Add(sPrephix);
                        PrintTemplatesSubstitution.PrintTemplateSubstitionGrid ptsg = pts.GridSubstitutions.Value(sPrephix);
                        foreach (PropertyInfo pib in btt.GetProperties())
                            ptsg.AddColumn(pib.Name, pib.Name);
                    }
                    // Each element fills row num of the grid named by the prefix, e.g. the third
                    // item goes to row 2 of "Lines".
                    foreach (object o in ObjCollection)
                    {
                        foreach (PropertyInfo pic in o.GetType().GetProperties())
                            AddAtomicSubstitution(pts, pic.Name, pic.GetValue(o, null), sPrephix, num, pic.PropertyType);
                        num++;
                    }
                }
                else if (pi.PropertyType.IsClass)
                {
                    // Nested objects extend the dotted prefix, e.g. "Client.Address".
                    if (!string.IsNullOrEmpty(sTypePrephix))
                        sPrephix = sTypePrephix + "." + sPrephix;
                    if (pi.GetValue(sourceDoc, null) != null)
                        DoRecursive(pts, pi.PropertyType, pi.GetValue(sourceDoc, null), sPrephix, -1);
                    else
                        AddAtomicSubstitution(pts, pi.Name, pi.GetValue(sourceDoc, null), sTypePrephix, RowNum, pi.PropertyType);
                }
            }
        }

        /// <summary>
        /// Заполняет печатную подстановку, если в ней есть данные, атомарными подстановками
        /// </summary>
        private void AddAtomicSubstitution(PrintTemplatesSubstitution.PrintTemplateSubstition pts, 
                                                             string sPrephix, object p2, string sTypePrephix, int RowNum, Type tType)
        {
            string stringValue;
            // RowNum -1 means an atomic value keyed by the full dotted path; otherwise the value
            // is a grid cell keyed by the bare property name.
            if (RowNum == -1)
            {
                PrintTemplatesSubstitution.AtomicSubstitutions asubs = pts.AtomicSubstitutions;
                if (!string.IsNullOrEmpty(sTypePrephix))
                    sTypePrephix = sTypePrephix + "." + sPrephix;
                else
                    sTypePrephix = sPrephix;
                stringValue = GetStringValue(p2, tType, sPrephix);
                asubs.Add(sTypePrephix, stringValue);
            }
            else
            {
                PrintTemplatesSubstitution.PrintTemplateSubstitionGrid ptsg = pts.GridSubstitutions.Value(sTypePrephix);
                // Creates the grid on demand when no column setup happened for this prefix.
                if (ptsg == null)
                {
                    pts.GridSubstitutions.Add(sTypePrephix);
                    ptsg = pts.GridSubstitutions.Value(sTypePrephix);
                }
                // Adds rows until index RowNum exists, e.g. RowNum 2 on an empty grid adds 3 rows.
                while ((ptsg.RowCount - 1) < RowNum) 
                    ptsg.AddRow();
                stringValue = GetStringValue(p2, tType, sPrephix);
                ptsg[RowNum, sPrephix] = stringValue;
            }
        }

        /// <summary>
        /// Вычисляет строковое значение для свойства, представленного объектом p2 типа tType.
        /// Значение tType и PropertyName (имя свойства) дается в явном виде, хотя значения
        /// этих параметров можно вычислить на основании свойств объекта p2.
        /// Результатом работы метода будет сроковая запись типового значения
        /// </summary>
        /// <param name="p2">Объект, значение которого мы хотим получить</param>
        /// <param name="tType">Тип объекта. Позволяет определить значение, которое должно быть получено</param>
        /// <param name="PropertyName">Имя свойства</param>
        protected virtual string GetStringValue(object p2, Type tType, string PropertyName)
        {
            // Null yields an empty string whatever the type.
            if (p2 == null)
                return "";
            if (tType == typeof(string))
                return p2.ToString();
            if (tType == typeof(DateTime))
                return Convert.ToDateTime(p2).FormatDDMMYY();
            if (tType == typeof(DateTime?))
            {
                DateTime? d = (DateTime?)p2;
                if (d.HasValue)
                    return d.Value.FormatDDMMYY();
                else
                    return "";
            }
            if (tType == typeof(decimal))
            {
                // Zero amounts print as empty rather than "0.00".
                if (Convert.ToDecimal(p2) == 0)
                    return "";
                // Decimals use two decimal places and integers none; both go through
                // CurrencyFormat with width 16.
                return Convert.ToDecimal(p2).CurrencyFormat(16, 2);
            }
            if (tType == typeof(int))
            {
                if (Convert.ToDecimal(p2) == 0)
                    return "";
                return Convert.ToDecimal(p2).CurrencyFormat(16, 0);
            }
            return p2.ToString();
        }
    }
}
