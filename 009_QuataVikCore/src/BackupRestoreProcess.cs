/*
 * Backs up, restores and copies a SQL Server database, reporting progress and failures through the
 * BackupRestoreProgress event. The constructor picks the connection: the server objects' own
 * connection when the target is their current database, otherwise a new connection to master that
 * each public operation closes when it ends. A backup runs BACKUP DATABASE to a .bak file, zips it
 * either in process or through master.dbo.asp_Zip, and may then delete the .bak. A restore unzips
 * the archive and runs RESTORE over the target's existing files. Server commands pass their
 * messages to HandleInfoMessage, and ExecuteCheckingInfoMessages turns a recorded error into an
 * ASException once the command returns.
 */
using QuataVik.Core;
using QuataVik.Core.Text;
using Ionic.Zip;
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;

public class BackupRestoreProcess
{
  private BusinessObjectsServerBase BOS;
  private SqlConnection connection;
  /// <summary>
  /// True only when the constructor opened its own connection to master; each public operation then
  /// closes that connection at its end, and nothing here reopens it.
  /// </summary>
  private bool newConnection;
  private string ServerName;
  private string DatabaseName;
  private string BackupPath;
  /// <summary>
  /// Read once in the constructor; together with SettingsHelper.IsLocalDatabase it decides whether
  /// the intermediate .bak file is deleted after a backup or restore.
  /// </summary>
  private bool IsSqlObjectsUpToDate;
  /// <summary>
  /// First error above severity 9 that HandleInfoMessage records during the current
  /// ExecuteCheckingInfoMessages call, or null.
  /// </summary>
  private string infoMessageError;

  public event BackupRestoreProcess.BackupRestoreProgressEventHandler BackupRestoreProgress;

  public BackupRestoreProcess(
    BusinessObjectsServerBase BOS,
    string serverName,
    string databaseName,
    string backupPath)
  {
    this.BOS = BOS;
    this.ServerName = serverName;
    this.DatabaseName = databaseName;
    this.BackupPath = backupPath;
    // When the target is the server objects' current database, their existing connection is reused
    // and left open afterwards, and the up-to-date check runs against that database instead of
    // master.
    if (this.DatabaseName == BOS.DatabaseName)
    {
      this.connection = BOS.Connection();
      this.newConnection = false;
      this.IsSqlObjectsUpToDate = BOS.CSBase().IsSqlObjectsUpToDate(this.connection, BOS.DatabaseName);
    }
    else
    {
      this.connection = BOS.ConnectionManager().CreateConnection("master", this.ServerName, false);
      this.newConnection = true;
      this.IsSqlObjectsUpToDate = BOS.CSBase().IsSqlObjectsUpToDate(this.connection, "master");
    }
  }

  public void BackupProcess(string fileName, string comment, DateTime date)
  {
    // No extension yet: ".bak" is added for the backup file and the archive extension for the zip,
    // so path D:\Bk with name db1 gives D:\Bk\db1.bak.
    string backupFileName = this.BackupPath + "\\" + fileName;
    try
    {
      // Outside the Accountant and MarketPlace system types, an asp_Zip procedure with exactly two
      // parameters is reported to subscribers with the ErrOldSqlObjectsDll error, but the backup
      // still goes on.
      if (SettingsHelper.SystemType != SystemTypes.Accountant && SettingsHelper.SystemType != SystemTypes.MarketPlace)
      {
        if (BOS.CSBase().GetSpParamCount(connection, "asp_Zip") == 2)
        {
          BackupRestoreProgeressEventArgs progeressEventArgs = new BackupRestoreProgeressEventArgs();
          progeressEventArgs.Exception = new ASException(Resources.ErrOldSqlObjectsDll);
          progeressEventArgs.Message = "";
          if (this.BackupRestoreProgress != null)
            this.BackupRestoreProgress(progeressEventArgs);
        }
      }
      // Order matters: the archive step reads the .bak file and its size, so it must follow the
      // backup, and the .bak may only be deleted after it.
      this.CreateBackupFile(this.DatabaseName, backupFileName, true);
      if (SettingsHelper.IsLocalDatabase)
        this.CreateLocalBackupArchive(backupFileName, comment);
      else
        this.CreateBackupArchive(backupFileName, comment);
      if (SettingsHelper.IsLocalDatabase || this.IsSqlObjectsUpToDate)
        BOS.CSBase().DeleteBackupFile(this.connection, backupFileName + ".bak");
    }
    catch
    {
      throw;
    }
    finally
    {
      if (this.newConnection)
        this.connection.Close();
    }
    BOS.CSBase().UpdateDBLastBackupDate(this.DatabaseName, date);
  }

