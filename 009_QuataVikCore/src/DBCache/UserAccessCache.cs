/*
 * Holds the USERACCESS rows of the user given by BOS.UserId, keyed by subsystem and access id. The
 * constructor loads them at once. The lookup method reads the cached dictionary without a
 * timestamp check, so newer rights appear only after ReloadIfNecessary sees a changed user-access
 * timestamp.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using QuataVik.Core.Directories;

namespace QuataVik.Core.DBCache
{
	public class UserAccessCache : DBCache<BusinessObjectsServerBase>
	{
		private List<UserAccessRow> UserAccessList;
		private Dictionary<UserAccessRow.UserAccessRowKey, UserAccessRow> UserAccessByKey;
		internal UserAccessCache(BusinessObjectsServerBase BOS) : base(BOS)
		{
			CacheId = (short)QUATAVIKDictionaryType.adtUserAccess;
			UserAccessList = new List<UserAccessRow>();
			UserAccessByKey = new Dictionary<UserAccessRow.UserAccessRowKey, UserAccessRow>();
			Reload();
		}

		protected override void Reload()
		{
			UserAccessList.Clear();
			UserAccessByKey.Clear();
			using (SqlCommand cmd = new SqlCommand())
			{
				cmd.Connection = BOS.Connection();
				cmd.CommandText =
				@" SELECT fSUBSYSTEM, fACCESSID, fALLOWOPERATION, fALLOWVIEW " +
				@" FROM USERACCESS " +
				@" WHERE fUSERID = @UserID " +
				@" ORDER BY fSUBSYSTEM, fACCESSID ";
				// Only this user's rows are read, so each cache instance serves a single user.
				cmd.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = BOS.UserId;

				using (SqlDataReader reader = cmd.ExecuteReader())
				{
					int fSUBSYSTEMOrdinal = reader.GetOrdinal("fSUBSYSTEM");
					int fACCESSIDOrdinal = reader.GetOrdinal("fACCESSID");
					int fALLOWOPERATIONOrdinal = reader.GetOrdinal("fALLOWOPERATION");
					int fALLOWVIEWOrdinal = reader.GetOrdinal("fALLOWVIEW");

					while (reader.Read())
					{
						UserAccessRow row = new UserAccessRow
						{
							SubSystem = reader.GetInt16(fSUBSYSTEMOrdinal),
							AccessID = reader.GetInt16(fACCESSIDOrdinal),
							Operation = reader.GetBoolean(fALLOWOPERATIONOrdinal),
							View = reader.GetBoolean(fALLOWVIEWOrdinal)
						};
						UserAccessList.Add(row);
						// Dictionary.Add throws if the user has two rows with the same subsystem
						// and access id.
						UserAccessByKey.Add(new UserAccessRow.UserAccessRowKey { SubSystem = row.SubSystem, AccessID = row.AccessID }, row);
					}
				}
			}
		}

		public bool UserAccessHasBeenModified()
		{
			// Returns true whenever at least one access row was loaded for the user; it does not
			// compare against any earlier state.
			return UserAccessList.Count > 0;
		}

		public UserAccessRow GetUserAccessBySubsystemAndAccessID(short Subsystem, short AccessID)
		{
			UserAccessRow.UserAccessRowKey key = new UserAccessRow.UserAccessRowKey { SubSystem = Subsystem, AccessID = AccessID };

			UserAccessRow row;
			// A hit returns row.Clone() rather than the cached instance; a missing key yields
			// null.
			if (UserAccessByKey.TryGetValue(key, out row))
				return row.Clone();
			else
				return null;
		}
	}
}
