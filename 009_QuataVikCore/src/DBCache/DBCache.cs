/*
 * Base for database-backed dictionary caches that reload only when a per-dictionary timestamp
 * differs from the one stored at the last load. The timestamp is fetched through
 * asp_GetDictionatyTS using CacheId. Subclasses set CacheId and implement Reload.
 * ReloadIfNecessary compares the timestamps and refills, while UpdateTS touches the DICTIONARYTS
 * row for an id and creates it when it is absent.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace QuataVik.Core.DBCache
{
	public abstract class DBCache<B>
		where B : BusinessObjectsServerBase
	{
		protected B BOS;
		public byte[] TS { get; private set; }
		protected short CacheId;

		protected DBCache(B BOS)
		{
			this.BOS = BOS;
			TS = new byte[SqlConstants.SQLTIMESTAMP_LEN];
		}

		public bool ReloadRequired(byte[] CachedTS)
		{
			if (CachedTS == null)
			{
				return true;
			}
			// Short-circuit: the database is queried only when CachedTS already equals TS.
			return !SettingsHelper.IsSameTS(CachedTS, TS) ||
				!SettingsHelper.IsSameTS(GetTS(), TS);
		}

		protected abstract void Reload();

		protected byte[] GetTS()
		{
			byte[] res = null;
			using (SqlCommand cmd = new SqlCommand())
			{
				cmd.Connection = BOS.Connection();
				cmd.CommandType = CommandType.StoredProcedure;
				cmd.CommandText = "asp_GetDictionatyTS";
				cmd.Parameters.Add("@ID", SqlDbType.SmallInt).Value = CacheId;
				cmd.Parameters.Add("@TS", SqlDbType.Timestamp).Direction = ParameterDirection.Output;
				cmd.ExecuteNonQuery();
				// A NULL output means no DICTIONARYTS row exists for this id yet, so one is
				// inserted and the procedure is run again with the same parameters.
				if (cmd.Parameters["@TS"].Value == System.DBNull.Value)
				{
					InsertTS(BOS.Connection(), CacheId);
					cmd.ExecuteNonQuery();
				}
				res = (byte[])cmd.Parameters["@TS"].Value;
			}
			return res;
		}

		public void UpdateTS()
		{
			UpdateTS(BOS.Connection(), CacheId);
		}

		public void UpdateTS(SqlConnection connection = null)
		{
			if (connection == null)
				connection = BOS.Connection();
			UpdateTS(connection, CacheId);
		}

		public static void UpdateTS(SqlConnection connection, short cacheId)
		{
			using (SqlCommand cmd = new SqlCommand())
			{
				cmd.Connection = connection;
				cmd.CommandText = "UPDATE DICTIONARYTS SET fVALUE = fVALUE WHERE fID = @ID";
				cmd.Parameters.Add("@ID", SqlDbType.SmallInt).Value = cacheId;
				// Zero affected rows means the id has no row; when a row exists, setting fVALUE to
				// itself still counts as an update.
				if (cmd.ExecuteNonQuery() == 0)
				{
					DBCache<B>.InsertTS(connection, cacheId);
				}
			}
		}

		private static void InsertTS(SqlConnection connection, short cacheId)
		{
			using (SqlCommand cmd = new SqlCommand())
			{
				cmd.Connection = connection;
				cmd.CommandText = "INSERT INTO DICTIONARYTS(fID, fVALUE) VALUES(@ID, 1)";
				cmd.Parameters.Add("@ID", SqlDbType.SmallInt).Value = cacheId;
				cmd.ExecuteNonQuery();
			}
		}

		public void ReloadIfNecessary()
		{
			byte[] TS = GetTS();
			if (SettingsHelper.IsSameTS(TS, this.TS))
				return;

			// TS is replaced only after Reload returns, so a failed reload keeps the old timestamp
			// and the next call tries again.
			Reload();

			this.TS = TS;
		}
	}
}
