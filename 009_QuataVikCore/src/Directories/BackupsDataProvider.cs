/*
 * Lists the backup archives in a server's backup directory as BackupsRow objects, and copies
 * single backup files between that directory and a client path in fixed-size chunks. Rows come
 * either from a query on the asf_GetListOfBackups function in the master database, read back
 * through BeforeFillRows and ProcessDataReaderRow, or from a direct scan of the directory in
 * FillData and FillUpdatedRows, where each archive's zip comment is parsed. Both paths decode a
 * comment through DocumentBodyReader and fill the same row properties. The directory found by
 * either listing path is kept in mBackupPath, and FillUpdatedRows, ExportBackupFile and
 * ImportBackupFile join file names to it, so a listing must run before those calls. Copies use
 * local file streams when the database is local and stored procedures on the server otherwise, and
 * FileTransferProgress is raised after each chunk.
 */
using System;

using System.Data.SqlClient;

using System.Globalization;

using System.IO;
using System.Collections.Generic;
using Ionic.Zip;
namespace QuataVik.Core.Directories
{



    public class BackupsDataProvider : UpdatableDataProviderBase<BackupsRow, BusinessObjectsServerBase>
    {
        /// <summary>
        /// Raised after each chunk of an export or import with the share copied so far, as a whole
        /// percent.
        /// </summary>
        public event FileTransferProgressEventHandler FileTransferProgress;
        public delegate void FileTransferProgressEventHandler(short percent);

        #region Columns

        /// <summary>
        /// Column ordinals are resolved in BeforeFillRows and reused for every row of the same
        /// result set.
        /// </summary>
        private int fCommentOrdinal;
        private int fFileNameOrdinal;
        private int fDateCreatedOrdinal;
        private int fCompSizeOrdinal;
        private String mBackupPath;
        #endregion

        const int BufferSize = 100000;

        /// <summary>
        /// Tells whether fCOMPSIZE is read as a 64-bit value. It starts true, and
        /// InnerMakeUpdatedSQLCommand only ever sets it to false, when the function's column is
        /// declared int; once false it stays false for this instance.
        /// </summary>
        private bool isCol_fCOMPSIZE_TypeLong = true;

        public BackupsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
        {
            UsingSeperateConnection = true;
        }

        /// <summary>
        /// Server holding the backups. When it is blank, InnerMakeUpdatedSQLCommand fills it from
        /// BOS.SqlServer; the server-side copies and GetFirstDatabaseByServerName use it as it
        /// stands.
        /// </summary>
        public String ServerName { get; set; }

        #region IsSSQLBased
        public override bool IsSSQLBased
        {
            // True whenever the database is not local; the copy methods branch on the same
            // setting.
            get { return !SettingsHelper.IsLocalDatabase; }
        }
        #endregion

        // --------------------------------------------------------------------

        public String BackupPath
        {
            // Null until one of the listing paths has resolved the directory.
            get { return mBackupPath; }
        }

        // -------------------------------------------------------------------- 

        protected override SqlCommand MakeSQLCommand()
        {
            return InnerMakeUpdatedSQLCommand();
        }

        // -------------------------------------------------------------------- 

        protected override SqlCommand MakeUpdatedSQLCommand(object Key)
        {
            return InnerMakeUpdatedSQLCommand(Key);
        }

