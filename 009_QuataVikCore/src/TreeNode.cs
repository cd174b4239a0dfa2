/*
 * Holds one row of the TREES table for a given tree: it loads the row by tree name and code, and
 * writes it back through the asp_addTreeNode, asp_editTreeNode and asp_deleteTreeNode stored
 * procedures. Store validates the code, caption and parent and builds the "!"-separated Path from
 * the parent's path. In multilevel trees it also rewrites the paths of all descendants when the
 * parent changes, flips the Leaf flag of the old and new parents, and enforces open/closed rules
 * between parents and children. ParentOld and IsClosedOld keep the values as read, so Store can
 * detect a move or an open/close; they and TS are refreshed only after a successful store. Every
 * write passes the row version TS, and a zero row count reports a concurrent change. Delete runs
 * inside a transaction under an exclusive application lock.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.IO;
using System.Linq;
using System.Text;
using QuataVik.Core.Exchange;

namespace QuataVik.Core
{
    /// <summary>
    /// Класс для хранения записи из справочника [TreeNode]
    /// </summary>
    public class TreeNode : PersistableObject, IMatchedUpdateKey, IDynamicValue
    {

        /// <summary>
        /// Owning tree: supplies the tree name used as fTREEID, the Multilevel, IsClosedAvailable,
        /// System, PrefixBased and IsLogAvailable flags, and lookups of other rows.
        /// </summary>
        private Tree mTree;
        #region TreeNode

        #region Standard properties

        public string Code { get; set; }
        public string Caption { get; set; }
        public string Parent { get; set; }
        public string Path { get; set; }
        public bool Leaf { get; set; }
        public bool IsClosed { get; set; }
        /// <summary>
        /// Row identity: a new GUID for an unsaved node, replaced by fISN on load; it is sent only
        /// when the row is added and is exposed through ISN and DocISN.
        /// </summary>
        private Guid InnerDocISN { get; set; }
        /// <summary>
        /// Guid.Empty stands for a database NULL in both directions: Load maps NULL to it and Store
        /// sends it back as DBNull.
        /// </summary>
        public Guid DocBaseISN { get; set; }
        /// <summary>
        /// Parent as last read or stored; Store compares it with Parent to decide whether the node
        /// was moved and which old parent may need to become a leaf again.
        /// </summary>
        private string ParentOld { get; set; }
        /// <summary>
        /// Closed flag as last read or stored; Store compares it with IsClosed (XOR) to detect an
        /// open or close and to pick the hook and the log comment.
        /// </summary>
        private bool IsClosedOld { get; set; }

        #endregion

        #region Public descriptor members

        /// <summary>
        /// Creates an unsaved node with empty strings rather than nulls, so the Trim calls in Store
        /// work on a fresh object; the extension definition is taken from the tree.
        /// </summary>
        public TreeNode(Tree tree) : base(tree.BOS)
        {
            Code = "";
            Caption = "";
            Parent = "";
            Path = "";
            ParentOld = "";
            InnerDocISN = Guid.NewGuid();
            DocBaseISN = Guid.Empty;
            mTree = tree;

            ExtensionDefinition = tree.ExtensionDefinition;
        }

        /// <summary>
        /// Создает экземпляр класса и загружает с диска данные.
        /// </summary>
        /// <param name="tree">Справочник</param>
        /// <param name="treeNodeCode">Код загружаемой записи</param>
        public TreeNode(Tree tree, string treeNodeCode) : this(tree)
        {
            // Load throws ASException when no row has this code, so this constructor never returns
            // a node that is missing from the database.
            Load(treeNodeCode);
        }

        #endregion Public descriptor members

        public override bool DocBased { get { return false; } }
        public override bool AllowStoreAsDraft { get { return false; } }
        /// <summary>
        /// Таблица лога DirectoriesLog при изменении данной записи не заполняется.
        /// При изменении данной записи заполняется таблица TREESLOG, если для справочника ведется лог.
        /// </summary>
        public override byte DirectoryLogID { get { return 0; } }

        /// <summary>
        /// Метод осуществляет чтение записи по коду из БД.
        /// </summary>
        /// <param name="treeNodeCode">Код загружаемой записи</param>
        /// <exception cref="ASException">
        ///  Если в справочнике [TreeNode] запись с кодом treeNodeCode не существует
        /// </exception>
        private void Load(string treeNodeCode)
        {
            // Reads one row by tree name and code and fills all fields, including the ParentOld
            // and IsClosedOld snapshots and the row version.
            string body = "";
            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOSBase.Connection();
                command.CommandText =
                    " SELECT fCODE, fCAPTION, fPARENT, fPATH, fLEAF, fISN, fDOCBASEISN, fCLOSED, fBODY, fTS " +
                    " FROM TREES " +
                    " WHERE fTREEID = @TreeID AND fCODE = @Code ";
                command.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = mTree.Name;
                command.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = treeNodeCode;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        Code = reader.GetString(reader.GetOrdinal("fCODE"));
                        Caption = reader.GetString(reader.GetOrdinal("fCAPTION"));
                        Parent = reader.GetString(reader.GetOrdinal("fPARENT"));
                        // Snapshot for move detection in Store; the two stay equal until a caller
                        // changes Parent.
                        ParentOld = Parent;
                        Path = reader.GetString(reader.GetOrdinal("fPATH"));
                        Leaf = reader.GetBoolean(reader.GetOrdinal("fLEAF"));
                        InnerDocISN = reader.GetGuid(reader.GetOrdinal("fISN"));
                        // A NULL reference is kept as Guid.Empty, the same value Store turns back
                        // into DBNull.
                        if (reader.IsDBNull(reader.GetOrdinal("fDOCBASEISN")))
                        {
                            DocBaseISN = Guid.Empty;
                        }
                        else
                        {
                            DocBaseISN = reader.GetGuid(reader.GetOrdinal("fDOCBASEISN"));
                        }
                        IsClosed = reader.GetBoolean(reader.GetOrdinal("fCLOSED"));
                        IsClosedOld = IsClosed;
                        // fBODY is parsed only when the tree defines an extension and the column
                        // is not NULL; otherwise the extension keeps its initial values.
                        if (HasExtension && !reader.IsDBNull(reader.GetOrdinal("fBODY")))
                        {
                            body = reader.GetString(reader.GetOrdinal("fBODY"));
                            Extension.LoadFromXML(body);
                        }
                        // Copies the 8-byte row version into TS; Store and Delete pass it back so
                        // the procedures can refuse to touch a row changed since this read.
                        reader.GetBytes(reader.GetOrdinal("fTS"), 0, TS, 0, 8);


                    }
                    else
                    {
                        // The message differs only in wording between multilevel trees and flat
                        // directories.
                        throw new ASException(mTree.Multilevel ? String.Format(Resources.NodeNotExistTree, treeNodeCode, mTree.Caption) : 
                                                              String.Format(Resources.CodeNotExistDir, treeNodeCode, mTree.Caption));
                    }
                }
            }
            // Marks the node as existing, which sends the next Store down the edit branch.
            StoredInDb = true;
        }

        /// <summary>
        /// Метод осуществляет проведение записи на сервере.
        /// Если запись уже сохранена в базе то запись редактируется, если нет - добавляется.
        /// Перед сохранением вызываются методы расширения ValidateAndCalculate и Store.
        /// </summary>
        /// <param name="sr">Параметры сохранения записи</param>
        /// <exception cref="ASException">
        ///  <list type="bullet">
        ///    <listheader>
        ///       <description>В случае возникновения предусмотренных исключительных ситуаций будет сформировано исключительное состояние со следующими описаниями:</description>
        ///       </listheader>
        ///    <item>
        ///      <description> Поле с кодом записи пустое</description>
        ///    </item>
        ///    <item>
        ///      <description> Поле с кодом записи содержит некорректные символы</description>
        ///    </item>
        ///    <item>
        ///      <description>Поле с наименованием записи пустое</description>
        ///    </item>
        ///    <item>
        ///      <description> Если запись еще не сохранена в базе данных, она добавляется со следующими параметрами:</description>
        ///    </item>
        ///    <item>
        ///      <description> Параметры</description>
        ///         <list type="bullet">
        ///           <item><description>@TreeID - идентификатор справочника</description></item>
        ///           <item><description>@Code - код записи</description></item>
        ///           <item><description>@Caption - наименование записи</description></item>
        ///           <item><description>@Path - полный путь к записи</description></item>
        ///           <item><description>@Parent - код родительской записи</description></item>
        ///           <item><description>@Leaf - является ли запись листовой</description></item>
        ///           <item><description>@Closed - закрыто или нет</description></item>
        ///           <item><description>@ISN - внутренний логический идентификатор записи</description></item>
        ///           <item><description>@DocBaseISN - ISN ссылочного документа</description></item>
        ///           <item><description>@BODY - тело записи</description></item>
        ///           <item><description>@TS - дата изменения записи</description></item>
        ///           <item><description>@Status - статус выполнения процедуры. Значение 2 означает, что запись с таким кодом уже существует</description></item>
        ///         </list>
        ///    </item>
        /// </list>
        /// </exception>
        public override void Store(StoreRequest sr)
        {
            RemoveIllegalChars();
            // The code is trimmed before validation, so a code of only spaces counts as empty.
            Code = Code.Trim();
            if (String.IsNullOrWhiteSpace(Code))
            {
                throw new ASException(String.Format(Resources.FieldIsEmpty, String.IsNullOrWhiteSpace(mTree.CodeCaption) ? Resources.Code : mTree.CodeCaption), "Code");
            }
            // "!" is the separator inside Path, so a new code may not contain it; codes of stored
            // nodes are not rechecked here.
            if (!StoredInDb && Code.Contains("!"))
            {
                throw new ASException(string.Format(Resources.FieldValueContainsIncorrectSymbols, Resources.Code, Code, "!"), "Code");
            }

            if (String.IsNullOrWhiteSpace(Caption))
            {
                throw new ASException(String.Format(Resources.FieldIsEmpty, Resources.Name), "Caption");
            }
            // Root form of the path, e.g. code "12" gives "12!"; in a multilevel tree with a
            // parent it is replaced by the parent's path plus this code.
            Path = Code.Trim() + "!";
            if (mTree.Multilevel && !String.IsNullOrWhiteSpace(Parent))
            {
                Path = GetCodePathByParentAndValidate();
            }
            // Extension validation and storing run before any SQL, so an extension error stops
            // Store with the database untouched.
            if (HasExtension)
            {
                Extension.ValidateAndCalculate(this, BOSBase, sr);
                Extension.Store(this, BOSBase, sr);
            }
            byte[] storeTS = null;
            string body = null;

            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOSBase.Connection();
                command.CommandType = CommandType.StoredProcedure;
                // Edit branch. The multilevel checks, the parent leaf changes and the rewriting of
                // children's paths all happen before asp_editTreeNode runs.
                if (StoredInDb)
                {
                    // Receives clones of every descendant with rewritten paths; it stays empty
                    // unless the parent changed, so the child update loop further down then does
                    // nothing.
                    List<TreeNode> childrenList = new List<TreeNode>();
                    if (mTree.Multilevel)
                    {
                        if (mTree.IsClosedAvailable)
                        {
                            // Closing requires every node in the subtree to be closed already;
                            // reopening requires the current parent to exist and be open.
                            if (!IsClosedOld && IsClosed)
                            {
                                //needs to close parent node - check for open childs
                                foreach (TreeNode child in mTree.GetSubTreeList(Code))
                                {
                                    if (!child.IsClosed)
                                    {
                                        throw new ASException(String.Format(Resources.NodeHasOpenChilds, Code), "IsClosed");
                                    }
                                }
                            }
                            else if (IsClosedOld && !IsClosed && !String.IsNullOrWhiteSpace(Parent))                            
                            {
                                //needs to open node - check that parent node is opened
                                TreeNode parentrow = mTree.GetRowByCode(Parent);
                                if (parentrow == null)
                                {
                                    throw new ASException(String.Format(Resources.NodeNotExistTree, Parent.Trim(), mTree.Caption));
                                }
                                else if (parentrow.IsClosed)
                                {
                                    throw new ASException(String.Format(Resources.ParentNodeIsClosed, mTree.Caption, Parent), "IsClosed");
                                }
                            }
                        }
                        // From here to the end of this block everything runs only when the trimmed
                        // parent code differs from the one read; that means the node was moved.
                        if (Parent.Trim() != ParentOld.Trim())
                        {
                            TreeNode childClone = null;
                            foreach (TreeNode child in mTree.GetSubTreeList(Code))
                            {
                                // Each clone keeps its child's TS, so every child update below is
                                // checked against the version read now.
                                childClone = child.Clone();
                                childClone.TS = child.TS;
                                childrenList.Add(childClone);
                            // Moving a node under one of its own descendants would form a cycle,
                            // so any descendant code as the new parent is rejected.
                            if (Parent.Trim() == child.Code.Trim())
                            {
                                throw new ASException(Resources.ErrChildasParent, "Parent");
                            }
                        }
                            
                            if (childrenList.Count != 0)
                            {
                                int Pos = 0;
                                // currentRow comes from the tree lookup and holds the path as it
                                // was before the move, while Path already holds the new path built
                                // above.
                                TreeNode currentRow = mTree.GetRowByCode(Code);
                                if (currentRow == null)
                                {
                                    throw new ASException(String.Format(Resources.NodeNotExistTree, Code.Trim(), mTree.Caption));
                                }
                                string newNodeOldPart = "";
                                //for children with empty parent, get path that equals parent path and new code
                                if (!String.IsNullOrWhiteSpace(Parent))
                                {
                                    Pos = StringExtension.InStrRev(Path, Code.Trim() + "!");
                                    newNodeOldPart = StringExtension.Left(Path, Pos - 1);
                                }
                                string newNodeNewPart = currentRow.Path.TrimEnd();
                                //for node with empty parent, do not extract code from start of path,
                                //but take it in the start of paths of all children
                                if (!String.IsNullOrWhiteSpace(ParentOld))
                                {
                                    Pos = StringExtension.InStrRev(newNodeNewPart, Code.Trim() + "!");
                                    newNodeNewPart = StringExtension.Left(newNodeNewPart, Pos - 1);
                                }
                                else
                                {
                                    newNodeOldPart = Path;
                                }
                                //replace start of path of every child with new path extracting old part of children's path
                                //and adding new code
                                foreach (TreeNode child in childrenList)
                                {
                                child.Path = child.Path.TrimEnd();
                                child.Path = newNodeOldPart + StringExtension.Right(child.Path, child.Path.Length - newNodeNewPart.Length);
                                //validate path length
                                if (child.Path.Length > 255)
                                {
                                    throw new ASException(Resources.ValidateDepthLevIsLimit, "Parent");
                                }
                            }
                        }

                        // The new parent must exist and must not be closed while this node is
                        // open; if it is a leaf, it is switched to non-leaf.
                        if (!String.IsNullOrWhiteSpace(Parent))
                        {
                            ValidateParentNodeAndChangeLeaf();
                        }

                        if (!String.IsNullOrWhiteSpace(ParentOld))
                        {
                            // Loading through the constructor throws when the old parent row no
                            // longer exists.
                            TreeNode parentrow = new TreeNode(mTree, ParentOld);
                            if (parentrow == null)
                            {
                                throw new ASException(String.Format(Resources.NodeNotExistTree, ParentOld.Trim(), mTree.Caption));
                            }
                            else
                            {
                                // The children are read before this node's row is updated, so the
                                // list still contains this node under its old parent.
                                List<TreeNode> siblings = mTree.GetChildrenList(ParentOld);
                                // One child that is this node means the old parent is left with no
                                // children, so it becomes a leaf. One child that is another node
                                // means this node was already moved away elsewhere, which is
                                // reported as a concurrent change. With more children, the flag is
                                // left alone.
                                if (siblings.Count == 1)
                                {
                                    if (siblings[0].Code.Trim() == Code.Trim())
                                    {
                                        //old Parent node has only one child - the node we are moving, so it should be set leaf = 1
                                        ChangeLeafField(parentrow, true);

                                    }
                                    else
                                    {
                                        //old Parent node changed while we are editing row: maybe it has been closed or something else
                                        throw new ASException(String.Format(Resources.ParentNodeRowChangedWhenEdited, ParentOld.Trim()), "Parent");
                                    }
                                }
                            }
                        }
                        }
                    }

                    // XOR is true only when the closed state flipped; system trees get the
                    // before-hook ahead of the update.
                    if (mTree.System && mTree.IsClosedAvailable && (IsClosed ^ IsClosedOld))
                    {
                        BOSBase.BeforeTreeNodeChange(this, IsClosed ? TreeNodeChange.Close : TreeNodeChange.Open);
                    }
                    command.CommandText = "asp_editTreeNode";
                    command.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = mTree.Name;
                    command.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = Code;
                    command.Parameters.Add("@Caption", SqlDbType.NVarChar, 150).Value = Caption;
                    command.Parameters.Add("@Path", SqlDbType.NVarChar, 255).Value = Path;
                    command.Parameters.Add("@Parent", SqlDbType.NVarChar, 20).Value = Parent;
                    command.Parameters.Add("@Closed", SqlDbType.Bit).Value = IsClosed;
                    // Guid.Empty is sent as NULL.
                    SqlParameter par = command.Parameters.Add("@DocBaseISN", SqlDbType.UniqueIdentifier);
                    if (DocBaseISN == Guid.Empty)
                    {
                        par.Value = DBNull.Value;
                    }
                    else
                    {
                        par.Value = DocBaseISN;
                    }
                    // An empty or whitespace extension body is stored as NULL rather than as an
                    // empty string.
                    body = HasExtension ? Extension.ToXML() : "";
                    par = command.Parameters.Add("@BODY", SqlDbType.NVarChar, 3000);
                    if (String.IsNullOrWhiteSpace(body))
                    {
                        par.Value = DBNull.Value;
                    }
                    else
                    {
                        par.Value = body;
                    }
                    // @TSI carries the version read at load and @TSO returns the new one. A
                    // @RowCount of 0 means the row was changed or deleted after it was read.
                    command.Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output;
                    command.Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = TS;
                    command.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                    command.ExecuteNonQuery();
                    if (Convert.ToInt32(command.Parameters["@RowCount"].Value) == 0)
                    {
                        throw new ASException(Resources.RowChangedWhenEdited, "Code");
                    }
                    storeTS = (byte[])command.Parameters["@TSO"].Value;

                    // The same command and parameter set is reused for each child, overwriting the
                    // values. @TreeID stays as set, and each child is checked against its own TS;
                    // a failure names the child's code.
                    if (mTree.Multilevel)
                    {
                        foreach (TreeNode child in childrenList)
                        {
                            command.Parameters["@Code"].Value = child.Code;
                            command.Parameters["@Caption"].Value = child.Caption;
                            command.Parameters["@Path"].Value = child.Path;
                            command.Parameters["@Parent"].Value = child.Parent;
                            command.Parameters["@Closed"].Value = child.IsClosed;
                            par = command.Parameters["@DocBaseISN"];
                            if (child.DocBaseISN == Guid.Empty)
                            {
                                par.Value = DBNull.Value;
                            }
                            else
                            {
                                par.Value = child.DocBaseISN;
                            }
                            body = child.HasExtension ? child.Extension.ToXML() : "";
                            par = command.Parameters["@BODY"];
                            if (String.IsNullOrWhiteSpace(body))
                            {
                                par.Value = DBNull.Value;
                            }
                            else
                            {
                                par.Value = body;
                            }
                            command.Parameters["@TSI"].Value = child.TS;
                            command.ExecuteNonQuery();
                            if (Convert.ToInt32(command.Parameters["@RowCount"].Value) == 0)
                            {
                                throw new ASException(Resources.RowChangedWhenEdited + " "  + child.Code);
                            }
                        }
                    }
                    // The Closed/Opened text becomes the log comment, because Store later calls
                    // WriteToTreeLog with an empty explicit comment.
                    if (mTree.IsClosedAvailable && (IsClosed ^ IsClosedOld))
                    {
                        sr.DocLogComment = IsClosed ? Resources.Closed : Resources.Opened;
                        if (mTree.System)
                        {
                            BOSBase.AfterTreeNodeChange(this, IsClosed ? TreeNodeChange.Close : TreeNodeChange.Open);
                        }
                    }
                }
                else
                {
                    // A newly added node has no children, so Leaf is forced to true whatever the
                    // caller set.
                    Leaf = true;
                    if (mTree.System)
                    {
                        BOSBase.BeforeTreeNodeChange(this, TreeNodeChange.Add);
                    }
                    // The parent is validated and made non-leaf before the insert; the path was
                    // already built from it above.
                    if (mTree.Multilevel && !String.IsNullOrWhiteSpace(Parent))
                    {
                        ValidateParentNodeAndChangeLeaf();
                    }
                    command.CommandText = "asp_addTreeNode";
                    command.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = mTree.Name;
                    command.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = Code;
                    command.Parameters.Add("@Caption", SqlDbType.NVarChar, 150).Value = Caption;
                    command.Parameters.Add("@Path", SqlDbType.NVarChar, 255).Value = Path;
                    command.Parameters.Add("@Parent", SqlDbType.NVarChar, 20).Value = Parent;
                    command.Parameters.Add("@Leaf", SqlDbType.Bit).Value = Leaf;
                    command.Parameters.Add("@Closed", SqlDbType.Bit).Value = IsClosed;
                    // Only the add procedure receives the ISN; edits keep the identity already
                    // stored.
                    command.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = InnerDocISN;
                    SqlParameter par = command.Parameters.Add("@DocBaseISN", SqlDbType.UniqueIdentifier);
                    if (DocBaseISN == Guid.Empty)
                    {
                        par.Value = DBNull.Value;
                    }
                    else
                    {
                        par.Value = DocBaseISN;
                    }
                    body = HasExtension ? Extension.ToXML() : "";

                    par = command.Parameters.Add("@BODY", SqlDbType.NVarChar, 3000);
                    if (String.IsNullOrWhiteSpace(body))
                    {
                        par.Value = DBNull.Value;
                    }
                    else
                    {
                        par.Value = body;
                    }

                    command.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output;
                    command.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;                    
                    command.ExecuteNonQuery();
                    // Status 2 means a row with this code already exists in the tree.
                    if (Convert.ToInt32(command.Parameters["@Status"].Value) == 2)
                    {
                        throw new ASException(String.Format(Resources.RowWithCodeAlreadyExists, Code, mTree.NodeCaption), "Code");
                    }
                    storeTS = (byte[])command.Parameters["@TS"].Value;
                    if (mTree.System)
                    {
                        BOSBase.AfterTreeNodeChange(this, TreeNodeChange.Add);
                    }
                }
            }

            // Logging runs while StoredInDb still holds its value from before the store, so a new
            // node is logged as created or imported and an existing one as edited.
            WriteToTreeLog(sr, "");

            mTree.UpdateTS();

            // The snapshots are refreshed last, so a second Store on the same object compares
            // against what was just written.
            TS = storeTS;
            ParentOld = Parent;
            IsClosedOld = IsClosed;
            StoredInDb = true;
        }

        /// <summary>
        /// Метод осуществляет создание клона записи класса с полями : Код, Наименование, Родитель, Путь, Листовая запись, Закрыта запись, ISN ссылочного документа и дата изменения
        /// </summary>
        public TreeNode Clone()
        {
            // Copies the listed fields and TS. The clone gets a fresh InnerDocISN from the
            // constructor, empty ParentOld and false IsClosedOld; Store passes only fields that
            // asp_editTreeNode takes, so the new ISN is never written.
            TreeNode result = new TreeNode(mTree)
            {
                Code = Code,
                Caption = Caption,
                Parent = Parent,
                Path = Path,
                Leaf = Leaf,
                IsClosed = IsClosed,
                DocBaseISN = DocBaseISN,
                TS = TS
            };
            if (HasExtension)
            {
                result.Extension = Extension.Clone();
            }
            return result;
        }

        /// <summary>
        /// Метод осуществляет формирование экземпляра класса-заполнителя <see cref="QuataVik.Core.Exchange.TreeNode">Запись справочника</see> для дальнейшей выгрузки
        /// </summary>
        public override ExchangeBase[] PrepareToExport()
        {
            // Exports one exchange record with tree name, code, caption, parent and closed flag,
            // plus the extension when present; Path, Leaf and the ISN are not exported.
            ExchangeBase[] ret = new ExchangeBase[1];
            QuataVik.Core.Exchange.TreeNode node = new QuataVik.Core.Exchange.TreeNode();
            node.TreeID = mTree.Name;
            node.Code = Code;
            node.Name = Caption;
            node.Parent = Parent;
            node.IsClosed = IsClosed;
            if (HasExtension)
            {
                node.Extension = Extension.ToExchange("http://www.vendor.example/Accountant/6.0");
            }
            ret[0] = node;
            return ret;
        }

        #endregion
        /// <summary>
        /// Проверяет родительскую запись и формирует путь записи по родителю
        /// </summary>
        private string GetCodePathByParentAndValidate()
        {
            // Builds the path as parent path plus code, e.g. "A!" and "B" give "A!B!". It rejects
            // a missing parent, a path over 255 characters and a node that is its own parent. In
            // prefix-based trees the code must start with the parent's code: parent "01" allows
            // "0105" but not "0201".
            TreeNode parentRow = mTree.GetRowByCode(Parent);
            if (parentRow == null)
            {
                throw new ASException(String.Format(Resources.NodeNotExistTree, Parent.Trim(), mTree.Caption));
            }
            String newPath = parentRow.Path.Trim() + Code.Trim() + "!";

            if (newPath.Length > 255)
            {
                throw new ASException(Resources.ValidateDepthLevIsLimit, "Parent");
            }
            if (Parent.Trim() == Code.Trim())
            {
                throw new ASException(Resources.ErrChildasParent, "Parent");
            }
            if (mTree.PrefixBased && !Code.Trim().StartsWith(Parent.Trim()))
            {
                throw new ASException(String.Format(Resources.ErrPrefixChildParent, mTree.Caption, Code.Trim(), Parent.Trim()), "Code");
            }
            return newPath;
        }

        /// <summary>
        /// Loads the parent through the constructor, which throws if it does not exist. An open
        /// node under a closed parent is refused only when the tree supports closing. A leaf parent
        /// is switched to non-leaf so that it can hold this node.
        /// </summary>
        private void ValidateParentNodeAndChangeLeaf()
        {
            TreeNode parentrow = new TreeNode(mTree, Parent);
            if (parentrow == null)
            {
                throw new ASException(String.Format(Resources.NodeNotExistTree, Parent.Trim(), mTree.Caption));
            }
            else if (mTree.IsClosedAvailable && parentrow.IsClosed && !IsClosed)
            {
                throw new ASException(String.Format(Resources.ParentNodeIsClosed, mTree.Caption, Parent), "IsClosed");
            }
            else if (parentrow.Leaf)
            {
                ChangeLeafField(parentrow, false);
            }
        }

        /// <summary>
        /// Changes only the Leaf flag of the given node through asp_editTreeNodeLeaf, guarded by
        /// that node's TS, with system-tree hooks before and after. A zero row count means that
        /// node changed after it was read.
        /// </summary>
        private void ChangeLeafField(TreeNode parentTreeNode, bool makeLeaf)
        {
            if (mTree.System)
            {
                BOSBase.BeforeTreeNodeChange(parentTreeNode, makeLeaf ? TreeNodeChange.MakeLeaf : TreeNodeChange.MakeParent);
            }
            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOSBase.Connection();
                command.CommandType = CommandType.StoredProcedure;
                command.CommandText = "asp_editTreeNodeLeaf";
                command.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = mTree.Name;
                command.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = parentTreeNode.Code;
                command.Parameters.Add("@Leaf", SqlDbType.Bit).Value = makeLeaf;
                command.Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = parentTreeNode.TS;
                command.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                command.ExecuteNonQuery();

                if (Convert.ToInt32(command.Parameters["@RowCount"].Value) == 0)
                {
                    throw new ASException(String.Format(Resources.ParentNodeRowChangedWhenEdited, parentTreeNode.Code.Trim()), "Parent");
                }
            }
            if (mTree.System)
            {
                BOSBase.AfterTreeNodeChange(parentTreeNode, makeLeaf ? TreeNodeChange.MakeLeaf : TreeNodeChange.MakeParent);
            }
        }

        #region TreeNode delete
        /// <summary>
        /// Метод проверяет возможность удаления записи.
        /// </summary>
        /// <exception cref="ASException">
        ///  <list type="bullet">
        ///    <listheader>
        ///       <description>В случае возникновения предусмотренных исключительных ситуаций будет сформировано исключительное состояние со следующими описаниями:</description>
        ///       </listheader>
        ///    <item>
        ///      <description> Нельзя удалить запись, имеются дочерние записи</description>
        ///    </item>
        ///    <item>
        ///      <description> для системного справочника при отсутствии приведенной выше ошибки вызывается метод <see cref="BOSBase.BeforeTreeNodeChange">BeforeTreeNodeChange</see></description>
        ///    </item>
        /// </list>
        /// </exception>
        public void ValidateDelete()
        {
            // In multilevel trees a node with any direct children cannot be deleted. For system
            // trees the pre-delete hook fires here, so it also runs when Delete calls this method.
            if (mTree.Multilevel
                && mTree.GetChildrenList(Code).Count != 0)
            {
                throw new ASException(Resources.ErrDeleteChildrenExist);
            }
            if (mTree.System)
            {
                BOSBase.BeforeTreeNodeChange(this, TreeNodeChange.Delete);
            }
        }

        /// <summary>
        /// Метод выполняет удаление записи на сервере. Выполняется в транзакции.
        /// </summary>
        /// <exception cref="ASException">
        ///  Если запись была изменена или удалена с момента ее чтения
        /// </exception>
        public void Delete()
        {
            // The transaction starts first; the exclusive lock on resource "tree name!code" is
            // tied to the transaction, so it is held until the commit.
            BOSBase.BeginTrans();
            BOSBase.AppLock("DeleteTreeNode", mTree.Name + "!" + Code, "", "Exclusive", "Transaction", 0, "public");
            ValidateDelete();
            bool setLeaf = false;
            if (mTree.Multilevel && !String.IsNullOrWhiteSpace(Parent))
            {
                // The children are read before the delete. If this node is the parent's only
                // child, the parent is turned into a leaf after the row is gone.
                List<TreeNode> siblings = mTree.GetChildrenList(Parent);
                if (siblings.Count == 1 && siblings[0].Code == Code)
                {
                    setLeaf = true;
                }
            }
            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOSBase.Connection();
                command.CommandType = CommandType.StoredProcedure;
                command.CommandText = "asp_deleteTreeNode";
                command.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = mTree.Name;
                command.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = Code;
                // The row is deleted only if its version still equals the TS read; otherwise the
                // count is 0 and the delete is refused.
                command.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                command.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                command.ExecuteNonQuery();
                if (Convert.ToInt32(command.Parameters["@RowCount"].Value) == 0)
                {
                    throw new ASException(Resources.RowChangedWhenDeleted);
                }
            }
            if (setLeaf)
            {
                TreeNode parentTreeNode = new TreeNode(mTree, Parent);
                if(parentTreeNode != null)
                {
                    ChangeLeafField(parentTreeNode, true);
                }
            }

            if (mTree.System)
            {
                BOSBase.AfterTreeNodeChange(this, TreeNodeChange.Delete);
            }
            // Attachments and log entries are removed inside the same transaction, before the
            // commit.
            DeleteFromAttachments();            
            DeleteFromTreeLog();
            mTree.UpdateTS();
            BOSBase.CommitTrans();
        }

        #endregion

        #region IMathedUpdateKey members

        public bool Matched(Object key)
        {
            // Compares the key with Code exactly, without trimming; a key that is not a string
            // makes the cast throw.
            return (String)key == Code;
        }

        #endregion

        #region IDynamicValue members

        /// <summary>
        /// Implementation <see cref="IDynamicValue.GetDynamicValue"/>.
        /// </summary>
        public object GetDynamicValue(string name)
        {
            // Внимание! Вызов без проверки. Если запрашиваемое поле не существует, будет exception.
            return this[name];
        }
        #endregion


        #region Logging
        /// <summary>
        /// Public entry point; it always records an Edited operation with the given comment.
        /// </summary>
        public void WriteToTreeLog(string logComment = "")
        {
            WriteToTreeLogInner(DirectoriesLogOp.Edited, logComment);
        }

        /// <summary>
        /// An explicit comment wins; otherwise the request's DocLogComment is used. For stored
        /// nodes exactly one entry is written: Converted, VersionUpgraded, GroupEdited or Edited,
        /// in that order of priority. For new nodes, convert or upgrade mode adds its entry, and
        /// Imported or Created is always written too.
        /// </summary>
        private void WriteToTreeLog(StoreRequest sr, string logComment = "")
        {
            string comment = logComment;
            if (sr != null && String.IsNullOrWhiteSpace(comment))
            {
                comment = sr.DocLogComment;
            }
            if (StoredInDb)
            {
                if (BOSBase.ConvertMode)
                {
                    WriteToTreeLogInner(DirectoriesLogOp.Converted, comment);
                }
                else if (BOSBase.UpgradeMode)
                {
                    // The upgrade entry is prefixed with the next database version, e.g. DBVersion
                    // 41 gives "42 " followed by the comment.
                    WriteToTreeLogInner(DirectoriesLogOp.VersionUpgraded, Convert.ToString(BOSBase.CoreParams().DBVersion + 1) + " " + comment);
                }
                else
                {
                    if (sr != null && sr.IsGroupEdited)
                    {
                        WriteToTreeLogInner(DirectoriesLogOp.GroupEdited, comment);
                    }
                    else
                    {
                        WriteToTreeLogInner(DirectoriesLogOp.Edited, comment);
                    }
                }
            }
            else
            {
                if (BOSBase.ConvertMode)
                {
                    WriteToTreeLogInner(DirectoriesLogOp.Converted, comment);
                }
                else if (BOSBase.UpgradeMode)
                {
                    WriteToTreeLogInner(DirectoriesLogOp.VersionUpgraded, Convert.ToString(BOSBase.CoreParams().DBVersion + 1) + " " + comment);
                }
                if (sr != null && sr.IsImported)
                {
                    WriteToTreeLogInner(DirectoriesLogOp.Imported, comment);
                }
                else
                {
                    WriteToTreeLogInner(DirectoriesLogOp.Created, comment);                    
                }
                               
            }
        }

        /// <summary>
        /// Writes nothing unless the tree keeps a log. The machine name is filled in when it can be
        /// read and is empty when reading it throws; a blank comment is stored as NULL.
        /// </summary>
        private void WriteToTreeLogInner(DirectoriesLogOp op, string logComment)
        {
            if (mTree.IsLogAvailable)
            {
                using (SqlCommand command = new SqlCommand())
                {
                    command.Connection = BOSBase.Connection();
                    command.CommandType = CommandType.StoredProcedure;
                    command.CommandText = "asp_addTreesLog";
                    command.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = mTree.Name;
                    command.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = Code;
                    command.Parameters.Add("@OP", SqlDbType.TinyInt).Value = (byte)op;
                    SqlParameter par = command.Parameters.Add("@COMPNAME", SqlDbType.NVarChar, 32);
                    String CompName = "";
                    try
                    {
                        CompName = Environment.MachineName;
                    }
                    catch (Exception)
                    {
                    }
                    par.Value = CompName;
                    par = command.Parameters.Add("@COMMENT", SqlDbType.NVarChar, 255);
                    if (String.IsNullOrWhiteSpace(logComment))
                    {
                        par.Value = DBNull.Value;
                    }
                    else
                    {
                        par.Value = logComment;
                    }
                    command.Parameters.Add("@USERID", SqlDbType.SmallInt).Value = BOSBase.UserId;
                    command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Removes all log entries for this code, only when the tree keeps a log.
        /// </summary>
        private void DeleteFromTreeLog()
        {
            if (mTree.IsLogAvailable)
            {
                using (SqlCommand command = new SqlCommand())
                {
                    command.Connection = BOSBase.Connection();
                    command.CommandType = CommandType.StoredProcedure;
                    command.CommandText = "asp_deleteTreesLog";
                    command.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = mTree.Name;
                    command.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = Code;
                    command.ExecuteNonQuery();
                }
            }
        }        

        #endregion Logging

        #region IExchange members        

        public Tree Tree()
        {
            return mTree;
        }
        public Guid ISN { get { return InnerDocISN; } }
        /// <summary>
        /// Lets code in the same assembly or in derived classes replace the identity before the row
        /// is first added.
        /// </summary>
        protected internal Guid SetISN { set { InnerDocISN = value; } }
        #endregion
        #region DocISN
        public override Guid DocISN()
        {
            return ISN;
        }
        #endregion DocISN

        #region ReportBasedAccess
        public override AttachType AttachmentsTypes()
        {
            return mTree.AttachmentsTypes;
        }
        #endregion ReportBasedAccess

        #region ConcurrencyAccess
        /// <summary>
        /// Reads the current row version without changing TS; it throws the same messages as Load
        /// when the row no longer exists.
        /// </summary>
        public override byte[] GetActualTS()
        {
            byte[] res = new byte[8];
            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOSBase.Connection();
                command.CommandText =
                    " SELECT fTS " +
                    " FROM TREES " +
                    " WHERE fTREEID = @TreeID AND fCODE = @Code ";
                command.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = mTree.Name;
                command.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = Code;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        reader.GetBytes(reader.GetOrdinal("fTS"), 0, res, 0, 8);
                    }
                    else
                    {
                        throw new ASException(mTree.Multilevel ? String.Format(Resources.NodeNotExistTree, Code, mTree.Caption) :
                                                              String.Format(Resources.CodeNotExistDir, Code, mTree.Caption));
                    }
                }
            }
            return res;
        }
        #endregion
    }    
}
