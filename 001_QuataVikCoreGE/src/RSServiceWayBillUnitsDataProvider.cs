/*
 * Fetches waybill units through eWayBillsClient with a small buffer, but only after the service
 * user check passes; otherwise the fill adds no rows.
 */
using System.Collections.Generic;
using QuataVik.Core.GE.eWayBills;

namespace QuataVik.Core.GE
{
	public class RSServiceWayBillUnitsDataProvider : DataProviderBase<WayBillUnit, BusinessObjectsServerBase>
	{
		private RSIdentityCallback IdentityCallback;

		public RSServiceWayBillUnitsDataProvider(BusinessObjectsServerBase BOS, RSIdentityCallback IdentityCallback)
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
			List<WayBillUnit> result = null;

			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Small, this.IdentityCallback))
			{
				// GetUserIdentity runs before CheckServiceUser; a false check leaves result null,
				// so the fill finishes with no rows.
				client.GetUserIdentity();
				if (client.CheckServiceUser())
				{
					result = client.WayBillUnits();
				}
			}

			if (result != null)
			{
				foreach (WayBillUnit row in result)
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
