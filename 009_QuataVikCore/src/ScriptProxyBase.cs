/*
 * Gives script code a few helpers that work through the business-objects server in the protected
 * BOSBase field, which a derived class must set before any member that uses it runs. The helpers
 * find a tree node by code, read a string resource, block the calling thread and return today's
 * date.
 */
namespace QuataVik.Core
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Threading;

    public class ScriptProxyBase
    {
        [SuppressMessage("Style", "IDE0052:Remove unread private members", Justification = "<Pending>")]
        private XMLExtensionParser mXMLExtensionParser;

        protected BusinessObjectsServerBase BOSBase;

        public XMLExtensionParser XMLExtensionParser
        {
            get
            {
                // Built on first access from whatever BOSBase holds then; assigning BOSBase later
                // does not reach the cached parser.
                if (mXMLExtensionParser == null)
                {
                    mXMLExtensionParser = new XMLExtensionParser(BOSBase);
                }
                return mXMLExtensionParser;
            }
        }

        public TreeNode GetTreeNode(string TreeName, string Code)
        {
            var aTree = BOSBase.GetTree(TreeName);
            return aTree.GetRowByCode(Code);
        }

        public string GetStringResource(string resourceName)
        {
            return BOSBase.GetStringResourceIncludeUserDefined(resourceName);
        }

        public void Delay(int millisecondsTimeout)
        {
            Thread.Sleep(millisecondsTimeout);
        }

        public DateTime CurrentDate
        {
            get { return DateTime.Now.Date; }
        }
    }
}
