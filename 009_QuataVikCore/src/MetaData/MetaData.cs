/*
 * Maps tree definitions to and from the TREEDEF table. TreeDefinition holds the settings of one
 * definition and writes them through a stored procedure. TreeDefinitionRow adds what a query
 * returns: resolved captions, an extension flag and a row-version stamp, and it matches itself by
 * name. TreeDefinitionsDataProvider builds the SELECT, caches column ordinals before reading,
 * turns each reader row into a TreeDefinitionRow, and after filling turns caption ids into text
 * through one environment. Delete checks the stamp, so a row changed since it was read raises an
 * exception instead of being removed.
 */
namespace QuataVik.Core.MetaData {
    using System;
    using System.Data;
    using System.Data.SqlClient;

    public class TreeDefinition {

        public String Name { get; set; }

        public String CaptionId { get; set; }

        public String NodeCaptionId { get; set; }

        public String CodeCaptionId { get; set; }

        public Int16 CodeLen { get; set; }

        public bool Multilevel { get; set; }

        public bool PrefixBased { get; set; }

        public Int16 CaptionLen { get; set; }

        public bool DocumentBased { get; set; }

        public bool System { get; set; }

        public bool IsLogAvailable { get; set; }

        public bool IsClosedAvailable { get; set; }

        public AttachType AttachmentsTypes { get; set; }

        /// <summary>
        /// Only CodeCaptionId gets an empty string here. Name, CaptionId and NodeCaptionId stay
        /// null and CodeLen stays 0 until set. CaptionLen starts at 50.
        /// </summary>
        public TreeDefinition() {
            CodeCaptionId = "";
            Multilevel = false;
            PrefixBased = false;
            CaptionLen = 50;
            DocumentBased = false;
            System = false;
            IsLogAvailable = false;
            IsClosedAvailable = false;
        }

        /// <summary>
        /// Sends every property to asp_AddTREEDEF in one call on the connection from BOS, and
        /// disposes the command once ExecuteNonQuery returns. Name is declared NVarChar(8), the
        /// same width the provider uses for lookup and delete.
        /// </summary>
        public void StoreInDB(BusinessObjectsServerBase BOS) {
            using (SqlCommand command = new SqlCommand()) {
                command.Connection = BOS.Connection();
                command.CommandType = CommandType.StoredProcedure;
                command.CommandText = "asp_AddTREEDEF";
                command.Parameters.Add("@Name", SqlDbType.NVarChar, 8).Value = Name;
                command.Parameters.Add("@CaptionId", SqlDbType.NVarChar, 50).Value = CaptionId;
                command.Parameters.Add("@NodeCaptionId", SqlDbType.NVarChar, 50).Value = NodeCaptionId;
                command.Parameters.Add("@CodeCaptionId", SqlDbType.NVarChar, 50).Value = CodeCaptionId;
                command.Parameters.Add("@CodeLen", SqlDbType.SmallInt).Value = CodeLen;
                command.Parameters.Add("@CaptionLen", SqlDbType.SmallInt).Value = CaptionLen;
                command.Parameters.Add("@System", SqlDbType.Bit).Value = System;
                command.Parameters.Add("@MultiLevel", SqlDbType.Bit).Value = Multilevel;
                command.Parameters.Add("@PrefixBased", SqlDbType.Bit).Value = PrefixBased;
                command.Parameters.Add("@DocumentBased", SqlDbType.Bit).Value = DocumentBased;
                command.Parameters.Add("@IsLogAvailable", SqlDbType.Bit).Value = IsLogAvailable;
                command.Parameters.Add("@IsClosedAvailable", SqlDbType.Bit).Value = IsClosedAvailable;
                // The enum is sent as a tiny integer and read back with GetByte, so stored values
                // must fit in one byte.
                command.Parameters.Add("@AttachmentsTypes", SqlDbType.TinyInt).Value = AttachmentsTypes;
                command.ExecuteNonQuery();
            }
        }
    }    
    
    public class TreeDefinitionRow: TreeDefinition, IMatchedUpdateKey { 
        public bool HasExtension { get; set; }

