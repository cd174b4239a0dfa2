/*
 * Base type for objects saved to a SQL Server database through a BusinessObjectsServerBase. It
 * tracks each object's draft and deleted state and a timestamp buffer, and can hold an optional
 * set of dynamic extension fields. StoreRequest carries the options passed to Store, and
 * WriteToDirLog uses the same request to pick which operation it records. The log and attachment
 * helpers run their commands on BOSBase.Connection() and key rows by the subclass's DirectoryLogID
 * and DocISN, so subclasses must supply both. RemoveIllegalChars cleans string properties by
 * reflection, going one collection level deep.
 */
using DevExpress.XtraEditors.DXErrorProvider;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Reflection;
using QuataVik.Core.MetaData;
using QuataVik.Core.Exchange;
using System.Collections;

namespace QuataVik.Core
{
    public class StoreRequest
    {
        public bool MakeDraft { get; set; }

        public bool IsImported { get; set; }

        public bool IsDataChanged { get; set; }

        public string DocLogComment { get; set; }
         
        public bool RegenerateEntries { get; set; }

        public bool DeleteEntries { get; set; }

        public bool IsGroupEdited { get; set; }

        public StoreMode StoreMode { get; set; }

        /// <summary>
        /// Defaults describe a plain edit of changed data: IsDataChanged starts true, every other
        /// flag false, StoreMode is All and the log comment is empty.
        /// </summary>
        public StoreRequest()
        {
            IsImported = false;
            MakeDraft = false;
            IsDataChanged = true;
            IsGroupEdited = false; 
            RegenerateEntries = false;
            DeleteEntries = false;
            StoreMode = StoreMode.All;
            DocLogComment = "";
        }
    }

    public abstract class PersistableObject
    {
        public PersistableObject(BusinessObjectsServerBase bos)
        {
            BOSBase = bos;
            TS = new byte[8];
            StoredInDb = false;
            IsDraft = false;
            IsDeleted = false;
            _extensionDefinition = null;
            Extension = null;

        }

        
        public BusinessObjectsServerBase BOSBase { get; protected set; }

 

        public byte[] TS { get; protected set; }

        public bool StoredInDb { get; protected set; }

        public bool IsDraft { get; private set; }

        public bool IsDeleted { get; private set; }

        public bool IsDraftOrDeleted => (IsDraft || IsDeleted);

        public bool CheckDBCacheRelevance { get; set; }


        /// <summary>
        /// Maps a stored state code to the two flags: 1 means draft, 99 means deleted and 2 means
        /// neither. Any other code leaves both flags as they were.
        /// </summary>
        protected internal void ChangeState(byte docState)
        {
            switch (docState)
            {
                case 1:
                    IsDraft = true;
                    IsDeleted = false;
                    break;
                case 99:
                    IsDeleted = true;
                    IsDraft = false;
                    break;
                case 2:
                    IsDraft = false;
                    IsDeleted = false;
                    break;
            }
        }

        private DocumentExtensionDefinition _extensionDefinition;

        public DocumentExtension Extension { get; set; }

        public DocumentExtensionDefinition ExtensionDefinition
        {
            get
            {
                return _extensionDefinition;
            }

            // Null clears both the definition and the extension values. Assigning the same
            // instance keeps the current Extension and its values. A different instance replaces
            // Extension with a new one built from that definition, dropping the earlier values.
            set
            {
                if (value == null)
                {
                    _extensionDefinition = null;
                    Extension = null;
                    return;
                }
                if (!ReferenceEquals(_extensionDefinition, value))
                {
                    _extensionDefinition = value;
                    Extension = new DocumentExtension(_extensionDefinition);
                }
            }
        }

        public bool HasExtension
        {
            get
            {
                return _extensionDefinition != null;
            }
          
        }

        /// <summary>
        /// Reading looks first for a public property of the runtime type with that name, then for
        /// an extension field. Writing only reaches extension fields, so a real property can't be
        /// set through this indexer. Without an extension, reading a name that matches no property,
        /// or writing any name, throws ASException.
        /// </summary>
        public object this[string name]
        {
            get
            {
                PropertyInfo extensionProperty = GetType().GetProperty(name);
                if (extensionProperty != null)
                    return extensionProperty.GetValue(this, null);
                else
                    if (HasExtension)
                    return Extension[name];

                throw new ASException(String.Format("Invalid property name '{0}'.", name));
            }
            set
            {
                if (HasExtension)
                    Extension[name] = value;
                else
                    throw new ASException(String.Format("Invalid property name '{0}'.", name));
            }
        }

        public abstract bool DocBased { get;  }

