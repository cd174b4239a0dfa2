/*
 * Lists the DOCUMENTSLOG history of the document whose fISN matches ISN, oldest first.
 * BeforeFillRows caches the reader's column ordinals, and ProcessDataReaderRow uses them to build
 * one DocumentLogRow per record. Each row gets decoded state and operation text, plus the user
 * name from the cache.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace QuataVik.Core.Reports
{
    public class DocumentLogDataProvider : DataProviderBase<DocumentLogRow, BusinessObjectsServerBase>
    {
        public Guid ISN { get; set; }

        private int fDateOrdinal;
        private int fUserIDOrdinal;
        private int fStateOrdinal;
        private int fCommentOrdinal;
        private int fOpOrdinal;
        private int fCompNameOrdinal;

        public DocumentLogDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
        {
        }

        protected override SqlCommand MakeSQLCommand()
        {
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = BOS.Connection();
            // Only fCOMMENT is guarded with IsNull. The other columns are read with typed Get
            // calls that throw on a database NULL.
            cmd.CommandText = " SELECT fDATE, fUSERID, fSTATE, fOP, fCOMPNAME, IsNull(fCOMMENT, '') AS fCOMMENT " +
                " FROM DOCUMENTSLOG WHERE fISN = @ISN ORDER BY fDATE";
            cmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN;
            return cmd;
        }

        protected override void BeforeFillRows(SqlDataReader reader)
        {
            fDateOrdinal = reader.GetOrdinal("fDATE");
            fUserIDOrdinal = reader.GetOrdinal("fUSERID");
            fStateOrdinal = reader.GetOrdinal("fSTATE");
            fOpOrdinal = reader.GetOrdinal("fOP");
            fCommentOrdinal = reader.GetOrdinal("fCOMMENT");
            fCompNameOrdinal = reader.GetOrdinal("fCOMPNAME");
        }

        protected override void ProcessDataReaderRow(SqlDataReader reader)
        {
            DocumentLogRow dataRow = new DocumentLogRow();
            dataRow.Date = reader.GetDateTime(fDateOrdinal);
            dataRow.UserID = reader.GetInt16(fUserIDOrdinal);
            // The state is kept both as its raw byte and as the text from DocumentStates.Decode.
            dataRow.State = reader.GetByte(fStateOrdinal);
            dataRow.StateName = DocumentStates.Decode(dataRow.State);
            // The operation byte is cast to DocumentLogOp without a range check before decoding.
            dataRow.Op = (DocumentLogOp)reader.GetByte(fOpOrdinal);
            dataRow.OpName = DocumentUtils.DecodeDocLog(dataRow.Op);
            dataRow.Comment = reader.GetString(fCommentOrdinal);
            dataRow.CompName = reader.GetString(fCompNameOrdinal);

            //User could be deleted, but still we need to get the name.
            QuataVik.Core.Directories.UsersRow u = BOS.CacheBase().Users[dataRow.UserID];
            // A user missing from the cache yields an empty name.
            dataRow.UserName = u == null ? "" : u.Name;

            AddRow(dataRow);
        }


    }

    public class DocumentLogRow
    {
        public DateTime Date { get; set; }
        public short UserID { get; set; }
        public string UserName { get; set; }
        public byte State { get; set; }
        public string StateName { get; set; }
        public DocumentLogOp Op { get; set; }
        public string OpName { get; set; }
        public string Comment { get; set; }
        public string CompName { get; set; }

        /// <summary>
        /// String fields start empty, so a row holds no null text unless a caller sets it later.
        /// </summary>
        public DocumentLogRow()
        {
            UserName = "";
            StateName = "";
            OpName = "";
            Comment = "";
            CompName = "";
        }
    }

}