        /// <summary>
        /// Row-version stamp, allocated at 8 bytes because ProcessDataReaderRow copies into this
        /// existing buffer. Delete sends it back to detect concurrent changes.
        /// </summary>
        public byte[] TS;

        public String Caption { get; set;}
      
        public String NodeCaption { get; set; }

        public String CodeCaption { get; set; }

        public TreeDefinitionRow() {
            HasExtension = false;
            CodeCaption = "";
            TS = new byte[8];
        }

        /// <summary>
        /// Compares the key with Name by exact, case-sensitive equality. The key is cast to string,
        /// so a key of another type throws InvalidCastException.
        /// </summary>
        public bool Matched (object key) {
            return ((string) key) == Name;
        }
    }    
    
    public class TreeDefinitionsDataProvider : UpdatableDataProviderBase<TreeDefinitionRow, BusinessObjectsServerBase> {
        /// <summary>
        /// Column ordinals set by BeforeFillRows, so each row is read by position and not looked up
        /// by name.
        /// </summary>
        private int fNAMEOrdinal;

        private int fCAPTIONIDOrdinal;

        private int fCODELENOrdinal;

        private int fCAPTIONLENOrdinal;

        private int fMULTILEVELOrdinal;

        private int fPREFIXBASEDOrdinal;

        private int fDOCUMENTBASEDOrdinal;

        private int fSYSTEMOrdinal;

        private int fEXTENSIONOrdinal;

        private int fNodeCAPTIONIDOrdinal;

        private int fCodeCAPTIONIDOrdinal;

        private int fIsLogAvailableOrdinal;

        private int fIsClosedAvailableOrdinal;

        private int fAttachmentsTypesOrdinal;

        private int fTSOrdinal;
        public TreeDefinitionsDataProvider(BusinessObjectsServerBase BOS)
            : base(BOS) {
        }

        protected override SqlCommand MakeSQLCommand() {
            return InnerMakeUpdatedSQLCommand(null);
        }

        protected override SqlCommand MakeUpdatedSQLCommand(object Key) {
            return InnerMakeUpdatedSQLCommand(Key);
        }

        private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null) {
            SqlCommand result = new SqlCommand {
                Connection = BOS.Connection(),
                CommandText = @"SELECT fNAME, fCAPTIONID, fNODECAPTIONID, fCODECAPTIONID " +
                              ", fCODELEN, fCAPTIONLEN, fMULTILEVEL " +
                              ", fPREFIXBASED, fDOCUMENTBASED, fSYSTEM " +
                              ", fISLOGAVAILABLE, fISCLOSEDAVAILABLE, fATTACHMENTSTYPES " +
                              ", fEXTENSION, fTS " +
                              "FROM TREEDEF "
            };
            if (Key == null) {
                result.CommandText += " ORDER BY fNAME DESC ";
            } else {
                result.CommandText += " WHERE fNAME = @Name ";
                result.Parameters.Add("@Name", SqlDbType.NVarChar, 8).Value = ((string) Key);
            }
            return result;
        }

        /// <summary>
        /// Resolves each column ordinal once per result set. ProcessDataReaderRow reads through
        /// these fields, so they must first be set from the same reader.
        /// </summary>
        protected override void BeforeFillRows(SqlDataReader reader) {
            fNAMEOrdinal = reader.GetOrdinal("fNAME");
            fCAPTIONIDOrdinal = reader.GetOrdinal("fCAPTIONID");
            fNodeCAPTIONIDOrdinal = reader.GetOrdinal("fNODECAPTIONID");
            fCodeCAPTIONIDOrdinal = reader.GetOrdinal("fCODECAPTIONID");
            fCODELENOrdinal = reader.GetOrdinal("fCODELEN");
            fCAPTIONLENOrdinal = reader.GetOrdinal("fCAPTIONLEN");
            fMULTILEVELOrdinal = reader.GetOrdinal("fMULTILEVEL");
            fPREFIXBASEDOrdinal = reader.GetOrdinal("fPREFIXBASED");
            fDOCUMENTBASEDOrdinal = reader.GetOrdinal("fDOCUMENTBASED");                       
            fSYSTEMOrdinal = reader.GetOrdinal("fSYSTEM");
            fIsLogAvailableOrdinal = reader.GetOrdinal("fISLOGAVAILABLE");
            fIsClosedAvailableOrdinal = reader.GetOrdinal("fISCLOSEDAVAILABLE");
            fAttachmentsTypesOrdinal = reader.GetOrdinal("fATTACHMENTSTYPES");
            fEXTENSIONOrdinal = reader.GetOrdinal("fEXTENSION");
            fTSOrdinal = reader.GetOrdinal("fTS");
        }

