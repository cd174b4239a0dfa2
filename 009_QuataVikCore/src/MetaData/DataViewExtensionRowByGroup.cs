/*
 * Lists the enabled data views of one group for selection, optionally led by a header row that
 * stands for the group itself. The constructor fixes the group, its display caption and an
 * optional settings handler before any read. MakeSQLCommand, BeforeFillRows, ProcessDataReaderRow
 * and AfterFillRows are overrides of the base provider, and the shared fields carry state between
 * them.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using QuataVik.Core.MetaData;

namespace QuataVik.Core.MetaData
{
	/// <summary>
	/// Table strings default data that contains the view name, caption
	/// </summary>
	public class DataViewExtensionByGroupRow
	{
		/// <summary>
		/// Name
		/// </summary>
		public string Name { get; set; }
		/// <summary>
		/// String resources identifiers title
		/// </summary>
		public string CaptionId { get; set; }
		/// <summary>
		/// Title
		/// </summary>
		public string Caption { get; set; }
	}
	/// <summary>
	/// Class data source data view, based on the view group
	/// </summary>
	public class DataViewsExtensionsByGroupDataProvider : DataProviderBase<DataViewExtensionByGroupRow, BusinessObjectsServerBase>
	{
		private Int32 fNAMEOrdinal;
		private Int32 fCAPTIONIDOrdinal;
		/// <summary>
		/// Group
		/// </summary>
		private String mGroup;
		/// <summary>
		/// Name
		/// </summary>
		private String mGroupName;
		/// <summary>
		/// When true, no group header row is added and mGroupName stays null.
		/// </summary>
		private Boolean mIsExceptHeaderGroup;

		private IDataViewSettingsHandler mDataViewSettingsHandler;
		public DataViewsExtensionsByGroupDataProvider(BusinessObjectsServerBase BOS, String Group, Boolean IsExceptHeaderGroup = false)
			: base(BOS)
		{
			mGroup = Group;
			mIsExceptHeaderGroup = IsExceptHeaderGroup;
			if (!mIsExceptHeaderGroup)
			{
				MetaDataInfo.ViewMetaData viewmeta;
				// A group missing from DataViewGroups falls back to its own identifier as the
				// caption.
				if (BOS.MetaDataInfo.DataViewGroups.TryGetValue(mGroup, out viewmeta)) { mGroupName = viewmeta.Caption; }
				else { mGroupName = mGroup; }
			}
			mDataViewSettingsHandler = BOS.MetaDataInfo.DataViewSettingsHandler(mGroup);
			// The handler is optional, and with none every enabled view is listed.
			if (mDataViewSettingsHandler != null) { mDataViewSettingsHandler.SetBOS(BOS); }
		}
		protected override SqlCommand MakeSQLCommand()
		{
			SqlCommand SQLC = new SqlCommand()
			{
				Connection = BOS.Connection(),
				CommandText = @" SELECT fNAME, fCAPTIONID " +
				@" FROM DATAVIEWDEF " +
				@" WHERE fGROUP = @Group" +
				@" and fENABLED = 1" +
				@" ORDER BY fNAME "
			};
			// Only rows of this group with fENABLED = 1 are read, sorted by name, so the header
			// row is followed by views in name order.
			SQLC.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = mGroup;
			return SQLC;
		}
		protected override void BeforeFillRows(SqlDataReader reader)
		{
			// Ordinals are looked up once per read so each row is fetched by position.
			fNAMEOrdinal = reader.GetOrdinal("fNAME");
			fCAPTIONIDOrdinal = reader.GetOrdinal("fCAPTIONID");
		}
		protected override void ProcessDataReaderRow(SqlDataReader reader)
		{
			DataViewExtensionByGroupRow Row = new DataViewExtensionByGroupRow();
			// The header row is inserted just before the first database row, so a group with no
			// enabled views yields no rows at all, not even the header. The header carries a
			// Caption but no CaptionId.
			if (!mIsExceptHeaderGroup && this.Rows.Count == 0)
			{
				Row.Name = mGroup;
				Row.Caption = mGroupName;
				this.AddRow(Row);
				Row = new DataViewExtensionByGroupRow();
			}
			Row.Name = reader.GetString(fNAMEOrdinal);
			Row.CaptionId = reader.GetString(fCAPTIONIDOrdinal);
			// The header is added before this check, so it stays even if the handler rejects the
			// first view.
			if (this.mDataViewSettingsHandler == null || this.mDataViewSettingsHandler.IsViewEnabled(Row.Name))
			{
				this.AddRow(Row);
			}
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			base.AfterFillRows(callback);
			Environment Environment = BOS.CreateEnvironment();
			foreach (var Row in this.Rows)
			{
				// Rows that already have a caption, such as the header row, keep it; the others
				// resolve theirs from the string resource named by CaptionId.
				if (String.IsNullOrWhiteSpace(Row.Caption))
				{
					Row.Caption = Environment.GetStringResource(Row.CaptionId);
				}
			}
		}
	}
}
