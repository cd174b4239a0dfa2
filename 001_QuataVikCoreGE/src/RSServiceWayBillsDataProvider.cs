/*
 * Lists waybills through eWayBillsClient for the creation period from CreateDateStart to
 * CreateDateEnd. The period is split into three-day requests, deleted waybills are skipped, and
 * rows already imported locally are flagged. The constructor fills a shipping type caption
 * dictionary once, and both FillData and FillUpdatedRows use it to set TypeCaption.
 * FillUpdatedRows reloads a single waybill by id. AfterFillRows checks each row in Rows by
 * WayBillID together with its shipping type.
 */
using System;
using System.Collections.Generic;
using QuataVik.Core.DirectoriesInner;
using QuataVik.Core.GE.Common;
using QuataVik.Core.GE.DirectoriesInner;
using QuataVik.Core.GE.eWayBills;

namespace QuataVik.Core.GE
{
	public class RSServiceWayBillsDataProvider : UpdatableDataProviderBase<WayBillsResponseRow, BusinessObjectsServerBase>
	{
		private RSIdentityCallback IdentityCallback;
		/// <summary>
		/// Both must be set before a fill; the span between them decides how many requests are
		/// sent.
		/// </summary>
		public DateTime CreateDateStart { get; set; }
		public DateTime CreateDateEnd { get; set; }

		private Dictionary<int, string> mShippingTypesDictionary;

		public RSServiceWayBillsDataProvider(BusinessObjectsServerBase BOS, RSIdentityCallback IdentityCallback)
			: base(BOS)
		{
			this.IdentityCallback = IdentityCallback;
			mShippingTypesDictionary = new Dictionary<int, string>();
			ShippingTypesDataProvider ShippingDataProvider = new ShippingTypesDataProvider(BOS, true, false);
			foreach (CodeCaptionPairsRow row in ShippingDataProvider.Execute())
			{
				mShippingTypesDictionary.Add(Convert.ToInt32(row.Code), row.Caption);
			}
		}

		public override bool IsSSQLBased
		{
			get
			{
				return false;
			}
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			List<WayBillsResponseRow> result = new List<WayBillsResponseRow>();
			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Big, this.IdentityCallback))
			{
				// One request object is reused, and only its two dates change between calls.
				QuataVik.Core.GE.eWayBills.WayBillsRequest request = new QuataVik.Core.GE.eWayBills.WayBillsRequest();
				// With a seven-day span the requests cover day offsets 0–3, 3–6 and 6 to the end
				// date. A span under one day is sent as a single request.
				double Days = (this.CreateDateEnd - this.CreateDateStart).TotalDays;
				int WindowDays = 3;
				// When the end equals or precedes the start, Days is zero or negative, no request
				// is sent and no rows are added.
				for (int i = 0; i < Days; i = i + WindowDays)
				{
					request.CreateDateStart = CreateDateStart.AddDays(i);
					// The last window always ends exactly at CreateDateEnd; e.g. a 4.5-day span
					// gives windows 0–3 and 3–4.5, after which i becomes 6 and the loop stops.
					if (i + WindowDays >= Days)
						request.CreateDateEnd = this.CreateDateEnd;
					else
						request.CreateDateEnd = CreateDateStart.AddDays(i + WindowDays);
					// Window results are appended in request order, so rows come out grouped by
					// window.
					result.AddRange(client.GetWaybills(request));
				}
			}
			if (result != null)
			{
				foreach (WayBillsResponseRow row in result)
				{
					// Only deleted waybills are dropped here, internal shipments stay in, and an
					// unknown type leaves TypeCaption null.
					if ((row.Status != GEConst.RCGEWayBillsStatuses.Deleted))
					{
						row.StatusCaption = GECommon.DecodeRSGEWayBillStatus(row.Status);
						string TypeCaption;
						mShippingTypesDictionary.TryGetValue(row.Type, out TypeCaption);
						row.TypeCaption = TypeCaption;
						AddRow(row);
					}
				}
			}
		}

		protected override void FillUpdatedRows(object key)
		{
			// The key must be a boxed int; the reloaded waybill is added only if it is not deleted
			// and its converted Id equals the key.
			int WayBillID = (int)key;
			WayBill result = null;
			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Medium, this.IdentityCallback))
			{
				result = client.LoadWayBillByID(WayBillID);
			}
			if (result != null)
			{
				WayBillsResponseRow row = result.ConvertToResponseRow();
				if (row.Status != GEConst.RCGEWayBillsStatuses.Deleted
					&& row.Id == WayBillID)
				{
					row.StatusCaption = GECommon.DecodeRSGEWayBillStatus(row.Status);
					string TypeCaption;
					mShippingTypesDictionary.TryGetValue(row.Type, out TypeCaption);
					row.TypeCaption = TypeCaption;
					AddRow(row);
				}
			}
		}

		public override bool ReloadRequired(byte[] CachedTS)
		{
			return true;
		}

		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			foreach (WayBillsResponseRow row in Rows)
			{
				// The row type is narrowed with Convert.ToInt16, which throws OverflowException
				// outside the Int16 range, then cast to ShippingTypes and passed with WayBillID in
				// one lookup per row.
				row.IsImportedToOurSystemFromRS = GECommon.BOSExtension().ExistsInvoiceOrMoveByWayBillID(row.WayBillID, (GEConst.ShippingTypes)Convert.ToInt16(row.Type));
			}
		}
	}
}
