/*
 * Reads the AWP table into AWPDefinitionRow objects and deletes one AWP row under a timestamp
 * check. Both command overrides share one SELECT builder: without a key it returns every row
 * sorted by fNAME, and with a key it returns the single row whose fNAME matches. BeforeFillRows
 * caches column ordinals that ProcessDataReaderRow then reads, so it must run on a reader before
 * that reader's rows are processed. AfterFillRows fills each row's Caption from string resources
 * once the rows are added.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace QuataVik.Core.MetaData
{
	public class AWPDefinitionsDataProvider : UpdatableDataProviderBase<AWPDefinitionRow, BusinessObjectsServerBase>
	{
		public string Caption { get; set; }

        /// <summary>
        /// Ordinals are looked up once per reader by BeforeFillRows and are valid only for that
        /// reader's column layout.
        /// </summary>
        private int fNAMEOrdinal;
		private int fCAPTIONIDOrdinal;
		private int fSYSTEMOrdinal;
		private int fTSOrdinal;

		Dictionary<string, string> DataProviders;

		public AWPDefinitionsDataProvider(BusinessObjectsServerBase BOS)
			: base(BOS)
		{
			DataProviders = BOS.MetaDataInfo.DataProviders;
		}

		protected override SqlCommand MakeSQLCommand()
		{
			return InnerMakeUpdatedSQLCommand();
		}

		protected override SqlCommand MakeUpdatedSQLCommand(object Key)
		{
			return InnerMakeUpdatedSQLCommand(Key);
		}

		/// <summary>
		/// Key must be a string, because the cast throws InvalidCastException for any other type;
		/// the parameter is declared NVarChar(20).
		/// </summary>
		private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null)
		{
			SqlCommand cmd = new SqlCommand();

			cmd.Connection = BOS.Connection();

			cmd.CommandText = "SELECT fNAME, fCAPTIONID, fSYSTEM, fTS FROM AWP ";
			if (Key == null)
				cmd.CommandText += " ORDER BY fNAME ";
			else
			{
				cmd.CommandText += " WHERE fNAME = @Name ";

				cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = (string)Key;
			}

			return cmd;
		}

		protected override void BeforeFillRows(SqlDataReader reader)
        {
            fNAMEOrdinal = reader.GetOrdinal("fNAME");
			fCAPTIONIDOrdinal = reader.GetOrdinal("fCAPTIONID");
			fSYSTEMOrdinal = reader.GetOrdinal("fSYSTEM");

			fTSOrdinal = reader.GetOrdinal("fTS");
		}

		protected override void ProcessDataReaderRow(SqlDataReader reader)
		{
			AWPDefinitionRow row = new AWPDefinitionRow();

			row.Name = reader.GetString(fNAMEOrdinal);
			row.CaptionId = reader.GetString(fCAPTIONIDOrdinal);
			row.System = reader.GetBoolean(fSYSTEMOrdinal);
			// GetBytes copies 8 bytes of fTS into the existing row.TS buffer, so that array must
			// already hold at least 8 bytes; this is the value Delete takes as TS.
			reader.GetBytes(fTSOrdinal, 0, row.TS, 0, 8);

			AddRow(row);
		}

		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			// The base step runs first, then one Environment resolves CaptionId to Caption for
			// every loaded row.
			base.AfterFillRows(callback);

			Environment env = BOS.CreateEnvironment();

			foreach (AWPDefinitionRow row in Rows)
				row.Caption = env.GetStringResource(row.CaptionId);
		}

		public void Delete(string Name, byte[] TS)
		{
			using (SqlCommand cmd = new SqlCommand())
			{
				cmd.Connection = BOS.Connection();
				cmd.CommandType = CommandType.StoredProcedure;
				cmd.CommandText = "asp_deleteAWP";

				cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
				cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
				cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;

				cmd.ExecuteNonQuery();

				// A zero @RowCount means nothing matched both the name and the timestamp; it is
				// reported as RowChangedWhenDeleted instead of passing silently.
				if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
					throw new ASException(Resources.RowChangedWhenDeleted);
			}
		}
	}
}
