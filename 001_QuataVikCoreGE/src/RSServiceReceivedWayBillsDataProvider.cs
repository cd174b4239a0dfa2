/*
 * Lists waybills received as buyer through eWayBillsClient and flags those already imported
 * locally; FillData drops deleted waybills and internal shipments. The constructor loads shipping
 * type captions from ShippingTypesDataProvider once, keyed by integer code. FillData and
 * FillUpdatedRows use them to set TypeCaption. FillUpdatedRows reloads a single waybill by id.
 * AfterFillRows checks every row in Rows against local income and return-to-supplier records.
 */
using System;
using System.Collections.Generic;
using QuataVik.Core.DirectoriesInner;
using QuataVik.Core.GE.Common;
using QuataVik.Core.GE.DirectoriesInner;
using QuataVik.Core.GE.eWayBills;

namespace QuataVik.Core.GE
{
	public class RSServiceReceivedWayBillsDataProvider : UpdatableDataProviderBase<BuyerWayBillsResponseRow, BusinessObjectsServerBase>
	{
		private RSIdentityCallback IdentityCallback;
		public BuyerWayBillsRequest Request { get; set; }

		/// <summary>
		/// Maps shipping type code to caption; a duplicate code from ShippingTypesDataProvider
		/// makes the constructor throw on Add.
		/// </summary>
		private Dictionary<int, string> mShippingTypesDictionary;

		public RSServiceReceivedWayBillsDataProvider(BusinessObjectsServerBase BOS, RSIdentityCallback IdentityCallback)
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
			List<BuyerWayBillsResponseRow> result = null;
			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Big, this.IdentityCallback))
			{
				result = client.GetBuyerWayBills(Request);
			}
			if (result != null)
			{
				foreach (BuyerWayBillsResponseRow row in result)
				{
					// Deleted waybills and internal shipments are skipped before any captions are
					// set.
					if ((row.Status !=  GEConst.RCGEWayBillsStatuses.Deleted)
					&& (row.Type != (int)GEConst.ShippingTypes.InternalShipping))
					{
						row.StatusCaption = GECommon.DecodeRSGEWayBillStatus(row.Status);
						string TypeCaption;
						// An unknown type code leaves TypeCaption null rather than failing.
						mShippingTypesDictionary.TryGetValue(row.Type, out TypeCaption);
						row.TypeCaption = TypeCaption;
						AddRow(row);
					}
				}
			}
		}

		/// <summary>
		/// The key must be a boxed int; the reloaded waybill is converted to a buyer row and added
		/// only if it is not deleted and its Id equals the key.
		/// </summary>
		protected override void FillUpdatedRows(object key)
		{
			int WayBillID = (int)key;
			WayBill result = null;
			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Medium, this.IdentityCallback))
			{
				result = client.LoadWayBillByID(WayBillID);
			}
			if (result != null)
			{
				BuyerWayBillsResponseRow row = result.ConvertToBuyerResponseRow();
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
			foreach (BuyerWayBillsResponseRow row in Rows)
			{
				// A row counts as imported when an income or a return-to-supplier record carries
				// its WayBillID; the second lookup runs only when the first returns false.
				row.IsImportedToOurSystemFromRS = GECommon.BOSExtension().ExistsMTIncomeByWayBillID(row.WayBillID)
					|| GECommon.BOSExtension().ExistsMTRetToSupByWayBillID(row.WayBillID);
			}
		}
	}
}
