/*
 * Wraps a ConnectionsManager and exposes its connection and login facts as the server object for
 * business code. It runs transactions and application locks on the shared connection and reads
 * database and user lists from the master database. It resolves localized strings, keeping a lazy
 * cache of user-defined strings, and caches trees and CPA codes. It raises message and exception
 * events, and builds b2b and cloud clients that carry an application token, which is cached until
 * close to expiry. Subclasses supply the abstract providers and Authenticate. Initialize clears
 * the per-session caches but keeps the connection manager and the token fields.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlClient;
using QuataVik.Core.ConnectionManagment;
using QuataVik.Core.MetaData;
using QuataVik.Core.b2bClient;
using System.Resources;
using System.Reflection;
using System.Threading;
using System.ServiceModel;
using QuataVik.Core.DirectoriesInner;
using System.Data;
using QuataVik.Core.Directories;
using QuataVik.Core.Exchange;
using QuataVik.Core.DBManagement;
using QuataVik.Core.DBCache;
using QuataVik.b2b;
using QuataVik.b2b.V2;

namespace QuataVik.Core
{
    /// <summary>
    /// IAuthenticate.Authenticate is implemented explicitly further down, so callers reach it only
    /// through the interface, not through the public abstract Authenticate overload.
    /// </summary>
    public abstract class BusinessObjectsServerBase : IAuthenticate, IB2BClientFactory
    {
        #region Fields

        /// <summary>
        /// Set once in the constructor and left alone by Initialize; nearly every connection, login
        /// and identity member below reads through it.
        /// </summary>
        protected ConnectionsManager mConnectionsManager = null;
        protected ScriptProxyBase mScriptProxy = null;

        /// <summary>
        /// These three change together only in B2BAuthenticated; IAuthenticate.Authenticate hands
        /// the name and password out only while the flag is true.
        /// </summary>
        private bool mB2BAuthenticationCompleted = false;
        private string mB2BUserName = "";
        private string mB2BPassword = "";
        
        /// <summary>
        /// Null means the CPA list has not been fetched from the b2b service yet; B2BCPACodes fills
        /// it once and Initialize clears it.
        /// </summary>
        private List<b2bCPACodesRowBase> mB2BCPACodes = null;

        /// <summary>
        /// User-defined strings for the current UI culture; null forces StringResources to reload
        /// them from the database on next use.
        /// </summary>
        private Dictionary<string, string> mStringResources = null;

        /// <summary>
        /// Depth of transactions opened through the parameterless BeginTrans. For example, two
        /// BeginTrans and one CommitTrans leave 1. RollBackTrans sets it to 0, and the overloads
        /// that take an explicit connection never change it.
        /// </summary>
        private int mTransCount = 0;

        private bool mLoggedIn = false;

        /// <summary>
        /// Created on the first GetTree call and keyed by tree name.
        /// </summary>
        private Dictionary<string, Tree> mTrees = null;

        public event MessageListenerEventEventHandler MessageListenerEvent;
        public event ExceptionListenerEventEventHandler ExceptionListenerEvent;
        public event ShowMessageEventHandler ShowMessageEvent;

        /// <summary>
        /// Set to 120 by the constructor; Initialize does not reset it.
        /// </summary>
        public int ReportQueryTimeout { get; set; }
        public string RSUser { get; set; }
        public string RSPassword { get; set; }

        /// <summary>
        /// The default has no provider and returns null; subclasses override it to supply one.
        /// </summary>
        public virtual DirectoriesInner.PrintTemplatesDataProvider GetReportsTemplatesTypesDataProvider()
        {
            return null;
        }
        public bool ConvertMode { get; set; }
        public bool UpgradeMode { get; set; }
        public bool ArchivationMode { get; set; }
        public bool ServiceMode { get; set; }

        /// <summary>
        /// Passes msg and tag to subscribers; with no subscriber the call does nothing.
        /// ListenException works the same way for exceptions.
        /// </summary>
        public void ListenMessage(string msg, string tag)
        {
            if(MessageListenerEvent != null)
            {
                MessageListenerEvent(msg, tag);
            }
        }
        public void ListenException(Exception ex, string tag)
        {
            if(ExceptionListenerEvent != null)
            {
                ExceptionListenerEvent(ex, tag);
            }
        }
        #endregion
        #region Constructors
        /// <summary>
        /// Creates the connection manager for the given SQL server and passes it this instance. It
        /// does not call Initialize, so the field initializers supply the starting state.
        /// </summary>
        public BusinessObjectsServerBase(string SQLServer)
        {
            mConnectionsManager= new ConnectionsManager(SQLServer, this);
            ReportQueryTimeout = 120;
            ServiceMode = false;
        }
        public virtual MetaDataInfo MetaDataInfo { get { return null; } }
        #endregion
        #region Methods
        /// <summary>
        /// Clears the per-session state: RS and b2b credentials, the mode flags except ServiceMode,
        /// the cached codes, strings and trees, the transaction count, the login flag and the
        /// script proxy. The connection manager, ReportQueryTimeout and the application token
        /// fields keep their values.
        /// </summary>
        protected virtual void Initialize()
        {
            // RS Credentials
            RSUser = "";
            RSPassword = "";
            
            // b2b

            mB2BAuthenticationCompleted = false;
            mB2BUserName = "";
            mB2BPassword = "";

            ConvertMode = false;
            UpgradeMode = false;
            ArchivationMode = false;
            mB2BCPACodes = null;
            mStringResources = null;
            mTransCount = 0;
            mLoggedIn = false;
            mTrees = null;
            mScriptProxy = null;
        }

        /// <summary>
        /// Opens its own master-database connection and disposes it before returning, so the shared
        /// session connection is left untouched. It returns one AvailableDatabase per matching
        /// DATABASES row.
        /// </summary>
        public List<AvailableDatabase> GetAvailableDatabases(bool CheckPSMode = true)
        {
            List<AvailableDatabase> List = new List<AvailableDatabase>();
            using (SqlConnection SQLConnection = mConnectionsManager.CreateSQLMasterDBConnection())
            {
                using (SqlCommand cmd = new SqlCommand())
                {
                    cmd.Connection = SQLConnection;
                    // The master database itself is excluded by name through @SQLMaster. A null
                    // fSERVERNAME is mapped to '' so that GetString can read it.
                    cmd.CommandText = "SELECT fDBNAME, fCAPTION, IsNull(fSERVERNAME, '') AS fSERVERNAME FROM DATABASES WHERE fDBNAME <> @SQLMaster ";
                    DBCreaterBase DBCreater = GetDBCreater(SQLConnection);
                    // The fPSMODE filter is added only when the column exists, so a master schema
                    // without that column still works. Passing CheckPSMode false lists databases
                    // of both sectors.
                    if (CheckPSMode && DBCreater.ExistsColumnInTable("DATABASES", "fPSMODE"))
                    {
                        // For example, with IsPublicSector true the filter becomes fPSMODE = 1 OR
                        // fPSMODE IS NULL, so rows not marked for either sector are always listed.
                        cmd.CommandText += " AND (fPSMODE = " + (SettingsHelper.IsPublicSector? "1": "0") + " OR fPSMODE IS NULL) ";
                    }
                    cmd.Parameters.Add("@SQLMaster", System.Data.SqlDbType.NVarChar, 20).Value = SettingsHelper.SQLMasterDB;
                    using (SqlDataReader rd = cmd.ExecuteReader())
                    {
                        while(rd.Read())
                        {
                            AvailableDatabase row = new AvailableDatabase();
                            row.Name = rd.GetString(rd.GetOrdinal("fDBNAME"));
                            row.Caption = rd.GetString(rd.GetOrdinal("fCAPTION"));
                            row.ServerName = rd.GetString(rd.GetOrdinal("fSERVERNAME"));
                            List.Add(row);
                        }
                    }
                }
            }
            return List;
        }

        /// <summary>
        /// Reads every USERS row, with no filter, from a separate master-database connection that
        /// is disposed before returning.
        /// </summary>
        public List<AvailableUsersDataProvider.DataRow> GetAvailableUsers()
        {
            List<AvailableUsersDataProvider.DataRow> List = new List<AvailableUsersDataProvider.DataRow>();
            using (SqlConnection SQLConnection = mConnectionsManager.CreateSQLMasterDBConnection())
            {
                using (SqlCommand cmd = new SqlCommand())
                {
                    cmd.Connection = SQLConnection;
                    cmd.CommandText = "SELECT fNAME, fCAPTION FROM USERS ";
                    using (SqlDataReader rd = cmd.ExecuteReader())
                    {
                        while (rd.Read())
                        {
                            AvailableUsersDataProvider.DataRow row = new AvailableUsersDataProvider.DataRow()
                            {
                                Name = rd.GetString(rd.GetOrdinal("fNAME")),
                                Caption = rd.GetString(rd.GetOrdinal("fCAPTION"))
                            };
                            List.Add(row);
                        }
                    }
                }
            }
            return List;
        }

        /// <summary>
        /// Returns the manager's shared connection. When getting it fails, the outcome depends on
        /// the mode. In exclusive mode the original exception is rethrown. The first failure
        /// outside exclusive mode switches the manager to emergency mode and throws
        /// EmergencyModeException. Once emergency mode is on, later failures retry the same
        /// property and let any new exception propagate.
        /// </summary>
        public SqlConnection Connection()
        {
            try
            {
                return mConnectionsManager.Connection;
            }
            catch (Exception ex)
            {
                if (mConnectionsManager.ExclusiveMode)
                {
                    throw;
                }
                else
                {
                    if (!EmergencyMode)
                    {
                        // The flag is set before throwing, so the next call that fails takes the
                        // retry branch instead of throwing EmergencyModeException again.
                        ConnectionManager().EmergencyMode = true;
                        throw new EmergencyModeException(ex.Message, ex.InnerException);
                    }
                    else
                    {
                        return mConnectionsManager.Connection;
                    }
                }
            }
        }

        /// <summary>
        /// The null check lets this run even when a subclass has cleared the manager.
        /// </summary>
        public void CloseConnection()
        {
            if (mConnectionsManager != null)
            {
                mConnectionsManager.CloseConnection();
            }
        }

        public abstract string ApplicationName();

        public ConnectionsManager ConnectionManager()
        {
            return mConnectionsManager;
        }

        public string DatabaseName
        {
            get { return mConnectionsManager.DbName; }
        }

        public bool EmergencyMode
        {
            get { return mConnectionsManager.EmergencyMode; }
        }

        public bool IsAdmin
        {
            get { return mConnectionsManager.IsAdmin; }
        }

        public short UserId
        {
            get { return mConnectionsManager.UserId; }
        }

        public string UserName
        {
            get { return mConnectionsManager.UserName; }
        }

        public string SqlServer
        {
            get { return mConnectionsManager.SQLServer; }
        }

        public string MasterSQLServer
        {
            get { return mConnectionsManager.MasterSQLServer; }
        }

        public List<Int16> AvailableSubsystems
        {
            get { return mConnectionsManager.AvailableSubsystems; }
        }

        /// <summary>
        /// Sends BEGIN TRAN on the shared connection and raises mTransCount only after the command
        /// succeeds, so a failed start leaves the count unchanged.
        /// </summary>
        public void BeginTrans()
        {
            using (SqlCommand ConnCmd = new SqlCommand())
            {
                ConnCmd.Connection = Connection();
                ConnCmd.CommandText = "BEGIN TRAN";
                ConnCmd.ExecuteNonQuery();
            }
            mTransCount++;
        }

        /// <summary>
        /// Works on a caller-supplied connection and does not touch mTransCount, so ActiveTrans
        /// ignores these transactions. CommitTrans and RollBackTrans have matching overloads.
        /// </summary>
        public void BeginTrans(SqlConnection conn)
        {
            using (SqlCommand ConnCmd = conn.CreateCommand())
            {
                ConnCmd.CommandText = "BEGIN TRAN";
                ConnCmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Each call lowers mTransCount by one. Keep calls paired with BeginTrans, or ActiveTrans
        /// will misreport the server's state.
        /// </summary>
        public void CommitTrans()
        {
            using (SqlCommand ConnCmd = new SqlCommand())
            {
                ConnCmd.Connection = Connection();
                ConnCmd.CommandText = "COMMIT TRAN";
                ConnCmd.ExecuteNonQuery();
            }
            mTransCount--;
        }

        public void CommitTrans(SqlConnection conn)
        {
            using (SqlCommand ConnCmd = conn.CreateCommand())
            {
                ConnCmd.CommandText = "COMMIT TRAN";
                ConnCmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// An unnamed ROLLBACK in SQL Server undoes every nesting level, which is why the counter
        /// goes straight to 0 instead of being decremented.
        /// </summary>
        public void RollBackTrans()
        {
            using (SqlCommand ConnCmd = new SqlCommand())
            {
                ConnCmd.Connection = Connection();
                // The @@TRANCOUNT guard keeps ROLLBACK from raising an error when nothing is open.
                // The second statement sets the session back to READ COMMITTED in case a
                // transaction changed the isolation level.
                ConnCmd.CommandText = " IF @@TRANCOUNT > 0 ROLLBACK TRAN " //--Transaction uncommittable
                                    + " SET TRANSACTION ISOLATION LEVEL READ COMMITTED ";
                ConnCmd.ExecuteNonQuery();
            }
            mTransCount = 0;
        }

        public void RollBackTrans(SqlConnection conn)
        {
            using (SqlCommand ConnCmd = conn.CreateCommand())
            {
                ConnCmd.CommandText = " IF @@TRANCOUNT > 0 ROLLBACK TRAN " //--Transaction uncommittable
                                    + " SET TRANSACTION ISOLATION LEVEL READ COMMITTED ";
                ConnCmd.ExecuteNonQuery();
            }
        }
        public bool ActiveTrans()
        {
            return (mTransCount > 0);
        }

        public void CheckActiveTrans()
        {
            if (mLoggedIn)
            {
                using (SqlCommand ConnCmd = new SqlCommand())
                {
                    ConnCmd.Connection = Connection();
                    ConnCmd.CommandText = "SELECT @@TRANCOUNT";
                    if ((int)ConnCmd.ExecuteScalar() > 0)
                    {
                        throw new ASException(Resources.ErrNestedTrans);
                    }
                }
            }
        }

        public bool IsLoggedIn
        {
            get { return mLoggedIn; }
        }

        /// <summary>
        /// Logs the manager out, then clears the login flag and the report credentials.
        /// </summary>
        public virtual void Logout()
        {
            mConnectionsManager.Logout();
            mLoggedIn = false;
            RSUser = "";
            RSPassword = "";
        }

        protected void Set_IsLoggedIn(bool Value)
        {
            mLoggedIn = Value;
        }

        /// <summary>
        /// Returns true only when logged in, the connection is open and a trivial query succeeds.
        /// Any exception from the query counts as a dead connection.
        /// </summary>
        public bool CheckConnectionState()
        {
            if (mLoggedIn && Connection().State == ConnectionState.Open)
            {
                try
                {
                    using (SqlCommand ConnCmd = new SqlCommand())
                    {
                        ConnCmd.Connection = Connection();
                        // NOLOCK keeps the probe from waiting on locked rows, and the 10-second
                        // timeout bounds how long a broken connection can hang the check.
                        ConnCmd.CommandText = "SELECT fVALUE FROM PARAMS WITH (NOLOCK) WHERE fPARID = " + ((Int16)2).ToString();
                        ConnCmd.CommandTimeout = 10;
                        ConnCmd.ExecuteScalar();
                    }
                }
                catch (Exception)
                {
                    return false;
                }
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Asks the manager to rebuild the connection only when the probe in CheckConnectionState
        /// fails.
        /// </summary>
        public void RestoreConnection()
        {
            if (!CheckConnectionState())
            {
                mConnectionsManager.RestoreConnection();
            }
        }

        /// <summary>
        /// Takes a SQL Server application lock named Prefix + Resource, up to 255 characters,
        /// through sp_getapplock on the shared connection. With the default Transaction owner the
        /// lock belongs to the open transaction and is released when it ends, so call it between
        /// BeginTrans and Commit or RollBack. LockTimeout 0 means fail at once instead of waiting.
        /// </summary>
        public void AppLock(string Prefix, string Resource, string ErrorMsq = "", string LockMode = "Exclusive", string LockOwner = "Transaction", int LockTimeout = 0, string DbPrincipal = "public")
        {
            using (SqlCommand ConnCmd = new SqlCommand())
            {
                ConnCmd.Connection = Connection();
                ConnCmd.CommandType = CommandType.StoredProcedure;
                ConnCmd.CommandText = "sp_getapplock";
                ConnCmd.Parameters.Add("@Resource", System.Data.SqlDbType.NVarChar, 255).Value = Prefix + Resource;
                ConnCmd.Parameters.Add("@LockMode", System.Data.SqlDbType.NVarChar, 32).Value = LockMode;
                ConnCmd.Parameters.Add("@LockOwner", System.Data.SqlDbType.NVarChar, 32).Value = LockOwner;
                ConnCmd.Parameters.Add("@LockTimeout", System.Data.SqlDbType.Int).Value = LockTimeout;
                ConnCmd.Parameters.Add("@DbPrincipal", System.Data.SqlDbType.NVarChar, 128).Value = DbPrincipal;
                ConnCmd.Parameters.Add("@Result", System.Data.SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
                ConnCmd.ExecuteNonQuery();
                // sp_getapplock returns 0 or positive when the lock is granted and a negative code
                // otherwise. Any negative result throws the caller's message, or the resource text
                // when no message was given.
                if ((int)ConnCmd.Parameters["@Result"].Value < 0)
                {
                    if (string.IsNullOrWhiteSpace(ErrorMsq))
                    {
                        throw new ASException(Resources.AppLockBlocking);
                    }
                    else
                    {
                        throw new ASException(ErrorMsq);
                    }
                }
            }
        }

        /// <summary>
        /// The manager checks the old password and the confirmation and returns the bytes to store.
        /// The USERS row for the current user is then updated in the master database. The manager's
        /// stored password changes only after that update succeeds, so a failed update leaves the
        /// session credentials unchanged.
        /// </summary>
        public virtual void ChangePassword(string oldPassword, string newPassword, string confirmPassword)
        {
            byte[] Password = mConnectionsManager.CheckPassword(oldPassword, newPassword, confirmPassword);
            using (SqlConnection SQLConnection = ConnectionManager().CreateSQLMasterDBConnection())
            {
                using (SqlCommand cmd = new SqlCommand())
                {
                    cmd.Connection = SQLConnection;
                    cmd.CommandText = "UPDATE USERS SET fPASSWORD = @Password WHERE fUSERID = @UserId";
                    cmd.Parameters.Add("@Password", System.Data.SqlDbType.VarBinary, 16).Value = Password;
                    cmd.Parameters.Add("@UserId", System.Data.SqlDbType.SmallInt).Value = UserId;
                    cmd.ExecuteNonQuery();
                }
            }
            mConnectionsManager.UpdateNewPassword(newPassword);
        }

        /// <summary>
        /// Created on first access as a plain ScriptProxyBase; subclasses can override the property
        /// to return their own proxy.
        /// </summary>
        public virtual ScriptProxyBase ScriptProxy
        {
            get
            {
                if (mScriptProxy == null)
                {
                    mScriptProxy = new ScriptProxyBase();
                }
                return mScriptProxy;
            }
        }

        public MetaData.Environment CreateEnvironment()
        {
            return new MetaData.Environment(this);
        }

        #region StringResources
        /// <summary>
        /// Looks up a string in a fixed order: the application's resources, the core Resources, and
        /// for SalesManagement an extra assembly loaded from file. A null name returns an empty
        /// string. If no source has the name, the name itself is returned. For example, an unknown
        /// "Foo" comes back as "Foo".
        /// </summary>
        public static string GetStringResource(string ResourceName)
        {
            string Value = null;
            if (ResourceName == null) return "";
            try
            {
                Value = SettingsHelper.AppResourceManager.GetString(ResourceName);
            }
            catch (MissingManifestResourceException)
            {
            }
            if (Value == null)
            {
                try
                {
                    Value = Resources.ResourceManager.GetString(ResourceName);
                }
                catch (MissingManifestResourceException)
                {
                }
            }
            if(SettingsHelper.SystemType == SystemTypes.SalesManagement && Value == null)
            {
                try
                {
                    // The path is relative, so it depends on the working directory. Any failure to
                    // load the assembly or read the resource is ignored and the lookup falls
                    // through to the name fallback.
                    Assembly Ass = Assembly.LoadFrom("QuataVik.Core.GE.dll");
                    Value = (new ResourceManager("QuataVik.Core.GE.Properties.Resources", Ass)).GetString(ResourceName);
                }
                catch
                {

                }
            }
            if (Value == null)
            {
                Value = ResourceName;
            }
            return Value;
        }
        
        /// <summary>
        /// A user-defined value for the current UI culture wins over the built-in resources.
        /// Without one, this falls back to GetStringResource. The first call loads the cache
        /// through the shared connection, so the user must be logged in.
        /// </summary>
        public string GetStringResourceIncludeUserDefined(string ResourceName)
        {
            string Value = null;
            if (ResourceName == null) return "";
            string UserValue = "";
            if (StringResources().TryGetValue(ResourceName, out UserValue))
            {
                Value = UserValue;
            }
            else
            {
                Value = GetStringResource(ResourceName);
            }
            return Value;
        }

        public void ResetStringResources()
        {
            mStringResources = null;
        }

        /// <summary>
        /// Loads every STRINGRESOURCES row for the current UI culture once and keeps them until
        /// ResetStringResources or Initialize.
        /// </summary>
        private Dictionary<string, string> StringResources()
        {
            if (mStringResources == null)
            {
                Dictionary<string, string> NewStringResources = new Dictionary<string, string>();
                using (var ConnCmd = new SqlCommand())
                {
                    ConnCmd.Connection = Connection();
                    ConnCmd.CommandText = "SELECT fNAME, fVALUE FROM STRINGRESOURCES WHERE fCULTURE = @CULTURE ";
                    var mCULTURE = ConnCmd.Parameters.Add("@CULTURE", System.Data.SqlDbType.NVarChar, 6);
                    // The invariant culture has an empty name, so it is mapped to "EN-US". Other
                    // names are upper-cased, for example "hy-AM" becomes "HY-AM". The parameter's
                    // 6-character size matches CommonConstants.LenResourceCulture.
                    if (string.IsNullOrWhiteSpace(Thread.CurrentThread.CurrentUICulture.Name))
                    {
                        mCULTURE.Value = "EN-US";
                    }
                    else
                    {
                        mCULTURE.Value = Thread.CurrentThread.CurrentUICulture.Name.ToUpper();
                    }
                    using (var rd = ConnCmd.ExecuteReader())
                    {
                        var ColNameOrdinal = rd.GetOrdinal("fNAME");
                        var ColValueOrdinal = rd.GetOrdinal("fVALUE");
                        while (rd.Read())
                        {
                            // Dictionary.Add throws on a repeated fNAME, so each name should
                            // appear once per culture.
                            NewStringResources.Add(rd.GetString(ColNameOrdinal), rd.GetString(ColValueOrdinal));
                        }
                    }
                }
                // The cache is assigned only after a complete read, so a failure leaves it null
                // and the next call tries again.
                mStringResources = NewStringResources;
            }
            return mStringResources;
        }
        #endregion

        /// <summary>
        /// Returns "AMD" for the Armenia localization and "GEL" for any other.
        /// </summary>
        public virtual string NCC()
        {
            if (SettingsHelper.Localization == Localizations.Armenia)
                return "AMD";
            else
                return "GEL";
        }

        /// <summary>
        /// Builds a missing tree on first request and then serves it from mTrees. The final lookup
        /// by Name assumes the built tree's Name equals the requested one.
        /// </summary>
        public Tree GetTree(string Name)
        {
            if(mTrees == null)
            {
                mTrees = new Dictionary<string, Tree>();
            }
            if(!mTrees.ContainsKey(Name))
            {
                // The tree built with false is stored first, and then the tree built with true
                // replaces it under the same key. Only the second one is kept, but both
                // constructors run against this server.
                Tree tmpTree = new Tree(Name, this, false);
                mTrees.Add(tmpTree.Name, tmpTree);
                tmpTree = new Tree(Name, this, true);
                mTrees[tmpTree.Name] = tmpTree;
            }
            return mTrees[Name];
        }

        /// <summary>
        /// Empty hooks that subclasses override. They let subclasses react to tree node changes and
        /// supply or store the next node number; the default number is an empty string.
        /// </summary>
        public virtual void BeforeTreeNodeChange(TreeNode node, TreeNodeChange change)
        {

        }

        public virtual void AfterTreeNodeChange(TreeNode node, TreeNodeChange change)
        {

        }

        public virtual string GetNextTreeNodeNumber(Tree mTree)
        {
            return "";
        }

        public virtual void SetNextTreeNodeNumber(Tree mTree, string value)
        {

        }

        #endregion

        #region ShowMessage
        /// <summary>
        /// Sends the message through the virtual OnShowMessage, so a subclass can intercept it
        /// before ShowMessageEvent subscribers see it.
        /// </summary>
        public void ShowMessage(string msg, string title = "")
        {
            ShowMessageEventArgs e = new ShowMessageEventArgs ();
            e.Message = msg;
            e.Title = title;
            OnShowMessage(e);
        }

        protected virtual void OnShowMessage(ShowMessageEventArgs e)
        {
            if (ShowMessageEvent != null)
                ShowMessageEvent(this, e);
        }

        #endregion

        #region IAuthenticate Members

        /// <summary>
        /// Overwrites the caller's values only after B2BAuthenticated has run. Otherwise the
        /// caller's own user name and password pass through unchanged.
        /// </summary>
        void IAuthenticate.Authenticate(ref string UserName, ref string password)
        {
            if (mB2BAuthenticationCompleted)
            {
                UserName = mB2BUserName;
                password = mB2BPassword;
            }
        }

        /// <summary>
        /// Assigning any value, true or false, clears the flag; only B2BAuthenticated sets it to
        /// true.
        /// </summary>
        public bool B2BAuthenticationCompleted
        {
            get { return mB2BAuthenticationCompleted; }
            set { mB2BAuthenticationCompleted = false; }
        }

        public void B2BAuthenticated(string userName, string password)
        {
            mB2BAuthenticationCompleted = true;
            mB2BUserName = userName;
            mB2BPassword = password;
        }

        public string b2bUserName
        {
            get
            {
                return mB2BUserName;
            }
        }

        public string b2bUserPassword
        {
            get { return mB2BPassword; }
        }

        /// <summary>
        /// On first access, fetches the CPA codes from the b2b service, maps Code, Name and
        /// IsService into rows, and caches the list. The client is disposed after the fetch. A
        /// failed fetch leaves the cache null, so the next access tries again.
        /// </summary>
        public List<b2bCPACodesRowBase> B2BCPACodes
        {
            get
            {
                if (mB2BCPACodes == null)
                {
                    using (QuataVik.b2b.b2bClient b2bc = CreateB2BClient())
                    {
                        List<b2bCPACodesRowBase> BCPL = new List<b2bCPACodesRowBase>();
                        foreach (CPA cpa in b2bc.GetCPACodes())
                        {
                            b2bCPACodesRowBase row = new b2bCPACodesRowBase();
                            row.Code = cpa.Code;
                            row.Caption = cpa.Name;
                            row.IsService = cpa.IsService;
                            BCPL.Add(row);
                        }
                        mB2BCPACodes = BCPL;
                    }
                }
                return mB2BCPACodes;
            }
        }

        /// <summary>
        /// Each call returns a new client that carries the current application token. The caller
        /// owns it and must dispose it, as B2BCPACodes does.
        /// </summary>
        public QuataVik.b2b.b2bClient CreateB2BClient()
        {
            QuataVik.b2b.b2bClient client = new QuataVik.b2b.b2bClient(SettingsHelper.B2BServiceBaseAddress);
            client.Token = GetApplicationToken();
            return client;
        }

        /// <summary>
        /// The V2 client's base address is derived from the configured b2b address by
        /// B2BOAuth2Helper, and the client is given the same application token.
        /// </summary>
        public B2BClient CreateB2BV2Client()
        {
            string baseAddress = B2BOAuth2Helper.GetBaseAddress(SettingsHelper.B2BServiceBaseAddress);
            B2BClient client = new B2BClient(GetApplicationToken(), baseAddress);
            return client;
        }

        public Cloud.Client.CloudClient CreateCloudClient()
        {
            return new Cloud.Client.CloudClient(GetApplicationToken(), SettingsHelper.B2BCloudBaseAddress);
        }

        // === Page B2B ======================================================================
        #region B2B AppKey Token
        private string mApplicationToken = "";
        /// <summary>
        /// The cached token and its expiry as read by AppKeyTokensManager, together with the key
        /// serial that every token request is built from.
        /// </summary>
        private string mKeySerial = "";
        private int mExp = 0;
        /// <summary>
        /// Clears application token
        /// </summary>
        public void ClearApplicationToken()
        {
            // The expiry is reset along with the token, so the next GetApplicationToken call
            // always fetches a new one.
            mApplicationToken = string.Empty;
            mExp = 0;
        }
        /// <summary>
        /// Build time signed application token 
        /// </summary>
        public string KeySerial
        {
            get
            {
                return mKeySerial;
            }
            set
            {
                // Any change to the serial drops the cached token, so the next token request uses
                // the new serial.
                ClearApplicationToken();
                mKeySerial = value;
            }
        }
        /// <summary>
        /// Returens the b2b AppKey application token for the current server database
        /// </summary>
        /// <returns></returns>
        public string GetApplicationToken()
        {
            // The cached token is reused while AppKeyTokensManager.CheckExpiration accepts its
            // expiry with a 30-minute span. Otherwise a new token is fetched for the current
            // database and its expiry is recorded.
            if (!string.IsNullOrEmpty(mApplicationToken)
                && AppKeyTokensManager.CheckExpiration(mExp, new TimeSpan(0, 30, 0)))
                return mApplicationToken;
            else
                mApplicationToken = GetApplicationTokenByDBName(DatabaseName);
            mExp = AppKeyTokensManager.GetTokenExpiration(mApplicationToken);
            return mApplicationToken;
        }
        /// <summary>
        /// Returns the application token for the given database
        /// </summary>
        /// <param name="DBName"></param>
        /// <returns></returns>
        public string GetApplicationTokenByDBName(string DBName)
        {
            // The signed request is built from the key serial, database name and current user over
            // a master-database connection, which is disposed before the cloud call.
            string TokenRequest = null;
            using (SqlConnection SQLConnection = ConnectionManager().CreateSQLMasterDBConnection())
            {
                AppKeyTokensManager AppKeyTokensManager = new AppKeyTokensManager(SQLConnection);
                TokenRequest = AppKeyTokensManager.CreateApplicationTokenRequest(
                                        mKeySerial, DBName, UserName);
            }
            // This client is created without a token, since it is the one that obtains a token
            // from TokenRequest.
            using (Cloud.Client.CloudClient cloudClient = new Cloud.Client.CloudClient("", SettingsHelper.B2BCloudBaseAddress))
            {
                return cloudClient.AS7X.GetApplicationToken(TokenRequest);
            }
        }
        #endregion

        // === End Page B2B ======================================================================

        #endregion
        #region Abstract Functions
        public abstract ParamManagerBase CoreParams();

        /// <summary>
        /// Subclasses log in with these values; checkSubSystems lets the caller skip the subsystem
        /// check.
        /// </summary>
        public abstract void Authenticate(string serverName, string userName, string dbName, string password, bool checkSubSystems = true);

        public abstract QuataVik.Core.DBManagement.DBCreaterBase GetDBCreater(SqlConnection connection);

        public abstract QuataVik.Core.DBCache.CacheBase CacheBase();

        public abstract CommonServicesBase CSBase();

        public abstract DBManagerBase DBManager();

        public abstract ExchangeProcessorBase CreateExchangeProcessor();
        public abstract CurrencyDataProviderBase GetCurrencyDataProvider(bool bWithOutNCC = false, string CurrString = "");

        public abstract BanksDataProviderBase GetBanksDataProvider();

        public abstract DirectoriesInner.PrintTemplatesDataProvider GetPrintTemplatesTypesDataProvider();

        #endregion
    }
}