        public abstract byte DirectoryLogID { get; }

        public abstract bool AllowStoreAsDraft { get; }

        public virtual void Store(StoreRequest sr)
        {
        }
         
        public virtual Guid DocISN()
        {
            return Guid.Empty;
        }

        public virtual ExchangeBase[] PrepareToExport()
        {
            return null;
        }

        /// <summary>
        /// Writes the given operation directly, skipping the convert, upgrade, group-edit and
        /// import checks of the StoreRequest overload.
        /// </summary>
        public void WriteToDirLog(int ItemID, string LogComment = "", DirectoriesLogOp Op = DirectoriesLogOp.Edited)
        {
            WriteToDirLogInner(Op, ItemID, LogComment);
        }

        /// <summary>
        /// An explicit non-blank comment wins over sr.DocLogComment, and a null sr is allowed. For
        /// an object already in the database, the operation is chosen in this order: convert mode,
        /// upgrade mode, group edit, plain edit.
        /// </summary>
        public void WriteToDirLog( StoreRequest sr, int ItemID, string LogComment = "") 
        {
            string Comment = LogComment;
            if (sr !=null && string.IsNullOrWhiteSpace(Comment))
                Comment = sr.DocLogComment;
            if (StoredInDb)
            {
                // In upgrade mode the comment is prefixed with the next database version; for
                // example, DBVersion 41 and comment "x" give "42 x".
                if (BOSBase.ConvertMode) WriteToDirLogInner(DirectoriesLogOp.Converted, ItemID, Comment);
                else if (BOSBase.UpgradeMode) WriteToDirLogInner(DirectoriesLogOp.VersionUpgraded, ItemID, Convert.ToString(BOSBase.CoreParams().DBVersion + 1) + " " + Comment);
                else if ((sr != null) && sr.IsGroupEdited)
                    WriteToDirLogInner(DirectoriesLogOp.GroupEdited, ItemID, Comment);
                else
                    WriteToDirLogInner(DirectoriesLogOp.Edited, ItemID, Comment);
            }
            else
            {
                if (BOSBase.ConvertMode) WriteToDirLogInner(DirectoriesLogOp.Converted, ItemID, Comment);
                else if (BOSBase.UpgradeMode) WriteToDirLogInner(DirectoriesLogOp.VersionUpgraded, ItemID, Convert.ToString(BOSBase.CoreParams().DBVersion + 1) + " " + Comment);
                // Independently of the mode checks above, a new object also gets an Imported entry
                // when sr.IsImported is set, and a Created entry otherwise.
                if ((sr != null) && sr.IsImported)
                    WriteToDirLogInner(DirectoriesLogOp.Imported, ItemID, Comment);
                else
                    WriteToDirLogInner(DirectoriesLogOp.Created, ItemID, Comment);
            }
        }

        /// <summary>
        /// Inserts one DIRSLOG row through parameters, tagging it with this type's DirectoryLogID,
        /// the current BOSBase.UserId and the machine name.
        /// </summary>
        public void WriteToDirLogInner(DirectoriesLogOp Op, int ItemID, string LogComment)
        {
            using (SqlCommand InsCmd = new SqlCommand())
            {
                InsCmd.Connection = BOSBase.Connection();
                InsCmd.CommandText = "INSERT INTO " +
                                     "     DIRSLOG(fID, fITEMID, fUSERID, fOP, fCOMMENT, fCOMPNAME)" +
                                     "      VALUES(@ID, @ITEMID, @USERID, @OP, @COMMENT, @COMPNAME) ";
                InsCmd.Parameters.Add("@ID", SqlDbType.TinyInt).Value = DirectoryLogID;
                InsCmd.Parameters.Add("@ITEMID", SqlDbType.Int).Value = ItemID;
                InsCmd.Parameters.Add("@OP", SqlDbType.TinyInt).Value = Op;
                SqlParameter prm = InsCmd.Parameters.Add("@COMPNAME", SqlDbType.NVarChar, 32);
                string compName = "";
                // If the machine name can't be read, the row is still written with an empty name
                // rather than failing.
                try { compName = System.Environment.MachineName; } catch (Exception) { }
                prm.Value = compName;
                prm = InsCmd.Parameters.Add("@COMMENT", SqlDbType.NVarChar, 255);
                // Blank or whitespace-only comments are stored as NULL, not as empty text.
                if (string.IsNullOrWhiteSpace(LogComment))
                    prm.Value = DBNull.Value;
                else
                    prm.Value = LogComment;
                InsCmd.Parameters.Add("@USERID", SqlDbType.SmallInt).Value = BOSBase.UserId;
                InsCmd.ExecuteNonQuery();
            }
        }
    
