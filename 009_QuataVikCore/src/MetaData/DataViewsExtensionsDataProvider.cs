/*
 * Loads every stored data view definition as an editable row list and runs the single-row database
 * actions on it: delete, enable or disable, and mark as default. One query builder serves both the
 * full read and the refresh of a single row, chosen by whether a key is passed. After reading,
 * each row gets its caption from string resources and its group caption and drop-down flag from
 * the group metadata captured in the constructor. Delete and ChangeEnabled pass the row's
 * timestamp and fail when the stored procedure reports that no row was affected.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using QuataVik.Core.MetaData;

namespace QuataVik.Core.MetaData
{
	public class DataViewsExtensionsDataProvider : UpdatableDataProviderBase<DataViewExtensionRow, BusinessObjectsServerBase>
	{
		private Int32 fNAMEOrdinal;
		private Int32 fCAPTIONIDOrdinal;
		private Int32 fGROUPOrdinal;
		private Int32 fSYSTEMOrdinal;
		private Int32 fENABLEDOrdinal;
		private Int32 fDEFAULTOrdinal;
		private Int32 fTSOrdinal;

		/// <summary>
		/// Group metadata taken once from BOS in the constructor and used after each read to fill
		/// GroupName and DropDown.
		/// </summary>
		private Dictionary<String, MetaDataInfo.ViewMetaData> Groups;
		/// <summary>
		/// Class constructor
		/// </summary>
		/// <param name="BOS">Business objects server</param>
		public DataViewsExtensionsDataProvider(BusinessObjectsServerBase BOS)
			: base(BOS)
		{
			this.Groups = BOS.MetaDataInfo.DataViewGroups;
		}

		/// <summary>
		/// Create an SQLCommand for reading data
		/// </summary>
		/// <returns>SqlCommand</returns>
		protected override SqlCommand MakeSQLCommand()
		{
			return InnerMakeUpdatedSQLCommand();
		}
		/// <summary>
		/// Create an SQLCommand to refresh the data based on the key value
		/// </summary>
		/// <param name="Key">The key value</param>
		/// <returns>SqlCommand</returns>
		protected override SqlCommand MakeUpdatedSQLCommand(Object Key)
		{
			return InnerMakeUpdatedSQLCommand(Key);
		}
		/// <summary>
		/// With no key the whole table is read, ordered by group and then name. With a key only the
		/// matching row is read.
		/// </summary>
		private SqlCommand InnerMakeUpdatedSQLCommand(Object Key = null)
		{
			SqlCommand SQLC = new SqlCommand()
			{
				Connection = BOS.Connection(),
				CommandText = "SELECT fNAME, fCAPTIONID, fGROUP, fSYSTEM, fENABLED, fDEFAULT, fTS FROM DATAVIEWDEF "
			};
			if (Key == null)
			{
				SQLC.CommandText += " ORDER BY fGROUP, fNAME ";
			}
			else
			{
				// The key must be a DataViewExtensionRow.RowKey, the same type that
				// DataViewExtensionRow.Matched casts to, or this cast throws.
				DataViewExtensionRow.RowKey Keys = (DataViewExtensionRow.RowKey)Key;
				SQLC.CommandText += " WHERE fNAME = @Name And fGROUP = @Group ";
				SQLC.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Keys.Name;
				SQLC.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = Keys.Group;
			}
			return SQLC;
		}
		/// <summary>
		/// Handles the data reading before
		/// </summary>
		/// <param name="reader">Data reading</param>
		protected override void BeforeFillRows(SqlDataReader reader)
		{
			fNAMEOrdinal = reader.GetOrdinal("fNAME");
			fCAPTIONIDOrdinal = reader.GetOrdinal("fCAPTIONID");
			fGROUPOrdinal = reader.GetOrdinal("fGROUP");
			fSYSTEMOrdinal = reader.GetOrdinal("fSYSTEM");
			fENABLEDOrdinal = reader.GetOrdinal("fENABLED");
			fDEFAULTOrdinal = reader.GetOrdinal("fDEFAULT");
			fTSOrdinal = reader.GetOrdinal("fTS");
		}
		/// <summary>
		/// Handling data reading row
		/// </summary>
		/// <param name="reader">Data reading row</param>
		protected override void ProcessDataReaderRow(SqlDataReader reader)
		{
			DataViewExtensionRow Row = new DataViewExtensionRow()
			{
				Name = reader.GetString(fNAMEOrdinal),
				CaptionId = reader.GetString(fCAPTIONIDOrdinal),
				Group = reader.GetString(fGROUPOrdinal),
				System = reader.GetBoolean(fSYSTEMOrdinal),
				Enabled = reader.GetBoolean(fENABLEDOrdinal),
				Default = reader.GetBoolean(fDEFAULTOrdinal)
			};
			// The fTS value is copied into the row's preallocated 8-byte TS array, which is later
			// passed back to Delete and ChangeEnabled.
			reader.GetBytes(fTSOrdinal, 0, Row.TS, 0, 8);
			this.AddRow(Row);
		}
		/// <summary>
		/// Processed after data-loading
		/// </summary>
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			// The base processing runs first, and then captions are filled in for every row held
			// in Rows.
			base.AfterFillRows(callback);
			Environment Environment = BOS.CreateEnvironment();
			foreach (var Row in this.Rows)
			{
				// Every caption is resolved again from CaptionId, so a value already in Caption is
				// replaced.
				Row.Caption = Environment.GetStringResource(Row.CaptionId);
				MetaDataInfo.ViewMetaData viewmeta;
				if (Groups.TryGetValue(Row.Group, out viewmeta))
				{
					Row.GroupName = viewmeta.Caption;
					Row.DropDown = viewmeta.DropDown;
				}
				else
				{
					// A group that is not in the metadata gets an empty group name, and DropDown
					// stays false.
					Row.GroupName = "";
				}
			}
		}

		/// <summary>
		/// Remove data
		/// </summary>
		/// <param name="Group">Group name</param>
		/// <param name="Name">Name</param>
		/// <param name="TS">Time Stamp</param>
		public void Delete(String Group, String Name, Byte[] TS)
		{
			// Deletion is guarded by the timestamp: the procedure receives TS and reports through
			// @RowCount how many rows it removed.
			using (SqlCommand SQLC = new SqlCommand())
			{
				SQLC.Connection = BOS.Connection();
				SQLC.CommandType = CommandType.StoredProcedure;
				SQLC.CommandText = "asp_deleteDATAVIEWDEF";
				SQLC.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
				SQLC.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = Group;
				SQLC.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
				SQLC.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
				SQLC.ExecuteNonQuery();
				// A count of zero means the row was changed or removed since it was read, so an
				// exception is raised rather than reporting success.
				if (Convert.ToInt32(SQLC.Parameters["@RowCount"].Value) == 0)
				{
					throw new ASException(Resources.RowChangedWhenDeleted);
				}
			}
		}

		/// <summary>
		/// Active state
		/// </summary>
		/// <param name="Group">Group name</param>
		/// <param name="Name">Name</param>
		/// <param name="TS">Time Stamp</param>
		/// <param name="value">State</param>
		public void ChangeEnabled(String Group, String Name, Byte[] TS, bool value)
		{
			// Uses the same timestamp guard as Delete, and a zero @RowCount raises an exception.
			using (SqlCommand SQLC = new SqlCommand())
			{
				SQLC.Connection = BOS.Connection();
				SQLC.CommandType = CommandType.StoredProcedure;
				SQLC.CommandText = "asp_ChangeEnabledDATAVIEWDEF";
				SQLC.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
				SQLC.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = Group;
				SQLC.Parameters.Add("@Enabled", SqlDbType.Bit).Value = value;
				SQLC.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
				SQLC.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
				SQLC.ExecuteNonQuery();
				if (Convert.ToInt32(SQLC.Parameters["@RowCount"].Value) == 0)
				{
					throw new ASException(Resources.RowChangedWhenEdited);
				}
			}
		}
		/// <summary>
		/// Default state
		/// </summary>
		/// <param name="Group">Group name</param>
		/// <param name="Name">Name</param>
		/// <param name="value">State</param>
		public void ChangeDefault(String Group, String Name, bool value)
		{
			// No timestamp or row count is passed here, so this call does not detect concurrent
			// changes and does not report a missing row.
			using (SqlCommand SQLC = new SqlCommand())
			{
				SQLC.Connection = BOS.Connection();
				SQLC.CommandType = CommandType.StoredProcedure;
				SQLC.CommandText = "asp_ChangeDefaultDATAVIEWDEF";
				SQLC.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
				SQLC.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = Group;
				SQLC.Parameters.Add("@Default", SqlDbType.Bit).Value = value;
				SQLC.ExecuteNonQuery();
			}
		}
	}
}
