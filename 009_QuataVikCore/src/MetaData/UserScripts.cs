/*
 * Lists USERSCRIPTS rows holding name, caption and timestamp through the base updatable provider.
 * It reads either all rows ordered by name or a single row by name, and deletes a row with a
 * timestamp check. UserScriptDefinitionRow is the row type, matched by Name.
 */
#region Usings

using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;

#endregion

namespace QuataVik.Core.MetaData
{
	#region UserScriptsDefinitionsDataProvider
	public class UserScriptsDefinitionsDataProvider : UpdatableDataProviderBase<UserScriptDefinitionRow, BusinessObjectsServerBase>
	{
		private int fNAMEOrdinal;
		private int fCAPTIONOrdinal;
		private int fTSOrdinal;

		public UserScriptsDefinitionsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public string Caption { get; set; }

		protected override SqlCommand MakeSQLCommand()
		{
			return InnerMakeUpdatedSQLCommand();
		}

		protected override SqlCommand MakeUpdatedSQLCommand(object Key)
		{
			return InnerMakeUpdatedSQLCommand(Key);
		}

		/// <summary>
		/// With no key every row is returned ordered by fNAME; with a key only that name is
		/// selected. Names here are up to 32 characters.
		/// </summary>
		private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null)
		{
			SqlCommand Command = new SqlCommand();
			Command.Connection = BOS.Connection();
			Command.CommandText = "SELECT fNAME, fCAPTION, fTS FROM USERSCRIPTS ";
			if (Key == null)
			{
				Command.CommandText +=
					" ORDER BY fNAME ";
			}
			else
			{
				Command.CommandText += " WHERE fNAME = @Name ";
				Command.Parameters.Add("@Name", SqlDbType.NVarChar, 32).Value = (string)Key;
			}
			return Command;
		}

		protected override void BeforeFillRows(SqlDataReader reader)
		{
			fNAMEOrdinal = reader.GetOrdinal("fNAME");
			fCAPTIONOrdinal = reader.GetOrdinal("fCAPTION");
			fTSOrdinal = reader.GetOrdinal("fTS");
		}

		/// <summary>
		/// GetString throws on NULL, so fNAME and fCAPTION must be non-null; exactly 8 timestamp
		/// bytes are copied into the row.
		/// </summary>
		protected override void ProcessDataReaderRow(SqlDataReader reader)
		{
			UserScriptDefinitionRow Row = new UserScriptDefinitionRow
			{
				Name = reader.GetString(fNAMEOrdinal),
				Caption = reader.GetString(fCAPTIONOrdinal)
			};
			reader.GetBytes(fTSOrdinal, 0, Row.TS, 0, 8);

			AddRow(Row);
		}

		public void Delete(string Name, byte[] TS)
		{
			using (SqlCommand Command = new SqlCommand())
			{
				Command.Connection = this.BOS.Connection();
				Command.CommandType = CommandType.StoredProcedure;
				Command.CommandText = "asp_deleteUserScript";

				Command.Parameters.Add("@Name", SqlDbType.NVarChar, 32).Value = Name;
				Command.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;

				Command.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;

				Command.ExecuteNonQuery();
				if (Convert.ToInt32(Command.Parameters["@RowCount"].Value) == 0)
					throw new ASException(Resources.RowChangedWhenDeleted);
			}
		}
	}
	#endregion

	#region UserScriptDefinitionRow
	public class UserScriptDefinitionRow : IMatchedUpdateKey
	{
		public string Name { get; set; }  // PK
		public string Caption { get; set; }

		/// <summary>
		/// Allocated with 8 bytes so the reader can copy the timestamp into it.
		/// </summary>
		public byte[] TS = new byte[8];

		public UserScriptDefinitionRow()
		{
			Name = "";
			Caption = "";
		}

		public bool Matched(object key)
		{
			// The key is cast to string and compared with Name using ordinal equality.
			return (string)key == Name;
		}
	}
	#endregion
}
