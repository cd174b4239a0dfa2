/*
 * Lists service users for the given login and password through eWayBillsClient, which is built
 * without the identity callback the other providers pass. FillData adds every returned user.
 * FillUpdatedRows fetches the same list again and adds only the user whose UserName matches the
 * key.
 */
using System;
using System.Collections.Generic;
using QuataVik.Core.GE.eWayBills;

namespace QuataVik.Core.GE
{
	public class RSServiceUsersManagmentDataProvider : UpdatableDataProviderBase<ServiceUser, BusinessObjectsServerBase>
	{
		/// <summary>
		/// Both are read at each fill, so changing them between fills changes whose users are
		/// listed.
		/// </summary>
		public string Login { get; set; }
		public string Password { get; set; }

		public RSServiceUsersManagmentDataProvider(BusinessObjectsServerBase BOS, string Login, string Password)
			: base(BOS)
		{
			this.Login = Login;
			this.Password = Password;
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
			List<ServiceUser> result = null;

			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Small))
			{
				result = client.GetServiceUsers(this.Login, this.Password);
			}

			if (result != null)
			{
				foreach (ServiceUser row in result)
				{
					AddRow(row);
				}
			}
		}

		protected override void FillUpdatedRows(object key)
		{
			List<ServiceUser> result = null;
			// Convert.ToString turns a null key into an empty string, so a null key matches only a
			// user whose UserName is empty.
			string UserName = Convert.ToString(key);

			using (eWayBillsClient client = new eWayBillsClient(eWayBillsClientBufferSize.Small))
			{
				result = client.GetServiceUsers(this.Login, this.Password);
			}

			if (result != null)
			{
				foreach (ServiceUser row in result)
				{
					if (row.UserName == UserName)
						AddRow(row);
				}
			}
		}

		public override bool ReloadRequired(byte[] CachedTS)
		{
			return true;
		}
	}
}