        /// <summary>
        /// Copies one reader row into a new TreeDefinitionRow by cached ordinal. The typed getters
        /// throw on a NULL, so only fEXTENSION is handled as optional.
        /// </summary>
        protected override void ProcessDataReaderRow(SqlDataReader reader) {
            TreeDefinitionRow row = new TreeDefinitionRow {
                Name = reader.GetString(fNAMEOrdinal),
                CaptionId = reader.GetString(fCAPTIONIDOrdinal),
                NodeCaptionId = reader.GetString(fNodeCAPTIONIDOrdinal),
                CodeCaptionId = reader.GetString(fCodeCAPTIONIDOrdinal),

                CodeLen = reader.GetInt16(fCODELENOrdinal),
                CaptionLen = reader.GetInt16(fCAPTIONLENOrdinal),
                Multilevel = reader.GetBoolean(fMULTILEVELOrdinal),
                PrefixBased = reader.GetBoolean(fPREFIXBASEDOrdinal),
                DocumentBased = reader.GetBoolean(fDOCUMENTBASEDOrdinal),              
                System = reader.GetBoolean(fSYSTEMOrdinal),
                IsLogAvailable = reader.GetBoolean(fIsLogAvailableOrdinal),
                IsClosedAvailable = reader.GetBoolean(fIsClosedAvailableOrdinal),
                AttachmentsTypes = (AttachType)reader.GetByte(fAttachmentsTypesOrdinal)
            };
            // HasExtension becomes true only when fEXTENSION holds non-blank text. NULL, an empty
            // string or spaces such as "  " all give false.
            if (reader.IsDBNull(fEXTENSIONOrdinal)) {
                row.HasExtension = false;
            } else {
                row.HasExtension = !string.IsNullOrWhiteSpace(reader.GetString(fEXTENSIONOrdinal));
            }
            // Copies up to 8 bytes of the stamp into the buffer created by the row constructor.
            reader.GetBytes(fTSOrdinal, 0, row.TS, 0, 8);
            AddRow(row);
        }


        /// <summary>
        /// Runs the base step first, then fills captions for every row in Rows using a single
        /// environment. CodeCaption is looked up only for a non-blank CodeCaptionId; otherwise it
        /// keeps the empty string set by the row constructor.
        /// </summary>
        protected override void AfterFillRows(RowProcessedCallback callback) {
            base.AfterFillRows(callback);
            Environment env = BOS.CreateEnvironment();
            foreach (TreeDefinitionRow row in Rows) {
                row.Caption = env.GetStringResource(row.CaptionId);
                row.NodeCaption = env.GetStringResource(row.NodeCaptionId);
                if (!string.IsNullOrWhiteSpace(row.CodeCaptionId)) {
                    row.CodeCaption = env.GetStringResource(row.CodeCaptionId);
                }
            }
        }

        public void Delete(string Name, byte[] TS) {
            using (SqlCommand command = new SqlCommand()) {
                command.Connection = BOS.Connection();
                command.CommandText =
                    " DELETE FROM TREEDEF " +
                    " WHERE fNAME = @Name AND fTS = @TS " +
                    " SET @RowCount = @@ROWCOUNT ";
                command.Parameters.Add("@Name", SqlDbType.NVarChar, 8).Value = Name;
                command.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                command.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                command.ExecuteNonQuery();
                if (Convert.ToInt32(command.Parameters["@RowCount"].Value) == 0){
                      throw new ASException(Resources.RowChangedWhenDeleted);
                }
            }
        }


    }   
}
