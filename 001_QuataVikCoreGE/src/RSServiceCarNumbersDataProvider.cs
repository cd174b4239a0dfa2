/*
 * Loads car numbers through eWayBillsClient with a medium buffer and adds them, sorted, as rows of
 * this data provider, without any SQL query.
 */
using System;
using System.Collections.Generic;

namespace QuataVik.Core.GE
{
	public class RSServiceCarNumbersDataProvider : DataProviderBase<string, BusinessObjectsServerBase>
	{
		private RSIdentityCallback IdentityCallback;
		public RSServiceCarNumbersDataProvider(BusinessObjectsServerBase BOS, RSIdentityCallback IdentityCallback)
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
			List<string> result = null;

			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Medium, this.IdentityCallback))
			{
				// Sorted with the default string comparer before the client is disposed; a null
				// result adds no rows.
				result = client.GetCarNumbers();
				if (result != null)
					result.Sort();
			}

			if (result != null)
			{
				foreach (string row in result)
				{
					AddRow(row);
				}
			}
		}

		/// <summary>
		/// Returns true whatever cached timestamp is passed, and FillData never sets TS.
		/// </summary>
		public override bool ReloadRequired(byte[] CachedTS)
		{
			return true;
		}
	}
}
