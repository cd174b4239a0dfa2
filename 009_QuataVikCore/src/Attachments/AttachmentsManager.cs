/*
 * Keeps the attachments (files, links or document references) of one owner record in the
 * ATTACHMENTS table in sync with in-memory lists. Load reads the rows for the current owner key
 * and attachment type into the editable lists and into matching snapshot lists. Store compares the
 * lists with the snapshots and writes the difference in a fixed order: deletes, description
 * updates, inserts, then file content streamed in chunks, then row renumbering, and finally it
 * refreshes the snapshots. PrepareToExport and Import move file and link attachments to and from
 * Attachment arrays, and ExportFromDBToFile streams one stored file to disk. Every command runs on
 * the connection returned by mBOS.Connection().
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using QuataVik.Core.Directories;
using QuataVik.Core.Exchange;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace QuataVik.Core.Attachments
{
    /// <summary>
    /// Each instance handles one attachment type for one owner key at a time. Load, Store,
    /// ImportFromFileToDB and GetFileContentFromDB all read mInnerISN and mAttachType, so those
    /// fields must be set before any of these methods is called.
    /// </summary>
    public class AttachmentsManager
    {
        #region Types
        /// <summary>
        /// Holds the fields common to every attachment row. Load fills the user, date and computer
        /// name, while Clone in the subclasses copies only the fields that Store compares or
        /// writes.
        /// </summary>
        public class BaseRow
        {
            public string Description { get; set; }

            public short UserId { get; set; }

            public DateTime LastModifyDate { get; set; }

            public string UserName { get; set; }

            public string CompName { get; set; }

            /// <summary>
            /// A caller sets this to true for a row added since the last Load or Store. Store
            /// inserts only such rows, deletes any stored row that shares the key of a new row, and
            /// clears the flag when it finishes.
            /// </summary>
            public bool IsNew { get; set; }

            public BaseRow()
            {
                Description = "";
                UserName = "";
                CompName = "";
                IsNew = false;
            }
        }

        /// <summary>
        /// Stands for a stored file. FileName is the key written to fLINK, and FileNameWithPath is
        /// the local source that Store reads for new rows.
        /// </summary>
        public class FileRow : BaseRow
        {
            public string FileName { get; set; }

            /// <summary>
            /// Read only by Store, and only for new rows, to find the file whose bytes are
            /// uploaded. Load leaves it empty.
            /// </summary>
            public string FileNameWithPath { get; set; }

            /// <summary>
            /// Size in kilobytes, not bytes. For example, 2560 stored bytes become 2560 / 1024 =
            /// 2.5 before rounding.
            /// </summary>
            public decimal Size { get; set; }

            public FileRow()
            {
                FileName = "";
                FileNameWithPath = "";
                Size = 0;
            }

            /// <summary>
            /// Builds the snapshot copy that Store later compares against. UserId, dates, user name
            /// and computer name are not copied.
            /// </summary>
            public FileRow Clone()
            {
                FileRow lFileRow = new FileRow();

                lFileRow.Description = Description;
                lFileRow.FileName = FileName;
                lFileRow.FileNameWithPath = FileNameWithPath;
                lFileRow.Size = Size;
                lFileRow.IsNew = IsNew;

                return lFileRow;
            }
        }

        /// <summary>
        /// Stands for a link attachment. The link text itself is the fLINK key.
        /// </summary>
        public class LinkRow : BaseRow
        {
            public string Link { get; set; }

            public LinkRow()
            {
                Link = "";
            }

            public LinkRow Clone()
            {
                LinkRow lLinkRow = new LinkRow();

                lLinkRow.Description = Description;
                lLinkRow.Link = Link;
                lLinkRow.IsNew = IsNew;

                return lLinkRow;
            }
        }

        /// <summary>
        /// Stands for a reference to another persisted object. Its key is BaseISN, written to fLINK
        /// as a Guid string.
        /// </summary>
        public class PersistObjectRow : BaseRow
        {
            /// <summary>
            /// Load parses this from the fLINK string. A value that is not a valid Guid string
            /// makes the Guid constructor throw.
            /// </summary>
            public Guid BaseISN { get; set; }

            public byte ObjectType { get; set; }

            public PersistObjectRow Clone()
            {
                PersistObjectRow lPersistObjectRow = new PersistObjectRow();

                lPersistObjectRow.Description = Description;
                lPersistObjectRow.BaseISN = BaseISN;
                lPersistObjectRow.ObjectType = ObjectType;
                lPersistObjectRow.IsNew = IsNew;

                return lPersistObjectRow;
            }
        }
        #endregion

        /// <summary>
        /// Each chunk is 102400 bytes and is used both for the .WRITE length and for the byte array
        /// size when uploading. The read constant plays the same part in the SUBSTRING length when
        /// exporting.
        /// </summary>
        private const int WriteChunkSize = 1024 * 100;
        private const int ReadChunkSize = 1024 * 100;

        /// <summary>
        /// Supplies the connection, the current user id and the users cache.
        /// </summary>
        protected BusinessObjectsServerBase mBOS;
        Guid mInnerISN;
        AttachType mAttachType;
        string mCaption;
        List<FileRow> mFileList;
        List<LinkRow> mLinkList;
        List<PersistObjectRow> mPersistObjectList;
        /// <summary>
        /// Snapshots of the rows as they were after the last Load or Store. Store diffs the
        /// editable lists against them to decide what to delete and which descriptions to update.
        /// </summary>
        List<LinkRow> mOldLinkList;
        List<FileRow> mOldFileList;
        List<PersistObjectRow> mOldPersistObjectList;

        /// <summary>
        /// Leaves the owner key empty and the type at its default. PrepareToExport and Import set
        /// both before they touch the database.
        /// </summary>
        public AttachmentsManager(BusinessObjectsServerBase BOS)
        {
            mBOS = BOS;
            mInnerISN = Guid.Empty;
            mFileList = new List<FileRow>();
            mLinkList = new List<LinkRow>();
            mPersistObjectList = new List<PersistObjectRow>();
            mOldFileList = new List<FileRow>();
            mOldLinkList = new List<LinkRow>();
            mOldPersistObjectList = new List<PersistObjectRow>();
        }

        /// <summary>
        /// Loads the rows right away, so the lists reflect the database as soon as construction
        /// returns.
        /// </summary>
        public AttachmentsManager(BusinessObjectsServerBase BOS, Guid mISN, AttachType AttachType, string Caption)
            : this(BOS)
        {
            mInnerISN = mISN;
            mAttachType = AttachType;
            mCaption = Caption;
            Load();
        }

        #region Public functions
        /// <summary>
        /// Returns the live list, not a copy. Callers edit attachments by adding, removing or
        /// changing rows in it before calling Store.
        /// </summary>
        public List<FileRow> FileList
        {
            get
            {
                return mFileList;
            }
        }

        public List<LinkRow> LinkList
        {
            get
            {
                return mLinkList;
            }
        }

        public List<PersistObjectRow> PersistObjectList
        {
            get
            {
                return mPersistObjectList;
            }
        }
        #endregion
        #region Private functions
        /// <summary>
        /// Builds a SELECT whose columns depend on the attachment type, reads the rows in fROWNUM
        /// order and appends each one to both the editable list and the snapshot list. The lists
        /// are not cleared first, so a second call adds to whatever they already hold.
        /// </summary>
        public virtual void Load()
        {
            FileRow lFileRow = null;
            LinkRow lLinkRow = null;
            PersistObjectRow lPersistObjectRow = null;

            using (SqlCommand lSqlCommand = new SqlCommand())
            {
                lSqlCommand.Connection = mBOS.Connection();
                lSqlCommand.CommandText = @" SELECT fLINK, fDESCR";
                // Only file rows need a size. DATALENGTH gives the byte count, and a NULL fFILE is
                // reported as 0.
                if (mAttachType == AttachType.File)
                    lSqlCommand.CommandText += ", case when fFILE is NULL then 0 else cast(DATALENGTH(fFILE) as int) end as Size";
                if (mAttachType == AttachType.Doc)
                    lSqlCommand.CommandText += ", fPERSISTOBJECTTYPE";
                lSqlCommand.CommandText += ", fLASTMODIFYDATE, fUSERID, fCOMPNAME" +
                                           " FROM ATTACHMENTS " +
                                           " WHERE fISN = @ISN AND fTYPE = @Type ORDER BY fROWNUM ";

                // The type enum is sent as its integer value so it can be compared with the
                // tinyint fTYPE column.
                lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerISN;
                lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = (int)mAttachType;
                using (SqlDataReader lSqlDataReader = lSqlCommand.ExecuteReader())
                {
                    int I_Link = lSqlDataReader.GetOrdinal("fLINK");
                    int I_Description = lSqlDataReader.GetOrdinal("fDESCR");
                    // Set to -1 because these columns exist only for one type each, and the reader
                    // looks them up only in the branch for that type.
                    int I_Size = -1;
                    int I_ObjectType = -1;
                    if (mAttachType == AttachType.File)
                        I_Size = lSqlDataReader.GetOrdinal("Size");
                    else if (mAttachType == AttachType.Doc)
                        I_ObjectType = lSqlDataReader.GetOrdinal("fPERSISTOBJECTTYPE");
                    int I_LastModifyDate = lSqlDataReader.GetOrdinal("fLASTMODIFYDATE");
                    int I_UserId = lSqlDataReader.GetOrdinal("fUSERID");
                    int I_CompName = lSqlDataReader.GetOrdinal("fCOMPNAME");

                    // A single loop serves all three types; mAttachType picks which row class gets
                    // built for each record.
                    while (lSqlDataReader.Read())
                        if (mAttachType == AttachType.File)
                        {
                            lFileRow = new FileRow();
                            lFileRow.FileName = lSqlDataReader.GetString(I_Link);
                            lFileRow.Description = lSqlDataReader.GetString(I_Description);
                            // The size is converted to decimal before dividing by 1024, so the
                            // division keeps its fraction rather than being truncated as an
                            // integer division would be.
                            lFileRow.Size = DecimalExtension.RoundAs(Convert.ToDecimal(lSqlDataReader.GetInt32(I_Size)) / 1024, 1);
                            lFileRow.LastModifyDate = lSqlDataReader.GetDateTime(I_LastModifyDate);
                            lFileRow.UserId = lSqlDataReader.GetInt16(I_UserId);

                            // When the users cache returns null for this id, the user name is left
                            // empty instead of failing.
                            UsersRow LU = mBOS.CacheBase().Users[lFileRow.UserId];
                            lFileRow.UserName = LU == null ? "" : LU.Name;
                            lFileRow.CompName = lSqlDataReader.GetString(I_CompName);


                            FileList.Add(lFileRow);
                            // A separate clone goes into the snapshot so that later edits to the
                            // live row do not change what Store compares against.
                            mOldFileList.Add(lFileRow.Clone());
                        }
                        else if (mAttachType == AttachType.Link)
                        {
                            lLinkRow = new LinkRow();

                            lLinkRow.Link = lSqlDataReader.GetString(I_Link);
                            lLinkRow.Description = lSqlDataReader.GetString(I_Description);
                            lLinkRow.LastModifyDate = lSqlDataReader.GetDateTime(I_LastModifyDate);
                            lLinkRow.UserId = lSqlDataReader.GetInt16(I_UserId);

                            UsersRow LU = mBOS.CacheBase().Users[lLinkRow.UserId];
                            lLinkRow.UserName = LU == null ? "" : LU.Name;
                            lLinkRow.CompName = lSqlDataReader.GetString(I_CompName);

                            LinkList.Add(lLinkRow);
                            mOldLinkList.Add(lLinkRow.Clone());
                        }
                        else if (mAttachType == AttachType.Doc)
                        {
                            lPersistObjectRow = new PersistObjectRow();

                            // Document references keep their Guid as text in fLINK, so it is
                            // parsed back here.
                            lPersistObjectRow.BaseISN = new Guid(lSqlDataReader.GetString(I_Link));
                            lPersistObjectRow.Description = lSqlDataReader.GetString(I_Description);
                            lPersistObjectRow.ObjectType = lSqlDataReader.GetByte(I_ObjectType);
                            lPersistObjectRow.LastModifyDate = lSqlDataReader.GetDateTime(I_LastModifyDate);
                            lPersistObjectRow.UserId = lSqlDataReader.GetInt16(I_UserId);

                            UsersRow LU = mBOS.CacheBase().Users[lPersistObjectRow.UserId];
                            lPersistObjectRow.UserName = LU == null ? "" : LU.Name;
                            lPersistObjectRow.CompName = lSqlDataReader.GetString(I_CompName);

                            PersistObjectList.Add(lPersistObjectRow);
                            mOldPersistObjectList.Add(lPersistObjectRow.Clone());
                        }
                }
            }
        }

        /// <summary>
        /// Writes the changes made since the last Load or Store. The order matters: deletes come
        /// first so that a new row reusing an old key can be inserted, inserts come before the file
        /// upload so that .WRITE has a row to update, and renumbering comes last so that it covers
        /// both kept and new rows. A delete or update that affects 0 rows throws
        /// ObjectChangedWhenEdited, because it means the stored row changed after it was loaded.
        /// </summary>
        public virtual void Store()
        {
            string lCompName = "";
            short I_RowNum = 0;
            FileRow lFileRow = null;
            LinkRow lLinkRow = null;
            PersistObjectRow lPersistObjectRow = null;

            // Duplicate or blank keys are rejected before any SQL runs.
            CheckRepeatingRows();
            using (SqlCommand lSqlCommand = new SqlCommand())
            {
                lSqlCommand.Connection = mBOS.Connection();
                // One command object is reused for the delete, update and insert phases. Only its
                // text and some of its parameters change between phases.
                lSqlCommand.CommandText = " DELETE FROM ATTACHMENTS" +
                                           " WHERE fTYPE = @Type AND fLINK = @Link AND fISN = @ISN ";
                lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = (int)mAttachType;
                lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerISN;
                lSqlCommand.Parameters.Add("@Link", SqlDbType.NVarChar, 256);
                if (mAttachType == AttachType.File)
                    foreach (FileRow FileRow in mOldFileList)
                    {
                        lFileRow = GetFileListRowByFileName(FileRow.FileName, FileList);
                        // A snapshot row is deleted when it is gone from the live list or when its
                        // key now belongs to a new row. In the second case the insert phase
                        // re-creates the row with the new data.
                        if (lFileRow == null || lFileRow.IsNew)
                        {
                            lSqlCommand.Parameters["@Link"].Value = FileRow.FileName;
                            // Zero affected rows means another edit already removed this row.
                            if (lSqlCommand.ExecuteNonQuery() == 0)
                                throw new ASException(String.Format(Resources.ObjectChangedWhenEdited, mCaption));
                        }
                    }
                else if (mAttachType == AttachType.Link)
                    foreach (LinkRow linkRow in mOldLinkList)
                    {
                        lLinkRow = GetLinkListRowByLink(linkRow.Link, LinkList);
                        if (lLinkRow == null || lLinkRow.IsNew)
                        {
                            lSqlCommand.Parameters["@Link"].Value = linkRow.Link;
                            if (lSqlCommand.ExecuteNonQuery() == 0)
                                throw new ASException(String.Format(Resources.ObjectChangedWhenEdited, mCaption));
                        }
                    }
                else if (mAttachType == AttachType.Doc)
                    foreach (PersistObjectRow persistObjectRow in mOldPersistObjectList)
                    {
                        lPersistObjectRow = GetPersistObjectListRowByISN(persistObjectRow.BaseISN, PersistObjectList);
                        if (lPersistObjectRow == null || lPersistObjectRow.IsNew)
                        {
                            lSqlCommand.Parameters["@Link"].Value = persistObjectRow.BaseISN.ToString();
                            if (lSqlCommand.ExecuteNonQuery() == 0)
                                throw new ASException(String.Format(Resources.ObjectChangedWhenEdited, mCaption));
                        }
                    }

                // The three-part key parameters from the delete phase stay attached, so only
                // @Description is added here.
                lSqlCommand.CommandText = " UPDATE ATTACHMENTS SET fDESCR = @Description, fLASTMODIFYDATE = getdate() " +
                                          " WHERE fTYPE = @Type AND fLINK = @Link AND fISN = @ISN ";
                lSqlCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 50);

                if (mAttachType == AttachType.File)
                    foreach (FileRow FileRow in FileList)
                    {
                        // New rows are skipped here because the insert phase writes their
                        // description.
                        if (!FileRow.IsNew)
                        {
                            lFileRow = GetFileListRowByFileName(FileRow.FileName, mOldFileList);
                            // Descriptions are compared after trimming, so a change that only adds
                            // or removes surrounding spaces is not written.
                            if (lFileRow != null && lFileRow.Description.Trim() != FileRow.Description.Trim())
                            {
                                lSqlCommand.Parameters["@Link"].Value = FileRow.FileName;
                                lSqlCommand.Parameters["@Description"].Value = FileRow.Description;
                                if (lSqlCommand.ExecuteNonQuery() == 0)
                                    throw new ASException(String.Format(Resources.ObjectChangedWhenEdited, mCaption));
                            }
                        }
                    }
                else if (mAttachType == AttachType.Link)
                    foreach (LinkRow linkRow in LinkList)
                    {
                        if (!linkRow.IsNew)
                        {
                            lLinkRow = GetLinkListRowByLink(linkRow.Link, mOldLinkList);
                            if (lLinkRow != null && lLinkRow.Description.Trim() != linkRow.Description.Trim())
                            {
                                lSqlCommand.Parameters["@Link"].Value = linkRow.Link;
                                lSqlCommand.Parameters["@Description"].Value = linkRow.Description;
                                if (lSqlCommand.ExecuteNonQuery() == 0)
                                    throw new ASException(String.Format(Resources.ObjectChangedWhenEdited, mCaption));
                            }
                        }
                    }
                else if (mAttachType == AttachType.Doc)
                    foreach (PersistObjectRow persistObjectRow in PersistObjectList)
                    {
                        if (!persistObjectRow.IsNew)
                        {
                            lPersistObjectRow = GetPersistObjectListRowByISN(persistObjectRow.BaseISN, mOldPersistObjectList);
                            if (lPersistObjectRow != null && lPersistObjectRow.Description.Trim() != persistObjectRow.Description.Trim())
                            {
                                lSqlCommand.Parameters["@Link"].Value = persistObjectRow.BaseISN.ToString();
                                lSqlCommand.Parameters["@Description"].Value = persistObjectRow.Description;
                                if (lSqlCommand.ExecuteNonQuery() == 0)
                                    throw new ASException(String.Format(Resources.ObjectChangedWhenEdited, mCaption));
                            }
                        }
                    }
                // The parameters are cleared because the insert statement needs an output
                // parameter and a different set of inputs.
                lSqlCommand.Parameters.Clear();

                // The existence check and the insert run as one batch. @Status comes back as 2
                // when the key is already taken and as 1 after a successful insert. File rows
                // start with the single-byte value 0x0 so that the .WRITE upload has a non-NULL
                // value to write into.
                lSqlCommand.CommandText = " IF EXISTS( SELECT * FROM ATTACHMENTS " +
                                          " WHERE fTYPE = @Type AND fLINK = @Link AND fISN = @ISN) " +
                                          "   SET @Status = 2 " +
                                          " ELSE " +
                                          "   BEGIN" +
                                          "     INSERT INTO " +
                                          "       ATTACHMENTS(fISN, fTYPE " + (mAttachType == AttachType.File ? ", fFILE " : "") + @"
                                                , fLINK, fPERSISTOBJECTTYPE, fDESCR     
                                                , fUSERID, fCOMPNAME, fROWNUM)
                                            VALUES(@ISN, @Type " + (mAttachType == AttachType.File ? ", 0X0 " : "") + @"
                                                , @Link, @PersistObjectType, @Description
                                                , @UserId, @CompName, @RowNum)
                                     SET @Status = 1 
                                   END ";

                lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = (int)mAttachType;
                lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerISN;
                lSqlCommand.Parameters.Add("@Link", SqlDbType.NVarChar, 256);
                // This defaults to 0 for files and links; document rows overwrite it with their
                // own type before each insert.
                lSqlCommand.Parameters.Add("@PersistObjectType", SqlDbType.TinyInt).Value = 0;
                lSqlCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 50);
                lSqlCommand.Parameters.Add("@UserId", SqlDbType.SmallInt).Value = mBOS.UserId;
                SqlParameter lCompParameter = lSqlCommand.Parameters.Add("@CompName", SqlDbType.NVarChar, 32);
                // If the machine name cannot be read, an empty computer name is stored.
                try
                {
                    lCompName = Environment.MachineName;
                }
                catch (System.Exception)
                {
                }

                lCompParameter.Value = lCompName;
                // Every new row is inserted with row number 0, because the renumbering pass below
                // assigns the real order.
                lSqlCommand.Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = I_RowNum;
                // An output parameter, read after each ExecuteNonQuery to tell an insert apart
                // from an existing key.
                lSqlCommand.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;

                if (mAttachType == AttachType.File)
                    foreach (FileRow FileRow in FileList)
                    {
                        if (FileRow.IsNew)
                        {
                            lSqlCommand.Parameters["@Link"].Value = FileRow.FileName;
                            lSqlCommand.Parameters["@Description"].Value = FileRow.Description;
                            lSqlCommand.ExecuteNonQuery();
                            // Status 2 means a row with this key already exists in the database,
                            // so nothing was inserted.
                            if (Convert.ToInt32(lSqlCommand.Parameters["@Status"].Value) == 2)
                                throw new ASException(String.Format(Resources.ObjectWithNameAlreadyExists, FileRow.FileName, Resources.File));
                        }
                    }
                else if (mAttachType == AttachType.Link)
                    foreach (LinkRow linkRow in LinkList)
                    {
                        if (linkRow.IsNew)
                        {
                            lSqlCommand.Parameters["@Link"].Value = linkRow.Link;
                            lSqlCommand.Parameters["@description"].Value = linkRow.Description;
                            lSqlCommand.ExecuteNonQuery();
                            if (Convert.ToInt32(lSqlCommand.Parameters["@Status"].Value) == 2)
                                throw new ASException(String.Format(Resources.ObjectWithNameAlreadyExists, linkRow.Link, Resources.Link));
                        }
                    }
                else if (mAttachType == AttachType.Doc)
                    foreach (PersistObjectRow persistObjectRow in PersistObjectList)
                    {
                        if (persistObjectRow.IsNew)
                        {
                            lSqlCommand.Parameters["@Link"].Value = persistObjectRow.BaseISN.ToString();
                            // Only document rows carry an object type, so this is the one branch
                            // that sets it.
                            lSqlCommand.Parameters["@PersistObjectType"].Value = persistObjectRow.ObjectType;
                            lSqlCommand.Parameters["@description"].Value = persistObjectRow.Description;
                            lSqlCommand.ExecuteNonQuery();
                            if (Convert.ToInt32(lSqlCommand.Parameters["@Status"].Value) == 2)
                                throw new ASException(String.Format(Resources.ObjectWithNameAlreadyExists, persistObjectRow.BaseISN.ToString(), Resources.DocumentISN));
                        }
                    }
            }
            // Content is uploaded only for new file rows, after their rows exist. A missing local
            // file throws FileDoesNotExist; at that point the new rows have already been inserted.
            if (mAttachType == AttachType.File)
                foreach (FileRow FileRow in FileList)
                    if (FileRow.IsNew)
                        if (File.Exists(FileRow.FileNameWithPath))
                            ImportFromFileToDB(FileRow.FileNameWithPath, FileRow.FileName);
                        else
                            throw new ASException(String.Format(Resources.FileDoesNotExist, FileRow.FileNameWithPath));
            // Rewrites fROWNUM for every row as 0, 1, 2 and so on in list order, which is the
            // order Load reads back. New rows lose their IsNew flag here.
            using (SqlCommand lSqlCommand = new SqlCommand())
            {
                lSqlCommand.Connection = mBOS.Connection();
                lSqlCommand.CommandText = " UPDATE ATTACHMENTS SET fROWNUM = @RowNum " +
                                          " WHERE fTYPE = @Type AND fLINK = @Link AND fISN = @ISN ";
                lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = (int)mAttachType;
                lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerISN;
                lSqlCommand.Parameters.Add("@Link", SqlDbType.NVarChar, 256);
                lSqlCommand.Parameters.Add("@RowNum", SqlDbType.SmallInt);
                if (mAttachType == AttachType.File)
                    foreach (FileRow FileRow in FileList)
                    {
                        lSqlCommand.Parameters["@Link"].Value = FileRow.FileName;
                        // I_RowNum is still 0 at this point, since the insert phase never
                        // increments it.
                        lSqlCommand.Parameters["@RowNum"].Value = I_RowNum;
                        lSqlCommand.ExecuteNonQuery();
                        I_RowNum++;
                        if (FileRow.IsNew)
                            FileRow.IsNew = false;
                    }
                else if (mAttachType == AttachType.Link)
                    foreach (LinkRow linkRow in LinkList)
                    {
                        lSqlCommand.Parameters["@Link"].Value = linkRow.Link;
                        lSqlCommand.Parameters["@RowNum"].Value = I_RowNum;
                        lSqlCommand.ExecuteNonQuery();
                        I_RowNum++;
                        if (linkRow.IsNew)
                            linkRow.IsNew = false;
                    }
                else if (mAttachType == AttachType.Doc)
                    foreach (PersistObjectRow persistObjectRow in PersistObjectList)
                    {
                        lSqlCommand.Parameters["@Link"].Value = persistObjectRow.BaseISN.ToString();
                        lSqlCommand.Parameters["@RowNum"].Value = I_RowNum;
                        lSqlCommand.ExecuteNonQuery();
                        I_RowNum++;
                        if (persistObjectRow.IsNew)
                            persistObjectRow.IsNew = false;
                    }
            }
            // Replaces the snapshots with clones of the lists as they now stand, so the next Store
            // diffs against what was just written.
            mOldFileList = FileList.Select(r => r.Clone()).ToList();
            mOldLinkList = LinkList.Select(r => r.Clone()).ToList();
            mOldPersistObjectList = PersistObjectList.Select(r => r.Clone()).ToList();
        }

        /// <summary>
        /// Returns the first row whose trimmed file name equals the trimmed argument, or null when
        /// none matches.
        /// </summary>
        private FileRow GetFileListRowByFileName(string FileName, List<FileRow> foundingFileList)
        {
            foreach (FileRow FileRow in foundingFileList)
                if (FileRow.FileName.Trim() == FileName.Trim())
                    return FileRow;

            return null;
        }

        private LinkRow GetLinkListRowByLink(string Link, List<LinkRow> foundingLinkList)
        {
            foreach (LinkRow LinkRow in foundingLinkList)
                if (LinkRow.Link.Trim() == Link.Trim())
                    return LinkRow;

            return null;
        }

        /// <summary>
        /// Matches on the exact Guid value, with no trimming, unlike the string lookups above.
        /// </summary>
        private PersistObjectRow GetPersistObjectListRowByISN(Guid baseISN, List<PersistObjectRow> foundingPersistObjectList)
        {
            foreach (PersistObjectRow PersistObjectRow in foundingPersistObjectList)
                if (PersistObjectRow.BaseISN == baseISN)
                    return PersistObjectRow;

            return null;
        }

        /// <summary>
        /// Compares every pair of rows in the list for the current type and throws
        /// ObjectWithNameAlreadyExists on the first pair with equal keys. For three rows the pairs
        /// checked are (0,1), (0,2) and (1,2). File and link names are compared after trimming.
        /// </summary>
        private void CheckRepeatingRows()
        {
            if (mAttachType == AttachType.File)
            {
                // File names are not checked for blanks, only for duplicates.
                for (int ii = 0; ii < FileList.Count(); ii++)
                    for (int jj = ii + 1; jj < FileList.Count(); jj++)
                        if (FileList[ii].FileName.Trim() == FileList[jj].FileName.Trim())
                            throw new ASException(String.Format(Resources.ObjectWithNameAlreadyExists, FileList[jj].FileName.Trim(), Resources.File));
            }
            else if (mAttachType == AttachType.Link)
            {
                for (int ii = 0; ii < LinkList.Count(); ii++)
                {
                    // A link that is empty or only whitespace is rejected before it is compared
                    // with the others.
                    if (String.IsNullOrWhiteSpace(LinkList[ii].Link))
                        throw new ASException(string.Format(Resources.FieldIsEmpty, Resources.Link));
                    for (int jj = ii + 1; jj < LinkList.Count(); jj++)
                        if (LinkList[ii].Link.Trim() == LinkList[jj].Link.Trim())
                            throw new ASException(String.Format(Resources.ObjectWithNameAlreadyExists, LinkList[jj].Link.Trim(), Resources.Link));
                }
            }
            else if (mAttachType == AttachType.Doc)
                for (int ii = 0; ii < PersistObjectList.Count(); ii++)
                {
                    if (String.IsNullOrWhiteSpace(PersistObjectList[ii].BaseISN.ToString()))
                        throw new ASException(string.Format(Resources.FieldIsEmpty, Resources.DocumentISN));

                    for (int jj = ii + 1; jj < PersistObjectList.Count(); jj++)
                        if (PersistObjectList[ii].BaseISN == PersistObjectList[jj].BaseISN)
                            throw new ASException(String.Format(Resources.ObjectWithNameAlreadyExists, PersistObjectList[jj].BaseISN.ToString(), Resources.DocumentISN));
                }
        }

        /// <summary>
        /// Streams a local file into fFILE of the row keyed by the current owner, File type and
        /// fileName, one chunk per UPDATE. The row must already exist. For a 256000-byte file the
        /// writes go at offsets 0, 102400 and 204800, with lengths 102400, 102400 and 51200.
        /// </summary>
        private void ImportFromFileToDB(string fileNameWithPath, string fileName)
        {
            int I_Offset = 0;

            using (SqlCommand lSqlCommand = new SqlCommand())
            {
                lSqlCommand.Connection = mBOS.Connection();
                // The chunk size is placed into the SQL text as a number, and the Type parameter
                // below is fixed to File whatever mAttachType holds.
                lSqlCommand.CommandText = " UPDATE ATTACHMENTS SET fFILE .WRITE(@Data, @Offset, " + WriteChunkSize + ") " +
                                          " WHERE fTYPE = @Type AND fLINK = @Link AND fISN = @ISN ";

                lSqlCommand.Parameters.Add("@Data", SqlDbType.VarBinary, WriteChunkSize);
                lSqlCommand.Parameters.Add("@Offset", SqlDbType.Int);
                lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = (int)AttachType.File;
                lSqlCommand.Parameters.Add("@Link", SqlDbType.NVarChar, 256).Value = fileName;
                lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerISN;

                using (System.IO.FileStream lFileStream = System.IO.File.OpenRead(fileNameWithPath))
                using (System.IO.BinaryReader lBinaryReader = new System.IO.BinaryReader(lFileStream))
                    while (true)
                    {
                        // ReadBytes returns a shorter array for the last partial chunk and an
                        // empty array at end of file, which ends the loop.
                        byte[] lBuffer = lBinaryReader.ReadBytes(WriteChunkSize);
                        if (lBuffer == null || lBuffer.Length == 0)
                            break;
                        lSqlCommand.Parameters["@Offset"].Value = I_Offset;
                        lSqlCommand.Parameters["@Data"].Value = lBuffer;
                        lSqlCommand.ExecuteNonQuery();
                        // The offset advances by the full chunk size every time. Only the final
                        // write can be short, and the loop ends right after it.
                        I_Offset += WriteChunkSize;
                    }
            }
        }

        /// <summary>
        /// Creates or overwrites the target file and fills it with fFILE of the row keyed by the
        /// current owner, File type and fileName. It reads one SUBSTRING of ReadChunkSize bytes per
        /// query.
        /// </summary>
        public void ExportFromDBToFile(string fileNameWithPath, string fileName)
        {
            int I_Offset = 0;
            byte[] lDataBuffer;

            using (SqlCommand lSqlCommand = new SqlCommand())
            {
                lSqlCommand.Connection = mBOS.Connection();
                // A new @Offset is sent on each pass of the loop, so this one command is executed
                // many times.
                lSqlCommand.CommandText = " SELECT SUBSTRING(fFILE, @Offset, " + ReadChunkSize + ") " +
                                          " FROM ATTACHMENTS " +
                                          " WHERE fTYPE = @Type AND fLINK = @Link AND fISN = @ISN ";

                lSqlCommand.Parameters.Add("@Offset", SqlDbType.Int);
                lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = (int)AttachType.File;
                lSqlCommand.Parameters.Add("@Link", SqlDbType.NVarChar, 256).Value = fileName;
                lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerISN;

                using (System.IO.FileStream lFileStream = System.IO.File.Create(fileNameWithPath))
                using (System.IO.BinaryWriter lBinaryWriter = new System.IO.BinaryWriter(lFileStream))
                while (true)
                {
                    lSqlCommand.Parameters["@Offset"].Value = I_Offset;

                    lDataBuffer = (byte[])lSqlCommand.ExecuteScalar();
                    // The loop stops when the query yields null or an empty array. That happens
                    // when no row matches or when the offset is past the end of the data.
                    if (lDataBuffer == null || lDataBuffer.Length == 0)
                        break;

                    lBinaryWriter.Write(lDataBuffer);
                    I_Offset += ReadChunkSize;
                }
            }
        }

        /// <summary>
        /// Reads the whole content of one file row into memory. It returns null when no row matches
        /// and an empty array when the size is 0, which includes a NULL fFILE.
        /// </summary>
        private byte[] GetFileContentFromDB(string fileName)
        {
            byte[] result = null;

            using (SqlCommand lSqlCommand = new SqlCommand())
            {
                lSqlCommand.Connection = mBOS.Connection();
                lSqlCommand.CommandText = "SELECT case when fFILE is NULL then 0 else cast(DATALENGTH(fFILE) as int) end as Size, fFILE " +
                                          " FROM ATTACHMENTS " +
                                          " WHERE fTYPE = @Type AND fLINK = @Link AND fISN = @ISN ";

                lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = (int)AttachType.File;
                lSqlCommand.Parameters.Add("@Link", SqlDbType.NVarChar, 256).Value = fileName;
                lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerISN;

                // SequentialAccess requires columns to be read in order, so the size in column 0
                // is read before the bytes in column 1.
                using (SqlDataReader lSqlDataReader = lSqlCommand.ExecuteReader(CommandBehavior.SequentialAccess))
                if (lSqlDataReader.Read())
                {
                    int size = lSqlDataReader.GetInt32(0);
                    // The size sets the buffer length, and GetBytes then copies exactly that many
                    // bytes from offset 0.
                    if (size > 0)
                    {
                        result = new byte[size];
                        lSqlDataReader.GetBytes(1, 0, result, 0, size);
                    }
                    else
                        result = new byte[0];
                }
            }
            return result;
        }

        /// <summary>
        /// Points the manager at ISN and collects its file attachments (with their full content)
        /// followed by its link attachments (with empty content). Document references are not
        /// gathered. Because Load appends rather than clears, lists already filled by an earlier
        /// Load are carried along.
        /// </summary>
        public Attachment[] PrepareToExport(Guid ISN)
        {
            mInnerISN = ISN;
            List<Attachment> lAttachmentList = new List<Attachment>();

            // The type must be set before Load, since Load selects by mAttachType.
            mAttachType = AttachType.File;
            Load();
            foreach (FileRow FileRow in FileList)
            {
                Attachment lAttachment = new Attachment();
                lAttachment.Description = FileRow.Description;
                lAttachment.IsLink = false;
                lAttachment.FileName = FileRow.FileName;
                lAttachment.Source = "";
                lAttachment.Content = GetFileContentFromDB(FileRow.FileName);
                lAttachmentList.Add(lAttachment);
            }

            // Switches to links and loads again. The file rows stay in FileList, but this loop
            // reads only LinkList.
            mAttachType = AttachType.Link;
            Load();
            foreach (LinkRow LinkRow in LinkList)
            {
                Attachment lAttachment = new Attachment();
                lAttachment.Description = LinkRow.Description;
                lAttachment.IsLink = true;
                lAttachment.FileName = LinkRow.Link;
                lAttachment.Source = "";
                lAttachment.Content = new byte[0];
                lAttachmentList.Add(lAttachment);
            }
            return lAttachmentList.ToArray();
        }

        /// <summary>
        /// Inserts each attachment as a new row for ISN with row numbers 0, 1, 2 and so on in array
        /// order, without checking for existing rows. File content comes either from the inline
        /// Content bytes or from a Source path resolved under BaseDirectory.
        /// </summary>
        public void Import(Guid ISN, Attachment[] Attachments)
        {
            // A null or empty array writes nothing and leaves the owner key unchanged.
            if (Attachments == null || Attachments.Count() == 0)
                return;

            // This is set before the loop because ImportFromFileToDB reads the owner key from the
            // field rather than from a parameter.
            mInnerISN = ISN;

            string lCompName = "";
            short I_RowNum = 0;
            try
            {
                lCompName = Environment.MachineName;
            }
            catch (System.Exception)
            {
            }

            foreach (Attachment attachment in Attachments)
            {
                using (SqlCommand lSqlCommand = new SqlCommand())
                {
                    lSqlCommand.Connection = mBOS.Connection();
                    // Links leave fFILE out of the insert, while files get the 0x0 placeholder
                    // that the content writes below fill in.
                    lSqlCommand.CommandText = "INSERT INTO " +
                                          " ATTACHMENTS(fISN, fTYPE " + (attachment.IsLink ? "" : ", fFILE ") + @"
                                                , fLINK, fPERSISTOBJECTTYPE, fDESCR     
                                                , fUSERID, fCOMPNAME, fROWNUM)
                                            VALUES(@ISN, @Type " + (attachment.IsLink ? "" : ", 0X0 ") + @"
                                                , @Link, @PersistObjectType, @Description
                                                , @UserId, @CompName, @RowNum) ";

                    lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = (attachment.IsLink ? AttachType.Link : AttachType.File);
                    lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN;
                    lSqlCommand.Parameters.Add("@Link", SqlDbType.NVarChar, 256).Value = attachment.FileName;
                    lSqlCommand.Parameters.Add("@PersistObjectType", SqlDbType.TinyInt).Value = 0;
                    lSqlCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 50).Value = attachment.Description;
                    lSqlCommand.Parameters.Add("@UserId", SqlDbType.SmallInt).Value = mBOS.UserId;
                    lSqlCommand.Parameters.Add("@CompName", SqlDbType.NVarChar, 32).Value = lCompName;
                    // The row number follows the array position and is not rewritten later.
                    lSqlCommand.Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = I_RowNum;
                    lSqlCommand.ExecuteNonQuery();

                    I_RowNum++;
                }
                // A blank Source means the bytes travel inline in Content; otherwise Source names
                // a file to read from disk.
                if (!attachment.IsLink)
                    if (String.IsNullOrWhiteSpace(attachment.Source))
                    {
                        // Inline content is written in a single UPDATE. Empty or null content
                        // leaves the 0x0 placeholder in place.
                        if (attachment.Content != null && attachment.Content.Length > 0)
                            using (SqlCommand lSqlCommand = new SqlCommand())
                            {
                                lSqlCommand.Connection = mBOS.Connection();
                                lSqlCommand.CommandText = " UPDATE ATTACHMENTS SET fFILE=@FILE " +
                                                          " WHERE fTYPE = @Type AND fLINK = @Link AND fISN = @ISN ";

                                lSqlCommand.Parameters.Add("@FILE", SqlDbType.VarBinary, attachment.Content.Length).Value = attachment.Content;
                                lSqlCommand.Parameters.Add("@Type", SqlDbType.TinyInt).Value = AttachType.File;
                                lSqlCommand.Parameters.Add("@Link", SqlDbType.NVarChar, 256).Value = attachment.FileName;
                                lSqlCommand.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN;

                                lSqlCommand.ExecuteNonQuery();
                            }
                    }
                    else
                    {
                        // The resolved path is null when Source points outside the base directory.
                        // That case, like a missing file, throws FileDoesNotExist with the
                        // original Source text.
                        String fileName = ResolveSourcePath(attachment.BaseDirectory, attachment.Source);
                        if (fileName != null && File.Exists(fileName))
                        {
                            ImportFromFileToDB(fileName, attachment.FileName);
                        }
                        else
                            throw new ASException(String.Format(Resources.FileDoesNotExist, attachment.Source));
                    }
             }
        }

        /// <summary>
        /// Resolves source against baseDirectory and returns the full path only when it lies inside
        /// that directory, and null otherwise.
        /// </summary>
        private static string ResolveSourcePath(string baseDirectory, string source)
        {
            // A null or empty base directory falls back to the process's current directory.
            if (String.IsNullOrEmpty(baseDirectory))
                baseDirectory = Directory.GetCurrentDirectory();

            string lBase = Path.GetFullPath(baseDirectory);
            // A trailing separator is added so the prefix test below needs a full directory name.
            // Without it, a base of "/data" would also accept "/data2/x".
            if (!lBase.EndsWith(Path.DirectorySeparatorChar.ToString()))
                lBase += Path.DirectorySeparatorChar;
            // GetFullPath collapses ".." segments. A rooted source replaces the base entirely in
            // Combine and is then judged by the prefix test like any other path.
            string lFull = Path.GetFullPath(Path.Combine(lBase, source));
            // For example, with base "/srv/att/" the source "../etc/x" resolves to "/srv/etc/x",
            // which does not start with the base, so the method returns null. The comparison
            // ignores case.
            return lFull.StartsWith(lBase, StringComparison.OrdinalIgnoreCase) ? lFull : null;
        }
        #endregion
    }
}
