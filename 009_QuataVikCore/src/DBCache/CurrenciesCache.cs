/*
 * Keeps an in-memory copy of the CURR table as a code-ordered list and as a code-keyed dictionary.
 * The base class decides when to refill. GetList always calls ReloadIfNecessary first, and
 * GetCurrencyByCode does so unless told not to, so a changed dictionary timestamp in the database
 * triggers Reload before any data is served.
 */
using System.Data;
using System.Collections.Generic;
using System.Data.SqlClient;
using QuataVik.Core.Directories;

namespace QuataVik.Core.DBCache
{
	public class CurrenciesCache : DBCache<BusinessObjectsServerBase>
	{
		private List<CurrencyRow> CurrenciesList;
		private Dictionary<string, CurrencyRow> CurrenciesByCode;
		internal CurrenciesCache(BusinessObjectsServerBase BOS) : base(BOS)
		{
			// CacheId selects which DICTIONARYTS entry the base timestamp check watches; the Trade
			// system type uses a different entry from the other system types.
			if (SettingsHelper.SystemType == SystemTypes.Trade)
				CacheId = (short)QUATAVIKDictionaryType.acdtargeted;
			else
				CacheId = (short)QUATAVIKDictionaryType.adtCurr;
			CurrenciesList = new List<CurrencyRow>();
			CurrenciesByCode = new Dictionary<string, CurrencyRow>();
		}

		protected override void Reload()
		{
			CurrenciesList.Clear();
			CurrenciesByCode.Clear();
			using (SqlCommand cmd = new SqlCommand())
			{
				cmd.Connection = BOS.Connection();
				cmd.CommandText =
				@" SELECT fCUR, fCAPTION, fUNITNAME, fCENTNAME, fTS " +
				@" FROM CURR " +
				@" ORDER BY fCUR ";

				using (SqlDataReader reader = cmd.ExecuteReader())
				{
					int fCURORdinal = reader.GetOrdinal("fCUR");
					int fCAPTIONOrdinal = reader.GetOrdinal("fCAPTION");
					int fUNITNAMEOrdinal = reader.GetOrdinal("fUNITNAME");
					int fCENTNAMEOrdinal = reader.GetOrdinal("fCENTNAME");
					int fTSOrdinal = reader.GetOrdinal("fTS");
					while (reader.Read())
					{
						byte[] ts = new byte[SqlConstants.SQLTIMESTAMP_LEN];
						reader.GetBytes(fTSOrdinal, 0, ts, 0, SqlConstants.SQLTIMESTAMP_LEN);

						CurrencyRow row = new CurrencyRow(
							reader.GetString(fCURORdinal),
							reader.GetString(fCAPTIONOrdinal),
							reader.GetString(fUNITNAMEOrdinal),
							reader.GetString(fCENTNAMEOrdinal),
							ts);
						CurrenciesList.Add(row);
						// Dictionary.Add throws if two CURR rows share an fCUR value.
						CurrenciesByCode.Add(row.Curr, row);
					}
				}
			}
		}

		public List<CurrencyRow> GetList(bool IsWithOutNCC = false, string CurrString = "")
		{
			ReloadIfNecessary();

			List<CurrencyRow> res = new List<CurrencyRow>();

			bool ok = false;

			foreach (CurrencyRow item in CurrenciesList)
			{
				ok = true;

				if (IsWithOutNCC)
				{
					ok = !item.Curr.Equals(BOS.NCC());
				}

				// A non-blank CurrString keeps only codes found inside it as substrings, e.g.
				// "USD;EUR" keeps USD and EUR and drops GBP.
				if (ok && !string.IsNullOrWhiteSpace(CurrString))
				{
					ok = CurrString.IndexOf(item.Curr) >= 0;
				}

				if (ok)
				{
					res.Add(item);
				}
			}
			return res;
		}

		public CurrencyRow GetCurrencyByCode(string Curr, bool CheckRelevance = true)
		{
			// With CheckRelevance false no timestamp query is made, so the result reflects the
			// last load, or nothing before the first one; an unknown code yields null.
			if (CheckRelevance)
			{
				ReloadIfNecessary();
			}
			CurrencyRow res = null;

			CurrenciesByCode.TryGetValue(Curr.LeftAlign(3), out res);
			return res;
		}
	}
}