        private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null)
        {
            bool hasExtensionParam = false;

            // Defaulting here also fixes ServerName for the later copy methods.
            if (String.IsNullOrWhiteSpace(ServerName))
            {
                ServerName = BOS.SqlServer;
            }

            SqlConnection SqlConn = BOS.ConnectionManager().CreateConnection("master", ServerName, false);

            // Outside the Accountant system type, a function with exactly one parameter cancels
            // the load with the ErrOldSqlObjectsDll message and no query is run.
            if (SettingsHelper.SystemType != SystemTypes.Accountant)
            {
                if (BOS.CSBase().GetSpParamCount(SqlConn, "asf_GetListOfBackups") == 1)
                {
                    throw new CancelDataPoviderException(Resources.ErrOldSqlObjectsDll);
                }
            }

            // Stored for FillUpdatedRows and the file copies, which build paths from it.
            mBackupPath = BOS.CSBase().GetBackupDirectory(SqlConn);

            SqlCommand cmd = SqlConn.CreateCommand();
            cmd.CommandText = "SELECT DATA_TYPE FROM INFORMATION_SCHEMA.ROUTINE_COLUMNS WHERE TABLE_NAME = 'asf_GetListOfBackups' "
                + "  AND COLUMN_NAME = 'fCOMPSIZE' ";

            using (var rdr = cmd.ExecuteReader())
            {
                // When no row comes back, the flag keeps its current value.
                if (rdr.Read() && rdr.GetString(0).ToLower() == "int")
                {
                    isCol_fCOMPSIZE_TypeLong = false;
                }
            }

            // The same command object is reused; only its text changes between the metadata
            // queries and the listing query.
            cmd.CommandText = "SELECT PARAMETER_NAME FROM INFORMATION_SCHEMA.PARAMETERS WHERE specific_name = 'asf_GetListOfBackups' ";

            using (var rdr = cmd.ExecuteReader())
            {
                while (rdr.Read())
                {
                    // Exact, case-sensitive name match; the loop stops at the first hit.
                    if ((rdr.GetString(0) == "@Extension"))
                    {
                        hasExtensionParam = true;
                        break;
                    }
                }
            }


            // The text is assembled in pieces: the optional @Extension argument, the closing
            // parenthesis, then either ORDER BY or WHERE.
            cmd.CommandText = "SELECT fCOMMENT, fFILENAME, fDATECREATED, fCOMPSIZE FROM dbo.asf_GetListOfBackups(@path";


            // The extension is passed only when the function declares that parameter, so a
            // function that takes @path alone still gets a valid call.
            if (hasExtensionParam)
            {
                cmd.CommandText += ", @Extension";
                cmd.Parameters.Add("@Extension", System.Data.SqlDbType.NVarChar, 4000).Value = CommonConstants.BackupsExtension();
            }
            cmd.CommandText += ") ";


            if (Key == null)
            {
                // A full load comes back newest first, the same order FillData produces by
                // sorting.
                cmd.CommandText += "ORDER BY fDATECREATED DESC ";
            }
            else
            {
                // A refresh upper-cases both sides, so a key of "abc_x" finds a file stored as
                // "ABC_X".
                cmd.CommandText += "WHERE UPPER(fFILENAME) = @FileName ";
                cmd.Parameters.Add("@FileName", System.Data.SqlDbType.NVarChar, 50).Value = ((string)Key).ToUpper();
            }


            // Parameters bind by name, so adding @path last does not change the call.
            cmd.Parameters.Add("@path", System.Data.SqlDbType.NVarChar, 4000).Value = mBackupPath;

            return cmd;
        }

        // -------------------------------------------------------------------- 

        protected override void BeforeFillRows(SqlDataReader reader)
        {
            // Looked up once per result set so that ProcessDataReaderRow can read every row by
            // index.
            fCommentOrdinal = reader.GetOrdinal("fCOMMENT");
            fFileNameOrdinal = reader.GetOrdinal("fFILENAME");
            fDateCreatedOrdinal = reader.GetOrdinal("fDATECREATED");
            fCompSizeOrdinal = reader.GetOrdinal("fCOMPSIZE");
        }

        // -------------------------------------------------------------------- 

