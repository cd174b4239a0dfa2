/*
 * Maintains the currency directory: rows are read from the currency cache, filtered by the two
 * values given to the constructor, and changes go through stored procedures on BOS.Connection().
 * Delete and EditOnlyCurrencyCode both run ValidateDelete first. ValidateDelete queries the
 * database directly and refuses the operation while the currency still appears in ACCREST (for
 * some system types) or in CURREXCHG. Each write turns the procedure's @Status or @RowCount output
 * into an ASException and calls UpdateTS on the currency cache only after success.
 */
using System;
using System.Data.SqlClient;
using System.Data;

namespace QuataVik.Core.Directories
{
    public class CurrencyDataProviderBase : UpdatableDataProviderBase<CurrencyRow, BusinessObjectsServerBase>
    {
        /// <summary>
        /// Both values are stored once and passed to the cache's GetList on every FillData, so a
        /// provider instance always requests the same list; CurrString defaults to an empty string.
        /// </summary>
        protected bool MybWithOutNCC;
        protected string mCurrString;

        public CurrencyDataProviderBase(BusinessObjectsServerBase BOS, bool bWithOutNCC, string CurrString = "") : base(BOS)
        {
            MybWithOutNCC = bWithOutNCC;
            mCurrString = CurrString;
        }
        public override bool IsSSQLBased => false;

        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            foreach (var row in BOS.CacheBase().Currencies().GetList(MybWithOutNCC, mCurrString))
                AddRow(row);
            // TS comes from the currency cache, the same source that ReloadRequired compares a
            // held TS against.
            TS = BOS.CacheBase().Currencies().TS;
        }

        protected override void FillUpdatedRows(object key)
        {
            // Key must be a currency code string, and a non-string key throws
            // InvalidCastException. If the cache has no such currency, nothing is added.
            var row = BOS.CacheBase().Currencies().GetCurrencyByCode((string)key, true);
            if (row != null)
                AddRow(row);
        }

        public override bool ReloadRequired(byte[] CachedTS)
        {
            return BOS.CacheBase().Currencies().ReloadRequired(CachedTS);
        }
        
        public void Add(string Curr, string Caption, string UnitName, string CentName)
        {
            Curr = SettingsHelper.RemoveIllegalChars(Curr);
            Caption = SettingsHelper.RemoveIllegalChars(Caption);
            UnitName = SettingsHelper.RemoveIllegalChars(UnitName);
            CentName = SettingsHelper.RemoveIllegalChars(CentName);
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_addCurr";
                // Currency codes are sent as three-character NChar values here and in every other
                // call of this class.
                cmd.Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr;
                cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;
                cmd.Parameters.Add("@UnitName", SqlDbType.NVarChar, 10).Value = UnitName;
                cmd.Parameters.Add("@CentName", SqlDbType.NVarChar, 10).Value = CentName;
                cmd.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                // A @Status of 2 means the code is already taken; the message uses the cleaned
                // Curr value rather than the one the caller passed.
                if (Convert.ToInt32(cmd.Parameters["@Status"].Value) == 2)
                    throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, Curr, Resources.Currency));
            }
            BOS.CacheBase().Currencies().UpdateTS();
        }

        public void Edit(string Curr, string Caption, string UnitName, string CentName, byte[] TS)
        {
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_editCurr";
                cmd.Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr;
                cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;
                cmd.Parameters.Add("@UnitName", SqlDbType.NVarChar, 10).Value = UnitName;
                cmd.Parameters.Add("@CentName", SqlDbType.NVarChar, 10).Value = CentName;
                // The TS the caller read is sent back, and a @RowCount of 0 means no row matched;
                // this is reported as the row having changed since it was read.
                cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
            BOS.CacheBase().Currencies().UpdateTS();
        }

        /// <summary>
        /// Runs plain text queries on one command object that is reused for both checks, each
        /// returning 1 if matching rows exist and 0 otherwise.
        /// </summary>
        public virtual void ValidateDelete(string Curr)
        {
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                // Only these four system types check ACCREST; for them, a currency with rows there
                // cannot be deleted or renamed.
                if (SettingsHelper.SystemType == SystemTypes.BookKeeper || SettingsHelper.SystemType == SystemTypes.Accountant || SettingsHelper.SystemType == SystemTypes.MarketPlace || SettingsHelper.SystemType == SystemTypes.Trade)
                {
                    cmd.CommandText = " IF EXISTS(SELECT * FROM ACCREST  WHERE fCUR = @CURR)  SELECT 1 ELSE SELECT 0 ";
                    cmd.Parameters.Add("@CURR", SqlDbType.NChar, 3).Value = Curr;
                    if (Convert.ToInt16(cmd.ExecuteScalar()) > 0)
                        throw new ASException(string.Format(Resources.WithCurrencyRemExist, Curr));
                }
                else
                    cmd.Parameters.Add("@CURR", SqlDbType.NChar, 3).Value = Curr;
                // @CURR is added exactly once on either branch, so this second query, which every
                // system type runs, always has its parameter. For example, a currency with
                // exchange rows makes the query return 1, which throws CurrHaveCurrExchange.
                cmd.CommandText = " IF EXISTS(SELECT * FROM CURREXCHG  WHERE fCUR = @CURR)  SELECT 1 ELSE SELECT 0 ";
                if (Convert.ToInt16(cmd.ExecuteScalar()) > 0)
                    throw new ASException(string.Format(Resources.CurrHaveCurrExchange, Curr));
            }
        }

        /// <summary>
        /// ValidateDelete runs before the procedure, so a currency still in use is refused without
        /// any attempt to delete the row.
        /// </summary>
        public void Delete(string Curr, byte[] TS)
        {
            ValidateDelete(Curr);
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_deleteCurr";
                cmd.Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr;
                cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
                    throw new ASException(Resources.RowChangedWhenDeleted);
            }
            BOS.CacheBase().Currencies().UpdateTS();
        }

        /// <summary>
        /// Renames a currency code, guarded by the same checks on the old code as deletion, so a
        /// currency with ACCREST or CURREXCHG rows cannot be renamed.
        /// </summary>
        public void EditOnlyCurrencyCode(string OldCode, string NewCode, byte[] TS)
        {
            //SQL и другие проверки
            ValidateDelete(OldCode);

            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_EditOnlyCurrencyCode";
                cmd.Parameters.Add("@OldCode", SqlDbType.NChar, 3).Value = OldCode;
                cmd.Parameters.Add("@NewCode", SqlDbType.NChar, 3).Value = NewCode;
                cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                cmd.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                // @Status is checked before @RowCount, so a taken new code is reported as a
                // duplicate even when the row count is also 0.
                if (Convert.ToInt32(cmd.Parameters["@Status"].Value) == 2)
                    throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, NewCode, Resources.Currency));
                if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
            BOS.CacheBase().Currencies().UpdateTS();
        }
    }

    /// <summary>
    /// Immutable snapshot of one currency. Matched compares the key to Curr by case-sensitive
    /// ordinal equality and throws InvalidCastException for a non-string key.
    /// </summary>
    public class CurrencyRow : IMatchedUpdateKey
    {
        public string Curr { get; }
        public string Caption { get; }
        public string UnitName { get; }
        public string CentName { get; }
        public byte[] TS { get; }

        public bool Matched(object key)
        {
            return (string)key == Curr;
        }

        public CurrencyRow(string curr, string caption, string unitName, string centName, byte[] ts)
        {
            Curr = curr;
            Caption = caption;
            UnitName = unitName;
            CentName = centName;
            TS = ts;
        }
    }
}
