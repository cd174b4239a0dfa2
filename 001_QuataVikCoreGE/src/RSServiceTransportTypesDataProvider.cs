/*
 * Fetches transport types through eWayBillsClient with a small buffer and adds each as a row,
 * without any SQL query.
 */
using System.Collections.Generic;
using QuataVik.Core.GE.eWayBills;

namespace QuataVik.Core.GE
{
	public class RSServiceTransportTypesDataProvider : DataProviderBase<TransportType, BusinessObjectsServerBase>
	{
		private RSIdentityCallback IdentityCallback;

		public RSServiceTransportTypesDataProvider(BusinessObjectsServerBase BOS, RSIdentityCallback IdentityCallback)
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
			List<TransportType> result = null;

			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Small, this.IdentityCallback))
			{
				// The client is disposed before rows are added; a null list adds nothing.
				result = client.TransportTypes();
			}

			if (result != null)
			{
				foreach (TransportType row in result)
				{
					AddRow(row);
				}
			}
		}

		/// <summary>
		/// Returns true for any cached timestamp, and FillData leaves TS untouched.
		/// </summary>
		public override bool ReloadRequired(byte[] CachedTS)
		{
			return true;
		}
	}
}
