/*
 * Lists entries of the DBLOG table in the master database, optionally filtered by date range,
 * database name and user. MakeSQLCommand builds the query and BeforeFillRows caches the reader's
 * column ordinals. ProcessDataReaderRow turns each record into a DataRow through those cached
 * ordinals, so it depends on BeforeFillRows having run for the same reader.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using QuataVik.Core.Directories;

namespace QuataVik.Core.Reports
{
    public class DatabaseLogDataProvider : DataProviderBase<DatabaseLogDataProvider.DataRow, BusinessObjectsServerBase>
    {
        public string DBName { get; set; }
        /// <summary>
        /// -1 turns the user filter off. The default 0 does not, so unless changed the log is
        /// restricted to user id 0.
        /// </summary>
        public short UserId { get; set; }
        public DateTime? DateBegin { get; set; }
        public DateTime? DateEnd { get; set; }

        private int fDbNameOrdinal;
        private int fUserIdOrdinal;
        private int fMachineNameOrdinal;
        private int fDateTimeOrdinal;
        private int fProcessIdOrdinal;
        private int fKeyOrdinal;
        private int fDescriptionOrdinal;
        
        public DatabaseLogDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
        {
            UsingSeperateConnection = true;
        }

        protected override SqlCommand MakeSQLCommand()
        {
            // The connection comes from CreateSQLMasterDBConnection, not from BOS.Connection() as
            // in the other log providers here.
            SqlCommand cmd = BOS.ConnectionManager().CreateSQLMasterDBConnection().CreateCommand();
            // WHERE 1 = 1 lets each optional filter below be appended with a leading AND, whether
            // or not an earlier filter was added.
            cmd.CommandText = 
                " SELECT fDBNAME, fUSERID, fMACHINENAME, fDATETIME, fPROCESSID, fKEY, fDESCRIPTION " +
                " FROM DBLOG " +
                " WHERE 1 = 1 ";

            // Both bounds are inclusive and either may be omitted; with only DateBegin set, every
            // entry from that moment on is returned.
            if (DateBegin.HasValue)
            {
                cmd.CommandText += " AND fDATETIME >= @DateBegin ";
                cmd.Parameters.Add("@DateBegin", SqlDbType.DateTime).Value = DateBegin.Value;
            }

            if (DateEnd.HasValue)
            {
                cmd.CommandText += " AND fDATETIME <= @DateEnd ";
                cmd.Parameters.Add("@DateEnd", SqlDbType.DateTime).Value = DateEnd.Value;
            }

            // A null, empty or whitespace DBName means all databases.
            if (!string.IsNullOrWhiteSpace(DBName))
            {
                cmd.CommandText += " AND fDBNAME = @DbName ";
                cmd.Parameters.Add("@DbName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = DBName;
            }

            if (UserId != -1)
            {
                cmd.CommandText += " AND fUSERID = @UserId ";
                cmd.Parameters.Add("@UserId", SqlDbType.SmallInt).Value = UserId;
            }

            cmd.CommandText += " ORDER BY fDATETIME, fDBNAME, fUSERID ";
            return cmd;

        }

        protected override void BeforeFillRows(SqlDataReader reader)
        {
            fDbNameOrdinal = reader.GetOrdinal("fDBNAME");
            fUserIdOrdinal = reader.GetOrdinal("fUSERID");
            fMachineNameOrdinal = reader.GetOrdinal("fMACHINENAME");
            fDateTimeOrdinal = reader.GetOrdinal("fDATETIME");
            fProcessIdOrdinal = reader.GetOrdinal("fPROCESSID");
            fKeyOrdinal = reader.GetOrdinal("fKEY");
            fDescriptionOrdinal = reader.GetOrdinal("fDESCRIPTION");
        }

        /// <summary>
        /// None of these columns is wrapped in IsNull in the query, so a NULL in any of them makes
        /// its typed Get call throw.
        /// </summary>
        protected override void ProcessDataReaderRow(SqlDataReader reader)
        {
            DataRow dataRow = new DataRow();
            dataRow.DbName = reader.GetString(fDbNameOrdinal);
            dataRow.UserId = reader.GetInt16(fUserIdOrdinal);
            dataRow.MachineName = reader.GetString(fMachineNameOrdinal);
            dataRow.DateTime = reader.GetDateTime(fDateTimeOrdinal);
            // fPROCESSID is read as an int and stored as text.
            dataRow.ProcessId = reader.GetInt32(fProcessIdOrdinal).ToString();
            dataRow.Key = reader.GetString(fKeyOrdinal);
            dataRow.Description = reader.GetString(fDescriptionOrdinal);

            // A stored key of DEMO is shown as the localized resource text instead.
            if (dataRow.Key == "DEMO")
            {
                dataRow.Key = Resources.DemoVersion;
            }

            //User could be deleted, but still we need to get the name.
            UsersRow u = BOS.CacheBase().Users[dataRow.UserId];
            // A user missing from the cache gives an empty name instead of an error.
            dataRow.UserName = u == null ? "" : u.Name;
            AddRow(dataRow);
        }

        public class DataRow
        {
            public string DbName { get; set; }
            public short UserId { get; set; }
            public string UserName { get; set; }
            public string MachineName { get; set; }
            public DateTime DateTime { get; set; }
            public string ProcessId { get; set; }
            public string Key { get; set; }
            public string Description { get; set; }

            /// <summary>
            /// String fields start empty rather than null.
            /// </summary>
            public DataRow()
            {
                DbName = string.Empty;
                UserName = string.Empty;
                MachineName = string.Empty;
                Key = string.Empty;
                Description = string.Empty;
            }
        }

    }
}
