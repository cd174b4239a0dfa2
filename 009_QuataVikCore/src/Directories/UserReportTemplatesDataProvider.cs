/*
 * Provides the same provider reads and template writes as the document-type templates, but for
 * user report templates: every query is fixed to rows whose fTYPE is 'U'. Reads go through
 * BOS.CacheBase().URTemplates() with no document-type filter. Each write that succeeds ends with
 * UpdateTS on that cache entry. Edit and Delete match fTS, which gives optimistic concurrency.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;


namespace QuataVik.Core.Directories
{
    #region UserReportTemplates DataProvider

    public class UserReportTemplatesDataProvider : UpdatableDataProviderBase<TemplateRow, BusinessObjectsServerBase>
    {
        public UserReportTemplatesDataProvider(BusinessObjectsServerBase BOS)
            : base(BOS)
        {
        }

        #region DataProviderBase Members

        public override bool IsSSQLBased { get { return false; } }

        protected override void FillData(RowProcessedCallback callback, ref Byte[] TS)
        {
            foreach (TemplateRow template in BOS.CacheBase().URTemplates().GetList())
                AddRow(template);
            // The TS returned by reference belongs to the same URTemplates cache entry the rows
            // were read from.
            TS = BOS.CacheBase().URTemplates().TS;
        }

        protected override void FillUpdatedRows(object key)
        {
            // The key must be a string template name; a name missing from the cache adds no row.
            TemplateRow template = BOS.CacheBase().URTemplates().GetTemplateByName((string)key);
            if (template != null)
                AddRow(template);
        }

        public override bool ReloadRequired(byte[] CachedTS)
        {
            return BOS.CacheBase().URTemplates().ReloadRequired(CachedTS);
        }

        #endregion

        public void Add(string Name, string Caption, bool bThrowException = true)
        {
            Name = SettingsHelper.RemoveIllegalChars(Name);
            Caption = SettingsHelper.RemoveIllegalChars(Caption);

            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText =
                    @"IF EXISTS( SELECT * FROM TEMPLATES WHERE fNAME = @NAME and fTYPE = 'U') 
                      SET @Status = 2 
                    ELSE 
                      BEGIN
                        INSERT INTO 
                          TEMPLATES(fNAME, fCAPTION, fTEMPLATE
                                  , fFILE, fDOCTYPE, fENABLED, fSYSTEM, fTYPE)
                             VALUES(@NAME, @CAPTION, 0X0
                                  , ''   , 0, 1, 0, 'U')
                        SET @Status = 1
                      END";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption;
                tmpCommand.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;

                tmpCommand.ExecuteNonQuery();

                // With bThrowException false, a duplicate is skipped silently and UpdateTS still
                // runs; the message reuses the print-template resource text.
                if (Convert.ToInt32(tmpCommand.Parameters["@Status"].Value) == 2) // Test to see - if row with (new) key exists 
                    if (bThrowException)
                        throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, Name
                          , Resources.PrintTemplate));
            }
            BOS.CacheBase().URTemplates().UpdateTS();
        }

        /// <summary>
        /// Replaces the destination's body and file path with the source's, both matched within
        /// type 'U'. The affected-row count is not checked, so a missing destination raises no
        /// error.
        /// </summary>
        public void Copy(string Source, string Destination)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText =
                    @"Update TEMPLATES SET 
                    fTEMPLATE = (SELECT fTEMPLATE from TEMPLATES WHERE fNAME = @SOURCE and fTYPE = 'U') 
                  ,
                    fFILE = (SELECT fFILE     from TEMPLATES WHERE fNAME = @SOURCE and fTYPE = 'U')
                Where fNAME = @NAME and fTYPE = 'U'";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Destination;
                tmpCommand.Parameters.Add("@SOURCE", SqlDbType.NVarChar, 20).Value = Source;
                tmpCommand.ExecuteNonQuery();
            }
            BOS.CacheBase().URTemplates().UpdateTS();
        }

        /// <summary>
        /// Only the caption can change here, and only while fTS still equals the caller's TS. Zero
        /// affected rows raises RowChangedWhenEdited and skips UpdateTS.
        /// </summary>
        public void Edit(string Name, string Caption, byte[] TS)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @" Update TEMPLATES Set fCAPTION = @CAPTION 
                                     Where fNAME = @NAME And fTS = @TS and fTYPE = 'U'";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption;
                tmpCommand.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;

                if (tmpCommand.ExecuteNonQuery() == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
            BOS.CacheBase().URTemplates().UpdateTS();
        }

        /// <summary>
        /// Deletes only when name and fTS both match within type 'U'; otherwise
        /// RowChangedWhenDeleted is thrown.
        /// </summary>
        public void Delete(string Name, byte[] TS)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @"Delete From TEMPLATES Where fNAME = @NAME And fTS = @TS and fTYPE = 'U'";
                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;

                if (tmpCommand.ExecuteNonQuery() == 0)
                    throw new ASException(Resources.RowChangedWhenDeleted);
            }
            BOS.CacheBase().URTemplates().UpdateTS();
        }

        /// <summary>
        /// Stores the whole file and its path without an fTS check. Zero affected rows, meaning no
        /// 'U' template has that name, raises RowChangedWhenEdited.
        /// </summary>
        public void ImportFromFile(string Name, string FileName)
        {
            Byte[] Template = File.ReadAllBytes(FileName);
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @" Update TEMPLATES Set fFILE = @FILE 
                                        , fTEMPLATE = @TEMPLATE
                                     Where fNAME = @NAME and fTYPE = 'U'";
                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                tmpCommand.Parameters.Add("@FILE", SqlDbType.NVarChar, 512).Value = FileName;
                tmpCommand.Parameters.Add("@TEMPLATE", SqlDbType.VarBinary, Template.Length).Value = Template;

                if (tmpCommand.ExecuteNonQuery() == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
            BOS.CacheBase().URTemplates().UpdateTS();
        }

        /// <summary>
        /// No file is written when the name is unknown or fTEMPLATE is NULL. Because of
        /// SequentialAccess, the size in column 0 is read before the bytes in column 1.
        /// </summary>
        public void ExportToFile(string Name, string FileName)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText = @" Select cast(DATALENGTH(fTEMPLATE) as int) , fTEMPLATE from TEMPLATES 
                                    Where fNAME = @NAME and fTYPE = 'U'";

                tmpCommand.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = Name;
                using (SqlDataReader reader = tmpCommand.ExecuteReader(CommandBehavior.SequentialAccess))
                {
                    if (reader.Read() && !reader.IsDBNull(0))
                    {
                        int TemplateSize = reader.GetInt32(0);
                        // The buffer length comes from DATALENGTH, so one GetBytes call copies the
                        // whole value.
                        Byte[] Template = new Byte[TemplateSize];
                        reader.GetBytes(1, 0, Template, 0, TemplateSize);
                        File.WriteAllBytes(FileName, Template);
                    }
                }

            }
        }
    }
    #endregion
}
