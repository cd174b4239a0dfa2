/*
 * Maintains the bank directory: rows are read from the shared bank cache, and changes go through
 * stored procedures on BOS.Connection(). FillData copies every cached bank into the provider and
 * records the cache's TS. ReloadRequired compares a held TS against the cache, and FillUpdatedRows
 * fetches a single bank again by its code. Add, Edit, Delete and EditOnlyBankCode each run one
 * procedure, turn its output status or row count into an ASException, and call UpdateTS on the
 * bank cache only after the procedure succeeds.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace QuataVik.Core.Directories
{
    public class BanksDataProviderBase : UpdatableDataProviderBase<BanksRow, BusinessObjectsServerBase>
    {
        public BanksDataProviderBase(BusinessObjectsServerBase BOS) : base(BOS) { }

        /// <summary>
        /// Returns false; this provider's rows come from the bank cache in FillData below rather
        /// than from a command built here.
        /// </summary>
        public override bool IsSSQLBased => false;

        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            // Every bank in the cache is added, and TS is then taken from the same cache, so the
            // caller receives the cache's TS together with the rows just copied.
            foreach (var row in BOS.CacheBase().Banks().GetList())
                AddRow(row);
            TS = BOS.CacheBase().Banks().TS;
        }

        /// <summary>
        /// Key is cast to string, so it must be a bank code, and a non-string key throws
        /// InvalidCastException. When the cache has no bank with that code, nothing is added.
        /// </summary>
        protected override void FillUpdatedRows(object key)
        {
            var row = BOS.CacheBase().Banks().GetBankByCode((string)key, true);
            if (row != null)
                AddRow(row);
        }

        public override bool ReloadRequired(byte[] CachedTS)
        {
            return BOS.CacheBase().Banks().ReloadRequired(CachedTS);
        }

        public void Add(string Code, string Caption, string IBANCODE, string SWIFTCODE)
        {
            // Illegal characters are stripped from all four values before they become parameters,
            // so the stored code can differ from what the caller typed, and the duplicate message
            // below shows the cleaned code.
            Code = SettingsHelper.RemoveIllegalChars(Code);
            Caption = SettingsHelper.RemoveIllegalChars(Caption);
            IBANCODE = SettingsHelper.RemoveIllegalChars(IBANCODE);
            SWIFTCODE = SettingsHelper.RemoveIllegalChars(SWIFTCODE);
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_addBank";
                cmd.Parameters.Add("@Code", SqlDbType.NChar, CommonConstants.LenBank()).Value = Code;
                cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = Caption;
                cmd.Parameters.Add("@IBANCODE", SqlDbType.NChar, 2).Value = IBANCODE;
                cmd.Parameters.Add("@SWIFTCODE", SqlDbType.NVarChar, 11).Value = SWIFTCODE;
                // The procedure reports its outcome in @Status; a value of 2 means a bank with
                // this code already exists, and any other value is treated as success.
                cmd.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@Status"].Value) == 2)
                    throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, Code, Resources.Bank));
            }
            // This is reached only when no exception was thrown above, so a failed insert leaves
            // the cache TS unchanged.
            BOS.CacheBase().Banks().UpdateTS();
        }

        public void Edit(string Code, string Caption, string IBANCODE, string SWIFTCODE, byte[] TS)
        {
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_editBank";
                cmd.Parameters.Add("@Code", SqlDbType.NChar, CommonConstants.LenBank()).Value = Code;
                cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = Caption;
                cmd.Parameters.Add("@IBANCODE", SqlDbType.NChar, 2).Value = IBANCODE;
                cmd.Parameters.Add("@SWIFTCODE", SqlDbType.NVarChar, 11).Value = SWIFTCODE;
                // The caller's TS is sent with the edit, and a @RowCount of 0 is reported as the
                // row having changed since it was read.
                cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
            BOS.CacheBase().Banks().UpdateTS();
        }

        /// <summary>
        /// Empty here; Delete and EditOnlyBankCode both call it first, so an override that throws
        /// stops either operation before any SQL runs.
        /// </summary>
        public virtual void ValidateDelete(string Code)
        {
        }

        public void Delete(string Code, byte[] TS)
        {
            ValidateDelete(Code);
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_deleteBank";
                cmd.Parameters.Add("@Code", SqlDbType.NChar, CommonConstants.LenBank()).Value = Code;
                cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
                    throw new ASException(Resources.RowChangedWhenDeleted);
            }
            BOS.CacheBase().Banks().UpdateTS();
        }

        public void EditOnlyBankCode(string OldCode, string NewCode, byte[] TS)
        {
            ValidateDelete(OldCode);

            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_EditOnlyBankCode";
                cmd.Parameters.Add("@OldCode", SqlDbType.NChar, CommonConstants.LenBank()).Value = OldCode;
                cmd.Parameters.Add("@NewCode", SqlDbType.NChar, CommonConstants.LenBank()).Value = NewCode;
                cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                cmd.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@Status"].Value) == 2)
                    throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, NewCode, Resources.Bank));
                if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
            BOS.CacheBase().Banks().UpdateTS();
        }
    }

    /// <summary>
    /// Immutable snapshot of one bank. Matched compares the key to Code with case-sensitive ordinal
    /// string equality, and a non-string key throws InvalidCastException.
    /// </summary>
    public class BanksRow : IMatchedUpdateKey
    {
        public string Code { get;}
        public string Caption { get;}
        public string IBANCODE { get; }
        public string SWIFTCODE { get; }
        public byte[] TS { get; }

        public bool Matched(object key)
        {
            return (string)key == Code;
        }

        public BanksRow(string code, string caption, string ibanCode, string swiftCode, byte[] ts)
        {
            Code = code;
            Caption = caption;
            IBANCODE = ibanCode;
            SWIFTCODE = swiftCode;
            TS = ts;
        }
    }
}
