/*
 * Reads and maintains the list of databases registered in the master database's DATABASES table.
 * Loading follows the base provider's flow. MakeSQLCommand or MakeUpdatedSQLCommand builds one
 * filtered SELECT, BeforeFillRows caches the column ordinals, and ProcessDataReaderRow turns each
 * reader row into a DatabasesRow. Most write methods call stored procedures on a connection the
 * caller supplies, while EditServerName, GetDatabaseSystemInfo and ImportBackupFile open their
 * own. Edits and deletes carry the row's 8-byte fTS value and fail when the procedure reports no
 * affected row, so callers must pass the TS read at load time.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Web;
using QuataVik.Core.Directories;

namespace QuataVik.Core.Directories
{
  public class DatabasesDataProviderBase : UpdatableDataProviderBase<DatabasesRow, BusinessObjectsServerBase>
  {

    /// <summary>
    /// A non-blank serverName narrows the listing to one server, and showSQLMaster decides whether
    /// the SQLMasterDB entry itself is listed. The query builder reads both on every load.
    /// </summary>
    public DatabasesDataProviderBase(BusinessObjectsServerBase BOS, string serverName, bool showSQLMaster)
      : base(BOS)
    {
      ServerName = serverName;
      ShowSQLMaster = showSQLMaster;
      UsingSeperateConnection = true;
    }


    private string ServerName;
    private bool ShowSQLMaster;
    
    /// <summary>
    /// A full load and a single-row reload share one builder, and passing no key yields the full
    /// list ordered by name.
    /// </summary>
    protected override SqlCommand MakeSQLCommand()
    {
      return InnerMakeUpdatedSQLCommand();
    }

    protected override SqlCommand MakeUpdatedSQLCommand(object Key)
    {
      return InnerMakeUpdatedSQLCommand(Key);
    }

    private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null)
    {
      var Cmd = new SqlCommand();
      Cmd.Connection = BOS.ConnectionManager().CreateSQLMasterDBConnection();
      // A NULL fSERVERNAME is reported as the default master server, and every server name is
      // trimmed and upper-cased, so all rows show and compare in one form.
      Cmd.CommandText =
        " SELECT fDBNAME, fCAPTION, UPPER(LTRIM(RTRIM(IsNull(fSERVERNAME, @DefaultServerName)))) AS fSERVERNAME, fTS " +
        " FROM DATABASES " +
        " WHERE 1 = 1 ";

      Cmd.Parameters.Add("@DefaultServerName", SqlDbType.NVarChar, 32).Value = BOS.MasterSQLServer;

      if (!ShowSQLMaster)
      {
        Cmd.CommandText += " AND fDBNAME <> @AccMaster ";
        Cmd.Parameters.Add("@AccMaster", SqlDbType.NVarChar, 20).Value = SettingsHelper.SQLMasterDB;
      }

      if (!string.IsNullOrWhiteSpace(ServerName))
      {
        // The filter repeats the same normalised expression, so rows with a NULL server match when
        // ServerName equals the default server; @ServerName itself is passed as given.
        Cmd.CommandText += " AND UPPER(LTRIM(RTRIM(IsNull(fSERVERNAME, @DefaultServerName)))) = @ServerName ";

        Cmd.Parameters.Add("@ServerName", SqlDbType.NVarChar, 32).Value = ServerName;
      }


      // For the Accountant system type, only databases whose mode matches the current
      // public-sector setting, or that have no mode, are listed. The literal 1 or 0 is chosen from
      // a boolean.
      if (SettingsHelper.SystemType == SystemTypes.Accountant)
      {
        Cmd.CommandText +=
          " AND (fPSMODE = " + (SettingsHelper.IsPublicSector ? "1" : "0") + " OR fPSMODE IS NULL) ";
      }

      if (Key == null)
      {
        Cmd.CommandText += " ORDER BY fDBNAME ";
      }
      else
      {
        Cmd.CommandText += " AND fDBNAME = @Name ";
        // Key must be a string, because any other type throws InvalidCastException in this cast.
        Cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = (string)Key;
      }

      return Cmd;
    }


    private int fNameOrdinal;
    private int fCaptionOrdinal;
    private int fServerNameOrdinal;
    private int fTSOrdinal;


    /// <summary>
    /// Looks up column positions once per reader so ProcessDataReaderRow can read by index; it
    /// depends on this running first.
    /// </summary>
    protected override void BeforeFillRows(SqlDataReader reader)
    {
      fNameOrdinal = reader.GetOrdinal("fDBNAME");
      fCaptionOrdinal = reader.GetOrdinal("fCAPTION");
      fServerNameOrdinal = reader.GetOrdinal("fSERVERNAME");
      fTSOrdinal = reader.GetOrdinal("fTS");
    }
    
    protected override void ProcessDataReaderRow(SqlDataReader reader)
    {
      // GetString throws on a database NULL, so fDBNAME and fCAPTION must be non-null; a NULL
      // fSERVERNAME was already replaced in the query.
      var dbRow = new DatabasesRow
      {
        Name = reader.GetString(fNameOrdinal),
        Caption = reader.GetString(fCaptionOrdinal),
        ServerName = reader.GetString(fServerNameOrdinal)
      };

      // Copies up to 8 timestamp bytes into the array DatabasesRow preallocates. This TS is what
      // Edit, EditServerName and DeleteFromDatabases expect back.
      reader.GetBytes(fTSOrdinal, 0, dbRow.TS, 0, 8);

      AddRow(dbRow);
    }
    
    public void Add(string name, string caption, SqlConnection conn)
    {
      name = SettingsHelper.RemoveIllegalChars(name);
      caption = SettingsHelper.RemoveIllegalChars(caption);
      
      using (var sqlCommand = conn.CreateCommand())
      {
        sqlCommand.CommandType = CommandType.StoredProcedure;

        if (SettingsHelper.SystemType == SystemTypes.Accountant)
        {
          sqlCommand.CommandText = "asp_addDatabaseWithPS";

          sqlCommand.Parameters.Add("@PSMode", SqlDbType.Bit).Value = SettingsHelper.IsPublicSector;
        }
        else
        {
          sqlCommand.CommandText = "asp_addDatabase";
        }


        sqlCommand.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = name;
        sqlCommand.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = caption;
        sqlCommand.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;

        sqlCommand.ExecuteNonQuery();

        if (Convert.ToInt32(sqlCommand.Parameters["@Status"].Value) == 2)
        {
          throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, name, Resources.Database));
        }
        if (Convert.ToInt32(sqlCommand.Parameters["@Status"].Value) == 3)
        {
          throw new ASException(string.Format(Resources.DatabaseExists, Resources.Databases, name));
        }
      }
    }

    public void Add(string name, string caption, string serverName, SqlConnection conn)
    {
      name = SettingsHelper.RemoveIllegalChars(name);
      caption = SettingsHelper.RemoveIllegalChars(caption);
      serverName = SettingsHelper.RemoveIllegalChars(serverName);

      using (var sqlCommand = conn.CreateCommand())
      {
        sqlCommand.CommandType = CommandType.StoredProcedure;
        sqlCommand.CommandText = "asp_addDatabaseWithServerName";

        sqlCommand.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = name;
        sqlCommand.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = caption;
        
        if (SettingsHelper.SystemType == SystemTypes.Accountant)
        {
          sqlCommand.Parameters.Add("@PSMode", SqlDbType.Bit).Value = SettingsHelper.IsPublicSector;
        }


        sqlCommand.Parameters.Add("@ServerName", SqlDbType.NVarChar, 32).Value = serverName;

        sqlCommand.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;

        sqlCommand.ExecuteNonQuery();

        if (Convert.ToInt32(sqlCommand.Parameters["@Status"].Value) == 2)
        {
          throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, name, Resources.Database));
        }
        if (Convert.ToInt32(sqlCommand.Parameters["@Status"].Value) == 3)
        {
          throw new ASException(string.Format(Resources.DatabaseExists, Resources.Databases, name));
        }
      }
    }

    public void Edit(string name, string caption, byte[] TS, SqlConnection conn)
    {
      using (var sqlCommand = conn.CreateCommand())
      {
        sqlCommand.CommandType = CommandType.StoredProcedure;
        sqlCommand.CommandText = "asp_editDatabase";

        sqlCommand.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = name;
        sqlCommand.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = caption;
        sqlCommand.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
        sqlCommand.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;

        sqlCommand.ExecuteNonQuery();

        if (Convert.ToInt32(sqlCommand.Parameters["@RowCount"].Value) == 0)
        {
          throw new ASException(Resources.RowChangedWhenEdited);
        }
      }
    }

    /// <summary>
    /// Runs on its own master-database connection, disposed at the end. A blank server name is
    /// stored as NULL, which the listing shows as the default master server. Otherwise the name is
    /// trimmed and upper-cased, so " srv1 " becomes "SRV1", matching the form the listing compares
    /// against.
    /// </summary>
    public void EditServerName(string databaseName, string serverName, byte[] TS)
    {
      using (var sqlCommandConn = BOS.ConnectionManager().CreateSQLMasterDBConnection())
      using (var sqlCommand = sqlCommandConn.CreateCommand())
      {
        sqlCommand.CommandType = CommandType.StoredProcedure;
        sqlCommand.CommandText = "asp_EditOnlyDBServerName";

        sqlCommand.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = databaseName;
        sqlCommand.Parameters.Add("@ServerName", SqlDbType.NVarChar, 32).Value = !string.IsNullOrWhiteSpace(serverName) ? serverName.Trim().ToUpper() : (object)DBNull.Value;
        sqlCommand.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
        sqlCommand.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;

        sqlCommand.ExecuteNonQuery();

        if (Convert.ToInt32(sqlCommand.Parameters["@RowCount"].Value) == 0)
        {
          throw new ASException(Resources.RowChangedWhenEdited);
        }
      }
    }

    /// <summary>
    /// Refuses to delete the database the business server is currently using. Otherwise, message
    /// becomes the delete confirmation, prefixed with the missing-file message when the database is
    /// not found on serverName.
    /// </summary>
    public void ValidateDelete(string serverName, string name, ref string message)
    {
      if (name == BOS.DatabaseName)
      {
        throw new ASException(Resources.CurrDBDel);
      }

      message = string.Format(Resources.ConfDBDel, name);
      if (!BOS.DBManager().ExistDB(name, serverName))
      {
        message = string.Format(Resources.ErrFileIsntExists, Resources.Databases, name) + " " + message;
      }
    }
    
    /// <summary>
    /// Removes only the DATABASES entry, with the same TS check as Edit; user links are removed
    /// separately by DeleteFromUserDB.
    /// </summary>
    public void DeleteFromDatabases(string databaseName, byte[] TS, SqlConnection conn)
    {
      using (var sqlCommand = conn.CreateCommand())
      {
        sqlCommand.CommandType = CommandType.StoredProcedure;
        sqlCommand.CommandText = "asp_deleteDatabase";

        sqlCommand.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = databaseName;
        sqlCommand.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
        sqlCommand.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;

        sqlCommand.ExecuteNonQuery();

        if (Convert.ToInt32(sqlCommand.Parameters["@RowCount"].Value) == 0)
        {
          throw new ASException(Resources.RowChangedWhenDeleted);
        }
      }
    }

    /// <summary>
    /// When subsystemAccess is false, nothing is sent and the method returns without error.
    /// </summary>
    public void AddUserDB(short userId, string databaseName, short subsystem, bool subsystemAccess, SqlConnection conn)
    {
      if (subsystemAccess)
      {

        using (var sqlCommand = conn.CreateCommand())
        {
          sqlCommand.CommandType = CommandType.StoredProcedure;
          sqlCommand.CommandText = "asp_addUserDB";

          sqlCommand.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = userId;
          sqlCommand.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = databaseName;
          sqlCommand.Parameters.Add("@Subsystem", SqlDbType.SmallInt).Value = subsystem;
          sqlCommand.ExecuteNonQuery();
        }
      }
    }

    
    public void DeleteFromUserDB(string databaseName, SqlConnection conn)
    {

      using (var sqlCommand = conn.CreateCommand())
      {
        sqlCommand.CommandType = CommandType.StoredProcedure;
        sqlCommand.CommandText = "asp_deleteUserDBbyDatabase";

        sqlCommand.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = databaseName;
        sqlCommand.ExecuteNonQuery();
      }

    }

    /// <summary>
    /// Fails early when the database is missing on serverName, then connects to that database.
    /// Every ref argument except databaseVersionNumber is overwritten from the procedure's outputs,
    /// so serverName becomes the name the server reports. A NULL file path becomes an empty string.
    /// </summary>
    public void GetDatabaseSystemInfo(ref string databaseName, ref string databaseSize, ref string unallocatedSpace,
      ref string serverName, ref string databaseFullPath, ref string databaseVersionNumber)
    {
      if (!BOS.DBManager().ExistDB(databaseName, serverName))
      {
        throw new ASException(string.Format(Resources.ErrFileIsntExists, Resources.Databases, databaseName));
      }
      
      using (var sqlCommandConn = BOS.ConnectionManager().CreateConnection(databaseName, serverName, false))
      using (var sqlCommand = sqlCommandConn.CreateCommand())
      {
        sqlCommand.CommandType = CommandType.StoredProcedure;
        sqlCommand.CommandText = "asp_databaseSystemInfo";

        sqlCommand.Parameters.Add("@databaseName", SqlDbType.NVarChar, 20).Direction = ParameterDirection.Output;
        sqlCommand.Parameters.Add("@databaseSize", SqlDbType.NVarChar, 18).Direction = ParameterDirection.Output;
        sqlCommand.Parameters.Add("@unallocatedSpace", SqlDbType.NVarChar, 18).Direction = ParameterDirection.Output;
        sqlCommand.Parameters.Add("@serverName", SqlDbType.NVarChar, 50).Direction = ParameterDirection.Output;
        sqlCommand.Parameters.Add("@DBFullPath", SqlDbType.NVarChar, 260).Direction = ParameterDirection.Output;

        sqlCommand.ExecuteNonQuery();

        databaseName = Convert.ToString(sqlCommand.Parameters["@databaseName"].Value);
        databaseSize = Convert.ToString(sqlCommand.Parameters["@databaseSize"].Value);
        unallocatedSpace = Convert.ToString(sqlCommand.Parameters["@unallocatedSpace"].Value);
        serverName = Convert.ToString(sqlCommand.Parameters["@serverName"].Value);
        databaseFullPath = Convert.IsDBNull(sqlCommand.Parameters["@DBFullPath"].Value) ? "" : Convert.ToString(sqlCommand.Parameters["@DBFullPath"].Value);

        // Reuses the same command and connection for a plain query of the PARAMS row with fPARID
        // 2. ExecuteScalar returns null when no row exists, and databaseVersionNumber then keeps
        // the caller's value.
        sqlCommand.CommandType = CommandType.Text;

        sqlCommand.CommandText = " SELECT fVALUE FROM PARAMS WHERE fPARID = 2";

        var versionNumberOrNull = sqlCommand.ExecuteScalar();

        if (versionNumberOrNull != null)
        {
          databaseVersionNumber = versionNumberOrNull.ToString();
        }
      }
    }

    /// <summary>
    /// Copies the file in 100000-byte chunks, writing directly when IsLocalDatabase is set and
    /// otherwise sending each chunk to a master-database procedure on serverName. For a 250000-byte
    /// file, the reads return 100000, 100000, 50000 and 0 at offsets 0, 100000, 200000 and 250000.
    /// The loop stops only after a zero-byte read, so both branches make one last pass with
    /// bytesRead 0.
    /// </summary>
    public void ImportBackupFile(string serverName, string sourceFile, string destFile)
    {
      using (var src = new FileStream(sourceFile, FileMode.Open, FileAccess.Read))
      {
        var buffer = new byte[100000];
        var bytesRead = 0;
        long offset = 0;
        if (SettingsHelper.IsLocalDatabase)
        {
          do
          {
            bytesRead = src.Read(buffer, 0, 100000);
            // The file is reopened for each chunk and written at the running offset. The first
            // chunk truncates any existing file, so no old tail remains.
            using (var fs = new FileStream(destFile, offset == 0 ? FileMode.Create : FileMode.OpenOrCreate, FileAccess.Write))
            {
              fs.Position = offset;
              fs.Write(buffer, 0, bytesRead);
            }

            offset += bytesRead;
          }
          while (bytesRead > 0);
        }
        else
        {
          using (var conn = BOS.ConnectionManager().CreateConnection("master", serverName, false))
          using (var send = conn.CreateCommand())
          {
            send.CommandTimeout = CommonConstants.LongQueryTimeout;
            send.CommandType = CommandType.StoredProcedure;
            // Each call sends the whole buffer with the target offset, and @bytesRead tells how
            // many of its leading bytes came from this read. The long timeout applies to every
            // call.
            send.CommandText = "master.dbo.asp_SendFile";
            send.Parameters.Add("@DestFile", SqlDbType.NVarChar, 4000).Value = destFile;
            send.Parameters.Add("@buffer", SqlDbType.Binary);
            send.Parameters.Add("@offset", SqlDbType.BigInt);
            send.Parameters.Add("@bytesRead", SqlDbType.Int);

            do
            {
              bytesRead = src.Read(buffer, 0, 100000);
              send.Parameters["@buffer"].Value = buffer;
              send.Parameters["@offset"].Value = offset;
              send.Parameters["@bytesRead"].Value = bytesRead;
              send.ExecuteNonQuery();
              offset += bytesRead;
            }
            while (bytesRead > 0);
          }
        }
      }
    }
  }
}