  /// <summary>
  /// Runs BACKUP DATABASE into fileName + ".bak". NOINIT appends a new backup set when the file
  /// already exists, and STATS = 1 makes the server send a progress message for each percent. With
  /// handleInfoMessages false, no handler is attached and the connection's message setting stays as
  /// it was.
  /// </summary>
  private void CreateBackupFile(string databaseName, string fileName, bool handleInfoMessages = true)
  {
    using (SqlCommand command = this.connection.CreateCommand())
    {
      command.CommandTimeout = CommonConstants.LongQueryTimeout;
      bool fireOnUserErrors = command.Connection.FireInfoMessageEventOnUserErrors;
      if (handleInfoMessages)
      {
        command.Connection.InfoMessage += new SqlInfoMessageEventHandler(this.HandleInfoMessage);
        // With this flag set, user errors arrive as InfoMessage events instead of exceptions, so
        // HandleInfoMessage records them and ExecuteCheckingInfoMessages throws afterwards.
        command.Connection.FireInfoMessageEventOnUserErrors = true;
      }
      command.CommandText = "BACKUP DATABASE @DBName TO DISK = @BackupFileName WITH NOINIT, NOUNLOAD, NOSKIP, STATS = 1, NOFORMAT ";
      command.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = databaseName;
      command.Parameters.Add("@BackupFileName", SqlDbType.NVarChar, 4000).Value = fileName + ".bak";
      try
      {
        this.ExecuteCheckingInfoMessages(command);
      }
      finally
      {
        if (handleInfoMessages)
          command.Connection.InfoMessage -= new SqlInfoMessageEventHandler(this.HandleInfoMessage);
        command.Connection.FireInfoMessageEventOnUserErrors = fireOnUserErrors;
      }
    }
  }

  /// <summary>
  /// Zips the .bak in process into fileName plus the backup extension, reporting progress through
  /// HandleSaveProgress; the comment is built before saving, while the .bak still exists.
  /// </summary>
  private void CreateLocalBackupArchive(string fileName, string comment)
  {
    try
    {
      ZipFile zipFile = new ZipFile(fileName + CommonConstants.BackupsExtension(), Encoding.Default);
      try
      {
        zipFile.UseZip64WhenSaving = Zip64Option.AsNecessary;
        zipFile.ParallelDeflateThreshold = -1L;
        zipFile.SaveProgress += new EventHandler<SaveProgressEventArgs>(this.HandleSaveProgress);
        // The empty directory path stores the entry at the archive root under its bare file name,
        // so the archive holds one root-level entry, the shape UnzipLocalBackupArchive requires.
        zipFile.AddFile(fileName + ".bak", "");
        string zipComment = this.GenerateZipComment(fileName, comment);
        zipFile.Comment = SettingsHelper.Localization != Localizations.Armenia ? StringExtension.ToGeorgianANSI(zipComment) : StringExtension.ToArmenianANSI(zipComment);
        zipFile.Save();
      }
      finally
      {
        if (zipFile != null)
          zipFile.Dispose();
      }
    }
    catch (FileNotFoundException ex)
    {
      BackupRestoreProgeressEventArgs progeressEventArgs = new BackupRestoreProgeressEventArgs();
      progeressEventArgs.Exception = new ASException(ex.Message);
      progeressEventArgs.Message = "";
      if (this.BackupRestoreProgress != null)
        this.BackupRestoreProgress(progeressEventArgs);
    }
    catch (Exception ex)
    {
      throw new ASException(ex.Message);
    }
  }

