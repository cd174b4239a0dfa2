/*
 * Lists exchange rates from the CURREXCHG table and adds, edits and deletes them through stored
 * procedures. One query builder serves both a full load and a single-row refresh. It applies the
 * optional date range and currency filters, then either orders the result or narrows it to one
 * date and currency. BeforeFillRows caches column ordinals that ProcessDataReaderRow then uses for
 * each row, so it has to run first. Edits and deletes pass the row's timestamp and treat a zero
 * row count as a conflicting change.
 */
using System;
using System.Data.SqlClient;

namespace QuataVik.Core.Directories
{
    public class RatesOfExchangeDataProvider : UpdatableDataProviderBase<RatesOfExchangeRow, BusinessObjectsServerBase>
    {
        #region DataReader ordinal
        /// <summary>
        /// Column positions are looked up once per reader in BeforeFillRows.
        /// </summary>
        private int fDateOrdinal;
        private int fCurrOrdinal;
        private int fRateOrdinal;
        private int fBaseOrdinal;
        private int fTSOrdinal;
        #endregion

        #region Фильтр
        /// <summary>
        /// Null dates add no condition; Curr goes through SplitSelected and CreateSQLListCondition.
        /// </summary>
        public DateTime? DateBegin { get; set; } = null;
        public DateTime? DateEnd { get; set; } = null;
        public string Curr { get; set; } = String.Empty;
        #endregion

        public RatesOfExchangeDataProvider(BusinessObjectsServerBase BOS) : base(BOS) { }

        protected override SqlCommand MakeSQLCommand() {
            return InnerMakeUpdatedSQLCommand();
        }

        protected override SqlCommand MakeUpdatedSQLCommand(object Key) {
            return InnerMakeUpdatedSQLCommand(Key);
        }

        /// <summary>
        /// With no key, the command selects every filtered row ordered by date and currency. With a
        /// key, it keeps the filters and adds an exact date and currency match, so a row outside
        /// the current filters is not returned on refresh.
        /// </summary>
        private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null) {
            // The constant WHERE 1 = 1 lets each following condition start with AND, whether or
            // not an earlier one was added.
            SqlCommand cmd = new SqlCommand()
            {
                Connection = BOS.Connection(),
                CommandText = " SELECT fDATE, fCUR, fRATE, fBASE, fTS " +
                              " FROM CURREXCHG " +
                              " WHERE 1 = 1 "
            };

            if (DateBegin.HasValue) { 
              cmd.CommandText += " AND fDATE >= @DateBegin ";
              // Dates are bound as SmallDateTime parameters rather than placed in the command
              // text.
              cmd.Parameters.Add("@DateBegin", System.Data.SqlDbType.SmallDateTime).Value = DateBegin;
            }
            
            if (DateEnd.HasValue) 
            {
              cmd.CommandText += " AND fDATE <= @DateEnd ";
              cmd.Parameters.Add("@DateEnd", System.Data.SqlDbType.SmallDateTime).Value = DateEnd;
            }
            
            cmd.CommandText += Curr.SplitSelected().CreateSQLListCondition("fCUR", true, false);

            if (Key == null)
            {
              cmd.CommandText += " ORDER BY fDATE, fCUR";
            }
            else
            {
              cmd.CommandText += " And fDATE = @Date AND fCUR =  @CurrUpd ";
              // The key must be a RatesOfExchangeRowKey; anything else throws InvalidCastException
              // here.
              RatesOfExchangeRow.RatesOfExchangeRowKey Key2 = (RatesOfExchangeRow.RatesOfExchangeRowKey)Key;
              cmd.Parameters.Add("@Date", System.Data.SqlDbType.SmallDateTime).Value = Key2.Date;
              cmd.Parameters.Add("@CurrUpd", System.Data.SqlDbType.NChar, 3).Value = Key2.Curr;
            }

            return cmd;
        }

        protected override void BeforeFillRows(SqlDataReader reader)
        {
          // Looking up ordinals by name once keeps the per-row reads independent of the column
          // order in the SELECT.
          fCurrOrdinal = reader.GetOrdinal("fCUR");
          fDateOrdinal = reader.GetOrdinal("fDATE");
          fRateOrdinal = reader.GetOrdinal("fRATE");
          fBaseOrdinal = reader.GetOrdinal("fBASE");
          fTSOrdinal = reader.GetOrdinal("fTS");      
        }

        protected override void ProcessDataReaderRow(SqlDataReader reader)
        {
          RatesOfExchangeRow Row = new RatesOfExchangeRow()
          {
            Curr = reader.GetString(fCurrOrdinal),
            Date = reader.GetDateTime(fDateOrdinal),
            Rate = reader.GetDecimal(fRateOrdinal),
            Base = reader.GetDecimal(fBaseOrdinal)
          };
          // Copies the 8-byte timestamp into the array the row already allocates.
          reader.GetBytes(fTSOrdinal, 0, Row.TS, 0, 8);

          AddRow(Row);
        }

