/*
 * Supplies small lookup lists (code and caption pairs, user names, attachments, currencies) on top
 * of DataProviderBase, filling rows from memory instead of a query. Concrete providers override
 * FillData and push rows through AddRow. The rows come from a list given to the constructor, from
 * fixed resource captions, from enum values, from view metadata or from the b2b client. The
 * abstract bases differ only in the row type and in which two row properties AfterFillRows copies
 * from Rows into mKeyValuesDict as key and text. AvailableUsersDataProvider and the abstract pair
 * bases return false for IsSSQLBased and true for EnableKeyValuesDictionary.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;

namespace QuataVik.Core.DirectoriesInner
{
	/// <summary>
	/// Serves Name/Caption rows from a caller-supplied list and exposes them as a Name-to-Caption
	/// dictionary.
	/// </summary>
	public class AvailableUsersDataProvider : DataProviderBase<AvailableUsersDataProvider.DataRow, BusinessObjectsServerBase>
	{
		public class DataRow
		{
			public string Name { get; set; }
			public string Caption { get; set; }
		}

		/// <summary>
		/// Held by reference, not copied, so changes the caller makes to the list before a fill
		/// show up in the rows; a null list makes the foreach in FillData throw.
		/// </summary>
		private List<DataRow> CachedList;

		public AvailableUsersDataProvider(BusinessObjectsServerBase BOS, List<DataRow> source) : base(BOS)
		{
			CachedList = source;
		}

		/// <summary>
		/// Adds each cached row object itself, in list order; callback and TS are not used.
		/// </summary>
		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			foreach (DataRow r in CachedList) {
				AddRow(r);
			}
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		/// <summary>
		/// Builds a new dictionary on every call, so keys from an earlier fill do not survive;
		/// Dictionary.Add throws ArgumentException when two rows share a Name and
		/// ArgumentNullException on a null Name.
		/// </summary>
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (DataRow R in Rows) {
				mKeyValuesDict.Add(R.Name, R.Caption);
			}
		}
	}

	/// <summary>
	/// This and the following abstract bases share one shape: the generic argument picks the row
	/// class and AfterFillRows maps one column to the key and another to the text, here fCode to
	/// fComment, leaving only FillData to derived classes; a duplicate key makes Add throw.
	/// </summary>
	public abstract class PrintTemplatesDataProvider : DataProviderBase<PrintTemplatesTypesRow, BusinessObjectsServerBase>
	{
		public PrintTemplatesDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (PrintTemplatesTypesRow R in Rows) {
				mKeyValuesDict.Add(R.fCode, R.fComment);
			}
		}
	}

	public abstract class CodeCaptionPairsDataProvider : DataProviderBase<CodeCaptionPairsRow, BusinessObjectsServerBase>
	{
		public CodeCaptionPairsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (CodeCaptionPairsRow R in Rows) {
				mKeyValuesDict.Add(R.Code, R.Caption);
			}
		}
	}

	public abstract class fCodefCaptionPairsDataProvider : DataProviderBase<fCodefCaptionPairsRow, BusinessObjectsServerBase>
	{
		public fCodefCaptionPairsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (fCodefCaptionPairsRow R in Rows) {
				mKeyValuesDict.Add(R.fCode, R.fCaption);
			}
		}
	}

	public abstract class fCodefCommentPairsDataProvider : DataProviderBase<fCodefCommentPairsRow, BusinessObjectsServerBase>
	{
		public fCodefCommentPairsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (fCodefCommentPairsRow R in Rows) {
				mKeyValuesDict.Add(R.fCode, R.fComment);
			}
		}
	}

	public abstract class fTypefCommentPairsDataProvider : DataProviderBase<fTypefCommentPairsRow, BusinessObjectsServerBase>
	{
		public fTypefCommentPairsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (fTypefCommentPairsRow R in Rows) {
				mKeyValuesDict.Add(R.fType, R.fComment);
			}
		}
	}

	public abstract class fTypefCaptionPairsDataProvider : DataProviderBase<fTypefCaptionPairsRow, BusinessObjectsServerBase>
	{
		public fTypefCaptionPairsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (fTypefCaptionPairsRow R in Rows) {
				mKeyValuesDict.Add(R.fType, R.fCaption);
			}
		}
	}

	public abstract class CodefCodeCaptionDataProvider : DataProviderBase<CodefCodeCaptionRow, BusinessObjectsServerBase>
	{
		public CodefCodeCaptionDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			// Keys on Code; the row's fCode column does not reach the dictionary.
			foreach (CodefCodeCaptionRow R in Rows) {
				mKeyValuesDict.Add(R.Code, R.Caption);
			}
		}
	}

	public abstract class fCodefExportFormPairsDataProvider : DataProviderBase<fCodefExportFormPairsRow, BusinessObjectsServerBase>
	{
		public fCodefExportFormPairsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (fCodefExportFormPairsRow R in Rows) {
				mKeyValuesDict.Add(R.fCode, R.fExportForm);
			}
		}
	}

	/// <summary>
	/// Lists the view groups from BOS.MetaDataInfo.DataViewGroups, with the dictionary key as Code
	/// and the group metadata Caption as Caption, in that dictionary's enumeration order; the
	/// constructor is internal, so only this assembly can create it.
	/// </summary>
	public class DataViewGroupsDataProvider : CodeCaptionPairsDataProvider
	{
		internal DataViewGroupsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			foreach (KeyValuePair<string, QuataVik.Core.MetaData.MetaDataInfo.ViewMetaData> d in BOS.MetaDataInfo.DataViewGroups) {
				CodeCaptionPairsRow r = new CodeCaptionPairsRow {
					Code = d.Key,
					Caption = d.Value.Caption
				};
				AddRow(r);
			}
		}
	}

	public class PrintPreviewModeDataProvider : CodeCaptionPairsDataProvider
	{
		public PrintPreviewModeDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		/// <summary>
		/// Two fixed rows, "1" and "2", whose captions are read from Resources on each fill.
		/// </summary>
		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			CodeCaptionPairsRow r = new CodeCaptionPairsRow();
			r.Code = "1";
			r.Caption = Resources.CurrentRowMode;
			AddRow(r);
			r = new CodeCaptionPairsRow();
			r.Code = "2";
			r.Caption = Resources.SelectedRowsMode;
			AddRow(r);
		}
	}

	public class SexDataProvider : CodeCaptionPairsDataProvider
	{
		public SexDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			CodeCaptionPairsRow r = new CodeCaptionPairsRow();
			r.Code = "1";
			r.Caption = Resources.SexMale;
			AddRow(r);
			r = new CodeCaptionPairsRow();
			r.Code = "2";
			r.Caption = Resources.SexFemale;
			AddRow(r);
		}

		/// <summary>
		/// Single-code counterpart of FillData: "1" and "2" give the same captions as the rows, any
		/// other value, null included, gives an empty string.
		/// </summary>
		public static string DecodeSexByCode(string sex) {

			switch (sex) {
				case "1":
					return Resources.SexMale;
				case "2":
					return Resources.SexFemale;
				default:
					return "";
			}

		}
	}

	public class SpheresDataProvider : CodeCaptionPairsDataProvider
	{
		public SpheresDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			CodeCaptionPairsRow r = new CodeCaptionPairsRow();
			r.Code = "1";
			r.Caption = Resources.HouseholdAndGrocery;
			AddRow(r);
			r = new CodeCaptionPairsRow();
			r.Code = "2";
			r.Caption = Resources.PharmacyProducts;
			AddRow(r);
		}
	}

	public class ServersDataProvider : CodeCaptionPairsDataProvider
	{
		List<string> sourceList;
		public ServersDataProvider(BusinessObjectsServerBase BOS, List<string> source) : base(BOS)
		{
			sourceList = source;
		}

		/// <summary>
		/// Each string serves as both Code and Caption, so a string repeated in the source makes
		/// AfterFillRows throw on Add.
		/// </summary>
		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			foreach (string s in sourceList) {
				AddRow(new CodeCaptionPairsRow() { Code = s, Caption = s });
			}
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}
	}

	/// <summary>
	/// Offers the b2b document types as rows, narrowed by system type and by direction.
	/// </summary>
	public class b2bDocumentsTypesDataProvider : CodeCaptionPairsDataProvider
	{
		bool IsOutgoing;
		public b2bDocumentsTypesDataProvider(BusinessObjectsServerBase BOS, bool isOutgoing) : base(BOS)
		{
			IsOutgoing = isOutgoing;
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			// Walks every DocumentType value in Enum.GetValues order and skips Undefined.
			foreach (QuataVik.b2b.DocumentType d in Enum.GetValues(typeof(QuataVik.b2b.DocumentType))) {
				CodeCaptionPairsRow r = new CodeCaptionPairsRow();
				if (d != QuataVik.b2b.DocumentType.Undefined) {
					// The code is the numeric enum value with a "0" in front, passed through
					// RightAlign(2); value 5 gives "05" before RightAlign.
					r.Code = ("0" + Convert.ToString(Convert.ToInt16(d))).RightAlign(2);
					r.Caption = QuataVik.Core.b2bClient.b2bDocumentsDataProviderBase.GetDocTypeName(d);
					// Under SalesManagement only three types can appear: ConsumptionInvoice in
					// both directions, MovementSheet only when outgoing and ReceiptNote only when
					// incoming; any other system type gets every defined type.
					if (SettingsHelper.SystemType == SystemTypes.SalesManagement) {
						if (d == QuataVik.b2b.DocumentType.ConsumptionInvoice ||
							((IsOutgoing && d == QuataVik.b2b.DocumentType.MovementSheet) || (!IsOutgoing && d == QuataVik.b2b.DocumentType.ReceiptNote))) {
							AddRow(r);
						}
					} else {
						AddRow(r);
					}
				}
			}
		}
	}

	public class b2bDocumentsStatesDataProvider : CodeCaptionPairsDataProvider
	{
		bool IsOutgoing;
		public b2bDocumentsStatesDataProvider(BusinessObjectsServerBase BOS, bool isOutgoing) : base(BOS)
		{
			IsOutgoing = isOutgoing;
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			foreach (QuataVik.b2b.DocumentState d in Enum.GetValues(typeof(QuataVik.b2b.DocumentState))) {
				CodeCaptionPairsRow r = new CodeCaptionPairsRow();
				if (d != QuataVik.b2b.DocumentState.Undefined) {
					// Incoming lists drop Sent and Proposed; outgoing lists keep every defined
					// state.
					if (IsOutgoing || (d != QuataVik.b2b.DocumentState.Sent && d != QuataVik.b2b.DocumentState.Proposed)) {
						// The code comes from Decodeb2bDocState's mapping, while the caption
						// lookup gets the raw enum value and the direction, so code and caption
						// are derived from different values.
						r.Code = Convert.ToString((short)BOS.CSBase().Decodeb2bDocState(d));
						r.Caption = QuataVik.Core.b2bClient.b2bDocumentsDataProviderBase.GetDocStateName((short)d, IsOutgoing);
						AddRow(r);
					}
				}
			}
		}
	}

	/// <summary>
	/// Turns a list of b2b attachments into rows of Id, Description and FileName; a null list gives
	/// no rows.
	/// </summary>
	public class b2bAttachmentsDataProvider : DataProviderBase<b2bAttachmentsRow, BusinessObjectsServerBase>
	{
		private List<QuataVik.b2b.Attachment> mAttachmentsList;

		public b2bAttachmentsDataProvider(BusinessObjectsServerBase bos, List<QuataVik.b2b.Attachment> AttachmentsList) : base(bos)
		{
			mAttachmentsList = AttachmentsList;
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			b2bAttachmentsRow r = null;
			if (mAttachmentsList != null) {
				foreach (QuataVik.b2b.Attachment att in mAttachmentsList) {
					r = new b2bAttachmentsRow() { ID = att.Id, Description = att.Description, FileName = att.FileName };
					AddRow(r);
				}
			}
		}
	}

	public class b2bAvailableCurrenciesDataProvider : DataProviderBase<QuataVik.Core.Directories.CurrencyRow, BusinessObjectsServerBase>
	{
		
		QuataVik.b2b.b2bClient myb2bClient;
		QuataVik.b2b.CountryEnum myCountry;

		public b2bAvailableCurrenciesDataProvider(BusinessObjectsServerBase bos, QuataVik.b2b.b2bClient b2bClient,
			QuataVik.b2b.CountryEnum Country) : base(bos)
		{
			myb2bClient = b2bClient;
			myCountry = Country;
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}

		/// <summary>
		/// Returns false whatever cached timestamp is passed.
		/// </summary>
		public override bool ReloadRequired(byte[] CachedTS)
		{
			return false;
		}

		/// <summary>
		/// Keeps only the currencies from the local Currencies cache whose Curr matches a code the
		/// b2b client returns for myCountry; rows follow the cache order.
		/// </summary>
		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			List<QuataVik.b2b.CodeNamePair> curr;
			try {
				curr = new List<QuataVik.b2b.CodeNamePair>(myb2bClient.GetCurrencies(myCountry));
			} catch (Exception ex) {
				// Rethrows as a plain Exception that carries only the message, so the original
				// exception type and stack trace are not passed on.
				throw new Exception(ex.Message);
			}
			// Nested loop: a cached row is added once per matching pair, so a code repeated in the
			// remote list adds the same row again.
			foreach (QuataVik.Core.Directories.CurrencyRow r in BOS.CacheBase().Currencies().GetList(false, "")) {
				foreach (QuataVik.b2b.CodeNamePair p in curr) {
					if (p.Code == r.Curr) {
						AddRow(r);
					}
				}
			}
		}
	}

	public class DynamicColumnsProvider : CodeCaptionPairsDataProvider
	{
		Dictionary<string, string> dct;
		/// <summary>
		/// Passes null as BOS to the base, so this provider works only from the dictionary it is
		/// given.
		/// </summary>
		public DynamicColumnsProvider(Dictionary<string, string> ColumnsList) : base(null)
		{
			dct = ColumnsList;
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			CodeCaptionPairsRow item = new CodeCaptionPairsRow();
			// Rows follow the dictionary's enumeration order; its keys are already unique and
			// non-null, so the Add in AfterFillRows cannot fail on them.
			foreach (KeyValuePair<string, string> kvp in dct) {
				item = new CodeCaptionPairsRow() { Code = kvp.Key, Caption = kvp.Value };
				AddRow(item);
			}
		}
	}

	public class CaptionsDataProvider : CodeCaptionPairsDataProvider
	{
		public CaptionsDataProvider(BusinessObjectsServerBase bos) : base(bos)
		{
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			AddRow(new CodeCaptionPairsRow() { Code = "1", Caption = Resources.Name });
			AddRow(new CodeCaptionPairsRow() { Code = "2", Caption = Resources.FullCaption });
		}
	}

	public class ClassifiersDataProvider : CodeCaptionPairsDataProvider
	{
		public ClassifiersDataProvider(BusinessObjectsServerBase bos) : base(bos)
		{
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			CodeCaptionPairsRow item = new CodeCaptionPairsRow();
			// The code is the enum value cast to byte and written as a decimal string.
			item.Code = ((byte)CommonConstants.Classifiers.CNFEA).ToString();
			item.Caption = Resources.CNFEA;
			AddRow(item);

			item = new CodeCaptionPairsRow();
			item.Code = ((byte)CommonConstants.Classifiers.CPA).ToString();
			item.Caption = Resources.CPA;
			AddRow(item);
		}
	}
}
