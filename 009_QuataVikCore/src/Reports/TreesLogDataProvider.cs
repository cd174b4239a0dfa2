/*
 * Lists the TREESLOG history of one tree node, selected by TreeID and TreeNodeCode and ordered by
 * date. It fills the same DirectoriesLogRow type as DirectoriesLogDataProvider, reads operations
 * as DirectoriesLogOp, and decodes them with the directories decoder. ProcessDataReaderRow relies
 * on the ordinals that BeforeFillRows cached from the same reader.
 */
using System.Data.SqlClient;
using System.Data;

namespace QuataVik.Core.Reports
{
    public class TreesLogDataProvider : DataProviderBase<DirectoriesLogRow, BusinessObjectsServerBase>
    {
        public string TreeID { get; set; }
        public string TreeNodeCode { get; set; }

        private int fDateOrdinal;
        private int fUserIDOrdinal;
        private int fCommentOrdinal;
        private int fOpOrdinal;
        private int fCompNameOrdinal;


        public TreesLogDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
        {
            // Both keys start empty instead of null, so the query parameters are never given a
            // null value.
            TreeID = "";
            TreeNodeCode = "";
        }

        protected override SqlCommand MakeSQLCommand()
        {
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = BOS.Connection();
            // IsNull guards only fCOMMENT; the other selected columns must be non-NULL for the
            // typed Get calls below.
            cmd.CommandText =
                "SELECT fDATE, fUSERID, fOP, fCOMPNAME, IsNull(fCOMMENT, '') AS fCOMMENT " +
                "FROM TREESLOG " +
                "WHERE fTREEID = @TreeID AND fCODE = @Code " +
                "ORDER BY fDATE";
            cmd.Parameters.Add("@TreeID", SqlDbType.NVarChar, 8).Value = TreeID;
            cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = TreeNodeCode;
            return cmd;
        }

        protected override void BeforeFillRows(SqlDataReader reader)
        {
            fDateOrdinal = reader.GetOrdinal("fDATE");
            fUserIDOrdinal = reader.GetOrdinal("fUSERID");
            fOpOrdinal = reader.GetOrdinal("fOP");
            fCommentOrdinal = reader.GetOrdinal("fCOMMENT");
            fCompNameOrdinal = reader.GetOrdinal("fCOMPNAME");
        }

        protected override void ProcessDataReaderRow(SqlDataReader reader)
        {
            DirectoriesLogRow dataRow = new DirectoriesLogRow();
            dataRow.Date = reader.GetDateTime(fDateOrdinal);
            dataRow.UserID = reader.GetInt16(fUserIDOrdinal);
            dataRow.Op = (DirectoriesLogOp)reader.GetByte(fOpOrdinal);
            dataRow.OpName = DocumentUtils.DecodeDirectoriesLog(dataRow.Op);
            dataRow.Comment = reader.GetString(fCommentOrdinal);
            dataRow.CompName = reader.GetString(fCompNameOrdinal);

            //User could be deleted, but still we need to get the name.
            QuataVik.Core.Directories.UsersRow u = BOS.CacheBase().Users[dataRow.UserID];
            // A user missing from the cache yields an empty name.
            dataRow.UserName = u == null ? "" : u.Name;

            AddRow(dataRow);
        }
    }
}