        protected override void ProcessDataReaderRow(SqlDataReader reader)
        {
            BackupsRow Row = new BackupsRow();

            byte[] DataArray = null;
            // The first GetBytes call, with a null buffer, returns the total byte length of column
            // 0. The array is two bytes longer than that, and the two extra bytes stay zero.
            DataArray = new byte[Convert.ToInt32(reader.GetBytes(0, 0, null, 0, 0)) + 2];
            reader.GetBytes(fCommentOrdinal, 0, DataArray, 0, DataArray.Length - 2);
            DocumentBodyReader DocBodyReader = null;
            var Comment = "";
            // Each byte is widened to one char. For example, 3 comment bytes plus the 2 padding
            // bytes give a 5-character string that ends in two NUL characters before conversion.
            for (int i = 0; i <= DataArray.Length - 1; i++)
                Comment += ((char)DataArray[i]).ToString();
            // The localization picks the conversion applied before parsing; every localization
            // other than Armenia uses the Georgian one.
            if (SettingsHelper.Localization == Localizations.Armenia)
            {
                DocBodyReader = new DocumentBodyReader(Comment.ToArmenianUnicode());
            }
            else
            {
                DocBodyReader = new DocumentBodyReader(Comment.ToGeorgianUnicode());
            }

            Row.DBName = DocBodyReader.GetString("DBNAME");
            Row.Caption = DocBodyReader.GetString("CAPTION");

            string fUncompSize = DocBodyReader.GetString("UNCOMPSIZE");
            long _fUncompSize;
            // UncompSize stays 0 when the field is missing, blank or not a valid long. For
            // example, "1048576" gives 1048576, while "12MB" leaves 0.
            if (!String.IsNullOrWhiteSpace(fUncompSize) && long.TryParse(fUncompSize, out _fUncompSize))
            {
                Row.UncompSize = Convert.ToInt64(fUncompSize);
            }
            Row.User = DocBodyReader.GetString("USER");
            // Picks the getter that matches the column type detected while the command was built;
            // the wrong one would throw on the cast.
            if (isCol_fCOMPSIZE_TypeLong)
            {
                Row.CompSize = reader.GetInt64(fCompSizeOrdinal);
            }
            else
            {
                Row.CompSize = reader.GetInt32(fCompSizeOrdinal);
            }
            Row.DateCreated = reader.GetDateTime(fDateCreatedOrdinal);
            // Time of day as text in invariant culture, for example "14:05:09".
            Row.Time = Row.DateCreated.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
            Row.FileName = reader.GetString(fFileNameOrdinal);

            AddRow(Row);
        }


        /// <summary>
        /// Directory-scan counterpart of the SQL listing: it resolves the backup path from the
        /// master server, turns each matching archive into a row and sorts the rows newest first.
        /// When the directory is missing it returns without adding rows. The callback and TS are
        /// not used.
        /// </summary>
        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            string[] files;
            BackupsRow row;

            mBackupPath = BOS.CSBase().GetBackupDirectory(BOS.MasterSQLServer);

            if (!Directory.Exists(mBackupPath))
                return;

            files = Directory.GetFiles(mBackupPath);

            foreach (string file in files)
            {
                // Null for files with another extension or for unreadable archives, which are left
                // out of the list.
                row = GetBackupRowFromFile(file);
                if (row != null)
                {
                    Rows.Add(row);
                }
            }


