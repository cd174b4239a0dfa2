/*
 * Loads the USERS table from the master database into a dictionary keyed by fUSERID and serves it
 * by id or as a list. Unlike the DBCache-based caches it has no timestamp check: data is read in
 * the constructor and refreshed only when Reload is called. On the Trade system type the query
 * also reads fCARDNUMBER.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using QuataVik.Core.Directories;

namespace QuataVik.Core.DBCache
{
	public class UsersCache
	{
		private BusinessObjectsServerBase BOS = null;
		private Dictionary<short, UsersRow> UsersById = new Dictionary<short, UsersRow>();

		internal UsersCache(BusinessObjectsServerBase BOS)
		{
			this.BOS = BOS;
			Reload();
		}

		public void Reload()
		{
			// Each reload opens its own master-database connection and disposes it when done,
			// rather than using BOS.Connection().
			using (SqlConnection connection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
			{
				UsersById.Clear();

				using (SqlCommand cmd = connection.CreateCommand())
				{
					cmd.CommandText =
		   @" SELECT fUSERID, fNAME, fCAPTION, fLOGIN, fADMIN ";
					if (SettingsHelper.SystemType == SystemTypes.Trade)
					{
						cmd.CommandText += @"," +
							" fCARDNUMBER ";
					}
					cmd.CommandText += @"," +
			   @" fTS " +
			   @" FROM USERS ";
					using (SqlDataReader reader = cmd.ExecuteReader())
					{
						int fUSERIDOrdinal = reader.GetOrdinal("fUSERID");
						int fNAMEOrdinal = reader.GetOrdinal("fNAME");
						int fCAPTIONOrdinal = reader.GetOrdinal("fCAPTION");
						int fLoginOrdinal = reader.GetOrdinal("fLOGIN");
						int fAdminOrdinal = reader.GetOrdinal("fADMIN");
						// Stays 0 and is never read outside the Trade system type, since only
						// there is the column in the query.
						int fCardNumberOrdinal = 0;

						if (SettingsHelper.SystemType == SystemTypes.Trade)
							fCardNumberOrdinal = reader.GetOrdinal("fCARDNUMBER");
						int fTSOrdinal = reader.GetOrdinal("fTS");

						while (reader.Read())
						{
							byte[] ts = new byte[SqlConstants.SQLTIMESTAMP_LEN];
							reader.GetBytes(fTSOrdinal, 0, ts, 0, SqlConstants.SQLTIMESTAMP_LEN);
							string fCardNumber = "";
							if (SettingsHelper.SystemType == SystemTypes.Trade)
							{
								// A NULL fCARDNUMBER becomes an empty string; outside Trade the
								// card number is always empty.
								if (!reader.IsDBNull(fCardNumberOrdinal))
									fCardNumber = reader.GetString(fCardNumberOrdinal);
							}
							UsersRow row = new UsersRow(
								 reader.GetInt16(fUSERIDOrdinal),
								 reader.GetString(fNAMEOrdinal),
								 reader.GetString(fCAPTIONOrdinal),
								 reader.GetBoolean(fLoginOrdinal),
								reader.GetBoolean(fAdminOrdinal),
								fCardNumber,
								 ts
								 );
							// Dictionary.Add throws on a duplicate fUSERID.
							UsersById.Add(row.UserID, row);
						}
					}
				}
			}
		}

		public UsersRow this[short UserId]
		{
			get
			{
				UsersRow row;
				// Unknown ids return null, because TryGetValue leaves row at its default.
				UsersById.TryGetValue(UserId, out row);
				return row;
			}
		}

		public List<UsersRow> GetList()
		{
			// Returns a new list, so callers can change it without touching the cache; the order
			// is the dictionary's enumeration order, not fUSERID order.
			List<UsersRow> res = new List<UsersRow>();
			foreach (KeyValuePair<short, UsersRow> item in UsersById)
			{
				res.Add(item.Value);
			}
			return res;
		}
	}
}
