/*
 * Lists invoices from the eInvoicing service, either as buyer or as seller, chosen once in the
 * constructor, and marks which ones already exist locally. FillData fetches the list for Request
 * and sets each row's StatusCaption. FillUpdatedRows fetches the same list again and keeps only
 * the row with the given id. AfterFillRows then checks every row in Rows against local records.
 */
using QuataVik.Core.GE.Common;
using eInvoicing;
using System.Collections.Generic;

namespace QuataVik.Core.GE
{
	public class RSServiceInvoicesDataProvider : UpdatableDataProviderBase<InvoicesResponseRow, BusinessObjectsServerBase>
	{
		private RSIdentityCallback IdentityCallback;
		private bool BuyerInvoices;
		/// <summary>
		/// Must be set before a fill; it is passed unchanged to both the full fetch and the
		/// single-row refetch.
		/// </summary>
		public InvoicesRequest Request { get; set; }

		public RSServiceInvoicesDataProvider(BusinessObjectsServerBase BOS, RSIdentityCallback IdentityCallback, bool BuyerInvoices)
			: base(BOS)
		{
			this.IdentityCallback = IdentityCallback;
			this.BuyerInvoices = BuyerInvoices;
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
			List<InvoicesResponseRow> result = null;
			using (eInvoicingClient client = new eInvoicingClient(eWayBillsClientBufferSize.Big, this.IdentityCallback))
			{
				if (BuyerInvoices)
					result = client.GetBuyerInvoices(Request);
				else
					result = client.GetSellerInvoices(Request);
			}
			if (result != null)
			{
				foreach (InvoicesResponseRow row in result)
				{
					row.StatusCaption = GECommon.DecodeRSGEInvoiceStatus(row.Status);
					AddRow(row);
				}
			}
		}

		/// <summary>
		/// The key is cast straight to int, so any other boxed type throws InvalidCastException; a
		/// row is added only if it is still in the list returned for the current Request.
		/// </summary>
		protected override void FillUpdatedRows(object key)
		{
			int invoiceID = (int)key;
			List<InvoicesResponseRow> result = null;
			using (eInvoicingClient client = new eInvoicingClient(eWayBillsClientBufferSize.Big, this.IdentityCallback))
			{
				if (BuyerInvoices)
					result = client.GetBuyerInvoices(Request);
				else
					result = client.GetSellerInvoices(Request);
			}
			if (result != null)
			{
				foreach (InvoicesResponseRow row in result)
				{
					if (row.Id == invoiceID)
					{
						row.StatusCaption = GECommon.DecodeRSGEInvoiceStatus(row.Status);
						AddRow(row);
					}
				}
			}
		}

		public override bool ReloadRequired(byte[] CachedTS)
		{
			return true;
		}

		/// <summary>
		/// Buyer rows are matched against received services and seller rows against invoices, both
		/// by InvoiceID rather than Id, with one BOSExtension call per row.
		/// </summary>
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			if (BuyerInvoices)
			{
				foreach (InvoicesResponseRow row in Rows)
				{
					row.IsImportedToOurSystemFromRS = GECommon.BOSExtension().ExistsReceivedServiceByInvoiceID(row.InvoiceID);
				}
			}
			else
			{
				foreach (InvoicesResponseRow row in Rows)
				{
					row.IsImportedToOurSystemFromRS = GECommon.BOSExtension().ExistsInvoiceByInvoiceID(row.InvoiceID);
				}
			}
		}
	}
}
