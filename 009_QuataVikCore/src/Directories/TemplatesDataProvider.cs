/*
 * Exposes TEMPLATES rows of one template type and one document type as an updatable provider, and
 * carries out the writes on that table. Reads go through the shared cache entry
 * BOS.CacheBase().Templates(type): FillData loads the list and its timestamp, FillUpdatedRows
 * reloads one template by name, and ReloadRequired asks that entry whether a cached timestamp is
 * stale. Writes run SQL directly on BOS.Connection(), and each write filters on fNAME and the
 * provider's fTYPE. A write that succeeds ends with UpdateTS on the same cache entry. Edit and
 * Delete also match fTS, which gives optimistic concurrency.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;

namespace QuataVik.Core.Directories
{
    #region Templates DataProvider

    public class TemplatesDataProvider : UpdatableDataProviderBase<TemplateRow, BusinessObjectsServerBase>
    {
        /// <summary>
        /// Filters the list in FillData only; Add and Edit take their own DocType argument instead.
        /// </summary>
        private Byte mDocType;
        /// <summary>
        /// Written to and matched against fTYPE in every query, and also selects the cache entry
        /// through Templates(...); defaults to "D".
        /// </summary>
        private string mTemplateType;
        public TemplatesDataProvider(BusinessObjectsServerBase BOS, Byte DocType, string TemplateType = "D")
            : base(BOS)
        {
            mDocType = DocType;
            mTemplateType = TemplateType;
        }

        #region DataProviderBase Members

        public override bool IsSSQLBased { get { return false; } }

        protected override void FillData(RowProcessedCallback callback, ref Byte[] TS)
        {
            // The cache list is filtered by mDocType, and rows are added in the order the cache
            // returns them.
            foreach (TemplateRow template in BOS.CacheBase().Templates(mTemplateType).GetList(mDocType))
                AddRow(template);
            // The TS handed back by reference belongs to the same cache entry the rows were just
            // read from.
            TS = BOS.CacheBase().Templates(mTemplateType).TS;
        }

        protected override void FillUpdatedRows(object key)
        {
            // The key must be a string template name; if the cache has no template with that name,
            // no row is added.
            TemplateRow template = BOS.CacheBase().Templates(mTemplateType).GetTemplateByName((string)key);
            if (template != null)
                AddRow(template);
        }

        public override bool ReloadRequired(byte[] CachedTS)
        {
            return BOS.CacheBase().Templates(mTemplateType).ReloadRequired(CachedTS);
        }

        #endregion

        /// <summary>
        /// Inserts a template with an empty body (0x0, one zero byte) and an empty file path,
        /// unless a row with the same name and type already exists. Name and Caption are stripped
        /// of illegal characters first, so the stored name can differ from the argument.
        /// </summary>
        public void Add(string Name, string Caption, bool Enabled
            , bool IsSystem, Byte DocType, bool bThrowException = true)
        {
            Name = SettingsHelper.RemoveIllegalChars(Name);
            Caption = SettingsHelper.RemoveIllegalChars(Caption);

            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                // The existence check and the insert run in one batch. @Status comes back as 2
                // when the row already exists and as 1 after an insert.
                tmpCommand.CommandText =
                    @"IF EXISTS( SELECT * FROM TEMPLATES WHERE fNAME = @NAME and fTYPE = @TemplateType) 
                      SET @Status = 2 
                    ELSE 
                      BEGIN
                        INSERT INTO 
                          TEMPLATES(fNAME, fCAPTION, fTEMPLATE
                                  , fFILE, fDOCTYPE, fENABLED, fSYSTEM, fTYPE)
                             VALUES(@NAME, @CAPTION, 0X0
                                  , ''   , @DOCTYPE, @ENABLED, @SYSTEM, @TemplateType)
                        SET @Status = 1
                      END";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption;
                tmpCommand.Parameters.Add("@DOCTYPE", SqlDbType.TinyInt).Value = DocType;
                tmpCommand.Parameters.Add("@ENABLED", SqlDbType.Bit).Value = Enabled;
                tmpCommand.Parameters.Add("@SYSTEM", SqlDbType.Bit).Value = IsSystem;
                tmpCommand.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;
                tmpCommand.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;

                tmpCommand.ExecuteNonQuery();

                // With bThrowException false, a duplicate is ignored silently and the UpdateTS
                // call below still runs.
                if (Convert.ToInt32(tmpCommand.Parameters["@Status"].Value) == 2) // Test to see - if row with (new) key exists 
                    if (bThrowException)
                        throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, Name
                          , Resources.PrintTemplate));
            }
            BOS.CacheBase().Templates(mTemplateType).UpdateTS();
        }

        /// <summary>
        /// Overwrites the destination's template body and file path with the source's; caption,
        /// document type and flags stay as they are. Both names are matched within mTemplateType.
        /// The affected-row count is not checked, so a missing destination raises no error.
        /// </summary>
        public void Copy(string Source, string Destination)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText =
                    @"Update TEMPLATES SET 
                    fTEMPLATE = (SELECT fTEMPLATE from TEMPLATES WHERE fNAME = @SOURCE and fTYPE = @TemplateType) 
                  ,
                    fFILE = (SELECT fFILE     from TEMPLATES WHERE fNAME = @SOURCE and fTYPE = @TemplateType)
                Where fNAME = @NAME and fTYPE = @TemplateType";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Destination;
                tmpCommand.Parameters.Add("@SOURCE", SqlDbType.NVarChar, 20).Value = Source;
                tmpCommand.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;
                tmpCommand.ExecuteNonQuery();
            }
            BOS.CacheBase().Templates(mTemplateType).UpdateTS();
        }

        /// <summary>
        /// Updates caption, document type and enabled flag only while fTS still equals the TS the
        /// caller read. fSYSTEM, fTEMPLATE and fFILE are left alone.
        /// </summary>
        public void Edit(string Name, string Caption, bool Enabled, Byte DocType, byte[] TS)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @" Update TEMPLATES Set fCAPTION = @CAPTION 
                                        , fDOCTYPE = @DOCTYPE
                                        , fENABLED = @ENABLED
                                     Where fNAME = @NAME and fTYPE = @TemplateType And fTS = @TS";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption;
                tmpCommand.Parameters.Add("@DOCTYPE", SqlDbType.TinyInt).Value = DocType;
                tmpCommand.Parameters.Add("@ENABLED", SqlDbType.Bit).Value = Enabled;
                tmpCommand.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;
                tmpCommand.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;

                // Zero affected rows means the row is gone or its fTS no longer matches the
                // caller's value. The edit is then refused with RowChangedWhenEdited, and the
                // cache TS is not updated.
                if (tmpCommand.ExecuteNonQuery() == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
            BOS.CacheBase().Templates(mTemplateType).UpdateTS();
        }

        /// <summary>
        /// Deletes only when name, type and fTS all match. Zero affected rows raises
        /// RowChangedWhenDeleted and skips UpdateTS.
        /// </summary>
        public void Delete(string Name, byte[] TS)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @"Delete From TEMPLATES Where fNAME = @NAME And fTS = @TS and fTYPE = @TemplateType";
                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                tmpCommand.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;

                if (tmpCommand.ExecuteNonQuery() == 0)
                    throw new ASException(Resources.RowChangedWhenDeleted);
            }
            BOS.CacheBase().Templates(mTemplateType).UpdateTS();
        }

        /// <summary>
        /// Reads the whole file into memory before the command opens, then stores its bytes as
        /// fTEMPLATE and the given path as fFILE. fTS is not checked, so the import overwrites
        /// whatever the row holds. If no row has that name, RowChangedWhenEdited is raised.
        /// </summary>
        public void ImportFromFile(string Name, string FileName)
        {
            Byte[] Template = File.ReadAllBytes(FileName);
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @" Update TEMPLATES Set fFILE = @FILE 
                                        , fTEMPLATE = @TEMPLATE
                                     Where fNAME = @NAME and fTYPE =  @TemplateType";
                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@FILE", SqlDbType.NVarChar, 512).Value = FileName;
                // The parameter size is the file's byte count, so the whole array is sent.
                tmpCommand.Parameters.Add("@TEMPLATE", SqlDbType.VarBinary, Template.Length).Value = Template;
                tmpCommand.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;

                if (tmpCommand.ExecuteNonQuery() == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
            BOS.CacheBase().Templates(mTemplateType).UpdateTS();
        }

        /// <summary>
        /// Writes the template bytes of Name to FileName, replacing any file already at that path.
        /// When no row matches, or fTEMPLATE is NULL so that DATALENGTH also yields NULL, no file
        /// is written and no error is raised.
        /// </summary>
        public void ExportToFile(string Name, string FileName)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @" Select cast(DATALENGTH(fTEMPLATE) as int) , fTEMPLATE from TEMPLATES 
                                    Where fNAME = @NAME and fTYPE = @TemplateType";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;
                // SequentialAccess requires columns to be read in order, so the size in column 0
                // must be read before GetBytes on column 1.
                using (SqlDataReader reader = tmpCommand.ExecuteReader(CommandBehavior.SequentialAccess))
                {
                    if (reader.Read() && !reader.IsDBNull(0))
                    {
                        int TemplateSize = reader.GetInt32(0);
                        // The buffer is sized from DATALENGTH. For a template just created by Add,
                        // the body is 0x0, so this becomes a one-byte array.
                        Byte[] Template = new Byte[TemplateSize];
                        reader.GetBytes(1, 0, Template, 0, TemplateSize);
                        File.WriteAllBytes(FileName, Template);
                    }
                }

            }
        }

        /// <summary>
        /// Runs two queries. The first reads fDOCTYPE into RepType and derives FileExtension from
        /// fFILE; the second loads the template bytes into a new MemoryStream. If the first query
        /// finds no row or a NULL fDOCTYPE, both ref arguments keep the caller's values. If the
        /// second finds nothing, the empty stream created here is returned.
        /// </summary>
        public System.IO.MemoryStream ExportToMemoryStream(string Name, ref Byte RepType, ref string FileExtension)
        {
            System.IO.MemoryStream ResultStream = new System.IO.MemoryStream();
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @" Select fDOCTYPE, fFILE  from TEMPLATES 
                                    Where fNAME = @NAME and fTYPE = @TemplateType";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;
                try
                {
                    using (SqlDataReader reader = tmpCommand.ExecuteReader())
                    {
                        if (reader.Read() && !reader.IsDBNull(0))
                        {
                            RepType = reader.GetByte(0);
                            string REPORTNAME = reader.GetString(1);
                            // Example: fFILE "C:\Reports\Invoice.FRX" gives ".FRX", which is
                            // lowered to ".frx". A blank path leaves "", and so does an exception
                            // from GetExtension, which is swallowed.
                            FileExtension = "";
                            if (!string.IsNullOrWhiteSpace(REPORTNAME))
                            {
                                try
                                {
                                    FileExtension = Path.GetExtension(REPORTNAME);

                                }
                                catch { }
                            }
                            FileExtension = FileExtension.ToLower();
                        }
                    }
                }
                catch (Exception E)
                {
                    // Any exception from this first query is rethrown as an ASException that
                    // carries only the original message; the second query below is not wrapped
                    // this way.
                    throw new ASException(E.Message);
                }
            }

            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @" Select cast(DATALENGTH(fTEMPLATE) as int) , fTEMPLATE from TEMPLATES 
                                    Where fNAME = @NAME and fTYPE = @TemplateType";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;
                using (SqlDataReader reader = tmpCommand.ExecuteReader(CommandBehavior.SequentialAccess))
                {
                    if (reader.Read() && !reader.IsDBNull(0))
                    {
                        int TemplateSize = reader.GetInt32(0);
                        Byte[] Template = new Byte[TemplateSize];
                        reader.GetBytes(1, 0, Template, 0, TemplateSize);
                        // The stream wraps the byte array with its position at 0, so the caller
                        // can read it straight away.
                        ResultStream = new MemoryStream(Template);
                    }
                }

            }

            return ResultStream;
        }


    }
    #endregion
}
