/*
 * Feeds a tree's nodes to an updatable data provider. FillData adds every node the tree's GetList
 * returns for the stored parent code and display options, then records the tree's TS, and
 * ReloadRequired compares a cached TS through the tree. FillUpdatedRows re-adds a single node
 * found by its code.
 */
using System.Data.SqlClient;
using QuataVik.Core.MetaData;

namespace QuataVik.Core
{
  public class TreeNodesDataProvider : UpdatableDataProviderBase<TreeNode, BusinessObjectsServerBase>
  {
    private Tree mTree;
    private string mParentCode;
    private bool mShowAsTree; 
    private bool mShowOnlyLeafNodes; 
    private bool mShowClosed;
    internal TreeNodesDataProvider(Tree Tree, string ParentCode = "", 
      bool ShowAsTree = true, bool ShowOnlyLeafNodes = false, bool ShowClosed = true) 
      : base(Tree.BOS)
    {
      mTree = Tree;
      mParentCode = ParentCode;
      mShowAsTree = ShowAsTree;
      mShowOnlyLeafNodes = ShowOnlyLeafNodes;
      mShowClosed = ShowClosed;
    }

    public override bool IsSSQLBased => false;

    protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
    {
      foreach (TreeNode Node in mTree.GetList(mParentCode, mShowAsTree, mShowOnlyLeafNodes, mShowClosed))
        AddRow(Node);
      TS = mTree.TS();
    }

    /// <summary>
    /// The key is cast to string, so it must be a node code; a code with no matching node adds
    /// nothing.
    /// </summary>
    protected override void FillUpdatedRows(object key)
    {
      TreeNode rowToAdd = mTree.GetRowByCode((string)key);
      if(rowToAdd != null)
      {
        AddRow(rowToAdd);
      }
    }


    public override bool ReloadRequired(byte[] CachedTS) => mTree.ReloadRequired(CachedTS);
  }
}
