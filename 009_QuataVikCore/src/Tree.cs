/*
 * Loads one tree's definition from TREEDEF when constructed and resolves its caption ids through
 * the environment. It then caches the tree's nodes from TREES in two collections: a list kept in
 * query order and a dictionary keyed by code. Each method that reads nodes first calls
 * ReloadIfNecessary, which asks the server for the tree's current timestamp and refills both
 * caches only when that timestamp differs from the stored one. Most readers return clones filtered
 * by parent path, leaf or closed flags, but the predicate overload of GetList returns the cached
 * objects themselves. A static validator checks a code against a tree and reports the first
 * failure through an ErrorInfo.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Text;
using System.Data.SqlTypes;
using DevExpress.XtraEditors.DXErrorProvider;

using QuataVik.Core.MetaData;
using QuataVik.Core;
using System.Data.SqlClient;
namespace QuataVik.Core
{
    public class Tree
    {
        #region ClassData

        string mName;
        private string mCaptionId;
        private string mNodeCaptionId;
        private string mCodeCaptionId;
        short mCodeLen;
        bool mMultilevel;
        bool mPrefixBased;
        short mCaptionLen;
        bool mDocumentBased;
        bool mSystem;
        bool mIsLogAvailable;
        bool mIsClosedAvailable;
        AttachType mAttachmentsTypes;
        /// <summary>
        /// Reads the single TREEDEF row named TreeId and throws InvalidOperationException when
        /// there is none. Passing withExtension as false skips building the extension definition,
        /// so HasExtension stays false and Reload ignores node bodies.
        /// </summary>
        internal Tree(string TreeId, BusinessObjectsServerBase BOS, bool withExtension = true) //internal constructor
        {
            string xmlDefinition = null;

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandText =
                    @"SELECT fNAME, fCAPTIONID, fNODECAPTIONID, fCODECAPTIONID , fCODELEN, fCAPTIONLEN, fMULTILEVEL , fPREFIXBASED, fDOCUMENTBASED, fSYSTEM , fISLOGAVAILABLE, fISCLOSEDAVAILABLE, fATTACHMENTSTYPES, fEXTENSION  FROM TREEDEF WHERE fNAME = @Name ";

                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 8).Value = TreeId;
                // SequentialAccess requires columns to be read in ascending ordinal order, so the
                // reads below follow the SELECT list with fEXTENSION last; reordering either the
                // reads or the SELECT makes the earlier columns unreadable.
                using (SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess))
                {

                    int idxNAME = reader.GetOrdinal("fNAME");
                    int idxCAPTIONID = reader.GetOrdinal("fCAPTIONID");
                    int idxNODECAPTIONID = reader.GetOrdinal("fNODECAPTIONID");
                    int idxCODECAPTIONID = reader.GetOrdinal("fCODECAPTIONID");
                    int idxCODELEN = reader.GetOrdinal("fCODELEN");
                    int idxCAPTIONLEN = reader.GetOrdinal("fCAPTIONLEN");
                    int idxMULTILEVEL = reader.GetOrdinal("fMULTILEVEL");
                    int idxPREFIXBASED = reader.GetOrdinal("fPREFIXBASED");
                    int idxDOCUMENTBASED = reader.GetOrdinal("fDOCUMENTBASED");
                    int idxSYSTEM = reader.GetOrdinal("fSYSTEM");
                    int idxISLOGAVAILABLE = reader.GetOrdinal("fISLOGAVAILABLE");
                    int idxISCLOSEDAVAILABLE = reader.GetOrdinal("fISCLOSEDAVAILABLE");
                    int idxATTACHMENTSTYPES = reader.GetOrdinal("fATTACHMENTSTYPES");
                    int idxEXTENSION = reader.GetOrdinal("fEXTENSION");

                    if (reader.Read())
                    {
                        mName = reader.GetString(idxNAME);
                        mCaptionId = reader.GetString(idxCAPTIONID);
                        mNodeCaptionId = reader.GetString(idxNODECAPTIONID);
                        mCodeCaptionId = reader.GetString(idxCODECAPTIONID);
                        mCodeLen = reader.GetInt16(idxCODELEN);
                        mCaptionLen = reader.GetInt16(idxCAPTIONLEN);
                        mMultilevel = reader.GetBoolean(idxMULTILEVEL);
                        mPrefixBased = reader.GetBoolean(idxPREFIXBASED);
                        mDocumentBased = reader.GetBoolean(idxDOCUMENTBASED);
                        mSystem = reader.GetBoolean(idxSYSTEM);
                        mIsLogAvailable = reader.GetBoolean(idxISLOGAVAILABLE);
                        mIsClosedAvailable = reader.GetBoolean(idxISCLOSEDAVAILABLE);
                        mAttachmentsTypes = (AttachType)reader.GetByte(idxATTACHMENTSTYPES);
                        // The cached timestamp starts as a new 8-byte array and is replaced by the
                        // server value after the first successful reload in ReloadIfNecessary.
                        mTS = new byte[8];
                        // A NULL extension becomes an empty string, which the check after the
                        // captions treats the same as having no extension.
                        if (reader.IsDBNull(idxEXTENSION))
                            xmlDefinition = "";
                        else
                            xmlDefinition = SettingsHelper.ColumnToString(reader, idxEXTENSION);
                    }
                    else
                        throw new InvalidOperationException("Invalid Tree '" + TreeId + "'");
                }
            }

            // Captions are resolved once here, in the environment current at construction. A blank
            // code caption id leaves CodeCaption empty instead of calling the lookup.
            QuataVik.Core.MetaData.Environment env = BOS.CreateEnvironment();
            mCaption = env.GetStringResource(mCaptionId);
            mNodeCaption = env.GetStringResource(mNodeCaptionId);
            mCodeCaption = "";
            if (!string.IsNullOrWhiteSpace(mCodeCaptionId))
                mCodeCaption = env.GetStringResource(mCodeCaptionId);
            if (withExtension && !string.IsNullOrWhiteSpace(xmlDefinition))
                mExtensionDefinition = new DocumentExtensionDefinition(xmlDefinition, env);


            mBOS = BOS;

            // Both caches start empty and stay empty until the first method that calls
            // ReloadIfNecessary fills them.
            RowsList = new List<TreeNode>();
            RowsByCode = new Dictionary<string, TreeNode>();
        }

        public BusinessObjectsServerBase BOS
        {
            get
            { return mBOS; }
        }

        public string Name
        {
            get { return mName; }
        }

        public short CodeLen
        {
            get { return mCodeLen; }
        }

        public bool Multilevel
        {
            get { return mMultilevel; }
        }

        public bool PrefixBased
        {
            get { return mPrefixBased; }
        }

        public short CaptionLen
        {
            get { return mCaptionLen; }
        }

        public bool DocumentBased
        {
            get { return mDocumentBased; }
        }

        public bool System
        {
            get { return mSystem; }
        }

        string mCaption;
        public string Caption
        {
            get { return mCaption; }
        }

        string mNodeCaption;
        public string NodeCaption
        {
            get { return mNodeCaption; }
        }

        private string mCodeCaption = "";
        public string CodeCaption
        {
            get { return mCodeCaption; }
        }


        DocumentExtensionDefinition mExtensionDefinition;
        public bool HasExtension
        {
            get { return mExtensionDefinition != null; }
        }

        public DocumentExtensionDefinition ExtensionDefinition
        {
            get { return mExtensionDefinition; }
        }

        public bool IsLogAvailable
        {
            get { return mIsLogAvailable; }
        }

        public bool IsClosedAvailable
        {
            get { return mIsClosedAvailable; }
        }

        public AttachType AttachmentsTypes
        {
            get { return mAttachmentsTypes; }
        }

        /// <summary>
        /// Server timestamp for which RowsList and RowsByCode were last filled.
        /// </summary>
        byte[] mTS;

        List<TreeNode> RowsList;

        /// <summary>
        /// Holds the same node instances as RowsList, keyed by the exact untrimmed code.
        /// </summary>
        Dictionary<string, TreeNode> RowsByCode;

        BusinessObjectsServerBase mBOS;

        #endregion

        #region Reload

        /// <summary>
        /// Clears both caches, then refills them from TREES for this tree's name. Multilevel trees
        /// are ordered by fPATH and flat trees by fCODE; the list-returning methods keep this order
        /// unless told to sort.
        /// </summary>
        private void Reload()
        {
            String XmlExtension = "";
            TreeNode row = null;

            RowsList.Clear();
            RowsByCode.Clear();
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandText =

                " SELECT fCODE, fCAPTION, fPARENT, fPATH, fLEAF, fISN, fDOCBASEISN, fCLOSED, fBODY, fTS " +
                " FROM TREES " +
                " WHERE fTREEID = @TreeID ";

                if (Multilevel)
                {
                    cmd.CommandText = cmd.CommandText + " ORDER BY fPATH ";

                }
                else
                {
                    cmd.CommandText = cmd.CommandText + " ORDER BY fCODE ";
                }

                cmd.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = Name;

                using (SqlDataReader reader = cmd.ExecuteReader())
                {

                    int idxCODE = reader.GetOrdinal("fCODE");
                    int idxCAPTION = reader.GetOrdinal("fCAPTION");
                    // Go by the ordinals, not the variable names: idxPATH holds the fPARENT
                    // ordinal and feeds Parent, while idxPARENT holds fPATH and feeds Path.
                    int idxPATH = reader.GetOrdinal("fPARENT");
                    int idxPARENT = reader.GetOrdinal("fPATH");
                    int idxLEAF = reader.GetOrdinal("fLEAF");
                    int idxISN = reader.GetOrdinal("fISN");
                    int idxDOCBASEISN = reader.GetOrdinal("fDOCBASEISN");
                    int idxCLOSED = reader.GetOrdinal("fCLOSED");
                    int idxBODY = reader.GetOrdinal("fBODY");
                    int idxTS = reader.GetOrdinal("fTS");
                    while (reader.Read())
                    {
                        row = new TreeNode(this);
                        row.Code = reader.GetString(idxCODE);
                        row.Caption = reader.GetString(idxCAPTION);
                        row.Parent = reader.GetString(idxPATH);
                        row.Path = reader.GetString(idxPARENT);
                        row.Leaf = reader.GetBoolean(idxLEAF);
                        row.SetISN = reader.GetGuid(idxISN);
                        if (reader.IsDBNull(idxDOCBASEISN))
                            row.DocBaseISN = Guid.Empty;
                        else
                            row.DocBaseISN = reader.GetGuid(idxDOCBASEISN);
                        row.IsClosed = reader.GetBoolean(idxCLOSED);
                        // The node body is parsed only when the tree has an extension definition
                        // and fBODY is not NULL; otherwise the node's extension keeps whatever
                        // state TreeNode gives it.
                        if (HasExtension && !reader.IsDBNull(idxBODY))
                        {
                            XmlExtension = reader.GetString(idxBODY);
                            row.Extension.LoadFromXML(XmlExtension);
                        }
                        // Copies the first 8 bytes of fTS into the node's own TS buffer.
                        reader.GetBytes(idxTS, 0, row.TS, 0, 8);

                        RowsList.Add(row);
                        // Dictionary.Add throws if two rows share a code, so codes must be unique
                        // within a tree.
                        RowsByCode.Add(row.Code, row);


                    }

                }
            }
        }

        /// <summary>
        /// Returns the cached array itself, not a copy.
        /// </summary>
        public byte[] TS()
        {
            return mTS;
        }

        /// <summary>
        /// Refills the caches only when the server timestamp differs. mTS is assigned after Reload
        /// returns, so if Reload throws, the old timestamp stays and the next call tries again.
        /// </summary>
        private void ReloadIfNecessary()
        {
            byte[] currentTS = GetTS();
            if (SettingsHelper.IsSameTS(currentTS, TS()))
                //строка уже загружена
                return;

            Reload();
            mTS = currentTS;
        }

        byte[] GetTS()
        {
            byte[] TS = null;

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_GetTreeDefTS";
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 8).Value = Name;
                cmd.Parameters.Add("@TS", SqlDbType.Timestamp).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();
                TS = (byte[])cmd.Parameters["@TS"].Value;
            }

            return TS;
        }

        /// <summary>
        /// Rewrites fCODELEN with its own value. This leaves the data unchanged but still counts as
        /// an update of this tree's TREEDEF row, so any timestamp tied to that row moves on.
        /// </summary>
        public void UpdateTS()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandText = "UPDATE TREEDEF SET fCODELEN = fCODELEN WHERE fNAME = @Name";
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 8).Value = Name;
                cmd.ExecuteNonQuery();
            }

        }

        /// <summary>
        /// Returns true if the caller's cached timestamp is null, differs from mTS, or if the
        /// server's timestamp differs from mTS. For example, if the cache matches mTS but the
        /// server has moved on, the result is true. This method neither reloads nor updates mTS.
        /// </summary>
        public bool ReloadRequired(byte[] CachedTS)
        {
            if (CachedTS == null)
                return true; // требуется грузить данные

            bool IsCacheWro = SettingsHelper.IsSameTS(CachedTS, TS());
            bool IsWro = SettingsHelper.IsSameTS(GetTS(), TS());
            return !IsCacheWro || !IsWro;

        }

        #endregion

        #region Provide state checking & output

        /// <summary>
        /// Filters a fresh pass over the cached list and adds clones, so callers cannot change the
        /// cache through the result. A non-blank ParentCode restricts the result to descendants of
        /// that node, leaf and closed filters apply after that, and ShowAsTree false re-sorts by
        /// code.
        /// </summary>
        public List<TreeNode> GetList(string ParentCode = "", bool ShowAsTree = true, bool ShowOnlyLeafNodes = false, bool ShowClosed = true)
        {
            ReloadIfNecessary();

            List<TreeNode> result = new List<TreeNode>();
            TreeNode parent = null;
            if (!string.IsNullOrWhiteSpace(ParentCode))
            {
                // An unknown parent code gives an empty list rather than the whole tree.
                parent = InnerGetRowByCode(ParentCode);
                if (parent == null)
                    return result;
            }

            bool add = false;
            foreach (TreeNode node in RowsList)
            {
                add = true;

                //Checks
                if (!string.IsNullOrWhiteSpace(ParentCode))
                    add = node.Path.StartsWith(parent.Path.Trim()) && node.Code.Trim() != ParentCode.Trim();
                if (add && ShowOnlyLeafNodes)
                    add       = node.Leaf;
                if (add && !ShowClosed)
                    add       =!node.IsClosed;

                //Add
                if (add)
                    result.Add(node.Clone());
            }


            // LINQ orderby on Code uses the default string comparer, so the order can differ from
            // the database's ORDER BY fCODE collation.
            if (!ShowAsTree)
            {
                var query = from TreeNode td in result
                            orderby td.Code
                            select td;
                List<TreeNode> l = new List<TreeNode>(result.Capacity);
                foreach (var td in query)
                    l.Add(td);

                result = l;
            }




            return result;

        }

        /// <summary>
        /// Unlike the other readers, this returns the cached node instances. With a null match it
        /// wraps the live RowsList, so a later reload changes what the returned collection shows.
        /// </summary>
        public ReadOnlyCollection<TreeNode> GetList(Predicate<TreeNode> match)
        {
            ReloadIfNecessary();
            if (match != null)
                return RowsList.Where(row => match(row)).ToList().AsReadOnly();
            else
                return RowsList.AsReadOnly();
        }

        public TreeNode GetRowByCode(string Code)
        {
            ReloadIfNecessary();

            return InnerGetRowByCode(Code);
        }

        /// <summary>
        /// Does not reload, so callers must have called ReloadIfNecessary first. Lookup uses the
        /// exact key with no trimming and returns a clone, or null when the code is absent.
        /// </summary>
        TreeNode InnerGetRowByCode(string Code)
        {
            TreeNode row;

            if (RowsByCode.TryGetValue(Code, out row))
                return row.Clone();

            return null;
        }

        /// <summary>
        /// Builds a new code-to-clone dictionary. Add cannot collide here because Reload already
        /// rejected duplicate codes.
        /// </summary>
        public Dictionary<string, TreeNode> GetDictionary()
        {
            ReloadIfNecessary();

            Dictionary<string, TreeNode> result = new Dictionary<string, TreeNode>();
            foreach (TreeNode node in RowsList)
                result.Add(node.Code, node.Clone());
            return result;
        }

        public Dictionary<string, string> GetCodeCaptionDictionary()
        {
            ReloadIfNecessary();

            Dictionary<string, string> result = new Dictionary<string, string>();
            foreach (TreeNode node in RowsList)
                result.Add(node.Code, node.Caption);
            return result;
        }

        /// <summary>
        /// Returns direct children only, matched by exact equality of Parent with Code without
        /// trimming, unlike the path-prefix match in GetSubTreeList.
        /// </summary>
        public List<TreeNode> GetChildrenList(string Code)
        {
            ReloadIfNecessary();

            List<TreeNode> result = new List<TreeNode>();

            foreach (TreeNode row in RowsList.Where(row => row.Parent == Code))
            {
                result.Add(row.Clone());
            }

            return result;
        }

        /// <summary>
        /// Applies the same descendant filter as GetList with a ParentCode, but without the leaf or
        /// closed filters and without re-sorting.
        /// </summary>
        public List<TreeNode> GetSubTreeList(string Code)
        {
            ReloadIfNecessary();

            List<TreeNode> result = new List<TreeNode>();
            TreeNode parent = InnerGetRowByCode(Code);
            
            if (parent == null)
                return result;

            foreach (TreeNode node in RowsList)
            {
                if (node.Path.StartsWith(parent.Path.Trim()) && node.Code.Trim() != Code.Trim())
                    result.Add(node.Clone());
            }
            return result;

        }


        /// <summary>
        /// Passes the same filter options that GetList takes to a new TreeNodesDataProvider for
        /// this tree.
        /// </summary>
        public TreeNodesDataProvider CreateDataProvider(string ParentCode = "", bool ShowAsTree = true, bool ShowOnlyLeafNodes = false, bool ShowClosed = true)
        {
            return new TreeNodesDataProvider(this, ParentCode, ShowAsTree, ShowOnlyLeafNodes, ShowClosed);
        }


        #endregion

        #region Validations

        /// <summary>
        /// Stops at the first failed check and writes a critical error into info; when every check
        /// passes, info is left untouched. CaptionID and NodeCaptionID are inserted as-is into the
        /// message text.
        /// </summary>
        public static void ValidateTreeNode(BusinessObjectsServerBase BOS, string TreeID, string value, ErrorInfo info, string CaptionID, string NodeCaptionID , bool IsCheckLeaf = true, bool IsCheckNotClose = true )
        {
            //1. Существует
            Tree tree = BOS.GetTree(TreeID);
            if (tree == null)
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = String.Format(Resources.TreeNotExists, TreeID);
                return;
            }

            //1. Существует
            TreeNode nodeValue = tree.GetRowByCode(value);
            if (nodeValue == null)
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = String.Format(Resources.ValueDoesNotExistInTheListWithName, NodeCaptionID, value, CaptionID);
                return;
            }
            // The leaf check applies only to multilevel trees, and the closed check only when the
            // tree allows closing; each can also be turned off by its flag.
            if (tree.Multilevel && IsCheckLeaf && !nodeValue.Leaf)
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = String.Format(Resources.CodeIsNorLeaf, value, CaptionID);
                return;
            }
            if (tree.IsClosedAvailable && IsCheckNotClose && nodeValue.IsClosed)
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = String.Format(Resources.TreeNodeIsClosed, value, CaptionID);
            }
        }

        #endregion
    }
}
