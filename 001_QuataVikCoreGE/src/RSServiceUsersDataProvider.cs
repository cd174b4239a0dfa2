/*
 * Serves a list of service users handed in by the caller as provider rows, with no service or SQL
 * call.
 */
using System.Collections.Generic;
using QuataVik.Core.GE.eWayBills;

namespace QuataVik.Core.GE
{
	public class RSServiceUsersDataProvider : DataProviderBase<ServiceUser, BusinessObjectsServerBase>
	{
		private List<QuataVik.Core.GE.eWayBills.ServiceUser> users;

		/// <summary>
		/// The list is kept by reference, so changes the caller makes to it before a fill show up
		/// in the rows.
		/// </summary>
		public RSServiceUsersDataProvider(BusinessObjectsServerBase BOS, List<QuataVik.Core.GE.eWayBills.ServiceUser> users)
			: base(BOS)
		{
			this.users = users;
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
			// The users list must not be null, as the foreach throws on a null list.
			foreach (ServiceUser row in users)
			{
				AddRow(row);
			}
		}

		public override bool ReloadRequired(byte[] CachedTS)
		{
			return true;
		}
	}
}
