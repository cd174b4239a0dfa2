/*
 * Tree position for one AWPNode, with its Order and a child list that the constructor creates
 * empty so Parse can add children at once.
 */
using System.Collections.Generic;

namespace QuataVik.Core.MetaData
{
    public class AWPTreeNode
    {
        public int Order { get; set; }
        public AWPNode treeNode { get; set; }
        public List<AWPTreeNode> AWPTreeNodes { get; set; }

        public AWPTreeNode()
        {
            AWPTreeNodes = new List<AWPTreeNode>();
        }
    }
}
