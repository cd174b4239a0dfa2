/*
 * Compiles C# scripts stored in the database (data views, document extensions, user reports and
 * user scripts) into one assembly, stores its bytes in the COMPILEDSCRIPTS table under an assembly
 * name and version, and later loads those bytes back to create handler objects from rebuilt type
 * names. A static dictionary shared by all instances holds one loaded assembly per
 * BOS.DatabaseName. Each handler lookup first calls LoadCompiledScripts, which reads the stored
 * bytes only when that database has no entry yet. CompileCSharpScripts can also put a freshly
 * compiled assembly straight into that dictionary, and CompileAndStoreExtensions compiles and then
 * stores. The lazily created metadata dictionaries are written by Export, together with string
 * resources, system trees and script proxy members, into one indented XML file.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml;
using QuataVik.b2b;
using DevExpress.XtraEditors.DXErrorProvider;
using Microsoft.CSharp;


namespace QuataVik.Core.MetaData
{
    /// <summary>
    /// Abstract base. Derived classes change what scripts compile against and what gets exported
    /// through the virtual members: ReferencedAssemblies, Namespaces, RootNamespace, GetValidator,
    /// CreateDataProvider and the metadata dictionary properties.
    /// </summary>
    public abstract class MetaDataInfo
    {
        /// <summary>
        /// Describes one data view group for export. DropDown becomes a DropDown="true" attribute
        /// only when it is set, and defaults to false.
        /// </summary>
        public class ViewMetaData
        {
            public string Name { get; set; }
            public string Caption { get; set; }
            public bool DropDown { get; set; }

            public ViewMetaData(string name, string caption, bool dropDown = false)
            {
                Name = name;
                Caption = caption;
                DropDown = dropDown;
            }
        }

        /// <summary>
        /// Keyed by document name and created empty on the first read of ExtendableDocuments.
        /// ExportDocumentsMetadata writes each entry.
        /// </summary>
        protected Dictionary<string, ExtendableDocumentMetaData> mExtendableDocuments;

        public class ExtendableDocumentMetaData
        {
            public string Name { get; set; }
            public string Caption { get; set; }
            public Type DocumentType { get; set; }
            public Type PrintType { get; set; }
        }
        /// <summary>
        /// Maps validator name to caption. It is exported only as Name and Caption attributes and
        /// plays no part in GetValidator here.
        /// </summary>
        protected Dictionary<string, string> mValidators;

        /// <summary>
        /// The compiled assembly and its debug symbols are stored as separate rows under these two
        /// names. Both rows carry the same version string from GetCurrentVersion.
        /// </summary>
        private const string CompiledScriptsAssemblyName = "CompiledScripts";
        private const string CompiledScriptsDebugName = "CompiledScriptsDebug";
        /// <summary>
        /// Static, so every MetaDataInfo instance shares it. The key is BOS.DatabaseName, and the
        /// value is null when no compiled assembly is stored, which makes the handler lookups
        /// return null or an empty list.
        /// </summary>
        private static Dictionary<string, Assembly> CompiledScripts = null;
        /// <summary>
        /// A key holding a null assembly still counts as loaded. A database without stored scripts
        /// is therefore queried once and not again until CompileCSharpScripts replaces the entry.
        /// </summary>
        private bool IsCompiledScriptsLoaded()
        {
            if (CompiledScripts == null)
                return false;
            return CompiledScripts.ContainsKey(BOS.DatabaseName);
        }

        private void LoadCompiledScripts()
        {
            if (IsCompiledScriptsLoaded())
                return;
            // The version comes from the server assembly. When that assembly's version changes,
            // rows stored under the old version no longer match and no assembly is loaded until
            // scripts are compiled and stored again.
            string version = GetCurrentVersion(BOS);
            byte[] buffer = LoadAssemblyRawData(BOS, CompiledScriptsAssemblyName, version);
            Assembly assembly = null;
            if (buffer != null)
            {
                // Symbols are looked for only when the assembly row exists. Loading with them lets
                // a debugger map the loaded scripts back to source.
                byte[] debugData = LoadAssemblyRawData(BOS, CompiledScriptsDebugName, version);
                if (debugData == null)
                    assembly = Assembly.Load(buffer);
                else
                    assembly = Assembly.Load(buffer, debugData);
            }
            if (CompiledScripts == null)
                CompiledScripts = new Dictionary<string, Assembly>();
            // Add is used because this line runs only when the database has no entry, so a
            // duplicate key cannot arise unless another caller adds one concurrently.
            CompiledScripts.Add(BOS.DatabaseName, assembly);
        }

        /// <summary>
        /// Each path is handed to the compiler as a reference. An override can call the base and
        /// append further assemblies that scripts need.
        /// </summary>
        protected virtual List<string> ReferencedAssemblies()
        {
            return new List<string>
            {
                typeof(object).Assembly.Location,
                typeof(ASException).Assembly.Location,
                typeof(QuataVik.b2b.b2bClient).Assembly.Location,
                typeof(ErrorInfo).Assembly.Location,
                typeof(SqlConnection).Assembly.Location,
                typeof(System.Xml.Serialization.XmlSerializer).Assembly.Location,
                typeof(XmlReader).Assembly.Location,
                typeof(IQueryable).Assembly.Location,
            };
        }

        /// <summary>
        /// Created empty on first access. Derived classes can fill it or override the property.
        /// </summary>
        public virtual Dictionary<string, ExtendableDocumentMetaData> ExtendableDocuments
        {
            get
            {
                if (mExtendableDocuments == null)
                    mExtendableDocuments = new Dictionary<string, ExtendableDocumentMetaData>();
                return mExtendableDocuments;
            }
        }

        public virtual Dictionary<string, string> Validators
        {
            get
            {
                if (mValidators == null)
                    mValidators = new Dictionary<string, string>();
                return mValidators;
            }
        }

        /// <summary>
        /// Code keeps the exact source text that was compiled, so line numbers in CompilerResults
        /// errors refer to it. LoadException is set only when load was requested and reading the
        /// compiled assembly threw.
        /// </summary>
        public class CSharpScriptsCompileResults
        {
            public string Code { get; set; }
            public CompilerResults CompilerResults { get; set; }
            public Exception LoadException { get; set; }
        }

        /// <summary>
        /// Wraps every stored script in a namespace under RootNamespace() and compiles them all
        /// into a single assembly on disk at outputAssembly. The namespace chosen for each kind of
        /// script is the one the handler lookups below rebuild. For example, a view in group
        /// "Sales" with class "Orders" becomes QuataVik.Temp.View.Sales.Orders. Because warnings
        /// are errors, one bad script fails the whole assembly.
        /// </summary>
        public CSharpScriptsCompileResults CompileCSharpScripts(bool load, string outputAssembly, bool includeDebugInfo = false)
        {
            var provider = new CSharpCodeProvider();
            var options = new CompilerParameters();
            // Scripts can use only types from these assemblies. A missing reference shows up as a
            // compile error, which fails the whole build.
            foreach (string r in ReferencedAssemblies())
            {
                options.ReferencedAssemblies.Add(r);
            }
            options.GenerateExecutable = false;
            options.OutputAssembly = outputAssembly;
            options.GenerateInMemory = false;
            options.TreatWarningsAsErrors = true;
            if (includeDebugInfo)
            {
                // The second argument keeps the temporary files, so the generated source stays
                // beside the symbols and a debugger can open it. Without debug info, the default
                // temporary file handling applies.
                options.TempFiles = new TempFileCollection(System.Environment.GetEnvironmentVariable("TEMP"), true);
                options.IncludeDebugInformation = includeDebugInfo;
            }
            var sb = new StringBuilder();
            // The using lines must come first because C# only accepts using directives before any
            // namespace declaration in a compilation unit.
            foreach (string ns in Namespaces())
            {
                sb.AppendLine("using " + ns + ";");
            }

            // Only scripted definitions are loaded. The group becomes a namespace segment, so the
            // script's class name must equal the name later passed to DataViewExtentionHandler.
            foreach (DataViewDefinition definition in DataViewDefinition.LoadFromDBScripted(BOS))
            {
                sb.AppendLine("namespace " + RootNamespace() + ".View." + definition.Group);
                sb.AppendLine("{");
                sb.AppendLine(definition.Script);
                sb.AppendLine("}");
            }

            // Document extension classes share one namespace, so two definitions declaring the
            // same class name collide at compile time.
            foreach (DocumentExtensionDefinition definition in DocumentExtensionDefinition.LoadFromDBScripted(BOS))
            {
                sb.AppendLine("namespace " + RootNamespace() + ".Document");
                sb.AppendLine("{");
                sb.AppendLine(definition.Script);
                sb.AppendLine("}");
            }

            foreach (UserReportDefinition definition in UserReportDefinition.LoadFromDBScripted(BOS))
            {
                sb.AppendLine("namespace " + RootNamespace() + ".UserReport");
                sb.AppendLine("{");
                sb.AppendLine(definition.Script);
                sb.AppendLine("}");
            }

            // User scripts sit directly under the root namespace, matching the key that
            // GetUserScriptType builds.
            foreach (UserScriptDefinition definition in UserScriptDefinition.LoadFromDBScripted(BOS))
            {
                sb.AppendLine("namespace " + RootNamespace());
                sb.AppendLine("{");
                sb.AppendLine(definition.Script);
                sb.AppendLine("}");
            }

            // All scripts are concatenated into one source string. An empty database still yields
            // a source with only using lines, which compiles to an assembly without script types.
            var compileResults = new CSharpScriptsCompileResults() { Code = sb.ToString() };
            compileResults.CompilerResults = provider.CompileAssemblyFromSource(options, compileResults.Code);
            // When there are errors nothing is loaded, and CompiledScripts keeps whatever assembly
            // it held before.
            if (compileResults.CompilerResults.Errors.Count == 0)
            {
                if (load)
                {
                    Assembly compiledAssembly = null;
                    try
                    {
                        // GenerateInMemory is false, so reading this property loads the output
                        // file from disk. A failure is kept in LoadException instead of
                        // propagating to the caller.
                        compiledAssembly = compileResults.CompilerResults.CompiledAssembly;
                    }
                    catch (Exception ex)
                    {
                        compileResults.LoadException = ex;
                    }
                    if (compiledAssembly != null)
                    {
                        if (CompiledScripts == null)
                            CompiledScripts = new Dictionary<string, Assembly>();
                        // The indexer is used rather than Add so that it replaces whatever
                        // LoadCompiledScripts cached for this database, including a null entry.
                        CompiledScripts[BOS.DatabaseName] = compiledAssembly;
                    }
                }
            }
            return compileResults;
        }

        public IDataProviderExtentionHandler DataViewExtentionHandler(string group, string name)
        {
            LoadCompiledScripts();
            // After LoadCompiledScripts returns normally the current database always has an entry,
            // so this indexer does not miss.
            Assembly assembly = CompiledScripts[BOS.DatabaseName];
            if (assembly == null)
                return null;
            // With group "Sales" and name "Orders" this becomes RootNamespace() +
            // ".View.Sales.Orders". GetType with true throws when no such type exists, instead of
            // returning null.
            string key = RootNamespace() + ".View." + group + "." + name;
            // Each call creates a new instance, which requires a public parameterless constructor.
            return (IDataProviderExtentionHandler)Activator.CreateInstance(assembly.GetType(key, true));
        }

        /// <summary>
        /// A per-instance cache from group to handler type. It also stores null for groups without
        /// a handler, so the type search runs only once per group on this instance.
        /// </summary>
        private Dictionary<string, Type> mDataViewSettingsHandlerGroups;

        public IDataViewSettingsHandler DataViewSettingsHandler(string group)
        {
            LoadCompiledScripts();
            Type type;
            if (mDataViewSettingsHandlerGroups == null || !mDataViewSettingsHandlerGroups.TryGetValue(group, out type))
            {
                // The result is cached even when it is null, so a group that has no handler is not
                // searched again.
                type = GetDataViewSettingsHandlerType(group);
                if (mDataViewSettingsHandlerGroups == null)
                    mDataViewSettingsHandlerGroups = new Dictionary<string, Type>();
                mDataViewSettingsHandlerGroups.Add(group, type);
            }
            if (type == null)
                return null;
            // Only the type is cached. Each call returns a new handler object.
            return (IDataViewSettingsHandler)Activator.CreateInstance(type);
        }

        /// <summary>
        /// First looks for a type named after the group inside the group's namespace, e.g.
        /// QuataVik.Temp.View.Sales.Sales. If there is no such type, or it does not implement
        /// IDataViewSettingsHandler, it falls back to the first type marked with
        /// DataViewSettingsAttribute for that group. That fallback type is not checked against the
        /// interface, so the cast in DataViewSettingsHandler can fail.
        /// </summary>
        private Type GetDataViewSettingsHandlerType(string group)
        {
            // DataViewSettingsHandler has already ensured the entry exists. A null assembly means
            // nothing is stored for this database.
            Assembly assembly = CompiledScripts[BOS.DatabaseName];
            if (assembly == null)
                return null;
            string fullName = RootNamespace() + ".View." + group + "." + group;

            Type type = assembly.GetType(fullName, false);
            if (type == null || !typeof(IDataViewSettingsHandler).IsAssignableFrom(type))
            {
                bool found = false;
                // GetTypes walks every type in the assembly. When several types carry the
                // attribute for the same group, the first one in this order wins.
                foreach (Type t in assembly.GetTypes())
                {
                    if (!t.IsDefined(typeof(DataViewSettingsAttribute), false))
                        continue;
                    // IsDefined has confirmed at least one such attribute exists, so index 0 is
                    // present. Inheritance is not considered in either call.
                    var a = (DataViewSettingsAttribute)t.GetCustomAttributes(typeof(DataViewSettingsAttribute), false)[0];
                    if (a.Group == group)
                    {
                        found = true;
                        type = t;
                        break;
                    }
                }
                if (!found)
                    return null;
            }
            return type;
        }

        public IDocumentExtentionHandler DocumentExtentionHandler(string name)
        {
            LoadCompiledScripts();
            Assembly assembly = CompiledScripts[BOS.DatabaseName];
            if (assembly == null)
                return null;
            // Here name is the class name directly under the Document namespace. GetType with true
            // throws TypeLoadException when the class is missing.
            string key = RootNamespace() + ".Document." + name;
            return (IDocumentExtentionHandler)Activator.CreateInstance(assembly.GetType(key, true));
        }

        public IUserReportHandler UserReportHandler(string name)
        {
            LoadCompiledScripts();
            Assembly assembly = CompiledScripts[BOS.DatabaseName];
            if (assembly == null)
                return null;
            string key = RootNamespace() + ".UserReport." + name;
            // The lookup works like DocumentExtentionHandler, but under the UserReport namespace
            // that CompileCSharpScripts uses for user reports.
            return (IUserReportHandler)Activator.CreateInstance(assembly.GetType(key, true));
        }

        /// <summary>
        /// throwOnError is passed through to the type lookup. The found type needs a public
        /// parameterless constructor for Activator.CreateInstance to succeed.
        /// </summary>
        public object CreateUserScriptObject(string name, bool throwOnError)
        {
            Type type = GetUserScriptType(name, throwOnError);
            return Activator.CreateInstance(type);
        }

        public Type GetUserScriptType(string name, bool throwOnError)
        {
            LoadCompiledScripts();
            Assembly assembly = CompiledScripts[BOS.DatabaseName];
            if (assembly == null)
                return null;
            // For example, name "Helpers.Tax" gives RootNamespace() + ".Helpers.Tax", so a
            // namespace declared inside a user script becomes part of the name the caller must
            // pass.
            string key = RootNamespace() + "." + name;
            return assembly.GetType(key, throwOnError);
        }

        /// <summary>
        /// IsSubclassOf matches only classes derived from baseType. It does not match baseType
        /// itself or implementers when baseType is an interface. The result is an empty list when
        /// nothing is stored.
        /// </summary>
        public List<Type> GetSubClasses(Type baseType)
        {
            LoadCompiledScripts();
            var result = new List<Type>();
            Assembly assembly = CompiledScripts[BOS.DatabaseName];
            if (assembly == null)
                return result;
            foreach (Type type in assembly.GetTypes())
            {
                if (type.IsSubclassOf(baseType))
                    result.Add(type);
            }
            return result;
        }

        /// <summary>
        /// Unlike GetSubClasses, IsAssignableFrom also matches implementers of an interface, and
        /// aType itself when it is declared in the compiled assembly.
        /// </summary>
        public List<Type> GetAssignableClasses(Type aType)
        {
            LoadCompiledScripts();
            var result = new List<Type>();
            Assembly assembly = CompiledScripts[BOS.DatabaseName];
            if (assembly == null)
                return result;
            foreach (Type type in assembly.GetTypes())
            {
                if (aType.IsAssignableFrom(type))
                    result.Add(type);
            }
            return result;
        }

        /// <summary>
        /// Each entry becomes a using line at the top of the generated source, so scripts can use
        /// these names without qualifying them.
        /// </summary>
        protected virtual List<string> Namespaces()
        {
            return new List<string>
            {
                "System",
                "System.Collections",
                "System.Collections.Generic",
                "System.Collections.ObjectModel",
                "QuataVik.Core",
            };
        }

        /// <summary>
        /// Both the compile step and every lookup call this method, so an override moves the
        /// generated namespaces and the keys together.
        /// </summary>
        protected virtual string RootNamespace()
        {
            return "QuataVik.Temp";
        }

        /// <summary>
        /// Keyed by the name that is passed to the view exporter delegate. The ViewMetaData.Name
        /// written to XML is a separate value.
        /// </summary>
        protected Dictionary<string, ViewMetaData> mDataViewGroups;
        public virtual Dictionary<string, ViewMetaData> DataViewGroups
        {
            get
            {
                if (mDataViewGroups == null)
                    mDataViewGroups = new Dictionary<string, ViewMetaData>();
                return mDataViewGroups;
            }
        }

        /// <summary>
        /// Maps provider name to caption. Every key must be accepted by CreateDataProvider, because
        /// Export creates an instance for each one.
        /// </summary>
        protected Dictionary<string, string> mDataProviders;
        public virtual Dictionary<string, string> DataProviders
        {
            get
            {
                if (mDataProviders == null)
                    mDataProviders = new Dictionary<string, string>();
                return mDataProviders;
            }
        }

        private Dictionary<string, DocumentExtensionDefinition> mDocumentExtensionDefinitions;
        /// <summary>
        /// Caches whatever LoadFromDB returns for each name, including a null result. Later calls
        /// with the same name do not query the database again on this instance.
        /// </summary>
        public DocumentExtensionDefinition GetDocumentExtensionDefinition(string name)
        {
            if (mDocumentExtensionDefinitions == null)
                mDocumentExtensionDefinitions = new Dictionary<string, DocumentExtensionDefinition>();
            if (!mDocumentExtensionDefinitions.ContainsKey(name))
            {
                DocumentExtensionDefinition definition = DocumentExtensionDefinition.LoadFromDB(name, BOS);
                mDocumentExtensionDefinitions.Add(name, definition);
            }
            return mDocumentExtensionDefinitions[name];
        }

        /// <summary>
        /// Supplies the database connection, and DatabaseName serves as the key into
        /// CompiledScripts.
        /// </summary>
        protected BusinessObjectsServerBase BOS;
        public MetaDataInfo(BusinessObjectsServerBase bos)
        {
            BOS = bos;
        }

        /// <summary>
        /// The base class returns null for every name. Derived classes override this to supply
        /// validators.
        /// </summary>
        public virtual IValidate GetValidator(string name)
        {
            return null;
        }

        /// <summary>
        /// The base class knows no providers. ExportDataProvidersMetadata therefore reaches this
        /// throw unless a derived class handles every name listed in DataProviders.
        /// </summary>
        public virtual IDataProvider CreateDataProvider(string name)
        {
            throw new InvalidOperationException("Invalid data provider '" + name + "'");
        }

        public static void StoreAssemblyRawData(BusinessObjectsServerBase bos, string assemblyName, string version, byte[] rawData)
        {
            using (var cmd = new SqlCommand())
            {
                // The connection comes from BOS and is not opened or disposed here.
                // ExecuteNonQuery needs an open connection, so that is left to BOS.
                cmd.Connection = bos.Connection();
                // The delete and insert run in one batch, which keeps at most one row for each
                // pair of assembly name and version.
                cmd.CommandText = " if exists(select * from COMPILEDSCRIPTS      where fASSEMBLYNAME = @AssemblyName and fVERSION = @Version)      delete from COMPILEDSCRIPTS      where fASSEMBLYNAME = @AssemblyName and fVERSION = @Version" +
                                    "  insert into COMPILEDSCRIPTS(fASSEMBLYNAME, fVERSION, fSCRIPT)" +
                                    "                      values(@AssemblyName, @Version, @Script)";
                cmd.Parameters.Add("@AssemblyName", System.Data.SqlDbType.NVarChar, 50).Value = assemblyName;
                cmd.Parameters.Add("@Version", System.Data.SqlDbType.NVarChar, 20).Value = version;
                // rawData must not be null, because its Length sizes the parameter.
                cmd.Parameters.Add("@Script", System.Data.SqlDbType.VarBinary, rawData.Length).Value = rawData;
                cmd.ExecuteNonQuery();
            }
        }

        public static void DeleteAssemblyRawData(BusinessObjectsServerBase bos, string assemblyName, string version)
        {
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = bos.Connection();
                cmd.CommandText = "delete from COMPILEDSCRIPTS      where fASSEMBLYNAME = @AssemblyName and fVERSION = @Version ";
                cmd.Parameters.Add("@AssemblyName", System.Data.SqlDbType.NVarChar, 50).Value = assemblyName;
                cmd.Parameters.Add("@Version", System.Data.SqlDbType.NVarChar, 20).Value = version;
                cmd.ExecuteNonQuery();
            }
        }

        public static void StoreAssemblyRawData(BusinessObjectsServerBase bos, byte[] rawData, byte[] debugData)
        {
            // Both rows are stored under the same current version, the one that
            // LoadCompiledScripts later asks for.
            string version = GetCurrentVersion(bos);
            StoreAssemblyRawData(bos, CompiledScriptsAssemblyName, version, rawData);
            // Passing null debug data deletes any stored symbols for this version, so a new
            // assembly is never loaded together with symbols from an older build.
            if (debugData == null)
                DeleteAssemblyRawData(bos, CompiledScriptsDebugName, version);
            else
                StoreAssemblyRawData(bos, CompiledScriptsDebugName, version, debugData);
        }

        public static string GetCurrentVersion(BusinessObjectsServerBase bos)
        {
            return bos.GetType().Assembly.GetName().Version.ToString();
        }

        public static byte[] LoadAssemblyRawData(BusinessObjectsServerBase bos, string assemblyName, string version)
        {
            byte[] result = null;
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = bos.Connection();
                // DATALENGTH returns the byte count first, so the buffer can be sized before the
                // blob is read. SequentialAccess requires columns to be read in order, which is
                // why Size comes before fSCRIPT.
                cmd.CommandText = " select cast(DATALENGTH(fSCRIPT) as int) as Size, fSCRIPT" +
                                    "  from COMPILEDSCRIPTS" +
                                    "  where fASSEMBLYNAME = @AssemblyName and fVERSION = @Version ";
                cmd.Parameters.Add("@AssemblyName", System.Data.SqlDbType.NVarChar, 50).Value = assemblyName;
                cmd.Parameters.Add("@Version", System.Data.SqlDbType.NVarChar, 20).Value = version;
                using (SqlDataReader reader = cmd.ExecuteReader(System.Data.CommandBehavior.SequentialAccess))
                {
                    // When no row matches, result stays null, and LoadCompiledScripts treats that
                    // as "nothing stored".
                    if (reader.Read())
                    {
                        int size = reader.GetInt32(0);
                        // A zero-length script returns null, the same as a missing row.
                        if (size > 0)
                        {
                            result = new byte[size];
                            reader.GetBytes(1, 0, result, 0, size);
                        }
                    }
                }
            }
            return result;
        }

        public bool CompileAndStoreExtensions()
        {
            // Passing true loads the new assembly into CompiledScripts for this database before
            // storing it. Returns false on compile errors or a load failure and leaves the stored
            // rows unchanged.
            CSharpScriptsCompileResults results = CompileCSharpScripts(true, SettingsHelper.GetTempFileName(".dll"));
            if (results.CompilerResults.Errors.Count == 0 && results.LoadException == null)
            {
                // PathToAssembly is the temporary .dll path passed as outputAssembly, so the
                // stored bytes are exactly the file that was just compiled.
                byte[] buffer = File.ReadAllBytes(results.CompilerResults.PathToAssembly);
                // No debug data is passed, so any stored symbols for the current version are
                // deleted.
                MetaDataInfo.StoreAssemblyRawData(BOS, buffer, null);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Lets the caller write view-specific child content inside each DataView element. It
        /// receives the DataViewGroups key.
        /// </summary>
        public delegate void ViewMetadataExportDelegate(XmlWriter writer, string name);

        public void Export(string fileName, UserAccessManagerBase userAccessManager, ViewMetadataExportDelegate viewMetadataExporter)
        {
            var settings = new XmlWriterSettings() { Indent = true };
            // The using block closes the writer even when an export step throws, but a partial
            // file may remain.
            using (XmlWriter writer = XmlWriter.Create(fileName, settings))
            {
                writer.WriteStartDocument();
                writer.WriteStartElement("Metadata");
                // String resources are exported first because the map they return, from translated
                // text to resource name, is passed to userAccessManager further down.
                var stringResourceResults = ExportStringResourcesMetadata(writer);
                ExportSystemTreesMetadata(writer);
                ExportDataProvidersMetadata(writer);
                ExportDataViewsMetadata(writer, viewMetadataExporter);
                ExportDocumentsMetadata(writer);
                ExportValidatorsMetadata(writer);
                userAccessManager.ExportAPWsMetadata(writer, stringResourceResults);
                ExportScriptProxyMembers(writer);
                writer.WriteEndElement();
                writer.WriteEndDocument();
            }
        }

        private void ExportScriptProxyMembers(XmlWriter writer)
        {
            writer.WriteStartElement("ScriptProxyMembers");
            // Help text is read from the XML documentation files that sit beside the proxy's
            // assembly and beside ScriptProxyBase's assembly. It is matched to the members by the
            // text after the type name.
            Type type = BOS.ScriptProxy.GetType();
            Dictionary<string, XmlElement> helpItems = new Dictionary<string, XmlElement>();
            string location = type.Assembly.Location;
            // For the Georgia localization of the Accountant or Trade system, the documentation is
            // looked up under the name without "GE.". For example, a path ending in
            // AccountantGE.dll leads to Accountant.xml.
            if (SettingsHelper.Localization == Localizations.Georgia)
            {
                if (SettingsHelper.SystemType == SystemTypes.Accountant || SettingsHelper.SystemType == SystemTypes.Trade)
                {
                    if (SettingsHelper.SystemType == SystemTypes.Accountant)
                        location = location.Replace("AccountantGE.", "Accountant.");
                    else if (SettingsHelper.SystemType == SystemTypes.Trade)
                        location = location.Replace("TradeGE.", "Trade.");
                }
            }
            string documentation = location.Replace(".dll", ".xml");
            XmlDocument document = new XmlDocument();
            // Unlike the base type's file below, this documentation file is loaded without an
            // existence check, so it must be deployed beside the assembly.
            document.Load(documentation);
            foreach (XmlNode node in document.DocumentElement.ChildNodes)
            {
                if (node.Name == "members")
                {
                    foreach (XmlElement memberNode in node.ChildNodes)
                    {
                        // Substring(2) drops a member-ID prefix such as "M:" or "P:", leaving for
                        // example "Ns.Proxy.Foo(System.String)". The text after "Ns.Proxy." then
                        // becomes the key.
                        string name = memberNode.GetAttribute("name").Substring(2);
                        if (name.StartsWith(type.FullName + "."))
                        {
                            string memberName = name.Substring(type.FullName.Length + 1);
                            // Keys must be unique across both documentation files, because Add
                            // throws on a repeated key.
                            helpItems.Add(memberName, memberNode);
                        }
                    }
                }
            }

            Type proxyBaseType = typeof(ScriptProxyBase);
            location = proxyBaseType.Assembly.Location;
            documentation = location.Replace(".dll", ".xml");
            // The base type's documentation is optional. When it is absent, only the proxy type's
            // own help is available.
            if (System.IO.File.Exists(documentation))
            {
                document.Load(documentation);
                foreach (XmlNode node in document.DocumentElement.ChildNodes)
                {
                    if (node.Name == "members")
                    {
                        foreach (XmlElement memberNode in node.ChildNodes)
                        {
                            string name = memberNode.GetAttribute("name").Substring(2);
                            if (name.StartsWith(proxyBaseType.FullName + "."))
                            {
                                string memberName = name.Substring(proxyBaseType.FullName.Length + 1);
                                helpItems.Add(memberName, memberNode);
                            }
                        }
                    }
                }
            }

            foreach (MethodInfo method in type.GetMethods())
            {
                // Skips members inherited from object, three proxy methods by name, and property
                // getters, because the property loop below writes the properties.
                if (method.Name == "ToString" ||
                    method.Name == "GetHashCode" ||
                    method.Name == "Equals" ||
                    method.Name == "GetType" ||
                    method.Name == "SetUserReport" ||
                    method.Name == "SetDoc" ||
                    method.Name == "DebugPrint" ||
                    method.Name.StartsWith("get_"))
                    continue;
                writer.WriteStartElement("ScriptProxyMember");
                writer.WriteAttributeString("Name", method.Name);
                ParameterInfo[] parameters = method.GetParameters();
                // The caption mirrors documentation member IDs so it can be looked up in
                // helpItems. For example, Foo(int, string) gives
                // "Foo(System.Int32,System.String)", and a parameterless method gives just "Foo".
                string caption = method.Name;
                if (parameters.Count() > 0)
                {
                    bool first = true;
                    foreach (var p in parameters)
                    {
                        if (first)
                        {
                            caption += "(" + p.ParameterType.FullName;
                            first = false;
                        }
                        else
                            caption += "," + p.ParameterType.FullName;
                    }
                    caption += ")";
                }
                writer.WriteAttributeString("Caption", caption);
                // The ReturnType attribute is omitted for void methods.
                if (method.ReturnType != typeof(void))
                    writer.WriteAttributeString("ReturnType", method.ReturnType.FullName);
                if (parameters.Count() > 0)
                {
                    writer.WriteStartElement("Parameters");
                    foreach (ParameterInfo p in parameters)
                    {
                        writer.WriteStartElement("Parameter");
                        writer.WriteAttributeString("Name", p.Name);
                        writer.WriteAttributeString("Type", p.ParameterType.FullName);
                        writer.WriteEndElement();
                    }
                    writer.WriteEndElement();
                }
                XmlElement helpItem;
                if (helpItems.TryGetValue(caption, out helpItem))
                {
                    writer.WriteStartElement("Help");
                    // WriteRaw copies the documentation's inner markup as is, without escaping, so
                    // its tags appear unchanged in the Help element.
                    writer.WriteRaw(helpItem.InnerXml);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }

            // Properties are matched to help by their bare name, because property member IDs carry
            // no parameter list.
            foreach (PropertyInfo propertyInfo in type.GetProperties())
            {
                writer.WriteStartElement("ScriptProxyMember");
                writer.WriteAttributeString("Name", propertyInfo.Name);
                writer.WriteAttributeString("Caption", propertyInfo.Name);
                writer.WriteAttributeString("ReturnType", propertyInfo.PropertyType.FullName);
                XmlElement helpItem;
                if (helpItems.TryGetValue(propertyInfo.Name, out helpItem))
                {
                    writer.WriteStartElement("Help");
                    writer.WriteRaw(helpItem.InnerXml);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }


            writer.WriteEndElement();
        }

        private void ExportValidatorsMetadata(XmlWriter writer)
        {
            // Writes one Validator element per entry, with the name and caption taken directly
            // from the dictionary.
            writer.WriteStartElement("Validators");
            foreach (var item in Validators)
            {
                writer.WriteStartElement("Validator");
                writer.WriteAttributeString("Name", item.Key);
                writer.WriteAttributeString("Caption", item.Value);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }
        private void ExportDataProvidersMetadata(XmlWriter writer)
        {
            writer.WriteStartElement("DataProviders");
            foreach (var item in DataProviders)
            {
                writer.WriteStartElement("DataProvider");
                writer.WriteAttributeString("Name", item.Key);
                writer.WriteAttributeString("Caption", item.Value);
                // A provider instance is created only to read its row type, columns and parameters
                // for export.
                var instance = CreateDataProvider(item.Key);
                writer.WriteAttributeString("Type", instance.RowType.FullName);
                writer.WriteStartElement("Columns");
                foreach (var c in instance.Columns.List())
                {
                    writer.WriteStartElement("Column");
                    writer.WriteAttributeString("Name", c.Name);
                    writer.WriteAttributeString("Caption", c.Caption);
                    // Source is written only when it differs from Name, and Format only when it is
                    // not blank, so the defaults leave no attribute.
                    if (c.Source != c.Name)
                        writer.WriteAttributeString("Source", c.Source);
                    if (!string.IsNullOrWhiteSpace(c.Format))
                        writer.WriteAttributeString("Format", c.Format);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
                writer.WriteStartElement("Parameters");
                foreach (var p in instance.ParametersInfo)
                {
                    writer.WriteStartElement("Parameter");
                    writer.WriteAttributeString("Name", p.Key);
                    // Each parameter's type is taken from the PropertyType of the ParametersInfo
                    // value.
                    writer.WriteAttributeString("Type", p.Value.PropertyType.FullName);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private static bool IsNullable(Type type)
        {
            return type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>);
        }

        private void ExportSystemTreesMetadata(XmlWriter writer)
        {
            writer.WriteStartElement("SystemTrees");
            // Execute is given null as its argument and returns all tree definitions. The loop
            // below then keeps only the system trees.
            var trees = new TreeDefinitionsDataProvider(BOS).Execute(null);
            foreach (var tree in trees)
            {
                // Whether a tree is exported is decided by BOS.GetTree. The definition's own
                // System flag is only written as an attribute further down.
                if (!BOS.GetTree(tree.Name).System)
                    continue;
                writer.WriteStartElement("Tree");
                writer.WriteAttributeString("Name", tree.Name);
                // A caption id takes precedence over literal caption text. Node captions follow
                // the same rule. The code caption is left out when both of its values are blank.
                if (!string.IsNullOrWhiteSpace(tree.CaptionId))
                    writer.WriteAttributeString("CaptionId", tree.CaptionId);
                else
                    writer.WriteAttributeString("Caption", tree.Caption);
                if (!string.IsNullOrWhiteSpace(tree.NodeCaptionId))
                    writer.WriteAttributeString("NodeCaptionId", tree.NodeCaptionId);
                else
                    writer.WriteAttributeString("NodeCaption", tree.NodeCaption);
                writer.WriteAttributeString("CodeLen", tree.CodeLen.ToString());
                if (!string.IsNullOrWhiteSpace(tree.CodeCaptionId))
                    writer.WriteAttributeString("CodeCaptionId", tree.CodeCaptionId);
                else if (!string.IsNullOrWhiteSpace(tree.CodeCaption))
                    writer.WriteAttributeString("CodeCaption", tree.CodeCaption);
                // Boolean flags are written only when true, so a missing attribute means false.
                if (tree.Multilevel)
                    writer.WriteAttributeString("Multilevel", "true");
                if (tree.PrefixBased)
                    writer.WriteAttributeString("PrefixBased", "true");
                // CaptionLen is written only when it is positive and not 50, so both 0 and 50
                // leave the attribute out.
                if (tree.CaptionLen > 0 && tree.CaptionLen != 50)
                    writer.WriteAttributeString("CaptionLen", tree.CaptionLen.ToString());
                if (tree.DocumentBased)
                    writer.WriteAttributeString("DocumentBased", "true");
                if (tree.System)
                    writer.WriteAttributeString("System", "true");
                if (tree.IsLogAvailable)
                    writer.WriteAttributeString("IsLogAvailable", "true");
                if (tree.IsClosedAvailable)
                    writer.WriteAttributeString("IsClosedAvailable", "true");
                if (tree.AttachmentsTypes != AttachType.None)
                    writer.WriteAttributeString("AttachmentsTypes", tree.AttachmentsTypes.ToString().Replace(",", ""));
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private void ExportDocumentsMetadata(XmlWriter writer)
        {
            writer.WriteStartElement("ExtendableDocuments");
            foreach (var item in ExtendableDocuments)
            {
                writer.WriteStartElement("ExtendableDocument");
                writer.WriteAttributeString("Name", item.Key);
                writer.WriteAttributeString("Caption", item.Value.Caption);
                // Every entry must have DocumentType set, because its FullName is read without a
                // check. PrintType is optional.
                writer.WriteAttributeString("DocumentType", item.Value.DocumentType.FullName);
                if (item.Value.PrintType != null)
                    writer.WriteAttributeString("PrintType", item.Value.PrintType.FullName);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private void ExportDataViewsMetadata(XmlWriter writer, ViewMetadataExportDelegate ViewMetadataExporter)
        {
            writer.WriteStartElement("DataViews");
            foreach (var item in DataViewGroups)
            {
                writer.WriteStartElement("DataView");
                writer.WriteAttributeString("Name", item.Value.Name);
                writer.WriteAttributeString("Caption", item.Value.Caption);
                if (item.Value.DropDown)
                    writer.WriteAttributeString("DropDown", "true");
                // The delegate receives the dictionary key, which may differ from the Name
                // attribute written above. Anything it writes goes inside the open DataView
                // element.
                ViewMetadataExporter(writer, item.Key);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private Dictionary<string, string> ExportStringResourcesMetadata(XmlWriter writer)
        {
            writer.WriteStartElement("StringResources");
            // Maps translated text to resource name. When two resources share the same
            // translation, the first name written wins.
            var result = new Dictionary<string, string>();
            // Core resources are written before application resources, so on equal translations
            // the core name is the one kept in result.
            ExportStringResourcesMetadata(writer, Resources.ResourceManager, result);
            ExportStringResourcesMetadata(writer, SettingsHelper.AppResourceManager, result);
            writer.WriteEndElement();
            return result;
        }

        private void ExportStringResourcesMetadata(XmlWriter writer, System.Resources.ResourceManager resourceManager, Dictionary<string, string> result)
        {
            System.Resources.ResourceSet rsAM = resourceManager.GetResourceSet(SettingsHelper.AM_Culture, true, true);
            System.Resources.ResourceSet rsGE = resourceManager.GetResourceSet(SettingsHelper.GE_Culture, true, true);
            System.Resources.ResourceSet rsRU = resourceManager.GetResourceSet(SettingsHelper.RU_Culture, true, true);
            // The invariant resource set drives the iteration. Each name is then looked up in the
            // set for the active localization.
            foreach (System.Collections.DictionaryEntry item in resourceManager.GetResourceSet(System.Globalization.CultureInfo.InvariantCulture, true, true))
            {
                string name = item.Key.ToString();
                // Armenia writes HY-AM and EN-US. Every other localization writes KA-GE and EN-US,
                // plus RU-RU when a Russian string exists. A name without a localized string is
                // skipped entirely.
                if (SettingsHelper.Localization == Localizations.Armenia)
                {
                    string armenian = rsAM.GetString(name);
                    if (armenian != null)
                    {
                        writer.WriteStartElement("StringResource");
                        writer.WriteAttributeString("Name", name);
                        writer.WriteElementString("HY-AM", armenian);
                        writer.WriteElementString("EN-US", item.Value.ToString());
                        writer.WriteEndElement();
                        // result may be null, in which case only the XML is written. An existing
                        // key is left alone rather than overwritten.
                        if (result != null && !result.ContainsKey(armenian))
                            result.Add(armenian, name);
                    }
                }
                else
                {
                    string georgian = rsGE.GetString(name);
                    if (georgian != null)
                    {
                        writer.WriteStartElement("StringResource");
                        writer.WriteAttributeString("Name", name);
                        writer.WriteElementString("KA-GE", georgian);
                        writer.WriteElementString("EN-US", item.Value.ToString());
                        // The Russian string is optional. A resource is still written when only
                        // the Georgian and English strings exist.
                        string russian = rsRU.GetString(name);
                        if (russian != null)
                            writer.WriteElementString("RU-RU", russian);
                        writer.WriteEndElement();
                        if (result != null && !result.ContainsKey(georgian))
                            result.Add(georgian, name);
                    }
                }

            }
        }

    }

}
