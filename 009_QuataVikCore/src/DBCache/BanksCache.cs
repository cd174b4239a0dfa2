/*
 * Keeps an in-memory copy of the BANKAM table and answers lookups by code, by IBAN code, and as
 * lists or code maps. Reload clears and refills one list and two dictionaries in a single pass
 * over the query result. Every public reader first calls the base class's ReloadIfNecessary, so
 * the decision to refresh is made there. The IBAN index is filled only under Georgian
 * localization, so elsewhere GetBankByIBANCode finds nothing.
 */
using QuataVik.Core;
using QuataVik.Core.Directories;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.SqlClient;

namespace QuataVik.Core.DBCache
{
    public class BanksCache : DBCache<BusinessObjectsServerBase>
    {
        private List<BanksRow> BanksList;
        private Dictionary<string, BanksRow> BanksByCode;
        /// <summary>
        /// Filled only when Localization is Georgia, and holds at most one bank per IBAN code.
        /// </summary>
        private Dictionary<string, BanksRow> BanksByIBANCode;

        internal BanksCache(BusinessObjectsServerBase BOS) : base (BOS)
        {
            // The cache id depends on the system type: Trade uses one value and every other type
            // shares the other.
            switch (SettingsHelper.SystemType)
            {
                case SystemTypes.Trade:
                {
                    CacheId = 103;
                    break;
                }
                default:
                {
                    CacheId = 108;
                    break;
                }
            }
            BanksList = new List<BanksRow>();
            BanksByCode = new Dictionary<string, BanksRow>();
            BanksByIBANCode = new Dictionary<string, BanksRow>();
        }

        protected override void Reload()
        {
            // Clearing first keeps a repeated Reload from adding rows twice or throwing on keys
            // already present.
            BanksList.Clear();
            BanksByCode.Clear();
            BanksByIBANCode.Clear();
            using (var command = new SqlCommand())
            {
                command.Connection = BOS.Connection();
                command.CommandText = " SELECT   fCODE, fCAPTION, fIBANCODE, fSWIFTCODE, fTS " +
                                      " FROM BANKAM" +
                                      " ORDER BY fCODE ";
                using (var dr = command.ExecuteReader())
                {
                    var codeOrdinal = dr.GetOrdinal("fCODE");
                    var captionOrdinal = dr.GetOrdinal("fCAPTION");
                    var ibanCodeOrdinal = dr.GetOrdinal("fIBANCODE");
                    var swiftCodeOrdinal = dr.GetOrdinal("fSWIFTCODE");
                    var tsOrdinal = dr.GetOrdinal("fTS");
                    while (dr.Read())
                    {
                        var ts = new byte[CommonConstants.TSLen];
                        dr.GetBytes(tsOrdinal, 0, ts, 0, CommonConstants.TSLen);
                        var curr = new BanksRow(
                            dr.GetString(codeOrdinal),
                            dr.GetString(captionOrdinal),
                            dr.GetString(ibanCodeOrdinal),
                            dr.GetString(swiftCodeOrdinal),
                            ts
                        );
                        BanksList.Add(curr);
                        // Dictionary.Add throws when the same code arrives twice, which stops the
                        // reload with the collections partly filled.
                        BanksByCode.Add(curr.Code, curr);
                        // ContainsKey skips later banks that share an IBAN code, so with rows
                        // ordered by fCODE the lowest code wins.
                        if (SettingsHelper.Localization == Localizations.Georgia && (!BanksByIBANCode.ContainsKey(curr.IBANCODE)))
                        {
                            BanksByIBANCode.Add(curr.IBANCODE, curr);
                        }
                    };
                }
            }
        }

        public ReadOnlyCollection<BanksRow> GetList()
        {
            ReloadIfNecessary();
            // AsReadOnly wraps the live list without copying it, so the wrapper shows whatever a
            // later Reload puts into it.
            return BanksList.AsReadOnly();
        }

        public BanksRow GetBankByCode(string Code, bool CheckRelevance = true)
        {
            if (CheckRelevance)
            {
                ReloadIfNecessary();
            }
            BanksRow res;
            // The key goes through StringExtension.LeftAlign with the bank-code length before the
            // lookup; an unknown code returns null.
            BanksByCode.TryGetValue(StringExtension.LeftAlign(Code, CommonConstants.LenBank()), out res);
            return res;
        }
        public BanksRow GetBankByIBANCode(string IBANCode, bool CheckRelevance = true)
        {
            if (CheckRelevance)
            {
                ReloadIfNecessary();
            }
            BanksRow res;
            // Outside Georgian localization the index is empty, so the result is always null.
            BanksByIBANCode.TryGetValue(StringExtension.LeftAlign(IBANCode, 2), out res);
            return res;
        }
        public Dictionary<string, string> GetDictionary()
        {
            ReloadIfNecessary();
            // Builds a new map on each call, so callers may change it without touching the cache.
            var res = new Dictionary<string, string>();
            foreach (var row in BanksList)
            {
                res.Add(row.Code, row.Caption);
            }
            return res;
        }

        public Dictionary<string, string> GetCodeIBANCODEDictionary()
        {
            ReloadIfNecessary();
            var res = new Dictionary<string, string>();
            foreach (var row in BanksList)
            {
                res.Add(row.Code, row.IBANCODE);
            }
            return res;
        }
    }
}