  private void CreateBackupArchive(string fileName, string comment)
  {
    string zipComment = this.GenerateZipComment(fileName, comment);
    using (SqlCommand command = this.connection.CreateCommand())
    {
      command.CommandTimeout = CommonConstants.LongQueryTimeout;
      command.Connection.InfoMessage += new SqlInfoMessageEventHandler(this.HandleInfoMessage);
      bool fireOnUserErrors = command.Connection.FireInfoMessageEventOnUserErrors;
      command.Connection.FireInfoMessageEventOnUserErrors = true;
      command.CommandText = "SELECT PARAMETER_NAME FROM master.INFORMATION_SCHEMA.PARAMETERS WHERE specific_name = 'asp_Zip' ";
      // The reader is disposed before the same command runs again, because an open reader blocks
      // further commands on the connection unless MARS is enabled.
      using (SqlDataReader sqlDataReader = command.ExecuteReader())
      {
        while (sqlDataReader.Read())
        {
          if (sqlDataReader.GetString(0) == "@Extension")
          {
            command.Parameters.Add("@Extension", SqlDbType.NVarChar, 4000).Value = CommonConstants.BackupsExtension();
            break;
          }
        }
      }
      command.CommandType = CommandType.StoredProcedure;
      command.CommandText = "master.dbo.asp_Zip";
      command.Parameters.Add("@BackupFile", SqlDbType.NVarChar, 4000).Value = fileName;
      command.Parameters.Add("@Comment", SqlDbType.VarBinary, 8000);
      if (SettingsHelper.Localization == Localizations.Armenia)
        command.Parameters["@Comment"].Value = StringConverter.ToArmenianANSI(zipComment);
      else
        command.Parameters["@Comment"].Value = StringConverter.ToGeorgianANSI(zipComment);
      try
      {
        this.ExecuteCheckingInfoMessages(command);
      }
      finally
      {
        command.Connection.InfoMessage -= new SqlInfoMessageEventHandler(this.HandleInfoMessage);
        command.Connection.FireInfoMessageEventOnUserErrors = fireOnUserErrors;
      }
    }
  }

  /// <summary>
  /// Builds the archive comment from the database name, the caller's caption, the uncompressed .bak
  /// size and the current user name; it must run while the .bak file still exists.
  /// </summary>
  private string GenerateZipComment(string file, string comment)
  {
    DocumentBodyWriter documentBodyWriter = new DocumentBodyWriter();
    documentBodyWriter.WriteString("DBNAME", this.DatabaseName);
    documentBodyWriter.WriteString("CAPTION", comment);
    documentBodyWriter.WriteString("UNCOMPSIZE", Convert.ToString(this.GetBackupFileUncompSize(file)));
    documentBodyWriter.WriteString("USER", this.BOS.UserName);
    return documentBodyWriter.Body();
  }

  /// <summary>
  /// For local databases the file size is read directly; otherwise the server function
  /// asf_GetFileSize measures it, and a result with no row gives 0.
  /// </summary>
  private long GetBackupFileUncompSize(string file)
  {
    if (SettingsHelper.IsLocalDatabase)
    {
      FileInfo fileInfo = new FileInfo(file + ".bak");
      return fileInfo.Length;
    }
    using (SqlCommand command = this.connection.CreateCommand())
    {
      command.CommandText = "SELECT master.dbo.asf_GetFileSize(@BackupFile)";
      command.Parameters.Add("@BackupFile", SqlDbType.NVarChar, 4000).Value = file + ".bak";
      using (SqlDataReader sqlDataReader = command.ExecuteReader())
      {
        if (sqlDataReader.Read())
          return Convert.ToInt64(sqlDataReader[0]);
        return 0;
      }
    }
  }

  private void HandleSaveProgress(object sender, SaveProgressEventArgs e)
  {
    if (e.EventType != ZipProgressEventType.Saving_EntryBytesRead)
      return;
    BackupRestoreProgeressEventArgs progeressEventArgs = new BackupRestoreProgeressEventArgs();
    // Percent of the entry written: 512 of 2048 bytes gives 512 / 20.48 = 25, sent as the text
    // "25".
    progeressEventArgs.Message = Convert.ToString(Convert.ToInt16((double) e.BytesTransferred / (0.01 * (double) e.TotalBytesToTransfer)));
    if (this.BackupRestoreProgress == null)
      return;
    this.BackupRestoreProgress(progeressEventArgs);
  }