        /// <summary>
        /// Removes every log row for this item under this object's DirectoryLogID, leaving the same
        /// item ID under other log IDs untouched.
        /// </summary>
        public void DeleteFromDirLog(int ItemID)
        {
            using (SqlCommand Cmd = new SqlCommand())
            {
                Cmd.Connection = BOSBase.Connection();
                Cmd.CommandText = "DELETE FROM DIRSLOG WHERE fID = @ID AND fITEMID = @ITEMID ";
                Cmd.Parameters.Add("@ID", SqlDbType.TinyInt).Value = DirectoryLogID;
                Cmd.Parameters.Add("@ITEMID", SqlDbType.Int).Value = ItemID;
                Cmd.ExecuteNonQuery();
            }
        }


        /// <summary>
        /// Subclasses that need the current database timestamp must override this, because the base
        /// always throws.
        /// </summary>
        public virtual byte[] GetActualTS()
        {
            throw new ASException("Not Implements GetActualTS");
        }

        public virtual AttachType AttachmentsTypes()
        {
            return AttachType.None;
        }

        /// <summary>
        /// Objects whose AttachmentsTypes is None skip the query entirely. Others delete every
        /// attachment row keyed by DocISN(), which returns Guid.Empty in the base.
        /// </summary>
        public void DeleteFromAttachments()
        {
            if (AttachmentsTypes() != AttachType.None)
            {
                using (SqlCommand Cmd = new SqlCommand())
                {
                    Cmd.Connection = BOSBase.Connection();
                    Cmd.CommandText = " delete from ATTACHMENTS WHERE fISN = @ISN ";
                    Cmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = DocISN();
                    Cmd.ExecuteNonQuery();
                }
            }
        }
   
        protected void RemoveIllegalChars()
        {
            RemoveIllegalChars(this, true);
        }

        /// <summary>
        /// Writable string properties are cleaned in place unless marked
        /// SuppressIllegalCharsRemoval, and those marked with the except-new-line attribute use the
        /// variant that keeps new lines. Read-only strings and null values are left alone. Only the
        /// root object's collection properties are walked, and their items are cleaned with
        /// isRootObject false, so collections nested inside items are never visited.
        /// </summary>
        private void RemoveIllegalChars(object obj, bool isRootObject)
        {
            string val = null;
            IEnumerable collection = null;

            foreach (PropertyInfo p in obj.GetType().GetProperties())
            {
                if (p.PropertyType == typeof(string) && p.CanWrite)
                {
                    if (p.GetCustomAttributes(typeof(SuppressIllegalCharsRemovalExceptNewLineAttribute), true).Length > 0)
                    {
                        val = (string)p.GetValue(obj, null);
                        if ((val != null) && SettingsHelper.ContainsCharsExceptNewLine(val))
                            p.SetValue(obj, SettingsHelper.RemoveIllegalCharsExceptNewLine(val), null);
                    }
                    else if (p.GetCustomAttributes(typeof(SuppressIllegalCharsRemovalAttribute), true).Length == 0)
                    {
                        val = (string)p.GetValue(obj, null);
                        if ((val != null) && SettingsHelper.ContainsIllegalChars(val))
                            p.SetValue(obj, SettingsHelper.RemoveIllegalChars(val), null);
                    }
                }
                else if (isRootObject && IsListOF(p.PropertyType))
                {
                    collection = (IEnumerable)p.GetValue(obj, null);
                    if (collection != null)
                        foreach (object item in collection)
                            RemoveIllegalChars(item, false);
                }
            }
        }

        /// <summary>
        /// Treats any generic type that implements IEnumerable as a list, so generic dictionaries
        /// and sets count too, while arrays and non-generic collections do not.
        /// </summary>
        private bool IsListOF(Type xType)
        {
            if (xType.IsGenericType)
            {
                Type type2 = xType.GetGenericArguments()[0];
                return xType.GetInterface(typeof(IEnumerable).Name) != null;
            }
            return false;
        }

        
    }

    /// <summary>
    /// Marks a string property that RemoveIllegalChars must leave unchanged.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public class SuppressIllegalCharsRemovalAttribute : Attribute
    {
        public SuppressIllegalCharsRemovalAttribute()
        {
        }
    }

    /// <summary>
    /// Marks a string property cleaned with the rule that keeps new-line characters. This check
    /// runs first, so it wins when both attributes are present.
    /// </summary>
    public class SuppressIllegalCharsRemovalExceptNewLineAttribute : Attribute
    {
        public SuppressIllegalCharsRemovalExceptNewLineAttribute()
        {
        }
    }


    
}
