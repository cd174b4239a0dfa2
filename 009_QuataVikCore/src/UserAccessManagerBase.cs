/*
 * Builds and exports navigation trees of workstation pages. BuildUserAWP loads a user definition
 * from the database and recursively turns its nodes into AsNavigationTreeNode objects under a root
 * stored in SubSystemRoots. Export walks a navigation tree the other way and writes AWP, AWPNode
 * and AWPLeaf XML elements. Both directions map between commands and names through
 * GetCommandByName and GetCommandName, which throw NotSupportedException here, so derived classes
 * must override them for named commands.
 */
using System;
using System.Collections.Generic;
using QuataVik.Core.MetaData;
using System.Xml;

namespace QuataVik.Core
{
    public class UserAccessManagerBase
    {
        #region Protected fields

        // ikonki
        protected const string NewDocUri     = "doc_new_16.png";
        protected const string ReportUri     = "report_16.png";
        protected const string JournalUri    = "journal_16.png";
        protected const string FolderUri     = "table_16.png";
        protected const string ExcelUri      = "doc_export_excel_16.png";
        protected const string OthersUri     = "action_16.png";
        protected const string CloudUri      = "table_cloud_16.png";
        protected const string UserAWPUri_32 = "user_32.png";
        /// <summary>
        /// Key under which BuildUserAWP stores the user page root in SubSystemRoots.
        /// </summary>
        const short UserAWPSubSystemId = 100;

        protected BusinessObjectsServerBase BOS;
        /// <summary>
        /// Navigation roots keyed by subsystem id; AccessTree exposes this same dictionary
        /// instance.
        /// </summary>
        protected Dictionary<short, AsNavigationTreeNode> SubSystemRoots;
        /// <summary>
        /// Main page roots; nothing in this class adds to this dictionary.
        /// </summary>
        protected Dictionary<short, AsNavigationTreeNode> MainPageSubSysRoots;
        #endregion

        #region Constructors

        public UserAccessManagerBase(BusinessObjectsServerBase BOS)
        {
            this.BOS = BOS;
            this.SubSystemRoots = new Dictionary<short, AsNavigationTreeNode>();
            this.MainPageSubSysRoots = new Dictionary<short, AsNavigationTreeNode>();

        }

        #endregion

        #region Public properties

        public Dictionary<short, AsNavigationTreeNode> AccessTree
        {
            get { return SubSystemRoots; }
        }

        public Dictionary<short, AsNavigationTreeNode> MainPageAccessTree
        {
            get { return MainPageSubSysRoots; }
        }



        #endregion

        #region Public  methods

        /// <summary>
        /// The base class has no command table, so both mapping methods throw until a derived class
        /// overrides them.
        /// </summary>
        public virtual string GetCommandName(Int16 command)
        {
            throw new NotSupportedException();
        }
        public virtual short GetCommandByName(string name)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Does nothing when the definition does not load. Otherwise it builds a root with id 5000
        /// and stores it under key 100; a second call on the same instance throws, because
        /// Dictionary.Add rejects the repeated key.
        /// </summary>
        public void BuildUserAWP(string AWPName)
        {
            AWPDefinition awp = AWPDefinition.LoadFromDB(AWPName, BOS);
            if (awp != null)
            {
                AsNavigationTreeNode RootNode = new AsNavigationTreeNode(
                    5000,
                    Resources.UserAWP, "user_32.png", false, false, true, "", AWPCommandType.SystemCall, "", false);
                // Only the first entry of AWPNodes is used as the source of the page tree.
                BuildUserAWPInner(awp.AWPNodes[0].AWPTreeNodes, RootNode);
                SubSystemRoots.Add(UserAWPSubSystemId, RootNode);
            }
        }

        /// <summary>
        /// Nodes that have children become group nodes and are recursed into; childless nodes
        /// become leaves. Children are added in the definition's order.
        /// </summary>
        void BuildUserAWPInner(List<AWPTreeNode> AWPNodes, AsNavigationTreeNode navTreeNode)
        {
            foreach (AWPTreeNode awpTreeNode in AWPNodes)
            {
                if (awpTreeNode.AWPTreeNodes.Count > 0)
                {
                    AWPNode dNode = awpTreeNode.treeNode;
                    // Group ids are StartUserAWPNavigationId plus the node's Id; checked throws
                    // OverflowException when the sum leaves the short range.
                    AsNavigationTreeNode itemTreeNode = new AsNavigationTreeNode(checked((short)(CommonConstants.StartUserAWPNavigationId + dNode.Id)), dNode.Caption, dNode.Icon,
                        false, false, true, dNode.Tooltip, AWPCommandType.SystemCall, "", false);
                    navTreeNode.AddChild(itemTreeNode);
                    BuildUserAWPInner(awpTreeNode.AWPTreeNodes, itemTreeNode);
                }
                else
                {
                    AWPNode leafAWPNode = awpTreeNode.treeNode;
                    // For system calls, a numeric Command such as "42" becomes id 42, and any
                    // other text is looked up by name. Other command types get id 0 and carry
                    // their type and command string instead.
                    if (leafAWPNode.CommandType == AWPCommandType.SystemCall)
                    {
                        short idx;
                        if (!short.TryParse(leafAWPNode.Command, out idx))
                            idx = GetCommandByName(leafAWPNode.Command);
                        // An id of 0 means no command resolved, and that leaf is left out of the
                        // tree.
                        if (idx != 0)
                            navTreeNode.AddChild(
                                new AsNavigationTreeNode(
                                    idx,
                                    leafAWPNode.Caption,
                                    leafAWPNode.Icon, false, false, true,
                                    leafAWPNode.Tooltip,
                                    AWPCommandType.SystemCall, "", false));
                    }
                    else
                        navTreeNode.AddChild(
                                new AsNavigationTreeNode(0, leafAWPNode.Caption,
                                                         leafAWPNode.Icon, false, false, true,
                                                         leafAWPNode.Tooltip,
                                                         leafAWPNode.CommandType, leafAWPNode.Command,
                                                         false));
                }
            }
        }
        #endregion