  /// <summary>
  /// Restores the target database from an archive in BackupPath. Any failure is reported through
  /// BackupRestoreProgress instead of being thrown; the finally block then deletes the .bak when
  /// allowed, sets multi-user mode and closes an own connection.
  /// </summary>
  public void RestoreProcess(string backupArchive)
  {
    string backupFile = "";
    try
    {
      // In emergency mode single-user is not requested, yet SetMultiUser still runs in the finally
      // block.
      if (!this.BOS.EmergencyMode)
        this.SetSingleUser();
      // Swaps the archive extension for "bak" while keeping its first character: with extension
      // ".xyz", "db1.xyz" (length 7) gives Remove(7 - 4 + 1 = 4), so "db1." plus "bak" makes
      // "db1.bak".
      backupFile = this.BackupPath + "\\" + backupArchive.Remove(checked (backupArchive.Length - CommonConstants.BackupsExtension().Length + 1)) + "bak";
      // A .bak that is already extracted on the server is used as is: progress is reported as 100
      // and no unzip runs.
      if (this.BOS.CSBase().FileExists(this.connection, backupFile))
      {
        BackupRestoreProgeressEventArgs progeressEventArgs = new BackupRestoreProgeressEventArgs();
        progeressEventArgs.Message = "100";
        if (this.BackupRestoreProgress != null)
          this.BackupRestoreProgress(progeressEventArgs);
      }
      else
        backupFile = this.BackupPath + "\\" + (SettingsHelper.IsLocalDatabase ? this.UnzipLocalBackupArchive(backupArchive) : this.UnzipBackupArchive(backupArchive));
      // A .bak name is restored. An empty unzip result, which leaves only BackupPath plus the
      // separator, does nothing. Any other name raises the ErrRestoring2011Backup error.
      if (StringExtension.Right(backupFile.Trim(), 4) == ".bak")
        this.RestoreDatabaseFromBackup(backupFile);
      else if (!(backupFile.Trim() == this.BackupPath + "\\"))
        throw new ASException(Resources.ErrRestoring2011Backup);
    }
    catch (Exception ex)
    {
      BackupRestoreProgeressEventArgs progeressEventArgs = new BackupRestoreProgeressEventArgs();
      progeressEventArgs.Exception = ex;
      progeressEventArgs.Message = "";
      if (this.BackupRestoreProgress != null)
        this.BackupRestoreProgress(progeressEventArgs);
    }
    finally
    {
      if (SettingsHelper.IsLocalDatabase || this.IsSqlObjectsUpToDate)
        this.BOS.CSBase().DeleteBackupFile(this.connection, backupFile);
      this.SetMultiUser();
      if (this.newConnection)
        this.connection.Close();
    }
  }

  /// <summary>
  /// Closing brackets in the name are doubled so it stays one quoted identifier; any failure is
  /// replaced by the ErrRestoringMustExclusive error.
  /// </summary>
  private void SetSingleUser()
  {
    try
    {
      using (SqlCommand command = this.connection.CreateCommand())
      {
        command.CommandText = "ALTER DATABASE [" + this.DatabaseName.Replace("]", "]]") + "] SET SINGLE_USER ";
        command.ExecuteNonQuery();
      }
    }
    catch
    {
      throw new ASException(Resources.ErrRestoringMustExclusive);
    }
  }

  private void SetMultiUser()
  {
    using (SqlCommand command = this.connection.CreateCommand())
    {
      command.CommandText = "ALTER DATABASE [" + this.DatabaseName.Replace("]", "]]") + "] SET MULTI_USER ";
      command.ExecuteNonQuery();
    }
  }

  private string UnzipLocalBackupArchive(string backupArchive)
  {
    using (ZipFile zip = ZipFile.Read(this.BackupPath + "\\" + backupArchive))
    {
      zip.ExtractProgress += new EventHandler<ExtractProgressEventArgs>(this.HandleExtractProgress);
      // Only a single-entry archive is accepted, and its entry name must resolve inside BackupPath
      // before anything is extracted.
      if (zip.Entries.Count != 1)
        throw new Exception("Archive file must contain only one backup file");
      if (!IsInsideFolder(this.BackupPath, zip[0].FileName))
        throw new Exception("Archive file contains an invalid backup file name");
      zip[0].Extract(this.BackupPath);
      return zip[0].FileName;
    }
  }

