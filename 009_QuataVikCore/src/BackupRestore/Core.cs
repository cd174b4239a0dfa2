/*
 * Moves SQL Server backup files between the database server, the local machine and Dropbox, and
 * stores per-session user context in SQL Server. Processor wraps one open SqlConnection and calls
 * stored procedures in master to read, write, zip, size and delete files on the server. A typical
 * export runs CreateBackupFile, then CreateBackupZIP or CreateBackupZIPLocal, then
 * PrepareFileForUpload, then UploadToDropBox. A typical import runs DownloadFromDropBox and then
 * ImportBackupFile. Every step reports a ProgressIndicationValue tagged with its own ProgressStep.
 * ConnectionContext packs the user ID, window caption and operation into CONTEXT_INFO and reads
 * them back.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Dropbox.Api;
using Ionic.Zip;
using System.Security.AccessControl;
using System.Threading;
using QuataVik.Core.Text;
using Dropbox.Api.Files;

namespace QuataVik.Core.BackupRestore
{
    /// <summary>
    /// Runs every server-side file operation over the one connection given to the constructor. Its
    /// ProgressIndicator, errorMessage and CreateBackupInfoMessageMode fields are shared with the
    /// event handlers, so calls on one instance must not overlap.
    /// </summary>
    public class Processor
    {

        SqlConnection Connection;
        /// <summary>
        /// Target for progress raised from inside event handlers. It is set only while a backup or
        /// zip command runs and reset to null in finally blocks.
        /// </summary>
        private IProgress<ProgressIndicationValue> ProgressIndicator;
        private string mBackupPath;

        /// <summary>
        /// First server error of severity above 9 seen by HandleInfoMessage, or the exception
        /// message from the local zip. The backup and zip methods throw it as ASException after the
        /// command returns.
        /// </summary>
        string errorMessage;
        /// <summary>
        /// Tells HandleInfoMessage how to read info messages: true parses BACKUP "NN percent" text,
        /// false treats the whole message as a number from asp_Zip.
        /// </summary>
        bool CreateBackupInfoMessageMode;

        public Processor(SqlConnection Connection, string BackupPath)
        {
            // Folder on the SQL Server machine that ImportBackupFile joins with "\\" to build the
            // destination file path.
            mBackupPath = BackupPath;

            this.Connection = Connection;

        }

        public string BackupPath { get { return mBackupPath; } }


        /// <summary>
        /// Копирует файл в файл с именем localFileName. Для работы используем AsyncStream
        /// </summary>
        public async Task CopyLocal(string sourceFile, string localFileName, int chunkSize, IProgress<ProgressIndicationValue> progress, System.Threading.CancellationToken CT)
        {
            // Total size of the server file, read first so that each chunk can be turned into a
            // percentage.
            long bytesToRead = 0;
            byte[] buffer = new byte[chunkSize];
            int bytesRead = 0;
            long offset = 0;

            ProgressIndicationValue progessValue = new ProgressIndicationValue();
            progessValue.ProgressStep = ProgressStep.CopyToLocalFile;

            // Opened with FileMode.Create, so an existing local file is truncated before the copy
            // starts.
            using (var fsDest = new FileStream(localFileName, FileMode.Create, FileAccess.Write))

            using (var cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandTimeout = CommonConstants.LongQueryTimeout;
                // Asks the server function for the file length before any data is read.
                cmd.CommandText = "SELECT master.dbo.asf_FileStreamLength(@SourceFile)";
                cmd.Parameters.Add("@SourceFile", SqlDbType.NVarChar, 4000).Value = sourceFile;
                using (var reader = cmd.ExecuteReader())
                    if (reader.Read())
                        bytesToRead = Convert.ToInt64(reader[0]);

                // The same command is reused: @SourceFile stays in Parameters and is passed to
                // asp_Export along with the new parameters.
                cmd.CommandText = "master.dbo.asp_Export";
                cmd.Parameters.Add("@Offset", SqlDbType.BigInt);
                cmd.Parameters.Add("@Buffer", SqlDbType.Binary).Direction = ParameterDirection.Output;
                cmd.Parameters.Add("@BytesRead", SqlDbType.Int).Direction = ParameterDirection.Output;
                // The output buffer size has to match chunkSize, because the procedure returns at
                // most this many bytes per call.
                cmd.Parameters["@Buffer"].Size = chunkSize;
                cmd.CommandType = CommandType.StoredProcedure;

                // Each call reads from @Offset and reports how many bytes it returned. A return of
                // 0 ends the loop, so the last call always writes nothing.
                do
                {
                    cmd.Parameters["@Offset"].Value = offset;
                    await cmd.ExecuteNonQueryAsync();

                    byte[] Buffer = (byte[])cmd.Parameters["@Buffer"].Value;
                    bytesRead = (int)cmd.Parameters["@BytesRead"].Value;

                    offset += bytesRead;

                    // Only the first @BytesRead bytes of the output buffer are written, because a
                    // short final chunk leaves the rest unused.
                    await fsDest.WriteAsync((byte[])cmd.Parameters["@Buffer"].Value, 0,
                        (int)cmd.Parameters["@BytesRead"].Value);
                    // Example: offset 3,000,000 of 12,000,000 bytes gives 25.
                    progessValue.Percent = (short) (offset / (double)bytesToRead* 100) ;
                    progress.Report(progessValue);
                }
                while (bytesRead > 0 && !CT.IsCancellationRequested);


            }
            // On cancellation the partial local file is removed, and then
            // OperationCanceledException is thrown to the caller.
            if (CT.IsCancellationRequested)
            {
                System.IO.File.Delete(localFileName);
                CT.ThrowIfCancellationRequested();
            }
            
        }

        /// <summary>
        /// Копируем файл SourceFile на удаленном сервере во временный файл локального сервера. 
        /// В зависимости от размера SourceFile  фид может быть порезан на несколько временных файлов.
        /// </summary>
        public async Task<List<string>> PrepareFileForUpload(string sourceFile, int chunkSize, int chunksPerFile, IProgress<ProgressIndicationValue> progress, System.Threading.CancellationToken CT)
        {
            // Each temp file receives up to chunksPerFile calls to asp_Export of chunkSize bytes
            // each. With 1 MB chunks and 100 chunks per file, a 250 MB backup is split into pieces
            // of 100, 100 and 50 MB.
            long bytesToRead = 0;
            byte[] buffer = new byte[chunkSize];
            int bytesRead = 0;
            long offset = 0; //смещение считанной части

            // Temp file paths in the order the data was read. UploadToDropBox depends on this
            // order to rebuild the file.
            List<string> result = new List<string>();

            ProgressIndicationValue progessValue = new ProgressIndicationValue();
            progessValue.ProgressStep = ProgressStep.PrepareFileForUpload;

            using (var cmd = new SqlCommand()) //узнаем размер полного БЭК
            {
                cmd.Connection = Connection;
                cmd.CommandTimeout = CommonConstants.LongQueryTimeout;
                cmd.CommandText = "SELECT master.dbo.asf_FileStreamLength(@SourceFile)";
                cmd.Parameters.Add("@SourceFile", SqlDbType.NVarChar, 4000).Value = sourceFile;
                using (var reader = cmd.ExecuteReader())
                    if (reader.Read())
                        bytesToRead = Convert.ToInt64(reader[0]);

                //готовим команду чтения бэк файла
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "master.dbo.asp_Export";
                cmd.Parameters.Add("@Offset", SqlDbType.BigInt);
                cmd.Parameters.Add("@Buffer", SqlDbType.Binary).Direction = ParameterDirection.Output;
                cmd.Parameters.Add("@BytesRead", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.Parameters["@Buffer"].Size = chunkSize; //это размер куска считываемых данных

                //обрабатываем куски данных
                do //цикл копирования полного бэка с удаленного сервера в файлы куска бэка
                {
                    // Resets the chunk budget for each new temp file.
                    int ChunksCount = chunksPerFile;
                    // A fresh temp name for each piece, created with a ".tmp" extension through
                    // SettingsHelper.
                    string TmpFileName = SettingsHelper.GetTempFileName(".tmp", "");

                    using (var fsDest = new FileStream(TmpFileName, FileMode.OpenOrCreate, FileAccess.Write))
                    {
                        do
                        {
                            cmd.Parameters["@Offset"].Value = offset;
                            await cmd.ExecuteNonQueryAsync();

                            byte[] Buffer = (byte[])cmd.Parameters["@Buffer"].Value;
                            bytesRead = (int)cmd.Parameters["@BytesRead"].Value;

                            offset += bytesRead;

                            await fsDest.WriteAsync((byte[])cmd.Parameters["@Buffer"].Value, 0,
                                (int)cmd.Parameters["@BytesRead"].Value);

                            progessValue.Percent = (short)(offset / (double)bytesToRead * 100);
                            progress.Report(progessValue);

                            // The inner loop stops when this budget runs out, the server returns 0
                            // bytes, or cancellation is requested.
                            ChunksCount--; //уменьшаем счетчик считываемых файлов

                        } while (bytesRead > 0 && ChunksCount > 0 && !CT.IsCancellationRequested);
                    }
                    // The file is added even when it ended because the budget ran out. The outer
                    // loop then starts the next file at the current offset.
                    result.Add(TmpFileName);
                }
                while (bytesRead > 0 && !CT.IsCancellationRequested);
            }
            if (CT.IsCancellationRequested)
            {
                // When cancelled, every piece created so far is deleted before throwing, so the
                // caller gets no list.
                foreach (string s in result)
                    System.IO.File.Delete(s);
                CT.ThrowIfCancellationRequested();
            }
            return result;
        }


        //Загрузка файлов в облако. Файлы предварительно скопированные с сервера во временные файлы локального сервера
        //объединяем в один, если файлов больше одного
        public async Task UploadToDropBox(DropboxClient dbx, List<string> files, string FileName, IProgress<ProgressIndicationValue> progress, System.Threading.CancellationToken CT)
        {
            // Dropbox session ID returned by the first piece and reused by the append and finish
            // calls.
            string sessionId = null;
            // Sum of all temp file lengths, used only as the denominator for percent.
            uint totalLength = 0; //размер файла бэкапа. Если не нужно изменять файл, то он указывается при создании бэка
            //в SQL Server. Если его потом менять, считаем, что результат значения не имеет
            uint Uploaded = 0;

            ProgressIndicationValue progessValue = new ProgressIndicationValue();
            progessValue.ProgressStep = ProgressStep.UploadToDropBox;
            progessValue.Percent = 0;
            progress.Report(progessValue);

            // Sums the piece sizes first so percent can be reported while pieces are still being
            // sent.
            foreach (var s in files)  //считаем совокупную длину
                totalLength += Convert.ToUInt32(new FileInfo(s).Length);

            // A single piece goes up in one UploadAsync call to "/" + FileName, with no session.
            if (files.Count == 1)
                using (FileStream stream = new FileStream(files[0], FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    await dbx.Files.UploadAsync("/" + FileName, body: stream); //отдаем в облако единый файл

                    progessValue.Percent = 100;
                    progress.Report(progessValue);
                }
            else
                for (int idx = 0; idx < files.Count; idx++) //в облако нужно передавать файлы посредством
                    //механизма сессий. 1ый файл определяет сессию, последний ее закрывает
                {
                    using (FileStream stream = new FileStream(files[idx], FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        if (idx == 0)  //1-й файл определяет сессию
                        {
                            uint s = Convert.ToUInt32(stream.Length);
                            // The false argument leaves the session open so later pieces can be
                            // appended.
                            var stat = await dbx.Files.UploadSessionStartAsync(false, body: stream);
                            Uploaded += s;

                            sessionId = stat.SessionId;

                            progessValue.Percent = (short)(Uploaded/(double)totalLength*100);
                            progress.Report(progessValue);

                        }
                        else if (idx == files.Count - 1)  //последний файл закрывает сессию
                        {
                            // The cursor offset must equal the bytes already received in the
                            // session, so it uses Uploaded before any increment.
                            UploadSessionCursor cursor = new UploadSessionCursor(sessionId, Uploaded);
                            // Finishing the session commits every uploaded piece as one file at
                            // "/" + FileName.
                            await dbx.Files.UploadSessionFinishAsync(cursor, new CommitInfo("/" + FileName), body: stream);

                            progessValue.Percent = 100;
                            progress.Report(progessValue);

                        }
                        else //промежуточные этапы сессии
                        {
                            uint s = Convert.ToUInt32(stream.Length);
                            UploadSessionCursor cursor = new UploadSessionCursor(sessionId, Uploaded);
                            await dbx.Files.UploadSessionAppendV2Async(cursor, false, body: stream);
                            Uploaded += s;

                            progessValue.Percent = (short) (Uploaded / (double)totalLength * 100);
                            progress.Report(progessValue);
                        }

                    // Cancellation is checked only between pieces, so a piece already being sent
                    // completes first.
                    if (CT.IsCancellationRequested)
                        break;
                }




            // Temp pieces are deleted whether the upload completed or was cancelled, and the
            // cancellation is raised after that.
            foreach (var s in files) //очищаем временные файлы сервера приложений
                System.IO.File.Delete(s);
            CT.ThrowIfCancellationRequested();


        }


        //Скачиваем из облака для выполнения операции импорта во временный файл локального сервера.
        public async Task<string> DownloadFromDropBox(DropboxClient dbx, string fileName, int chunkSize, IProgress<ProgressIndicationValue> progress, System.Threading.CancellationToken ct)
        {
            byte[] buffer = new byte[chunkSize];
            int bytesRead = 0;
            // The file size is read from Dropbox metadata before the download so progress can be
            // shown as a percentage.
            uint totalLength = Convert.ToUInt32((await dbx.Files.GetMetadataAsync("/" + fileName)).AsFile.Size);
            uint Downloaded = 0;

            // Cancellation is checked after each network call, so nothing local exists yet if it
            // fires here.
            ct.ThrowIfCancellationRequested();


            var response = await dbx.Files.DownloadAsync("/" + fileName);
            ct.ThrowIfCancellationRequested();

            // The response body is read as a stream in chunks of chunkSize rather than loaded into
            // memory at once.
            Stream stream = await response.GetContentAsStreamAsync();
            ct.ThrowIfCancellationRequested();


            ProgressIndicationValue progessValue = new ProgressIndicationValue();
            progessValue.ProgressStep = ProgressStep.DownloadFromDropBox;
            progessValue.Percent = 0;

            string TmpFileName = SettingsHelper.GetTempFileName(".tmp", ""); ;

            using (var fsDest = new FileStream(TmpFileName, FileMode.OpenOrCreate, FileAccess.Write))
            {

                // A read before the loop plus a read at its end means a 0-byte read, the end of
                // the stream, is never written.
                bytesRead = await stream.ReadAsync(buffer, 0, chunkSize); //считываем очередной блок потока
                while (bytesRead > 0)
                {
                    await fsDest.WriteAsync(buffer, 0, bytesRead);
                    Downloaded += Convert.ToUInt32(bytesRead);

                    // Example: 5,242,880 bytes downloaded of 20,971,520 gives 25.
                    progessValue.Percent = Convert.ToInt16((Downloaded / (double)totalLength) * 100);
                    progress.Report(progessValue);

                    // Exits the loop right after writing the current block, and the partial file
                    // is removed below.
                    if (ct.IsCancellationRequested)  //выходим если отменили операцию
                        break;

                    bytesRead = await stream.ReadAsync(buffer, 0, chunkSize);

                }

            }
            if (ct.IsCancellationRequested)
            {
                System.IO.File.Delete(TmpFileName); //удаляем временный файл
                ct.ThrowIfCancellationRequested();
            }
            // The caller receives the temp file path, which ImportBackupFile later deletes after
            // sending it to the server.
            return TmpFileName;
        }

        //Загружаем БЭК, скачанный из облака на сервер SQL Server. После загрузки создаем операцию
        //RESTORE DATABASE
        public async Task ImportBackupFile(string sourceFile, string destFile, int chunkSize, IProgress<ProgressIndicationValue> progress, System.Threading.CancellationToken ct)
        {
            byte[] buffer = new byte[chunkSize];
            long bytesToRead = 0;
            int bytesRead = 0;
            long offset = 0;

            ProgressIndicationValue progessValue = new ProgressIndicationValue();
            progessValue.ProgressStep = ProgressStep.ImportBackupFile;
            progessValue.Percent = 0;
            progress.Report(progessValue);


            // Reads the local file downloaded from Dropbox and sends it to the server chunk by
            // chunk.
            using (var fsSource = new FileStream(sourceFile, FileMode.Open, FileAccess.Read))
            {

                bytesToRead = fsSource.Length;
                // start the SQL command

                using (var cmd = new SqlCommand())
                {
                    cmd.Connection = Connection;
                    cmd.CommandTimeout = CommonConstants.LongQueryTimeout;
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.CommandText = "master.dbo.asp_SendFile";
                    // The destination is built as BackupPath + "\\" + destFile, so it refers to a
                    // path on the SQL Server machine.
                    cmd.Parameters.Add("@DestFile", System.Data.SqlDbType.NVarChar, 4000).Value = BackupPath + "\\" + destFile;
                    cmd.Parameters.Add("@buffer", System.Data.SqlDbType.Binary);
                    cmd.Parameters.Add("@offset", System.Data.SqlDbType.BigInt);
                    cmd.Parameters.Add("@bytesRead", System.Data.SqlDbType.Int);


                    // Each call sends the whole buffer with @bytesRead holding the number of valid
                    // bytes and @offset the position to write at. When the read returns 0, one
                    // more call with 0 bytes is sent before the loop ends.
                    do
                    {
                        // read the file

                        bytesRead = await fsSource.ReadAsync(buffer, 0, chunkSize);
                        // update the SQL command with the buffer range just read
                        cmd.Parameters["@buffer"].Value = buffer;
                        cmd.Parameters["@offset"].Value = offset;
                        cmd.Parameters["@bytesRead"].Value = bytesRead;



                        // execute the query
                        await cmd.ExecuteNonQueryAsync();

                        // The offset moves only after the server call succeeds, so the next chunk
                        // is written right after this one.
                        offset += bytesRead;

                        progessValue.Percent = Convert.ToInt16((offset / (double)bytesToRead) * 100);
                        progress.Report(progessValue);
                    }
                    // continue while there is still another buffer to read
                    while (bytesRead > 0 && !ct.IsCancellationRequested);
                }
            }

            // The local source file is deleted in every case that reaches here, including
            // cancellation.
            System.IO.File.Delete(sourceFile);

            // On cancellation the partly written server file is removed through asp_DeleteFile
            // before throwing.
            if (ct.IsCancellationRequested)
            {
                DeleteBackupFile(BackupPath + "\\" + destFile);
                ct.ThrowIfCancellationRequested();
            }
        }

        /// <summary>
        /// Deletes a file on the server through asp_DeleteFile. The path is passed unchanged, so
        /// callers include the folder, as ImportBackupFile does.
        /// </summary>
        public void DeleteBackupFile(string file)
        {
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "master.dbo.asp_DeleteFile";
                cmd.Parameters.Add("@BackupFile", System.Data.SqlDbType.NVarChar, 4000).Value = file;
                cmd.ExecuteNonQuery();
            }

        }
        /// <summary>
        /// Создаем файл БЭК на локальном или удаленном сервере SQL Server
        /// </summary>
        /// <param name="databaseName"></param>
        /// <param name="fileName"></param>
        /// <param name="progress"></param>
        /// <returns></returns>
        public async Task CreateBackupFile(string databaseName, string fileName, IProgress<ProgressIndicationValue> progress)
        {

            // Runs BACKUP DATABASE and turns its STATS progress messages into CreateBackup
            // progress through HandleInfoMessage.
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandTimeout = CommonConstants.LongQueryTimeout;


                // The handler is attached to the shared connection, so it has to be removed in
                // finally or it would see messages from later commands.
                cmd.Connection.InfoMessage += new SqlInfoMessageEventHandler(HandleInfoMessage);
                // With this set, server errors are delivered to InfoMessage instead of being
                // thrown, so HandleInfoMessage records them in errorMessage.
                cmd.Connection.FireInfoMessageEventOnUserErrors = true;
                // STATS = 1 makes the server send a "percent processed" message for each percent.
                // NOINIT appends the backup to an existing file rather than overwriting it.
                cmd.CommandText = @"BACKUP DATABASE @DBName TO DISK = @BackupFileName WITH NOINIT, NOUNLOAD, NOSKIP, STATS = 1, NOFORMAT ";
                cmd.Parameters.Add("@DBName", System.Data.SqlDbType.NVarChar, CommonConstants.LenDBName).Value = databaseName;
                // The ".bak" suffix is added here. GetBackupFileUncompSize and
                // CreateBackupZIPLocal expect it on the same base name.
                cmd.Parameters.Add("@BackupFileName", System.Data.SqlDbType.NVarChar, 4000).Value = fileName + ".bak";



                try
                {
                    // These fields must be set before the command runs, because HandleInfoMessage
                    // reads them while it executes.
                    ProgressIndicator = progress;
                    errorMessage = null;
                    CreateBackupInfoMessageMode = true;
                    await cmd.ExecuteNonQueryAsync();

                }
                finally
                {
                    ProgressIndicator = null;
                    cmd.Connection.InfoMessage -= new SqlInfoMessageEventHandler(HandleInfoMessage);
                    cmd.Connection.FireInfoMessageEventOnUserErrors = false;
                }
                // Server errors collected during the command are raised only after cleanup, as
                // ASException.
                if (errorMessage != null)
                    throw new ASException(errorMessage);

            }
        }
        /// <summary>
        /// Asks the server procedure asp_Zip to compress the backup file, with progress arriving as
        /// numeric info messages.
        /// </summary>
        public async Task CreateBackupZIP(string file, string zipComment, IProgress<ProgressIndicationValue> progress)
        {

            using (var cmd = new SqlCommand())
            {

                ProgressIndicationValue progessValue = new ProgressIndicationValue();
                progessValue.ProgressStep = ProgressStep.ZIPBackupFile;
                progessValue.Percent = 0;
                progress.Report(progessValue);

                cmd.Connection = Connection;
                cmd.CommandTimeout = CommonConstants.LongQueryTimeout;
                cmd.Connection.InfoMessage += new SqlInfoMessageEventHandler(HandleInfoMessage);
                cmd.Connection.FireInfoMessageEventOnUserErrors = true;
                // Checks whether the installed asp_Zip declares an @Extension parameter, so the
                // call works with both forms of the procedure.
                cmd.CommandText = "SELECT PARAMETER_NAME FROM master.INFORMATION_SCHEMA.PARAMETERS WHERE specific_name = 'asp_Zip' ";
                using (var reader = await cmd.ExecuteReaderAsync()) //понимает ли БД 4-й параметр процедуры, а именно - расширение файла
                {
                    while (reader.Read())
                        if (reader.GetString(0) == "@Extension")
                        {
                            // The parameter is added during the metadata query, stays in
                            // Parameters and is passed to the stored procedure below.
                            cmd.Parameters.Add("@Extension", SqlDbType.NVarChar, 4000).Value = CommonConstants.BackupsExtension();
                            break;
                        }

                }


                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "master.dbo.asp_Zip";
                cmd.Parameters.Add("@BackupFile", System.Data.SqlDbType.NVarChar, 4000).Value = file;


                // The zip comment is sent as VarBinary up to 8000 bytes, converted to an ANSI
                // encoding that depends on the localization setting.
                cmd.Parameters.Add("@Comment", System.Data.SqlDbType.VarBinary, 8000);

                if (QuataVik.Core.SettingsHelper.Localization == Localizations.Armenia)
                    cmd.Parameters["@Comment"].Value = QuataVik.Core.Text.StringConverter.ToArmenianANSI(zipComment);
                else
                    cmd.Parameters["@Comment"].Value = QuataVik.Core.Text.StringConverter.ToGeorgianANSI(zipComment);

                ProgressIndicator = progress;

                try
                {
                    // False makes HandleInfoMessage parse each info message as a whole number
                    // percent rather than BACKUP text.
                    CreateBackupInfoMessageMode = false;

                    await cmd.ExecuteNonQueryAsync();

                }
                finally
                {
                    ProgressIndicator = null;
                    cmd.Connection.InfoMessage -= new SqlInfoMessageEventHandler(HandleInfoMessage);
                    cmd.Connection.FireInfoMessageEventOnUserErrors = false;
                }
                if (errorMessage != null)
                    throw new ASException(errorMessage);

            }
        }
        /// <summary>
        /// Builds the zip on this machine with DotNetZip when the .bak file is local. The archive
        /// is named fileName plus the backups extension.
        /// </summary>
        public void CreateBackupZIPLocal(string fileName, string zipComment, IProgress<ProgressIndicationValue> progress)
        {

            ProgressIndicationValue progessValue = new ProgressIndicationValue();
            progessValue.ProgressStep = ProgressStep.ZIPBackupFile;
            progessValue.Percent = 0;
            progress.Report(progessValue);

            ProgressIndicator = progress;
            CreateBackupInfoMessageMode = false;

            try
            {
                using (ZipFile zip = new ZipFile(fileName + CommonConstants.BackupsExtension(), System.Text.Encoding.Default))
                {
                    // Zip64 is used only when sizes or counts exceed the classic zip limits, so
                    // large backups can still be stored.
                    zip.UseZip64WhenSaving = Zip64Option.AsNecessary;
                    // A value of -1 turns off DotNetZip's parallel deflate, so the entry is
                    // compressed on one thread.
                    zip.ParallelDeflateThreshold = -1;
                    // HandleSaveProgress reads ProgressIndicator, which is set above and cleared
                    // in finally.
                    zip.SaveProgress += HandleSaveProgress;

                    // The empty directory argument places the .bak entry at the root of the
                    // archive.
                    zip.AddFile(fileName + ".bak", "");
                    zip.Comment = SettingsHelper.Localization == Localizations.Armenia ?
                        StringExtension.ToArmenianANSI(zipComment) : StringExtension.ToGeorgianANSI(zipComment);

                    zip.Save();
                }
            }
            catch (Exception e)
            {
                // The message is kept in errorMessage and the original exception is rethrown
                // unchanged.
                errorMessage = e.Message;
                throw;
            }
            finally
            {
                ProgressIndicator = null;
            }


        }


        /// <summary>
        /// Receives server messages while a backup or zip command runs. Class up to 9 counts as
        /// progress, and anything higher is stored as the first error only.
        /// </summary>
        private void HandleInfoMessage(object sender, SqlInfoMessageEventArgs e)
        {

            foreach (SqlError s in e.Errors)
            {
                if (s.Class <= 9)
                {
                    if (CreateBackupInfoMessageMode)
                    {
                        // BACKUP STATS text starts with the number. Example: "42 percent
                        // processed." splits on whitespace, its first token "42" becomes Percent
                        // 42.
                        if (s.Message.Contains("percent"))
                        {
                            ProgressIndicationValue progessValue = new ProgressIndicationValue();
                            progessValue.ProgressStep = ProgressStep.CreateBackup;
                            progessValue.UIMode = true;
                            progessValue.Percent = Convert.ToInt16(s.Message.Split().GetValue(0));
                            ProgressIndicator.Report(progessValue);
                        }
                    }
                    else
                    {
                        ProgressIndicationValue progessValue = new ProgressIndicationValue();
                        progessValue.ProgressStep = ProgressStep.ZIPBackupFile;
                        progessValue.UIMode = true;
                        // In zip mode the whole message is parsed as the percent, so asp_Zip must
                        // send a bare number such as "37".
                        progessValue.Percent = Convert.ToInt16(s.Message);
                        ProgressIndicator.Report(progessValue);
                    }
                }
                else
                    if (errorMessage == null)
                    errorMessage = s.Message;
            }
        }

        /// <summary>
        /// Reports only the bytes-read events for the current entry and ignores the other zip save
        /// events.
        /// </summary>
        private void HandleSaveProgress(object sender, SaveProgressEventArgs e)
        {
            if (e.EventType == ZipProgressEventType.Saving_EntryBytesRead)
            {
                ProgressIndicationValue progessValue = new ProgressIndicationValue();
                progessValue.ProgressStep = ProgressStep.ZIPBackupFile;
                progessValue.UIMode = true;
                // Example: 250 of 1000 bytes gives 250 / 10 = 25.
                progessValue.Percent = Convert.ToInt16(e.BytesTransferred / (0.01 * e.TotalBytesToTransfer));
                ProgressIndicator.Report(progessValue);

            }
        }
        /// <summary>
        /// Returns the size of the .bak file before compression, read locally or from the server
        /// depending on where the database runs.
        /// </summary>
        public long GetBackupFileUncompSize(string file)
        {
            // With a local database the .bak sits on this machine, so FileInfo is enough and the
            // server is not queried.
            if (SettingsHelper.IsLocalDatabase) //BAK файл сформирован на компьютере клиентского приложения и хранится там же
            {
                FileInfo fInfo = new FileInfo(file + ".bak");
                return fInfo.Length;
            }

            using (var cmd = Connection.CreateCommand())
            {
                cmd.CommandText = "SELECT master.dbo.asf_GetFileSize(@BackupFile)";
                cmd.Parameters.Add("@BackupFile", System.Data.SqlDbType.NVarChar, 4000).Value = file + ".bak";
                using (var reader = cmd.ExecuteReader())
                    if (reader.Read())
                        return Convert.ToInt64(reader[0]);
                    else
                        return 0;
            }

        }

    }//class          

}

namespace QuataVik.Core.ConnectionManagment
{
    /// <summary>
    /// A database entry for selection lists. ComboView joins the name and caption, so Name "Db1"
    /// and Caption "Sales" show as "Db1 (Sales)".
    /// </summary>
    public class AvailableDatabase
    {

        public string Name { get; set; }
        public string Caption { get; set; }
        public string ServerName { get; set; }
        public string ComboView { get { return Name + " (" + Caption + ")"; } }
    }

    /// <summary>
    /// Used to store context information such as the current user and window caption in SQL Server.
    /// We will use a SQL Server feature for this == CONTEXT_INFO This is carried across a single session.
    /// </summary>
    public class ConnectionContext
    {
        /// <summary>
        /// Size of SQL Server's CONTEXT_INFO, which Store fills and Parse reads.
        /// </summary>
        public const int ConnectionContextLength = 128;

        private System.Data.SqlClient.SqlConnection mConnection;

        /// <summary>
        /// Currently logged in User ID
        /// </summary>
        public short UserID { get; set; }

        /// <summary>
        /// Current operation
        /// </summary>
        public string Operation { get; set; }

        /// <summary>
        /// Window caption for the current operation
        /// </summary>
        public string WindowCaption { get; set; }

        /// <summary>
        /// Create a new ConnectionContext based on the argued connection.
        /// </summary>
        /// <param name="Connection">Current connection to the data</param>
        public ConnectionContext(System.Data.SqlClient.SqlConnection Connection)
        {
            // The connection is only stored here. Store writes context only when it is open at the
            // time of the call.
            mConnection = Connection;
        }

        /// <summary>
        /// Store the current Window Context
        /// </summary>
        /// <param name="sWindow">Window Caption</param>
        public void StoreOperationContext(string sWindow, string sOperation)
        {
            WindowCaption = sWindow;
            Operation = sOperation;
            // The new values are written to the server at once. UserID is taken from its property
            // as it stands.
            Store();
        }

        /// <summary>
        /// Clear the context information in SQL Server
        /// </summary>
        public void ClearOperationContext()
        {
            // Clears the caption and operation but keeps UserID in the stored context.
            StoreOperationContext(string.Empty, string.Empty);
        }

        /// <summary>
        /// Separator for details within the ContextInfo
        /// </summary>
        static string[] stringSeparators = new string[] { "||" };

        /// <summary>
        /// Takes ContextInfo and splits up the details
        /// </summary>
        /// <param name="ContextInfo">Binary Context Value from SQL server</param>
        public void Parse(byte[] ContextInfo)
        {
            // Decodes the bytes as UTF-16, the same encoding Store uses, and then splits on "||".
            string[] arrValues = System.Text.Encoding.Unicode.GetString(ContextInfo)
                                                     .Trim()
                                                     .Split(stringSeparators, StringSplitOptions.None);

            // Store ends its text with "||", so valid data splits into four parts. Example:
            // "5||Main||Save||" gives "5", "Main", "Save" and an empty last part. Any other count
            // leaves the properties unchanged.
            if (arrValues.Length == 4)
            {
                UserID = Convert.ToInt16(arrValues[0]);
                WindowCaption = arrValues[1];
                Operation = arrValues[2];
            }
        }

        /// <summary>
        /// Stores the data into SQL Context Info.
        /// </summary>
        private void Store()
        {
            // Without an open connection nothing is written and no error is raised.
            if ((mConnection != null)
               && (mConnection.State == ConnectionState.Open))
            {
                using (var cmd = new System.Data.SqlClient.SqlCommand())
                {
                    cmd.Connection = mConnection;
                    cmd.CommandType = CommandType.Text;
                    cmd.CommandText = "SET CONTEXT_INFO @Context";

                    // The text is sent as a Binary parameter of 128 bytes, matching
                    // ConnectionContextLength, in the layout Parse expects.
                    cmd.Parameters.Add("@Context", SqlDbType.Binary, 128).Value =
                        System.Text.Encoding.Unicode.GetBytes(this.UserID.ToString() + "||" + this.WindowCaption + "||" + this.Operation + "||");
                    cmd.ExecuteNonQuery();

                }
            }

        }
    }
}
