/*
 * Fetches waybill types through eWayBillsClient with a small buffer and adds each as a row,
 * without any SQL query.
 */
using System.Collections.Generic;
using QuataVik.Core.GE.eWayBills;

namespace QuataVik.Core.GE
{
	public class RSServiceWayBillTypesDataProvider : DataProviderBase<WayBillType, BusinessObjectsServerBase>
	{
		private RSIdentityCallback IdentityCallback;

		public RSServiceWayBillTypesDataProvider(BusinessObjectsServerBase BOS, RSIdentityCallback IdentityCallback)
			: base(BOS)
		{
			this.IdentityCallback = IdentityCallback;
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
			List<WayBillType> result = null;

			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Small, this.IdentityCallback))
			{
				// A null list from the service adds no rows; the client is disposed before rows
				// are added.
				result = client.WayBillTypes();
			}

			if (result != null)
			{
				foreach (WayBillType row in result)
				{
					AddRow(row);
				}
			}
		}

		/// <summary>
		/// Returns true for any cached timestamp, and FillData does not set TS.
		/// </summary>
		public override bool ReloadRequired(byte[] CachedTS)
		{
			return true;
		}
	}
}