  /// <summary>
  /// True only when the entry resolves strictly below the folder: with folder C:\B, "x.bak" passes,
  /// "..\x.bak" resolves to C:\x.bak and fails, and an empty name resolves to C:\B\ itself and
  /// fails the length test.
  /// </summary>
  private static bool IsInsideFolder(string folder, string entryName)
  {
    string basePath = Path.GetFullPath(folder + "\\");
    string targetPath = Path.GetFullPath(Path.Combine(basePath, entryName));
    return targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) && targetPath.Length > basePath.Length;
  }

  private string UnzipBackupArchive(string backupArchive)
  {
    using (SqlCommand command = this.connection.CreateCommand())
    {
      command.CommandTimeout = CommonConstants.LongQueryTimeout;
      command.Connection.InfoMessage += new SqlInfoMessageEventHandler(this.HandleInfoMessage);
      bool fireOnUserErrors = command.Connection.FireInfoMessageEventOnUserErrors;
      command.Connection.FireInfoMessageEventOnUserErrors = true;
      command.CommandType = CommandType.StoredProcedure;
      command.CommandText = "master.dbo.asp_Unzip";
      command.Parameters.Add("@BackupPath", SqlDbType.NVarChar, 4000).Value = this.BackupPath;
      command.Parameters.Add("@BackupArchive", SqlDbType.NVarChar, 4000).Value = backupArchive;
      command.Parameters.Add("@BackupFile", SqlDbType.NVarChar, 4000).Direction = ParameterDirection.Output;
      try
      {
        this.ExecuteCheckingInfoMessages(command);
      }
      finally
      {
        command.Connection.InfoMessage -= new SqlInfoMessageEventHandler(this.HandleInfoMessage);
        command.Connection.FireInfoMessageEventOnUserErrors = fireOnUserErrors;
      }
      // A DBNull output becomes an empty string, which RestoreProcess treats as nothing to
      // restore.
      return Convert.ToString(command.Parameters["@BackupFile"].Value);
    }
  }

  /// <summary>
  /// Restores fileName over the target database's own files. It reads the target's physical file
  /// paths and the logical names inside the backup, restores WITH REPLACE while moving those
  /// logical files onto the existing paths, then renames them to DatabaseName and DatabaseName_log.
  /// The target must already exist, because its file list is read first.
  /// </summary>
  private void RestoreDatabaseFromBackup(string fileName)
  {
    int typeOrdinal = 0;
    int logicalNameOrdinal = 0;
    string fileType = null;
    string backupDataLogicalName = "";
    string backupLogLogicalName = "";
    string databaseDataFileName = "";
    string databaseLogFileName = "";
    using (SqlCommand command = this.connection.CreateCommand())
    {
      command.CommandText = "SELECT physical_name, type_desc FROM [" + this.DatabaseName.Replace("]", "]]") + "].sys.database_files ";
      using (SqlDataReader sqlDataReader = command.ExecuteReader())
      {
        while (sqlDataReader.Read())
        {
          switch (sqlDataReader.GetString(1).ToUpper())
          {
            case "ROWS":
              databaseDataFileName = sqlDataReader.GetString(sqlDataReader.GetOrdinal("physical_name"));
              break;
            case "LOG":
              databaseLogFileName = sqlDataReader.GetString(sqlDataReader.GetOrdinal("physical_name"));
              break;
          }
        }
      }
      command.CommandText = "RESTORE FILELISTONLY FROM DISK = @DiskName ";
      command.Parameters.Add("@DiskName", SqlDbType.NVarChar, 4000).Value = fileName;
      using (SqlDataReader sqlDataReader = command.ExecuteReader())
      {
        typeOrdinal = sqlDataReader.GetOrdinal("Type");
        logicalNameOrdinal = sqlDataReader.GetOrdinal("LogicalName");
        while (sqlDataReader.Read())
        {
          fileType = sqlDataReader.GetString(typeOrdinal);
          if (fileType == "D")
            backupDataLogicalName = sqlDataReader.GetString(logicalNameOrdinal);
          else if (fileType == "L")
            backupLogLogicalName = sqlDataReader.GetString(logicalNameOrdinal);
        }
      }
      // A database cannot be restored while this connection is using it, so the shared connection
      // moves to master and is moved back in finally.
      if (!this.newConnection)
        command.Connection.ChangeDatabase("master");
      command.CommandTimeout = CommonConstants.LongQueryTimeout;
      bool fireOnUserErrors = command.Connection.FireInfoMessageEventOnUserErrors;
      command.Connection.InfoMessage += new SqlInfoMessageEventHandler(this.HandleInfoMessage);
      command.Connection.FireInfoMessageEventOnUserErrors = true;
      command.CommandText = "RESTORE DATABASE @DBName FROM DISK = @BackupFile WITH STATS = 1, RECOVERY, REPLACE , MOVE @DBLogicalName TO @DBFile, MOVE @LogLogicalName TO @LogFile ";
      command.Parameters.Clear();
      command.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = this.DatabaseName;
      command.Parameters.Add("@BackupFile", SqlDbType.NVarChar, 4000).Value = fileName;
      command.Parameters.Add("@DBLogicalName", SqlDbType.NVarChar, 128).Value = backupDataLogicalName;
      command.Parameters.Add("@DBFile", SqlDbType.NVarChar, 255).Value = databaseDataFileName;
      command.Parameters.Add("@LogLogicalName", SqlDbType.NVarChar, 128).Value = backupLogLogicalName;
      command.Parameters.Add("@LogFile", SqlDbType.NVarChar, 255).Value = databaseLogFileName;
      try
      {
        this.ExecuteCheckingInfoMessages(command);
      }
      finally
      {
        command.Connection.InfoMessage -= new SqlInfoMessageEventHandler(this.HandleInfoMessage);
        command.Connection.FireInfoMessageEventOnUserErrors = fireOnUserErrors;
        if (!this.newConnection)
          command.Connection.ChangeDatabase(this.BOS.DatabaseName);
      }
      // The renames run after the restore; quotes and brackets are doubled so names containing '
      // or ] stay inside their literals.
      command.CommandText = "ALTER DATABASE [" + this.DatabaseName.Replace("]", "]]") + "] MODIFY FILE (NAME = N'" + backupDataLogicalName.Replace("'", "''") + "', NEWNAME = N'" + this.DatabaseName.Replace("'", "''") + "') ";
      command.ExecuteNonQuery();
      command.CommandText = "ALTER DATABASE [" + this.DatabaseName.Replace("]", "]]") + "] MODIFY FILE (NAME = N'" + backupLogLogicalName.Replace("'", "''") + "', NEWNAME = N'" + this.DatabaseName.Replace("'", "''") + "_log') ";
      command.ExecuteNonQuery();
    }
  }

  private void HandleExtractProgress(object sender, ExtractProgressEventArgs e)
  {
    if (e.EventType != ZipProgressEventType.Extracting_EntryBytesWritten)
      return;
    BackupRestoreProgeressEventArgs progeressEventArgs = new BackupRestoreProgeressEventArgs();
    progeressEventArgs.Message = Convert.ToString(Convert.ToInt16((double) e.BytesTransferred / (0.01 * (double) e.TotalBytesToTransfer)));
    if (this.BackupRestoreProgress == null)
      return;
    this.BackupRestoreProgress(progeressEventArgs);
  }

  /// <summary>
  /// Copies sourceDatabaseName into the target database: it backs the source up to
  /// BackupPath\&lt;source&gt;_Duplicate.bak, restores that file over the target and deletes it.
  /// The target is not switched to single-user here.
  /// </summary>
  public void CopyDatabase(string sourceDatabaseName)
  {
    string fileName = this.BackupPath + "\\" + sourceDatabaseName + "_Duplicate";
    try
    {
      this.CreateBackupFile(sourceDatabaseName, fileName, false);
      this.RestoreDatabaseFromBackup(fileName + ".bak");
      this.BOS.CSBase().DeleteBackupFile(this.connection, fileName + ".bak");
    }
    catch
    {
      throw;
    }
    finally
    {
      if (this.newConnection)
        this.connection.Close();
    }
  }

  private void HandleInfoMessage(object sender, SqlInfoMessageEventArgs e)
  {
    foreach (SqlError error in e.Errors)
    {
      // Severity 9 or lower is informational and is forwarded as progress text (for example STATS
      // percentages). Higher severities arrive here too, because FireInfoMessageEventOnUserErrors
      // is set, so the first one is recorded and thrown once the command returns.
      if (error.Class <= 9)
      {
        BackupRestoreProgeressEventArgs progeressEventArgs = new BackupRestoreProgeressEventArgs();
        progeressEventArgs.Message = error.Message;
        if (this.BackupRestoreProgress != null)
          this.BackupRestoreProgress(progeressEventArgs);
      }
      else if (this.infoMessageError == null)
        this.infoMessageError = error.Message;
    }
  }

  private void ExecuteCheckingInfoMessages(SqlCommand command)
  {
    // Cleared first so that an error recorded during an earlier command is not thrown for this
    // one.
    this.infoMessageError = null;
    command.ExecuteNonQuery();
    if (this.infoMessageError != null)
      throw new ASException(this.infoMessageError);
  }

  public delegate void BackupRestoreProgressEventHandler(
    BackupRestoreProgeressEventArgs progress);
}
