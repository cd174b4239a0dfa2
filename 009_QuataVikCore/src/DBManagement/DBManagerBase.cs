/*
 * Creates, checks, upgrades and drops databases on the master SQL server and carries helpers that
 * subclasses use to rebuild extension metadata. The application's own master database is created
 * with a binary collation, and its schema version is kept as the extended property named by
 * VersionName. Upgrading reads that version and runs the conversion steps in order, writing the
 * new version after each step, and recreates the stored procedures only once the latest version is
 * reached. Server-level work opens a short-lived connection to the server's "master" database,
 * while the extension helpers run on the business-object server's shared connection. Subclasses
 * supply the upgrade of their own databases and the database registration.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlClient;
using System.Data;
using System.IO;
using System.Security.Cryptography;
using QuataVik.Core.Directories;
using System.Linq;
using QuataVik.Core.MetaData;

namespace QuataVik.Core.DBManagement
{
    public abstract class DBManagerBase
    {
        /// <summary>
        /// Collected messages, optionally tied to a source Guid; filling and reading them is left
        /// to subclasses and callers.
        /// </summary>
        public List<Warning> Warnings;

        #region Структуры

        /// <summary>
        /// Values are ordered, so UpgradeSQLMasterDB can compare them with '&lt;'; DBV_None stands
        /// for a master database that carries no version property.
        /// </summary>
        public enum SQLMasterDBVersions
        {
            DBV_None = 7000,
            DBV_7001 = 7001,
            DBV_7002 = 7002,
            DBV_7003 = 7003,
            DBV_7004 = 7004
        }

        public class Warning
        {
            public string Message;
            public Guid SourceGuid;

            public Warning(string message)
            {
                Message = message;
            }

            public Warning(string message, Guid sourceGuid)
            {
                Message = message;
                SourceGuid = sourceGuid;
            }
        }
        #endregion

        private BusinessObjectsServerBase BOS;

        public const string VersionName = "Version";
        public bool ErrorOccuredDuringExtensionsCompilation { get; set; }

        //Текущая версия master базы
        public const SQLMasterDBVersions SQLMasterVersion = SQLMasterDBVersions.DBV_7004;

        #region Конструктор

        public DBManagerBase(BusinessObjectsServerBase BOS)
        {
            this.BOS = BOS;
            this.Warnings = new List<Warning>();
        }
        #endregion

        #region Функция создания руководства и конвертирования

        public abstract void TryUpgrade();

        /// <summary>
        /// Creates the application's master database, builds its objects through MasterDBCreater,
        /// and then adds the ADMIN user on that same connection. Trade systems use the Add overload
        /// that takes one more string argument.
        /// </summary>
        public void CreateMasterDB(UsersDataProviderBase provider)
        {
            this.CreateDatabase(SettingsHelper.SQLMasterDB);
            using (SqlConnection SQLMasterDBConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            {
                MasterDBCreater xMasterDBCreater = new MasterDBCreater(SQLMasterDBConnection);
                xMasterDBCreater.Create();
                if (SettingsHelper.SystemType == SystemTypes.Trade)
                    provider.Add("ADMIN", Resources.SystemAdministrator, "", "", true, true, SQLMasterDBConnection);
                else
                    provider.Add("ADMIN", Resources.SystemAdministrator, "", true, true, SQLMasterDBConnection);
            }
        }

        public void CreateAccMasterStoredProcedures()
        {
            using (SqlConnection SQLMasterDBConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            {
                MasterDBCreater xMasterDBCreater = new MasterDBCreater(SQLMasterDBConnection);
                xMasterDBCreater.CreateStoredProcedures();
            }
        }

        /// <summary>
        /// Rejects names holding any of nine path or punctuation characters with an ASException
        /// before any connection is made. A null name throws at the first Contains call.
        /// </summary>
        protected void CreateDatabase(string DatabaseName, string ServerName = "")
        {
            if (DatabaseName.Contains(".")
                || DatabaseName.Contains("\\")
                || DatabaseName.Contains("/")
                || DatabaseName.Contains(":")
                || DatabaseName.Contains("?")
                || DatabaseName.Contains("\"")
                || DatabaseName.Contains("<")
                || DatabaseName.Contains(">")
                || DatabaseName.Contains("|"))
                throw new ASException(Resources.ErrDBNameContainsDot);

            // Both an omitted ServerName and a blank one fall back to the master SQL server.
            if (string.IsNullOrWhiteSpace(ServerName))
                ServerName = BOS.MasterSQLServer;

            using (SqlConnection SqlMasterConnection = BOS.ConnectionManager().CreateConnection("master", ServerName, false))
            {
                using (var qry = new SqlCommand())
                {
                    qry.Connection = SqlMasterConnection;
                    //BIN collation for tresting uper upper lower caes letters as different symbols
                    qry.CommandText = "CREATE DATABASE [" + DatabaseName.Replace("]", "]]") + "]  COLLATE Latin1_General_BIN ";
                    // TRUSTWORTHY is added only when the new database is the application's master
                    // database.
                    if (DatabaseName == SettingsHelper.SQLMasterDB) qry.CommandText += "WITH TRUSTWORTHY ON ";

                    qry.ExecuteNonQuery();
                    // Runs as a separate statement after creation and sets simple recovery, keeps
                    // the database open and turns off automatic statistics creation.
                    qry.CommandText = "ALTER DATABASE [" + DatabaseName.Replace("]", "]]") + "] SET RECOVERY SIMPLE, AUTO_CLOSE OFF, AUTO_CREATE_STATISTICS OFF";
                    qry.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Does nothing when the database is absent; the existence check and the DROP each open
        /// their own connection to "master".
        /// </summary>
        public void DropDB(string DBName, string ServerName = "")
        {
            if (ExistDB(DBName, ServerName))
            {
                if (string.IsNullOrWhiteSpace(ServerName))
                    ServerName = BOS.MasterSQLServer;

                using (SqlConnection SqlMasterConnection = BOS.ConnectionManager().CreateConnection("master", ServerName, false))
                {
                    using (var qry = new SqlCommand())
                    {
                        qry.Connection = SqlMasterConnection;
                        qry.CommandText = "DROP DATABASE [" + DBName.Replace("]", "]]") + "]";
                        qry.ExecuteNonQuery();
                    }
                }
            }
        }

        public bool ExistDB(string DBName, string ServerName = "")
        {
            bool retval = false;
            if (string.IsNullOrWhiteSpace(ServerName))
                ServerName = BOS.MasterSQLServer;

            using (SqlConnection SqlMasterConnection = BOS.ConnectionManager().CreateConnection("master", ServerName, false))
            {
                using (var qry = new SqlCommand())
                {
                    qry.Connection = SqlMasterConnection;
                    // DB_ID yields NULL for an unknown name, so a non-NULL first column means the
                    // database exists.
                    qry.CommandText = "SELECT DB_ID(@DBName)";
                    qry.Parameters.AddWithValue("@DBName", (object)DBName ?? DBNull.Value);

                    using (SqlDataReader reader = qry.ExecuteReader())
                    {
                        if (reader.Read())
                            retval = !reader.IsDBNull(0);
                    }
                }
            }
            return retval;
        }

        /// <summary>
        /// Проверяет существует ли базы данных master и если существует возвращает ее версию
        /// </summary>
        public bool ExistsSQLMasterDB(out SQLMasterDBVersions SQLMasterDBVersion)
        {
            // Connection failures are translated into ASException messages here; other
            // SqlExceptions escape unchanged through 'throw'.
            SqlConnection SQLMasterConnection = null;
            try
            {
                // Соединение с serverом
                SQLMasterConnection = BOS.ConnectionManager().CreateConnection("master", BOS.MasterSQLServer, false);
            }
            catch (SqlException ex)
            {
                // Error numbers are grouped into five resource messages; the two groups for
                // password checks and for errors handled by message text also append the number
                // and the server's text.
                switch (ex.Number)
                {
                    case 4002:
                    case 18456:
                        throw new ASException(Resources.SQLTryAgain);
                        //неверный логин пароль
                    case 2:
                    case 53:
                    case 240:
                    case 10060:
                    case 10061:
                        throw new ASException(Resources.SQLCheckNetworkConfiguration);
                        //неправильно задана сеть
                    case 6:
                    case 67:
                    case 123:
                    case 11001:
                        throw new ASException(Resources.SQLSpecifiedSQLServerNotFound);
                        //не нашел сервер или указал неверное имя сервера
                    case 4060:
                    case 5701:
                        throw new ASException(Resources.SQLSpecifiedDatabaseNotFound);
                    //не найдена указанная база данных
                    case 15113:
                    case 15120:
                    case 18486:
                    case 18487:
                    case 18488:
                        throw new ASException(Resources.SQLPasswordValidationFailed + "\r\n" + ex.Number + " " + ex.Message);
                    //проблемы с sam account
                    default:
                        // Because && binds before ||, the transport-level message matches whatever
                        // the error number is, while the instance-lookup message needs number -1.
                        if (ex.Number == -1 &&
                            ex.Message.Contains(
                                "A network-related or instance-specific error occurred while establishing a connection to SQL Server. The server was not found or was not accessible. Verify that the instance name is correct and that SQL Server is configured to allow remote connections. (provider: SQL Network Interfaces, error: 26 - Error Locating Server/Instance Specified)") ||
                             ex.Message.Contains("A transport-level error has occurred when sending the request to the server."))
                            throw new ASException(Resources.SQLSpecifiedSQLServerNotFound + "\r\n" + Resources.SQLCheckNetworkConfiguration + "\r\n" + ex.Number + " " + ex.Message);
                        else if (ex.Message.Contains("Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding."))
                            throw new ASException(Resources.SQLSpecifiedSQLServerNotFound + "\r\nTimeout expired.\r\n" + ex.Number + " " + ex.Message);
                        else throw;
                }
            }

            // The count is exactly 1 only when a database with the configured master name exists.
            Boolean ExistsMasterDB;
            using (SQLMasterConnection)
            {
                using (var qry = new SqlCommand())
                {
                    qry.Connection = SQLMasterConnection;
                    qry.CommandText = "select count(*) from sys.databases where name = @name";
                    qry.Parameters.AddWithValue("@name", (object)SettingsHelper.SQLMasterDB ?? DBNull.Value);
                    ExistsMasterDB = Convert.ToInt32(qry.ExecuteScalar()) == 1;
                }
            }
            // The version is read only when the database exists, over a second connection to it;
            // otherwise the out value is DBV_None.
            SQLMasterDBVersion = ExistsMasterDB ? CurrentSQLMasterDBVersion() : SQLMasterDBVersions.DBV_None; //Если master базы не существует возвращаем DBV_None
            return ExistsMasterDB;
        }

        /// <summary>
        /// Lists every database on the master SQL server by reading the first column of each
        /// sys.databases row.
        /// </summary>
        public List<string> GetDatabases()
        {
            List<string> retval = new List<string>();
            using (SqlConnection SqlMasterConnection = BOS.ConnectionManager().CreateConnection("master", BOS.MasterSQLServer, false))
            {
                using (var qry = new SqlCommand())
                {
                    qry.Connection = SqlMasterConnection;
                    qry.CommandText = "select * from sys.databases";

                    using (SqlDataReader reader = qry.ExecuteReader())
                    {
                        while (reader.Read())
                            retval.Add(reader.GetString(0));
                    }
                }
            }

            return retval;
        }

        /// <summary>
        /// Returns DBV_None when the Version property is absent. A stored number that matches no
        /// enum member is still cast, and ConvertSQL then leaves it unchanged.
        /// </summary>
        private SQLMasterDBVersions CurrentSQLMasterDBVersion()
        {
            using (SqlConnection SQLMasterDBConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            {
                using (SqlCommand qry = SQLMasterDBConnection.CreateCommand())
                {
                    qry.CommandText =
                        " SELECT [value] FROM sys.extended_properties WHERE [name] = N'" + VersionName + "' ";

                    Object storedVersion = qry.ExecuteScalar();
                    if (storedVersion != null) return (SQLMasterDBVersions) Convert.ToInt32(storedVersion);
                }

                return SQLMasterDBVersions.DBV_None;
            }
        }

        /// <summary>
        /// Only a version older than SQLMasterVersion starts a conversion, e.g. 7002 is converted
        /// through 7003 to 7004, after which the stored procedures are recreated. An equal or newer
        /// version does nothing.
        /// </summary>
        public void UpgradeSQLMasterDB(SQLMasterDBVersions CurrentSQLMasterDBVersion)
        {
            if (CurrentSQLMasterDBVersion < SQLMasterVersion)
            {
                using (SqlConnection SQLMasterDBConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
                {
                    MasterDBCreater xMasterDBCreater = new MasterDBCreater(SQLMasterDBConnection);
                    if (this.ConvertSQL(SQLMasterDBConnection, xMasterDBCreater, CurrentSQLMasterDBVersion) == SQLMasterVersion)
                        xMasterDBCreater.CreateStoredProcedures();
                }
            }
        }

        /// <summary>
        /// Compares the reported length of fDBNAME in DATABASES and in USERDB with 40 and, where it
        /// differs, alters the column to nvarchar of DBNameSystemLen, NOT NULL.
        /// </summary>
        protected void ChangeDBNameColumnLength()
        {
            using (SqlConnection SQLMasterDBConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            {
                using (SqlCommand qry = SQLMasterDBConnection.CreateCommand())
                {
                    qry.CommandText = " SELECT COL_LENGTH('DATABASES', 'fDBNAME') ";
                    if (Convert.ToInt32(qry.ExecuteScalar()) != 40)
                    {
                        qry.CommandText =
                            " ALTER TABLE DATABASES " + "   ALTER COLUMN fDBNAME nvarchar(" + CommonConstants.DBNameSystemLen + ") NOT NULL ";
                        qry.ExecuteNonQuery();
                    }

                    qry.CommandText = " SELECT COL_LENGTH('USERDB', 'fDBNAME') ";
                    if (Convert.ToInt32(qry.ExecuteScalar()) != 40)
                    {
                        qry.CommandText =
                            " ALTER TABLE USERDB " + "   ALTER COLUMN fDBNAME nvarchar(" + CommonConstants.DBNameSystemLen + ") NOT NULL ";
                        qry.ExecuteNonQuery();
                    }
                }
            }
        }

        /// <summary>
        /// Drops the asp_GetBackupLogicalNames procedure from the application's master database
        /// through the given creator.
        /// </summary>
        protected void DeleteGetBackupLogicalNames(DBCreaterBase xDBCreater)
        {
            using (SqlConnection SQLMasterDBConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            {
                xDBCreater.DeleteSP("asp_GetBackupLogicalNames", SQLMasterDBConnection);
            }
        }

        /// <summary>
        /// Runs on the shared BOS connection; disposing the command does not close it.
        /// </summary>
        protected void DeleteCompiledScripts()
        {
            using (SqlCommand qry = new SqlCommand())
            {
                qry.Connection = BOS.Connection();
                qry.CommandText = "delete from COMPILEDSCRIPTS where fASSEMBLYNAME = 'CompiledScripts'";
                qry.ExecuteNonQuery();
            }    
        }

        /// <summary>
        /// Empties four extension tables without a filter, so all stored extension definitions are
        /// removed.
        /// </summary>
        protected void DeleteExtensions()
        {
            using (SqlCommand qry = new SqlCommand())
            {
                qry.Connection = BOS.Connection();
                qry.CommandText = "delete from TREEDEF";
                qry.ExecuteNonQuery();
                qry.CommandText = "delete from DATAVIEWDEF";
                qry.ExecuteNonQuery();
                qry.CommandText = "delete from USERREPORTS";
                qry.ExecuteNonQuery();
                qry.CommandText = "delete from DOCUMENTEXTENSIONS";
                qry.ExecuteNonQuery();
            }
        }

        protected void ImportClientExtensions()
        {
            // Defaults to the Extensions folder under the application's base directory.
            ImportClientExtensions(AppDomain.CurrentDomain.BaseDirectory + "Extensions");
        }

        /// <summary>
        /// A missing folder imports nothing. Every *.xml file at any depth is loaded and stored
        /// through BOS, and an IOException stops the import and is rethrown wrapped in an
        /// ASException.
        /// </summary>
        protected void ImportClientExtensions(string path)
        {
            Core.MetaData.Environment env = BOS.CreateEnvironment();
            DirectoryInfo dirInfo = new DirectoryInfo(path);
            if (dirInfo.Exists)
            {
                try
                {
                    foreach (FileInfo fi in dirInfo.GetFiles("*.xml", SearchOption.AllDirectories))
                        ExtensionsProcessor.Load(fi.FullName, env).Store(BOS);
                }
                catch (IOException ex)
                {
                    throw new ASException(ex.Message, ex);
                }
            }
        }

        //Запоминает признаки fENABLED и fDEFAULT представлений
        protected Dictionary<string, object> GetDataViewDefProperties()
        {
            // Keyed by view name; a duplicate fNAME makes Dictionary.Add throw ArgumentException.
            Dictionary<string, object> properties = new Dictionary<string, object>();

            using (SqlCommand qry = new SqlCommand())
            {
                qry.Connection = BOS.Connection();
                qry.CommandText = "select fNAME, fENABLED, fDEFAULT from DATAVIEWDEF";
                using (SqlDataReader reader = qry.ExecuteReader())
                {
                    int colName = reader.GetOrdinal("fNAME"),
                        colIsEnabled = reader.GetOrdinal("fENABLED"),
                        colIsDefault = reader.GetOrdinal("fDEFAULT");

                    while (reader.Read())
                    {
                        // Each value is an anonymous-type object, so callers can read its flags
                        // only through reflection, as RestoreDataViewDefProperties does.
                        var flags = new { IsEnabled = reader.GetBoolean(colIsEnabled), IsDefault = reader.GetBoolean(colIsDefault) };
                        properties.Add(reader.GetString(colName), flags);
                    }
                }
            }
            return properties;
        }

        //Восстанавливает признаки fENABLED и fDEFAULT представлений
        protected void RestoreDataViewDefProperties(Dictionary<string, object> properties)
        {
            // An empty dictionary changes nothing.
            if (properties.Count > 0)
            {
                // Takes the value type from the first entry and uses it for all entries, which
                // works because GetDataViewDefProperties builds every value with the same
                // anonymous type.
                Type type = properties.First().Value.GetType();

                using (SqlCommand qry = new SqlCommand())
                {
                    qry.Connection = BOS.Connection();
                    // Rows are matched by fNAME; views missing from the dictionary keep their
                    // current flags, and names no longer present update no row.
                    qry.CommandText = "update DATAVIEWDEF set fENABLED = @IsEnabled, fDEFAULT = @IsDefault where fNAME = @Name";
                    qry.Parameters.Add("@Name", SqlDbType.NVarChar, 20);
                    qry.Parameters.Add("@IsEnabled", SqlDbType.Bit);
                    qry.Parameters.Add("@IsDefault", SqlDbType.Bit);

                    foreach (KeyValuePair<string, object> p in properties)
                    {
                        qry.Parameters["@Name"].Value = p.Key;
                        qry.Parameters["@IsEnabled"].Value = type.GetProperty("IsEnabled").GetValue(p.Value, null);
                        qry.Parameters["@IsDefault"].Value = type.GetProperty("IsDefault").GetValue(p.Value, null);
                        qry.ExecuteNonQuery();
                    }
                }
            }
        }

        protected void CompileAndStoreExtensions()
        {
            // The compile result is inverted, so the flag becomes true when
            // CompileAndStoreExtensions returns false.
            ErrorOccuredDuringExtensionsCompilation = !BOS.MetaDataInfo.CompileAndStoreExtensions();
        }

        protected void ClearExtensionsFolder()
        {
            DirectoryInfo extensionsDirInfo = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory + "Extensions");
            if (extensionsDirInfo.Exists)
            {
                try
                {
                    // Files are reset to Normal first because a recursive delete fails on
                    // read-only files; IOException from either step is wrapped in ASException.
                    SetAttributesNormal(extensionsDirInfo);
                    extensionsDirInfo.Delete(true);
                }
                catch(IOException ex)
                {
                    throw new ASException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Recurses into subdirectories before handling the files of the current one; only file
        /// attributes change, not those of the directories.
        /// </summary>
        private void SetAttributesNormal(DirectoryInfo dir)
        {
            foreach (DirectoryInfo subDir in dir.GetDirectories())
                SetAttributesNormal(subDir);

            foreach (FileInfo file in dir.GetFiles())
                file.Attributes = FileAttributes.Normal;
        }

        #endregion

        #region Функция конвертирования

        /// <summary>
        /// Each check falls through to the next, so a DBV_None database passes through all four
        /// steps in one call. The version is written after every step, so an interrupted run
        /// restarts from the last completed step.
        /// </summary>
        private SQLMasterDBVersions ConvertSQL(SqlConnection SQLMasterDBConnection, MasterDBCreater xMasterDBCreater,
            SQLMasterDBVersions CurrentSQLMasterDBVersion)
        {
            if (CurrentSQLMasterDBVersion == SQLMasterDBVersions.DBV_None)
            {
                CurrentSQLMasterDBVersion = Convert7000To7001(SQLMasterDBConnection, xMasterDBCreater);
                xMasterDBCreater.AddOrEditVersionProperty(CurrentSQLMasterDBVersion);
            }

            if (CurrentSQLMasterDBVersion == SQLMasterDBVersions.DBV_7001)
            {
                // Only Trade systems get the new USERS and DATABASES columns; other systems move
                // to 7002 without a schema change.
                if (SettingsHelper.SystemType == SystemTypes.Trade)
                    CurrentSQLMasterDBVersion = Convert7001To7002(SQLMasterDBConnection, xMasterDBCreater);
                else
                    CurrentSQLMasterDBVersion = SQLMasterDBVersions.DBV_7002;

                xMasterDBCreater.AddOrEditVersionProperty(CurrentSQLMasterDBVersion);
            }

            if (CurrentSQLMasterDBVersion == SQLMasterDBVersions.DBV_7002)
            {
                CurrentSQLMasterDBVersion = Convert7002To7003(SQLMasterDBConnection, xMasterDBCreater);
                xMasterDBCreater.AddOrEditVersionProperty(CurrentSQLMasterDBVersion);
            }

            if (CurrentSQLMasterDBVersion == SQLMasterDBVersions.DBV_7003)
            {
                CurrentSQLMasterDBVersion = Convert7003To7004(xMasterDBCreater);
                xMasterDBCreater.AddOrEditVersionProperty(CurrentSQLMasterDBVersion);
            }

            return CurrentSQLMasterDBVersion;
        }

        private SQLMasterDBVersions Convert7000To7001(SqlConnection SQLMasterDBConnection,
            MasterDBCreater xMasterDBCreater)
        {
            // Every converter checks for a column or table before adding it, so repeating a step
            // after a partial run does not fail on objects already there.
            if (!xMasterDBCreater.ExistsColumnInTable("DATABASES", "fSERVERNAME"))
            {
                using (SqlCommand qry = SQLMasterDBConnection.CreateCommand())
                {
                    qry.CommandText = " ALTER TABLE DATABASES " + "   ADD fSERVERNAME nvarchar(" + CommonConstants.ServerNameLen +
                                      ") NULL ";
                    qry.ExecuteNonQuery();
                }
            }

            if (!xMasterDBCreater.ExistsTable("TOKENS"))
                xMasterDBCreater.CreateTableTOKENS();
            if (!xMasterDBCreater.ExistsTable("APPKEYTOKENS"))
                xMasterDBCreater.CreateTableAPPKEYTOKENS();

            return SQLMasterDBVersions.DBV_7001;
        }

        private SQLMasterDBVersions Convert7001To7002(SqlConnection SQLMasterDBConnection,
            MasterDBCreater xMasterDBCreater)
        {
            if (!xMasterDBCreater.ExistsColumnInTable("USERS", "fCARDNUMBER"))
            {
                using (SqlCommand qry = SQLMasterDBConnection.CreateCommand())
                {
                    qry.CommandText = " ALTER TABLE USERS " + "   ADD fCARDNUMBER nvarchar(" + CommonConstants.LenUserCardNumber + ") NULL ";
                    qry.ExecuteNonQuery();
                }
            }

            if (!xMasterDBCreater.ExistsColumnInTable("DATABASES", "fBACKOFFICEDBNAME"))
            {
                using (SqlCommand qry = SQLMasterDBConnection.CreateCommand())
                {
                    qry.CommandText = " ALTER TABLE DATABASES " + "   ADD fBACKOFFICEDBNAME nvarchar(" + CommonConstants.DBNameSystemLen +
                                      ") NULL ";
                    qry.ExecuteNonQuery();
                }
            }

            return SQLMasterDBVersions.DBV_7002;
        }

        private SQLMasterDBVersions Convert7002To7003(SqlConnection SQLMasterDBConnection,
            MasterDBCreater xMasterDBCreater)
        {
            if (!xMasterDBCreater.ExistsColumnInTable("APPKEYTOKENS", "fCERT"))
            {
                using (var qry = SQLMasterDBConnection.CreateCommand())
                {
                    qry.CommandText = " ALTER TABLE APPKEYTOKENS " + "  ADD fCERT varbinary(max) NULL ";
                    qry.ExecuteNonQuery();
                }
            }

            return SQLMasterDBVersions.DBV_7003;
        }

        /// <summary>
        /// Needs no connection of its own; the creator adds the DBLOG table when it is missing.
        /// </summary>
        private SQLMasterDBVersions Convert7003To7004(MasterDBCreater xMasterDBCreater)
        {
            if (!xMasterDBCreater.ExistsTable("DBLOG"))
                xMasterDBCreater.CreateTableDBLOG();

            return SQLMasterDBVersions.DBV_7004;
        }

        #endregion

        #region IFinanceConfigurator Members

        public abstract void AddDatabase(string DBName, string Caption);

        public abstract int SupportedDBVersion();

        #endregion
    }
}
