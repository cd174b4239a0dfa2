/*
 * Lists the DIRSLOG history of one directory item, selected by DirectoryLogID and ItemID and
 * ordered by date. BeforeFillRows caches the column ordinals that ProcessDataReaderRow then uses.
 * ProcessDataReaderRow builds one DirectoriesLogRow per record, adding decoded operation text and
 * the user name from the cache.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace QuataVik.Core.Reports
{
    public class DirectoriesLogDataProvider : DataProviderBase<DirectoriesLogRow, BusinessObjectsServerBase>
    {
        /// <summary>
        /// Both filters are always applied; no value turns either one off.
        /// </summary>
        public byte DirectoryLogID { get; set; }
        public int ItemID { get; set; }

        private int fDateOrdinal;
        private int fUserIDOrdinal;
        private int fCommentOrdinal;
        private int fOpOrdinal;
        private int fCompNameOrdinal;
        
        public DirectoriesLogDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
        {
        }

        protected override SqlCommand MakeSQLCommand()
        {
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = BOS.Connection();
            // IsNull turns a NULL comment into an empty string, so GetString on fCOMMENT never
            // meets a database NULL. The other columns are read with typed Get calls that require
            // values.
            cmd.CommandText = " SELECT fDATE, fUSERID, fOP, fCOMPNAME, IsNull(fCOMMENT, '') AS fCOMMENT " +
                " FROM DIRSLOG" +
                " WHERE fID = @ID AND fITEMID = @ITEMID ORDER BY fDATE";
            cmd.Parameters.Add("@ID", SqlDbType.TinyInt).Value = DirectoryLogID;
            cmd.Parameters.Add("@ITEMID", SqlDbType.Int).Value = ItemID;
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
            // The byte is cast to DirectoriesLogOp without a range check and then decoded to
            // display text.
            dataRow.Op = (DirectoriesLogOp)reader.GetByte(fOpOrdinal);
            dataRow.Comment = reader.GetString(fCommentOrdinal);
            dataRow.CompName = reader.GetString(fCompNameOrdinal);
            dataRow.OpName = DocumentUtils.DecodeDirectoriesLog(dataRow.Op);

            QuataVik.Core.Directories.UsersRow u = BOS.CacheBase().Users[dataRow.UserID];
            // A user missing from the cache gives an empty name.
            dataRow.UserName = u == null ? "" : u.Name;
            AddRow(dataRow);
        }
    }

    /// <summary>
    /// Row type shared with TreesLogDataProvider; its string fields start empty rather than null.
    /// </summary>
    public class DirectoriesLogRow
    {
        public DateTime Date { get; set; }
        public short UserID { get; set; }
        public string UserName { get; set; }
        public DirectoriesLogOp Op { get; set; }
        public string OpName { get; set; }
        public string Comment { get; set; }
        public string CompName { get; set; }

        public DirectoriesLogRow()
        {
            UserName = "";
            OpName = "";
            Comment = "";
            CompName = "";
        }
    }

}