        /// <summary>
        /// Экспорт метаданных из админки в XML-файл в формате, годном для работы в конфигураторе
        /// Иметь ввиду, что в качестве ключей в словаре и именах атрибутов используются значения локализованных строковых ресурсов
        /// видимо пока только для тех страниц, которые синтезированы по иерархии навигационного меню из таблиц метаданных
        /// </summary>
        public virtual void ExportAPWsMetadata(XmlWriter writer, Dictionary<string, string> stringResourcesDictionary)
        {
            // The base class has no pages to export and always throws.
            throw new ASException("Export APW Not Implemented");
        }

        /// <summary>
        ///  Экспорт метаданных одного APW из в XML-файл в формате, годном для работы в конфигураторе
        /// Иметь ввиду, что в качестве ключей в словаре и именах атрибутов используются значения локализованных строковых ресурсов
        /// видимо пока только для тех страниц, которые синтезированы по иерархии навигационного меню из таблиц метаданных
        /// </summary>
        protected void ExportAWPMetaData(XmlWriter writer, Dictionary<string, string> stringResourcesDictionary,
                                         string name, AsNavigationTreeNode rootNavTreeNode)
        {
            writer.WriteStartElement("AWP");
            writer.WriteAttributeString("Name", name);

            // The root header must be a key of the localized-string dictionary; otherwise export
            // stops with ASException before any children are written.
            string captionId;
            // Страница
            if (stringResourcesDictionary.TryGetValue(rootNavTreeNode.Header, out captionId))
                writer.WriteAttributeString("CaptionId", captionId);
            else
                throw new ASException(string.Format(Resources.InvalidIdentifier, rootNavTreeNode.Header));

            writer.WriteAttributeString("System", "true");

            // Children are written before WriteEndElement so they nest inside this AWP element.
            BuildAWPFromNavigationTreeNode(writer, stringResourcesDictionary, rootNavTreeNode.ChildrenList);

            writer.WriteEndElement();
        }

        /// <summary>
        /// Построение рекурсивно дерева АРМ из NavigationTreeNode'ов. 
        /// Иметь ввиду, что в качестве ключей в словаре и именах атрибутов используются значения локализованных строковых ресурсов
        /// видимо пока только для тех страниц, которые синтезированы по иерархии навигационного меню из таблиц метаданных
        /// </summary>
        void BuildAWPFromNavigationTreeNode(XmlWriter writer, Dictionary<string, string> stringResourcesDictionary,
                                            List<AsNavigationTreeNode> navTreeNodes)
        {
            // A node with no children is written as AWPLeaf, and any other node as AWPNode, with
            // its children recursed into inside it.
            foreach (AsNavigationTreeNode navTreeNode in navTreeNodes)
            {
                if (navTreeNode.ChildrenList.Count == 0)
                {
                    writer.WriteStartElement("AWPLeaf");
                    // UserReport and Tree leaves write their type and the stored tag. Other leaves
                    // write only a command name from GetCommandName, which throws unless a derived
                    // class overrides it.
                    if (navTreeNode.CommandType == AWPCommandType.UserReport)
                    {
                        writer.WriteAttributeString("CommandType", "UserReport");
                        writer.WriteAttributeString("Command", navTreeNode.CommandTag);
                    }
                    else
                        if (navTreeNode.CommandType == AWPCommandType.Tree)
                    {
                        writer.WriteAttributeString("CommandType", "Tree");
                        writer.WriteAttributeString("Command", navTreeNode.CommandTag);
                    }
                    else
                        writer.WriteAttributeString("Command", GetCommandName(navTreeNode.Command));
                    // Attributes must be written before any child element, so the common
                    // attributes come before the recursive call in the AWPNode branch.
                    BuildCommonAWPNode(writer, stringResourcesDictionary, navTreeNode);
                    writer.WriteEndElement();
                }
                else
                {
                    writer.WriteStartElement("AWPNode");
                    BuildCommonAWPNode(writer, stringResourcesDictionary, navTreeNode);
                    BuildAWPFromNavigationTreeNode(writer, stringResourcesDictionary, navTreeNode.ChildrenList);
                    writer.WriteEndElement();
                }
            }
        }

        // Добавить свойства, общие для узлов APW и для конечных элементов 
        void BuildCommonAWPNode(XmlWriter writer, Dictionary<string, string> stringResourcesDictionary, AsNavigationTreeNode node)
        {
            string captionId;

            // A header that matches a known localized string is exported as its resource id;
            // otherwise the literal text is written as Caption.
            if (stringResourcesDictionary.TryGetValue(node.Header, out captionId))
                writer.WriteAttributeString("CaptionId", captionId);
            else
                writer.WriteAttributeString("Caption", node.Header);

            // A tooltip is written only when FullHeader differs from Header, using the same
            // id-or-literal rule; a blank image writes no Icon attribute.
            if (node.Header != node.FullHeader)
                if (stringResourcesDictionary.TryGetValue(node.FullHeader, out captionId))
                    writer.WriteAttributeString("TooltipId", captionId);
                else
                    writer.WriteAttributeString("Tooltip", node.FullHeader);

            if (!string.IsNullOrWhiteSpace(node.Image))
                writer.WriteAttributeString("Icon", node.Image);
        }

    }
}
