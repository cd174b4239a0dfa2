/*
 * Builds a per-user access grid over navigation trees and writes changes to the USERACCESS table.
 * UserAccessRow holds one grid line, keyed by subsystem and access ID through UserAccessRowKey.
 * FillData walks the tree of each subsystem the user may enter and adds one row per node, with
 * view and operation flags read from USERACCESS. FillUpdatedRows reloads a single row by key and
 * relies on SelectedRowCommandHeader and SelectedRowIsOperChangeable being set first. EditAccess
 * updates a permission and inserts one when nothing was updated, and FillUserAccessTable seeds
 * full access for a user who has no stored rows.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using QuataVik.Core.ConnectionManagment;

namespace QuataVik.Core.Directories
{
    #region UserAccessDataProvider
    public class UserAccessRow : IMatchedUpdateKey
    {
        public short SubSystem { get; set; }
        public short AccessID { get; set; }
        public string Menu { get; set; }

        public bool View { get; set; }
        public bool Operation { get; set; }
        public bool IsViewChangeable { get; set; }
        public bool IsOperChangeable { get; set; }

        /// <summary>
        /// Menu starts empty and both changeable flags start true. IsViewChangeable is never set by
        /// FillUpdatedRows, so rows rebuilt there keep it true.
        /// </summary>
        public UserAccessRow()
        {
            Menu = "";
            IsViewChangeable = true;
            IsOperChangeable = true;
        }
        /// <summary>
        /// Copies only the key and the two permission flags; Menu and both changeable flags take
        /// the constructor defaults.
        /// </summary>
        public UserAccessRow Clone()
        {
            return new UserAccessRow() { SubSystem = SubSystem, AccessID = AccessID,
                Operation = Operation, View = View };
        }

        public struct UserAccessRowKey
        {
            public short SubSystem, AccessID;
        }
        /// <summary>
        /// The key must be a boxed UserAccessRowKey; any other type makes the unboxing cast throw
        /// InvalidCastException.
        /// </summary>
        public bool Matched(object key)
        {
            UserAccessRowKey commonKey = (UserAccessRowKey)key;

            return commonKey.SubSystem == SubSystem
              && commonKey.AccessID == AccessID;
        }
    }
    public class UserAccessDataProvider : UpdatableDataProviderBase<UserAccessRow, BusinessObjectsServerBase>
    {
        private short mUserID;
        /// <summary>
        /// Maps each subsystem ID to the root node of that subsystem's navigation tree.
        /// </summary>
        private Dictionary<short, AsNavigationTreeNode> mAccessTree;
        /// <summary>
        /// Applied to the row rebuilt by FillUpdatedRows and set through the write-only
        /// SelectedRowCommandHeader property; the flag below is set through
        /// SelectedRowIsOperChangeable.
        /// </summary>
        private string mHeader = "";
        private bool mIsOperChangeable = true;  

        public UserAccessDataProvider(BusinessObjectsServerBase BOS, short UserID
          , Dictionary<short, AsNavigationTreeNode> AccessTree)
            : base(BOS)
        {
            mUserID = UserID;
            mAccessTree = AccessTree;
        }

        public override bool IsSSQLBased { get { return false; } }

        public string SelectedRowCommandHeader { set { mHeader = value; } }
        public bool SelectedRowIsOperChangeable { set { mIsOperChangeable = value; } }

        protected override void FillData(RowProcessedCallback callback, ref Byte[] TS)
        {
            ConnectionsManager connectionManager = BOS.ConnectionManager();

            // One master-database connection serves every CanAccessDB check and is disposed after
            // the loop. Subsystems the user cannot access in BOS.DatabaseName produce no rows.
            using (SqlConnection tmpConnection = connectionManager.CreateSQLMasterDBConnection())
            {
                foreach(var item in mAccessTree)
                    if (connectionManager.CanAccessDB(mUserID, BOS.DatabaseName, item.Key, tmpConnection))
                        Fill(item.Key, item.Value, "");
            }
        }

        /// <summary>
        /// Adds the row for xNode, then recurses depth-first into its children, so rows come out in
        /// tree order and each level is indented four more spaces. For example, root "Sales", child
        /// "Orders" and grandchild "Edit" give the menus "Sales", "    Orders" and "        Edit".
        /// Each node costs two HasAccess queries.
        /// </summary>
        private void Fill(short Subsystem, AsNavigationTreeNode xNode, string prefix)
        {
            UserAccessRow Row = new UserAccessRow();
            Row.SubSystem = Subsystem;
            Row.AccessID = xNode.Command;
            Row.Menu = prefix + xNode.Header;
            Row.View = HasAccess(Subsystem, Row.AccessID, true);
            Row.Operation = HasAccess(Subsystem, Row.AccessID, false);
            Row.IsViewChangeable = xNode.IsViewChangeable;
            Row.IsOperChangeable = xNode.IsOperChangeable;
            AddRow(Row);

            foreach (AsNavigationTreeNode TreeNode in xNode.ChildrenList)
                Fill(Subsystem, TreeNode, prefix + "    ");
        }

        /// <summary>
        /// Reloads one row from USERACCESS by key. Menu and IsOperChangeable come from the values
        /// last set through SelectedRowCommandHeader and SelectedRowIsOperChangeable, so set these
        /// for the selected row before the refresh. If no row is stored, nothing is added.
        /// </summary>
        protected override void FillUpdatedRows(object key)
        {
            UserAccessRow.UserAccessRowKey myKey = (UserAccessRow.UserAccessRowKey)key;
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText =
                  "SELECT fALLOWVIEW, fALLOWOPERATION FROM USERACCESS " +
                  "WHERE fUSERID = @UserID AND fACCESSID = @AccessID AND fSUBSYSTEM = @Subsystem ";
                tmpCommand.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = mUserID;
                tmpCommand.Parameters.Add("@Subsystem", SqlDbType.SmallInt).Value = myKey.SubSystem;
                tmpCommand.Parameters.Add("@AccessID", SqlDbType.SmallInt).Value = myKey.AccessID;

                using (SqlDataReader reader = tmpCommand.ExecuteReader())
                    if (reader.Read())
                    {
                        UserAccessRow Row = new UserAccessRow();
                        Row.SubSystem = myKey.SubSystem;
                        Row.AccessID = myKey.AccessID;
                        Row.Menu = mHeader;
                        Row.View = reader.GetBoolean(reader.GetOrdinal("fALLOWVIEW"));
                        Row.Operation = reader.GetBoolean(reader.GetOrdinal("fALLOWOPERATION"));
                        Row.IsOperChangeable = mIsOperChangeable;
                        AddRow(Row);
                    }
            }
        }

        public void EditAccess(short Subsystem, short AccessID, bool AllowView, bool AllowOperation)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandType = CommandType.StoredProcedure;
                tmpCommand.CommandText = @"asp_editUserAccessItem";

                tmpCommand.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = mUserID;
                tmpCommand.Parameters.Add("@Subsystem", SqlDbType.SmallInt).Value = Subsystem;
                tmpCommand.Parameters.Add("@AccessID", SqlDbType.SmallInt).Value = AccessID;
                tmpCommand.Parameters.Add("@AllowOperation", SqlDbType.Bit).Value = AllowOperation;
                tmpCommand.Parameters.Add("@AllowView", SqlDbType.Bit).Value = AllowView;
                tmpCommand.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;

                tmpCommand.ExecuteNonQuery();

                if (Convert.ToInt32(tmpCommand.Parameters["@RowCount"].Value) == 0)
                    AddUserAccess(Subsystem, AccessID, AllowOperation, AllowView);
            }
        }

        private void AddUserAccess(short Subsystem, short AccessID, bool AllowOperation, bool AllowView)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandType = CommandType.StoredProcedure;
                tmpCommand.CommandText = @"asp_addUserAccessItem";

                tmpCommand.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = mUserID;
                tmpCommand.Parameters.Add("@Subsystem", SqlDbType.SmallInt).Value = Subsystem;
                tmpCommand.Parameters.Add("@AccessID", SqlDbType.SmallInt).Value = AccessID;
                tmpCommand.Parameters.Add("@AllowOperation", SqlDbType.Bit).Value = AllowOperation;
                tmpCommand.Parameters.Add("@AllowView", SqlDbType.Bit).Value = AllowView;

                tmpCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Returns the stored view flag when View is true, otherwise the operation flag. With no
        /// stored row it returns true, so a node without a USERACCESS entry shows as allowed.
        /// ColName is always one of two fixed column names.
        /// </summary>
        private bool HasAccess(short Subsystem, short AccessID, bool View = false)
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                string ColName = View ? "fALLOWVIEW" : "fALLOWOPERATION";

                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText =
                  "SELECT " + ColName + " FROM USERACCESS " +
                  "WHERE fUSERID = @UserID AND fACCESSID = @AccessID AND fSUBSYSTEM = @Subsystem ";
                tmpCommand.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = mUserID;
                tmpCommand.Parameters.Add("@Subsystem", SqlDbType.SmallInt).Value = Subsystem;
                tmpCommand.Parameters.Add("@AccessID", SqlDbType.SmallInt).Value = AccessID;

                using (SqlDataReader reader = tmpCommand.ExecuteReader())
                    if (reader.Read())
                        return reader.GetBoolean(reader.GetOrdinal(ColName));
            }
            return true;
        }

        /// <summary>
        /// True when at least one USERACCESS row exists for mUserID.
        /// </summary>
        private bool UserAccessHasBeenModified()
        {
            using (SqlCommand tmpCommand = new SqlCommand())
            {
                tmpCommand.Connection = BOS.Connection();
                tmpCommand.CommandText =
                    "SELECT TOP(1) fUSERID FROM USERACCESS " +
                    "WHERE fUSERID = @UserID ";
                tmpCommand.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = mUserID;
                using (SqlDataReader reader = tmpCommand.ExecuteReader())
                    return reader.Read();
            }
        }

        /// <summary>
        /// Seeds rows only for a user with no USERACCESS rows at all; once any row exists, this
        /// does nothing. Seeding starts at each root's children, so root nodes get no stored row
        /// and HasAccess reports them as allowed by default.
        /// </summary>
        public void FillUserAccessTable()
        {
            if (!UserAccessHasBeenModified())
                foreach (var item in mAccessTree)
                    AddUserAccessForEachNode(item.Key, item.Value.ChildrenList);
        }

        private void AddUserAccessForEachNode(short Subsystem, List<AsNavigationTreeNode> Nodes)
        {
            foreach (AsNavigationTreeNode Node in Nodes)
            {
                // Each descendant node gets both view and operation, with one AddUserAccess call
                // per node.
                AddUserAccess(Subsystem, Node.Command, true, true);
                AddUserAccessForEachNode(Subsystem, Node.ChildrenList);
            }
        }
    }
    #endregion
}