        public void Add(DateTime dDate, string Curr, decimal Rate, decimal Base)
        {
          Curr = SettingsHelper.RemoveIllegalChars(Curr);

          // This check runs after illegal characters are removed, so input made only of such
          // characters counts as empty.
          if (string.IsNullOrWhiteSpace(Curr))
            throw new ASException(String.Format(Resources.FieldIsEmpty, Resources.Currency), "Curr");
          
          if (BOS.CacheBase().Currencies().GetCurrencyByCode(Curr, true) == null)
          {
            string mesg = String.Format(Resources.CurrMTHiNotExist, Curr.Trim());
            // In ConvertMode, an unknown currency is only reported to ListenMessage under
            // CURREXCHG and the rate is skipped; otherwise it throws against the Curr field.
            if (BOS.ConvertMode)
            {
              BOS.ListenMessage(mesg, "CURREXCHG");
              return;
            }
            else
              throw new ASException(mesg, "Curr");
          }

          using (SqlCommand Cmd = new SqlCommand())
          {
            Cmd.Connection = BOS.Connection();
            Cmd.CommandType = System.Data.CommandType.StoredProcedure;
            Cmd.CommandText = "asp_addCurrRate";
            Cmd.Parameters.Add("@Date", System.Data.SqlDbType.SmallDateTime).Value = dDate;
            Cmd.Parameters.Add("@Cur", System.Data.SqlDbType.NChar, 3).Value = Curr;
            Cmd.Parameters.Add("@Rate", System.Data.SqlDbType.Money).Value = Rate;
            Cmd.Parameters.Add("@Base", System.Data.SqlDbType.Money).Value = Base;
            Cmd.Parameters.Add("@Status", System.Data.SqlDbType.Int).Direction = System.Data.ParameterDirection.Output;
            Cmd.ExecuteNonQuery();
            // Status 2 becomes a duplicate error naming the currency and the date.
            if (Convert.ToInt32(Cmd.Parameters["@Status"].Value) == 2)
              throw new ASException(String.Format(Resources.RowWithCodeAndDateAlreadyExists, Curr, dDate.ToShortDateString(), Resources.ExchangeRate));
          }
        }

        /// <summary>
        /// Passes the caller's timestamp along with the new values; a row count of 0 is reported as
        /// the row having changed since it was read.
        /// </summary>
        public void Edit(DateTime dDate, string Curr, decimal Rate, decimal Base, byte[] TS)
        {
          using (SqlCommand Cmd = new SqlCommand())
          {
            Cmd.Connection = BOS.Connection();
            Cmd.CommandType = System.Data.CommandType.StoredProcedure;
            Cmd.CommandText = "asp_editCurrRate";
            Cmd.Parameters.Add("@Date", System.Data.SqlDbType.SmallDateTime).Value = dDate;
            Cmd.Parameters.Add("@Cur", System.Data.SqlDbType.NChar, 3).Value = Curr;
            Cmd.Parameters.Add("@Rate", System.Data.SqlDbType.Money).Value = Rate;
            Cmd.Parameters.Add("@Base", System.Data.SqlDbType.Money).Value = Base;
            Cmd.Parameters.Add("@TS", System.Data.SqlDbType.VarBinary, 8).Value = TS;
            Cmd.Parameters.Add("@RowCount", System.Data.SqlDbType.Int).Direction = System.Data.ParameterDirection.Output;
            Cmd.ExecuteNonQuery();
            if (Convert.ToInt32(Cmd.Parameters["@RowCount"].Value) == 0)
              throw new ASException(Resources.RowChangedWhenEdited);
          }
        }

        /// <summary>
        /// Uses the same timestamp check as Edit, raising the delete-specific message when no row
        /// is affected.
        /// </summary>
        public void Delete(DateTime dDate, string Curr, byte[] TS)
        {
          using (SqlCommand Cmd = new SqlCommand())
          {
            Cmd.Connection = BOS.Connection();
            Cmd.CommandType = System.Data.CommandType.StoredProcedure;
            Cmd.CommandText = "asp_deleteCurrRate";
            Cmd.Parameters.Add("@Date", System.Data.SqlDbType.SmallDateTime).Value = dDate;
            Cmd.Parameters.Add("@Cur", System.Data.SqlDbType.NChar, 3).Value = Curr;
            Cmd.Parameters.Add("@TS", System.Data.SqlDbType.VarBinary, 8).Value = TS;
            Cmd.Parameters.Add("@RowCount", System.Data.SqlDbType.Int).Direction = System.Data.ParameterDirection.Output;
            Cmd.ExecuteNonQuery();
            if (Convert.ToInt32(Cmd.Parameters["@RowCount"].Value) == 0)
              throw new ASException(Resources.RowChangedWhenDeleted);
          }
        }
    }
}