            // Comparing y with x gives descending order by DateCreated.
            Rows.Sort((x, y) => y.DateCreated.CompareTo(x.DateCreated));
        }

        protected override void FillUpdatedRows(object key)
        {
            // The key is a bare file name joined to the stored backup path. Nothing is added if
            // the file no longer exists.
            if (File.Exists(mBackupPath + "\\" + (string)key))
            {
                BackupsRow row = GetBackupRowFromFile(mBackupPath + "\\" + (string)key);
                if (row != null)
                {
                    Rows.Add(row);
                }
            }
        }

        /// <summary>
        /// Builds a row from an archive whose extension matches the backups extension, ignoring
        /// case. The zip comment is decoded as in ProcessDataReaderRow, while sizes and dates come
        /// from the file system: CompSize is the file length and DateCreated is the last write
        /// time. Any exception, such as a file that is not a valid zip, yields null and does not
        /// propagate.
        /// </summary>
        private BackupsRow GetBackupRowFromFile(string File)
        {
            try
            {
                DocumentBodyReader DocBodyReader = null;
                FileInfo InfoFile = new FileInfo(File);
                if (InfoFile.Extension.ToUpper() == CommonConstants.BackupsExtension().ToUpper())
                {

                    BackupsRow Row = new BackupsRow();
                    // The archive is opened only to read its comment and is disposed before the
                    // row is returned.
                    using (ZipFile ZFile = new ZipFile(InfoFile.FullName, System.Text.Encoding.Default))
                    {
                        if (SettingsHelper.Localization == Localizations.Armenia)
                        {
                            DocBodyReader = new DocumentBodyReader(ZFile.Comment.ToArmenianUnicode());
                        }
                        else
                        {
                            DocBodyReader = new DocumentBodyReader(ZFile.Comment.ToGeorgianUnicode());
                        }



                        Row.DBName = DocBodyReader.GetString("DBNAME");
                        Row.Caption = DocBodyReader.GetString("CAPTION");
                        string fUncompSize = DocBodyReader.GetString("UNCOMPSIZE");
                        long _fUncompSize;
                        if (!String.IsNullOrWhiteSpace(fUncompSize) && long.TryParse(fUncompSize, out _fUncompSize))
                        {
                            Row.UncompSize = Convert.ToInt64(fUncompSize);
                        }
                        Row.User = DocBodyReader.GetString("USER");
                        Row.CompSize = InfoFile.Length;
                        Row.DateCreated = InfoFile.LastWriteTime;
                        Row.Time = Row.DateCreated.ToString("HH:mm:ss", CultureInfo.InvariantCulture);

                        Row.FileName = InfoFile.Name;
                    }

                    return Row;
                }
                else
                {
                    return null;
                }
            }
            catch
            {
                return null;
            }
        }



        /// <summary>
        /// Copies the backup named SourceFile from the backup directory to DestFile, creating or
        /// overwriting it. Locally it streams file to file. Otherwise asf_FileStreamLength gives
        /// the size, and asp_Export returns one chunk per call at the given offset. In both
        /// branches the loop ends after a read of zero bytes.
        /// </summary>
        public void ExportBackupFile(string SourceFile,  string DestFile)
        {
            Int64 FileSize = 0;

            byte[] Buffer = new byte[BufferSize];
            int BytesRead = 0;
            Int64 offset = 0;

            if (SettingsHelper.IsLocalDatabase)
            {
                using (FileStream SourceFileStream = new FileStream(mBackupPath + "\\" + SourceFile, FileMode.Open, FileAccess.Read))
                {
                    FileSize = SourceFileStream.Length;
                    using (FileStream DestinationFileStream = new FileStream(DestFile, FileMode.Create, FileAccess.Write))
                    {
                        do
                        {
                            SourceFileStream.Position = offset;
                            BytesRead = SourceFileStream.Read(Buffer, 0, Buffer.Length);
                            DestinationFileStream.Write(Buffer, 0, BytesRead);

                            offset += BytesRead;
                            if (FileTransferProgress != null)
                                FileTransferProgress.Invoke(Convert.ToInt16(((offset / (double)FileSize) * 100)));

                        } while (BytesRead > 0);
                    }
                }
            }
            else
            {
                // A new connection to master on ServerName is opened for the copy and disposed
                // when the copy ends.
                using (SqlConnection Connection = BOS.ConnectionManager().CreateConnection("master", ServerName, false))
                {
                    using (SqlCommand SqlComm = Connection.CreateCommand())
                    {

                        SqlComm.CommandTimeout = CommonConstants.LongQueryTimeout;
                        SqlComm.CommandText = "SELECT dbo.asf_FileStreamLength(@SourceFile)";
                        SqlComm.Parameters.Add("@SourceFile", System.Data.SqlDbType.NVarChar, 4000).Value = mBackupPath + "\\" + SourceFile;
                        using (SqlDataReader Rdr = SqlComm.ExecuteReader())
                        {
                            if (Rdr.Read())
                            {
                                FileSize = Convert.ToInt64(Rdr[0]);
                            }
                        }

                        // After the length query the command's type and text change, and
                        // @SourceFile stays attached for the procedure call.
                        SqlComm.CommandType = System.Data.CommandType.StoredProcedure;
                        SqlComm.CommandText = "dbo.asp_Export";

                        SqlComm.Parameters.Add("@Offset", System.Data.SqlDbType.BigInt);
                        // The output buffer needs an explicit Size, set just below to BufferSize,
                        // to receive data.
                        SqlComm.Parameters.Add("@Buffer", System.Data.SqlDbType.Binary).Direction = System.Data.ParameterDirection.Output;
                        SqlComm.Parameters.Add("@BytesRead", System.Data.SqlDbType.Int).Direction = System.Data.ParameterDirection.Output;
                        SqlComm.Parameters["@Buffer"].Size = BufferSize;


                        using (FileStream DestinationFileStream = new FileStream(DestFile, FileMode.Create, FileAccess.Write))
                        {
                            do
                            {
                                SqlComm.Parameters["@Offset"].Value = offset;
                                SqlComm.ExecuteNonQuery();
                                Buffer = (byte[])SqlComm.Parameters["@Buffer"].Value;
                                BytesRead = Convert.ToInt32(SqlComm.Parameters["@BytesRead"].Value);

                                offset += BytesRead;

                                DestinationFileStream.Write((byte[])SqlComm.Parameters["@Buffer"].Value, 0, Convert.ToInt32(SqlComm.Parameters["@BytesRead"].Value));

                                if (FileTransferProgress != null)
                                    FileTransferProgress.Invoke(Convert.ToInt16(((offset / (double)FileSize) * 100)));

                            } while (BytesRead > 0);
                        }
                    }
                }
            }

        }


        /// <summary>
        /// Copies the local SourceFile into the backup directory as DestFile. Locally each chunk
        /// reopens the destination and writes at the running offset. Otherwise asp_SendFile
        /// receives the buffer together with the offset and the count of valid bytes. In both
        /// branches the loop ends after a zero-byte read, which still opens the destination, or
        /// calls the procedure, once with a count of 0.
        /// </summary>
        public void ImportBackupFile(string SourceFile, string DestFile)
        {
            byte[] Buffer = new byte[BufferSize];
            Int64 offset = 0;
            int BytesRead = 0;
            Int64 FileSize = 0;

            using (FileStream SourceFileStream = new FileStream(SourceFile, FileMode.Open, FileAccess.Read))
            {
                FileSize = SourceFileStream.Length;

                if (SettingsHelper.IsLocalDatabase)
                {
                    do
                    {
                        BytesRead = SourceFileStream.Read(Buffer, 0, BufferSize);
                        // FileMode.Create at offset 0 empties an existing file of the same name,
                        // so no bytes of an older, longer file remain after the copy.
                        using (FileStream DestinationFileStream = new FileStream(mBackupPath + "\\" + DestFile, offset == 0 ? FileMode.Create : FileMode.OpenOrCreate, FileAccess.Write))
                        {
                            DestinationFileStream.Position = offset;
                            DestinationFileStream.Write(Buffer, 0, BytesRead);
                        }

                        offset += BytesRead;
                        if (FileTransferProgress != null)
                            FileTransferProgress.Invoke(Convert.ToInt16(((offset / (double)(FileSize)) * 100)));
                    }
                    while (BytesRead > 0);
                }
                else
                {
                    using (SqlConnection Connection = BOS.ConnectionManager().CreateConnection("master", ServerName, false))
                    {
                        using (SqlCommand SqlComm = Connection.CreateCommand())
                        {

                            SqlComm.CommandTimeout = CommonConstants.LongQueryTimeout;

                            SqlComm.CommandType = System.Data.CommandType.StoredProcedure;
                            SqlComm.CommandText = "dbo.asp_SendFile";

                            SqlComm.Parameters.Add("@DestFile", System.Data.SqlDbType.NVarChar, 4000).Value = mBackupPath + "\\" + DestFile;
                            SqlComm.Parameters.Add("@buffer", System.Data.SqlDbType.Binary);
                            SqlComm.Parameters.Add("@offset", System.Data.SqlDbType.BigInt);
                            SqlComm.Parameters.Add("@bytesRead", System.Data.SqlDbType.Int);

                            do
                            {
                                BytesRead = SourceFileStream.Read(Buffer, 0, BufferSize);

                                // The whole BufferSize array is sent each time; @bytesRead tells
                                // the procedure how many leading bytes are valid, for example
                                // 50000 on the last chunk of a 250000-byte file.
                                SqlComm.Parameters["@buffer"].Value = Buffer;
                                SqlComm.Parameters["@offset"].Value = offset;
                                SqlComm.Parameters["@bytesRead"].Value = BytesRead;
                                SqlComm.ExecuteNonQuery();

                                offset += BytesRead;
                                if (FileTransferProgress != null)
                                    FileTransferProgress.Invoke(Convert.ToInt16(((offset / (double)(FileSize)) * 100)));
                            }
                            while (BytesRead > 0);
                        }
                    }
                }


            }
        }


        /// <summary>
        /// Lists the distinct server names from the DATABASES table in the master database. Names
        /// are trimmed and upper-cased, and NULL falls back to BOS.MasterSQLServer. So " srv1 ",
        /// "SRV1" and a NULL entry, with master server srv1, all collapse into one "SRV1".
        /// </summary>
        public List<String> GetListOfDatabaseServers()
        {
            List<String> ListOfServers = new List<string>();

            using (SqlConnection Connection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            {
                using (SqlCommand SqlComm = Connection.CreateCommand())
                {
                    SqlComm.CommandText = " SELECT DISTINCT UPPER(LTRIM(RTRIM(IsNull(fSERVERNAME, @DefaultServerName)))) AS fSERVERNAME "
                                        + " FROM DATABASES ";
                    // Used only inside IsNull, so it supplies the name for rows without a server.
                    SqlComm.Parameters.Add("@DefaultServerName", System.Data.SqlDbType.NVarChar, 32).Value = BOS.MasterSQLServer;

                    using (SqlDataReader dataReader = SqlComm.ExecuteReader())
                    {

                        while (dataReader.Read())
                        {
                            ListOfServers.Add(dataReader.GetString(0));
                        }
                    }
                }
            }

            return ListOfServers;
        }

        /// <summary>
        /// Returns the name of one database registered for ServerName, normalised the same way as
        /// in GetListOfDatabaseServers, or an empty string when nothing matches. ServerName must be
        /// set, because it is trimmed before use. With no ORDER BY, SQL Server decides which
        /// matching row TOP(1) returns.
        /// </summary>
        public string GetFirstDatabaseByServerName()
        {
            using (SqlConnection Connection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            {
                using (SqlCommand SqlComm = Connection.CreateCommand())
                {
                    SqlComm.CommandText = " SELECT TOP(1) fDBNAME "
                                        + " FROM DATABASES "
                                        + " WHERE UPPER(LTRIM(RTRIM(IsNull(fSERVERNAME, @DefaultServerName)))) = @ServerName";
                    SqlComm.Parameters.Add("@DefaultServerName", System.Data.SqlDbType.NVarChar, 32).Value = BOS.MasterSQLServer;
                    SqlComm.Parameters.Add("@ServerName", System.Data.SqlDbType.NVarChar, 32).Value = ServerName.Trim().ToUpper();
                    
                    using (SqlDataReader dataReader = SqlComm.ExecuteReader())
                    {
                        if (dataReader.Read())
                        {
                            return dataReader.GetString(0);
                        }
                    }
                }
            }

            return string.Empty;
        }

    }

    /// <summary>
    /// One backup archive as shown in the list. Its strings start empty and its sizes start at zero
    /// until a provider fills them.
    /// </summary>
    public class BackupsRow : IMatchedUpdateKey
    {
        public string DBName { get; set; }
        public string Caption { get; set; }
        public Int64 UncompSize { get; set; }
        public Int64 CompSize { get; set; }
        public DateTime DateCreated { get; set; }
        public string Time { get; set; }
        public string User { get; set; }
        public string FileName { get; set; }
        public BackupsRow()
        {
            DBName = "";
            Caption = "";
            Time = "";
            User = "";
            FileName = "";
        }

        /// <summary>
        /// Matches on FileName with an exact, case-sensitive comparison; a key that is not a string
        /// makes the cast throw.
        /// </summary>
        public bool Matched(object key)
        {
            return (string)key == this.FileName;
        }
    }
}
