using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace QuataVik.Core.ConnectionManagment
{
    /// <summary>
    /// The session's login and its SQL Server connections. Users, their MD5 password hashes and
    /// the subsystems each may open per database live in USERS and USERDB of the master database
    /// (SettingsHelper.SQLMasterDB on MasterSQLServer); the session connection goes to DbName on
    /// SQLServer. Connections use Windows authentication and carry the application's name, which
    /// the session lists and the exclusive mode filter on.
    /// </summary>
    public class ConnectionsManager
    {
        private readonly BusinessObjectsServerBase mBOS;
        private SqlConnection mConnection;
        private ConnectionContext mContext;
        private string mDbName = "";
        private byte[] mPasswordHash;

        public ConnectionsManager(string SQLServer, BusinessObjectsServerBase BOS)
        {
            this.SQLServer = SQLServer;
            MasterSQLServer = SQLServer;
            mBOS = BOS;
            Logout();
        }

        public string SQLServer { get; private set; }
        public string MasterSQLServer { get; private set; }
        public short UserId { get; private set; }
        public string UserName { get; private set; }
        public string UserDescription { get; private set; }
        public string UserEnteredPassword { get; private set; }
        public bool IsAdmin { get; private set; }
        public List<short> AvailableSubsystems { get; private set; }

        /// <summary>
        /// Set after the session connection failed; the server then works without it.
        /// </summary>
        public bool EmergencyMode { get; set; }

        /// <summary>
        /// When set, a failure of the session connection is passed on as it is instead of
        /// switching to emergency mode.
        /// </summary>
        public bool ExclusiveMode { get; set; }

        /// <summary>
        /// Changing the database closes the session connection; the next use opens the new one.
        /// </summary>
        public string DbName
        {
            get { return mDbName; }
            set
            {
                if (value != mDbName)
                    CloseConnection();
                mDbName = value ?? "";
            }
        }

        /// <summary>
        /// The CONTEXT_INFO of the session connection, or null while it is not open.
        /// </summary>
        public ConnectionContext Context
        {
            get { return mContext; }
        }

        /// <summary>
        /// The session connection, opened on first use and reopened when it was closed.
        /// </summary>
        public SqlConnection Connection
        {
            get
            {
                if (mConnection == null || mConnection.State != ConnectionState.Open)
                {
                    if (string.IsNullOrEmpty(mDbName))
                        throw new ASException(Resources.DatabaseNotConnected);
                    CloseConnection();
                    mConnection = CreateConnection(mDbName, SQLServer, false);
                    mContext = new ConnectionContext(mConnection) { UserID = UserId };
                    mContext.StoreOperationContext("", "");
                }
                return mConnection;
            }
        }

        public static byte[] GenerateMD5Hash(string value)
        {
            using (MD5 md5 = MD5.Create())
            {
                return md5.ComputeHash(Encoding.UTF8.GetBytes(value ?? ""));
            }
        }

        /// <summary>
        /// Opens a new connection of its own, which the caller closes. With StoreContext the
        /// current user's id goes into its CONTEXT_INFO.
        /// </summary>
        public SqlConnection CreateConnection(string DBName, string ServerName, bool StoreContext = true)
        {
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder
            {
                DataSource = ServerName,
                InitialCatalog = DBName,
                IntegratedSecurity = true,
                ApplicationName = mBOS.ApplicationName()
            };
            SqlConnection connection = new SqlConnection(builder.ConnectionString);
            connection.Open();
            if (StoreContext)
                new ConnectionContext(connection) { UserID = UserId }.StoreOperationContext("", "");
            return connection;
        }

        public SqlConnection CreateSQLMasterDBConnection()
        {
            return CreateConnection(SettingsHelper.SQLMasterDB, MasterSQLServer, false);
        }

        /// <summary>
        /// Checks the user and password against USERS, then collects the requested subsystems
        /// the user may open in dbName (all of them for an administrator). With checkSubSystems
        /// a user who may open none of them is refused. The session connection is opened last,
        /// through the server's Connection(), which turns its failure into emergency mode.
        /// </summary>
        public void Authenticate(string serverName, string userName, string dbName, string password, List<short> subSystems, bool checkSubSystems)
        {
            Logout();
            using (SqlConnection connection = CreateSQLMasterDBConnection())
            {
                using (SqlCommand cmd = connection.CreateCommand())
                {
                    cmd.CommandText = "SELECT fUSERID, fCAPTION, fLOGIN, fADMIN, fPASSWORD FROM USERS WHERE fNAME = @Name";
                    cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenMaxUsrName()).Value = userName ?? "";
                    using (SqlDataReader reader = cmd.ExecuteReader())
                    {
                        if (!reader.Read())
                            throw new ASException(Resources.UserDoseNotExists);
                        if (!reader.GetBoolean(reader.GetOrdinal("fLOGIN")))
                            throw new ASException(Resources.DBLoginNotAllowed);
                        byte[] hash = (byte[])reader["fPASSWORD"];
                        if (!hash.SequenceEqual(GenerateMD5Hash(password)))
                            throw new ASException(Resources.PasswordIsIncorrect);
                        UserId = reader.GetInt16(reader.GetOrdinal("fUSERID"));
                        UserDescription = reader.GetString(reader.GetOrdinal("fCAPTION"));
                        IsAdmin = reader.GetBoolean(reader.GetOrdinal("fADMIN"));
                        mPasswordHash = hash;
                    }
                }
                foreach (short subSystem in subSystems)
                    if (CanAccessDB(UserId, dbName, subSystem, connection))
                        AvailableSubsystems.Add(subSystem);
            }
            if (checkSubSystems && AvailableSubsystems.Count == 0)
            {
                Logout();
                throw new ASException(Resources.AccessToAllSubsystemsDenied);
            }
            SQLServer = serverName;
            UserName = userName;
            UserEnteredPassword = password;
            DbName = dbName;
            mBOS.Connection();
        }

        /// <summary>
        /// True for an administrator, or when USERDB grants the user the subsystem in dbName.
        /// </summary>
        public bool CanAccessDB(short userId, string dbName, short subSystem, SqlConnection connection)
        {
            using (SqlCommand cmd = connection.CreateCommand())
            {
                cmd.CommandText = "SELECT COUNT(*) FROM USERS WHERE fUSERID = @UserID AND (fADMIN = 1 "
                                + " OR EXISTS(SELECT * FROM USERDB WHERE fUSERID = @UserID AND fDBNAME = @DBName AND fSUBSYSTEM = @SubSystem))";
                cmd.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = userId;
                cmd.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.DBNameSystemLen).Value = dbName ?? "";
                cmd.Parameters.Add("@SubSystem", SqlDbType.SmallInt).Value = subSystem;
                return Convert.ToInt32(cmd.ExecuteScalar()) > 0;
            }
        }

        /// <summary>
        /// Returns the hash to store for newPassword after checking the old password and the
        /// confirmation.
        /// </summary>
        public byte[] CheckPassword(string oldPassword, string newPassword, string confirmPassword)
        {
            if (mPasswordHash == null || !mPasswordHash.SequenceEqual(GenerateMD5Hash(oldPassword)))
                throw new ASException(Resources.IncorrectOldPassword);
            if (newPassword != confirmPassword)
                throw new ASException(Resources.PasswordNotConfirmed);
            return GenerateMD5Hash(newPassword);
        }

        public void UpdateNewPassword(string newPassword)
        {
            UserEnteredPassword = newPassword;
            mPasswordHash = GenerateMD5Hash(newPassword);
        }

        public void CloseConnection()
        {
            if (mConnection != null)
                mConnection.Dispose();
            mConnection = null;
            mContext = null;
        }

        /// <summary>
        /// Drops the session connection and opens it again for the same user and database.
        /// </summary>
        public void RestoreConnection()
        {
            CloseConnection();
            SqlConnection session = Connection;
        }

        public void Logout()
        {
            CloseConnection();
            mDbName = "";
            EmergencyMode = false;
            UserId = 0;
            UserName = "";
            UserDescription = "";
            UserEnteredPassword = "";
            IsAdmin = false;
            mPasswordHash = null;
            AvailableSubsystems = new List<short>();
        }
    }
}
