using System;
using System.Data.SqlClient;

using QuataVik.Core;

namespace QuataVik.Core
{
    /// <summary>Менеджер параметров базы данных</summary>
    public class ParamManagerBase
    {
        // версия базы данных
        public const short DBVersionID = 2;
        // баз данных повідомлення при закритті вікна
        private const short QuestWhenCloseWindID = 35;
        // назва компанії
        public const short CompanyNameID = 50;
        // Фiрмовi шаблони друкованих форм
        private const short TemplateParamsOffset = 400;
        // Бэкап на локальный диск
        public const short OnlineBackUpID = 370;
        /// <summary>
        /// These backup IDs are fixed, unlike the automatic backup IDs below, which depend on the
        /// system type.
        /// </summary>
        public const short LocalBackUpID = 371;
        public const short LocalBackUpPathID = 372;
        /// <summary>
        /// This setting is read and written per user through get_/set_FilterPopupModeExcel, with
        /// fallback to the common value.
        /// </summary>
        public const short FilterPopupModeExcelID = 373;
        // эксклюзивный режим БД
        public const short DBExclusiveModeID = 374;
        /// <summary>
        /// This message is only read and written as a common setting, through DBExclusiveModeMsg.
        /// </summary>
        public const short DBExclusiveModeMsgID = 375;
        //Favorite Items
        public const short FavoriteItems = 6000;
        //Навигатор
        public const short NavigatorState = 7000;

        public const short UserAWPNavigatorNameId = 7010; // признак АРМа для списков пользователей

        // если сетевого подключения нет ни на сервер, ни на ftp заливать БД
        // работаем через локальную копию
        protected bool EmergencyMode { get; set; }

        /// <summary>
        /// When this is not null it takes priority over _Connection in the Connection property.
        /// </summary>
        protected BusinessObjectsServerBase myBOS;

        /// <summary>
        /// With a server object the stored connection stays null, and each command asks the server
        /// for its connection.
        /// </summary>
        public ParamManagerBase(BusinessObjectsServerBase BOS, bool IsEmergencyMode)
        {
            this.myBOS = BOS;
            this.EmergencyMode = IsEmergencyMode;
            _Connection = null; // значение по умолчанию
        }
        
        // общий конструктор для внутреннего пользования в различных классах.
        // конструктор на основе системного соединения.
        public ParamManagerBase(SqlConnection connection)
        {
            // Without a server object, Connection returns the connection passed here, and
            // emergency mode is off.
            myBOS = null;  // значение по умолчанию
            EmergencyMode = false;  // значение по умолчанию
            _Connection = connection;
        }

        private SqlConnection _Connection;
        /// <summary>
        /// Every command reads this property once, so with a server the connection is fetched per
        /// command. With the SqlConnection constructor, nothing in this class opens the connection,
        /// so it has to be open already for ExecuteScalar or ExecuteNonQuery to work.
        /// </summary>
        protected SqlConnection Connection
        {
            get
            {
                if (myBOS == null)
                    return _Connection;
                else
                    return myBOS.Connection();
            }
        }

        /// <summary>
        /// ExecuteScalar returns null when no PARAMS row matches, and callers take null to mean the
        /// parameter is missing. A NULL fVALUE comes back as DBNull, whose ToString gives "".
        /// </summary>
        protected string GetParamValue(short ParID)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandText = "SELECT fVALUE FROM PARAMS WHERE fPARID = @PARAMID";
                SqlParameter spParamId = cmd.Parameters.Add("@PARAMID", System.Data.SqlDbType.SmallInt);
                spParamId.Value = ParID;

                object res = cmd.ExecuteScalar();
                if (res == null)
                    return null;
                else
                    return res.ToString();
            }
        }

        /// <summary>
        /// A user value overrides the common one. For example, a call with ID 35 and user 5 first
        /// looks for a USERPARAMS row for that pair, and only if there is none does it return the
        /// PARAMS value for 35 (or null). UserID -1 skips the user table entirely.
        /// </summary>
        private string GetParamValue(short ParID, short UserID)
        {
            if (UserID == -1)
                return this.GetParamValue(ParID);

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandText = "SELECT fVALUE FROM USERPARAMS WHERE fPARAMID = @PARAMID AND fUSERID = @USERID";
                SqlParameter spUserId = cmd.Parameters.Add("@USERID", System.Data.SqlDbType.SmallInt);
                spUserId.Value = UserID;
                SqlParameter spParamId = cmd.Parameters.Add("@PARAMID", System.Data.SqlDbType.SmallInt);
                spParamId.Value = ParID;

                object res = cmd.ExecuteScalar();
                if (res == null)
                    return GetParamValue(ParID);
                else
                    return res.ToString();
            }
        }

        /// <summary>
        /// This getter never throws for a missing parameter: a null result becomes "", and in
        /// emergency mode "" is returned without a query.
        /// </summary>
        public string GetStringParam(short ParID, short UserID = -1)
        {
            if (EmergencyMode) 
                return "";
            string res = this.GetParamValue(ParID, UserID);
            switch (res)
            {
                case null:
                    return "";
                default:
                    return res.ToString();
            }
        }

        /// <summary>
        /// A missing parameter throws ASException with the ID. A value that is blank after
        /// trimming, or "00000000", gives null, which matches SetDateParam storing null as a single
        /// space. Any other value is parsed as YYYYMMDD.
        /// </summary>
        public DateTime? GetDateParam(short ParID, short UserID = -1)
        {
            if (EmergencyMode) 
                return null;
            string res = this.GetParamValue(ParID, UserID);
            switch (res)
            {
                case null:
                    throw new ASException(string.Format(QuataVik.Core.Resources.ParameterNotFound, ParID));
                default:
                    res = res.Trim();
                    if (res != "00000000" && !String.IsNullOrEmpty(res))
                        return res.YYYYMMDDToDate();
                    else
                        return null;
            }
        }

        /// <summary>
        /// A missing row throws, but text that is not an integer, such as "12a" or "", quietly
        /// gives 0. In emergency mode 0 is returned without a query.
        /// </summary>
        public int GetIntegerParam(short ParID, short UserID = -1)
        {
            if (EmergencyMode) 
                return 0;
            string res = this.GetParamValue(ParID, UserID);
            switch (res)
            {
                case null:
                    throw new ASException(string.Format(QuataVik.Core.Resources.ParameterNotFound, ParID));
                default:
                    int val;
                    if (Int32.TryParse(res, out val))
                        return val;
                    else
                        return 0;
            }
        }

        /// <summary>
        /// This follows the same pattern as GetIntegerParam. decimal.TryParse uses the current
        /// culture, as does the decimal ToString in SetDecimalParam.
        /// </summary>
        public decimal GetDecimalParam(short ParID, short UserID = -1)
        {
            if (EmergencyMode) 
                return 0;
            string res = this.GetParamValue(ParID, UserID);
            switch (res)
            {
                case null:
                    throw new ASException(string.Format(QuataVik.Core.Resources.ParameterNotFound, ParID));
                default:
                    decimal val;
                    if (decimal.TryParse(res, out val))
                        return val;
                    else
                        return 0;
            }
        }

        /// <summary>
        /// A missing row throws; otherwise the text goes through the CBool extension.
        /// </summary>
        public bool GetBoolParam(short ParID, short UserID = -1)
        {
            if (EmergencyMode) 
                return false;
            string res = this.GetParamValue(ParID, UserID);
            switch (res)
            {
                case null:
                    throw new ASException(string.Format(QuataVik.Core.Resources.ParameterNotFound, ParID));
                default:
                    return res.CBool();
            }
        }

        /// <summary>
        /// This writes the common value as update-then-insert. If the UPDATE changed no row, the
        /// same command is reused with its parameters as an INSERT, so the first write for an ID
        /// creates its row. The value parameter is sized NVarChar 255.
        /// </summary>
        protected virtual void SetParamValue(short ParID, string ParValue)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandText = "UPDATE PARAMS SET fVALUE = @PARAMVALUE WHERE fPARID = @PARAMID";
                SqlParameter spParamId = cmd.Parameters.Add("@PARAMID", System.Data.SqlDbType.SmallInt);
                spParamId.Value = ParID;
                SqlParameter spParamValue = cmd.Parameters.Add("@PARAMVALUE", System.Data.SqlDbType.NVarChar, 255);
                spParamValue.Value = ParValue;

                if (cmd.ExecuteNonQuery() == 0)
                {
                    cmd.CommandText = "INSERT INTO PARAMS(fPARID, fVALUE) values (@PARAMID, @PARAMVALUE)";
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// UserID -1 writes the common value. Otherwise, unless forced, the new value is compared
        /// with the common one: if they are equal the user row is deleted so reads fall back, and
        /// if they differ the flag is set and the user row is written. For example, with common
        /// "True", user 5 setting "True" removes that user's row, while setting "False" writes one.
        /// When forced, the user row is written with no comparison.
        /// </summary>
        protected virtual void SetParamValue(short ParID, string ParValue, short UserID, bool IsAlwaysUpdateUserParamValue = false)
        {
            if (UserID == -1)
            {
                SetParamValue(ParID, ParValue);
                return;
            }
            // если значение пользователя совпадает с общим - пользовательский параметр удаляется
            if (!IsAlwaysUpdateUserParamValue)
            {
                string defVal = GetParamValue(ParID);
                if (ParValue == defVal)
                    DeleteUserParam(ParID, UserID);
                else
                    IsAlwaysUpdateUserParamValue = true;
            }

            if (IsAlwaysUpdateUserParamValue)
                UpdateUserParamValue(ParID, ParValue, UserID);
        }

        /// <summary>
        /// Deleting a user row that does not exist affects nothing and raises no error.
        /// </summary>
        protected internal virtual void DeleteUserParam(short ParID, short UserID)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandText = "DELETE from USERPARAMS WHERE fPARAMID = @PARAMID and fUSERID = @USERID";
                SqlParameter spUserId = cmd.Parameters.Add("@USERID", System.Data.SqlDbType.SmallInt);
                spUserId.Value = UserID;
                SqlParameter spParamId = cmd.Parameters.Add("@PARAMID", System.Data.SqlDbType.SmallInt);
                spParamId.Value = ParID;
                cmd.ExecuteNonQuery();
            }
        }

        protected virtual void UpdateUserParamValue(short ParID, string ParValue, short UserID)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = Connection;

                cmd.CommandText =
    @"UPDATE USERPARAMS SET fVALUE = @PARAMVALUE WHERE fPARAMID = @PARAMID AND fUSERID = @USERID
IF @@ROWCOUNT=0 
 INSERT INTO USERPARAMS(fUSERID, fPARAMID, fVALUE) VALUES(@USERID, @PARAMID, @PARAMVALUE)";


                SqlParameter spUserId = cmd.Parameters.Add("@USERID", System.Data.SqlDbType.SmallInt);
                spUserId.Value = UserID;
                SqlParameter spParamId = cmd.Parameters.Add("@PARAMID", System.Data.SqlDbType.SmallInt);
                spParamId.Value = ParID;
                SqlParameter spParamValue = cmd.Parameters.Add("@PARAMVALUE", System.Data.SqlDbType.NVarChar, 255);
                spParamValue.Value = ParValue;
                cmd.ExecuteNonQuery();

            }
        }

        /// <summary>
        /// The last argument is passed on as IsAlwaysUpdateUserParamValue and defaults to true, so
        /// string values go straight to the user row without the compare-and-delete step that the
        /// other typed setters use by default.
        /// </summary>
        public void SetStringParam(short ParID, string ParValue, short UserID = -1, bool IsDeleteDefaultUserParam = true)
        {
            if (EmergencyMode) 
                return;
            SetParamValue(ParID, ParValue, UserID, IsDeleteDefaultUserParam);
        }

        /// <summary>
        /// Null is stored as a single space, which GetDateParam trims and reads back as null; a
        /// date is stored as YYYYMMDD text.
        /// </summary>
        public void SetDateParam(short ParID, DateTime? ParValue, short UserID = -1, bool IsAlwaysUpdateUserParamValue = false)
        {
            if (EmergencyMode) 
                return;

            string value = null;
            if (!ParValue.HasValue)
                value = " ";
            else
                value = ParValue.FormatYYYYMMDD();

            SetParamValue(ParID, value, UserID, IsAlwaysUpdateUserParamValue);
        }

        /// <summary>
        /// This writes a user value through the asp_addUserParam stored procedure in the named
        /// database rather than USERPARAMS on this connection. The name is bracket-quoted with ]
        /// doubled so it stays a single identifier. Here UserID is not checked for -1, and no
        /// comparison with the common value is made.
        /// </summary>
        public void SetDateParam(string DBName, short UserID, short ParamID, DateTime? NewValue)
        {
            string value = null;
            if (EmergencyMode) 
                return;

            if (!NewValue.HasValue)
                value = " ";
            else
                value = NewValue.FormatYYYYMMDD();

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandType = System.Data.CommandType.StoredProcedure;
                cmd.CommandText = "[" + (DBName ?? "").Replace("]", "]]") + "].dbo.asp_addUserParam";
                SqlParameter spKeyUserId = cmd.Parameters.Add("@UserId", System.Data.SqlDbType.SmallInt);
                spKeyUserId.Value = UserID;
                SqlParameter spKeyParamId = cmd.Parameters.Add("@ParamId", System.Data.SqlDbType.SmallInt);
                spKeyParamId.Value = ParamID;
                SqlParameter spKeyValue = cmd.Parameters.Add("@Value", System.Data.SqlDbType.NVarChar,255);
                spKeyValue.Value = value;

                cmd.ExecuteNonQuery();             
            }
        }

        public void SetIntegerParam(short ParID, int ParValue, short UserID = -1, bool IsAlwaysUpdateUserParamValue = false)
        {
            if (EmergencyMode) 
                return;
            SetParamValue(ParID, ParValue.ToString(), UserID, IsAlwaysUpdateUserParamValue);
        }

        /// <summary>
        /// The value is stored as bool.ToString(), i.e. "True" or "False", and read back through
        /// GetBoolParam.
        /// </summary>
        public void SetBoolParam(short ParID, bool ParValue, short UserID = -1, bool IsAlwaysUpdateUserParamValue = false)
        {
            if (EmergencyMode) 
                return;
            SetParamValue(ParID, ParValue.ToString(), UserID, IsAlwaysUpdateUserParamValue);
        }

        public void SetDecimalParam(short ParID, decimal ParValue, short UserID = -1, bool IsAlwaysUpdateUserParamValue = false)
        {
            if (EmergencyMode) 
                return;
            SetParamValue(ParID, ParValue.ToString(), UserID, IsAlwaysUpdateUserParamValue);
        }

        /// <summary>
        /// Navigator state is always written to the user's row (forced), under ID 7000.
        /// </summary>
        public void StoreNavigatorStateParam(short UserID, string ParValue)
        {
            if (EmergencyMode) 
                return;

            SetStringParam(NavigatorState, ParValue, UserID, true);
        }

        /// <summary>
        /// Favorite items are always written to the user's row (forced), under ID 6000.
        /// </summary>
        public void StoreFavoriteRibbonParams(short UserID, string ParValue)
        {
            if (EmergencyMode) 
                return;
            SetStringParam(FavoriteItems, ParValue, UserID, true);
        }
        
        /// <summary>
        /// The automatic backup settings use one set of IDs when SettingsHelper reports Trade or
        /// MarketPlace and another for every other system type. The type is read on each call.
        /// </summary>
        private short AutoBackUpID()
        {
            return QuataVik.Core.SettingsHelper.SystemType == SystemTypes.Trade || QuataVik.Core.SettingsHelper.SystemType == SystemTypes.MarketPlace ? (short)21 : (short)141;
        }

        private short AutoBackUpIntervalID()
        {
            return QuataVik.Core.SettingsHelper.SystemType == SystemTypes.Trade || QuataVik.Core.SettingsHelper.SystemType == SystemTypes.MarketPlace ? (short)22 : (short)142;
        }

        private short BackUpPromptID()
        {
            return QuataVik.Core.SettingsHelper.SystemType == SystemTypes.Trade || QuataVik.Core.SettingsHelper.SystemType == SystemTypes.MarketPlace ? (short)23 : (short)143;
        }


        /// <summary>
        /// This is a common setting: the getter throws if the row is missing, except in emergency
        /// mode, where it returns 0.
        /// </summary>
        public int DBVersion
        {
            get { return GetIntegerParam(DBVersionID); }
            set { SetIntegerParam(DBVersionID, value); }
        }

        /// <summary>
        /// A missing row yields "" rather than an exception.
        /// </summary>
        public string CompanyName
        {
            get { return GetStringParam(CompanyNameID); }
            set { SetStringParam(CompanyNameID, value); }
        }

        /// <summary>
        /// This reads the user's row if present, otherwise the common value; it throws only when
        /// neither exists.
        /// </summary>
        public bool get_QuestWhenCloseWind(short UserID)
        {
            return GetBoolParam(QuataVik.Core.ParamManagerBase.QuestWhenCloseWindID, UserID);
        }

        public void set_QuestWhenCloseWind(short UserID, bool value)
        {
            SetBoolParam(QuataVik.Core.ParamManagerBase.QuestWhenCloseWindID, value, UserID);
        }

        /// <summary>
        /// This ID is used only through the per-user get_/set_SpreadsheetMode pair.
        /// </summary>
        private const short SpreadsheetModeID = 350;
        public bool get_SpreadsheetMode(short UserID)
        {
            return GetBoolParam(SpreadsheetModeID, UserID);
        }

        public void set_SpreadsheetMode(short UserID, bool value)
        {
            SetBoolParam(SpreadsheetModeID, value, UserID);
        }

        public bool get_FilterPopupModeExcel(short UserID)
        {
            return GetBoolParam(FilterPopupModeExcelID, UserID);
        }

        public void set_FilterPopupModeExcel(short UserID, bool value)
        {
            SetBoolParam(FilterPopupModeExcelID, value, UserID);
        }

        /// <summary>
        /// Эксклюзивный режим БД
        /// </summary>
        public bool DBExclusiveMode
        {
            // The getter throws if the common row is missing.
            get { return GetBoolParam(DBExclusiveModeID); }
            set { SetBoolParam(DBExclusiveModeID, value); }
        }
        /// <summary>
        /// Сообщение в Эксклюзивном режиме БД
        /// </summary>
        public string DBExclusiveModeMsg
        {
            get { return GetStringParam(DBExclusiveModeMsgID); }
            set { SetStringParam(DBExclusiveModeMsgID, value); }
        }

        
        /// <summary>
        /// The ID is recomputed on every get and set, so both follow the current system type.
        /// </summary>
        public bool AutoBackUp
        {
            get { return GetBoolParam(AutoBackUpID()); }
            set { SetBoolParam(AutoBackUpID(), value); }
        }

        public int AutoBackUpInterval
        {
            get { return GetIntegerParam(AutoBackUpIntervalID()); }
            set { SetIntegerParam(AutoBackUpIntervalID(), value); }
        }

        public bool BackUpPrompt
        {
            get { return GetBoolParam(BackUpPromptID()); }
            set { SetBoolParam(BackUpPromptID(), value); }
        }

        /// <summary>
        /// This uses the fixed ID 370, whatever the system type.
        /// </summary>
        public bool OnlineBackUp 
        { 
            get { return GetBoolParam(OnlineBackUpID); }
            set { SetBoolParam(OnlineBackUpID, value); } 
        }

        public bool LocalBackUp 
        { 
            get { return GetBoolParam(LocalBackUpID); }
            set { SetBoolParam(LocalBackUpID, value); }
        }

        /// <summary>
        /// A missing path reads as "".
        /// </summary>
        public string LocalBackUpPath 
        { 
            get { return GetStringParam(LocalBackUpPathID); }
            set { SetStringParam(LocalBackUpPathID, value); }
        }

        /// <summary>
        /// The per-user settings below read as indexed properties: PrintTemplate[docType, UserID]
        /// in C#, PrintTemplate(docType, UserID) and QuestWhenCloseWind(UserID) in Visual Basic.
        /// </summary>
        public ParamIndexer<string> PrintTemplate { get { return new ParamIndexer<string>(get_PrintTemplate, set_PrintTemplate); } }
        /// <summary>
        /// The lambdas ignore the docType argument, so QuestWhenCloseWind[5] and
        /// QuestWhenCloseWind[3, 5] read and write the same value.
        /// </summary>
        public ParamIndexer<bool> QuestWhenCloseWind { get { return new ParamIndexer<bool>((d, u) => get_QuestWhenCloseWind(u), (d, u, v) => set_QuestWhenCloseWind(u, v)); } }
        public ParamIndexer<bool> SpreadsheetMode { get { return new ParamIndexer<bool>((d, u) => get_SpreadsheetMode(u), (d, u, v) => set_SpreadsheetMode(u, v)); } }
        public ParamIndexer<bool> FilterPopupModeExcel { get { return new ParamIndexer<bool>((d, u) => get_FilterPopupModeExcel(u), (d, u, v) => set_FilterPopupModeExcel(u, v)); } }

        /// <summary>
        /// This binds a getter and setter that take docType and user ID. A new instance is created
        /// on each property access, and it holds only the delegates, not any values.
        /// </summary>
        public class ParamIndexer<T>
        {
            private readonly Func<byte, short, T> mGet;
            private readonly Action<byte, short, T> mSet;

            public ParamIndexer(Func<byte, short, T> get, Action<byte, short, T> set)
            {
                mGet = get;
                mSet = set;
            }

            public T this[byte docType, short UserID]
            {
                get { return mGet(docType, UserID); }
                set { mSet(docType, UserID, value); }
            }

            /// <summary>
            /// The single-index form passes docType 0; for PrintTemplate that selects ID 400.
            /// </summary>
            public T this[short UserID]
            {
                get { return mGet(0, UserID); }
                set { mSet(0, UserID, value); }
            }
        }

        /// <summary>
        /// docType is added to the offset: docType 3 maps to ID 403, and the byte maximum of 255
        /// maps to 655, which fits in a short.
        /// </summary>
        public string get_PrintTemplate(byte docType, short UserID)
        {
            short ID = (short)(docType + TemplateParamsOffset);
            return GetStringParam(ID, UserID);
        }

        public void set_PrintTemplate(byte docType, short UserID, string value)
        {
            short ID = (short)(docType + TemplateParamsOffset);
            SetStringParam(ID, value, UserID);
        }

        public string get_UserAWPNavigatorName(short UserID)
        {
            return GetStringParam(UserAWPNavigatorNameId, UserID);
        }

        public void set_UserAWPNavigatorName(short UserID, string value)
        {
            SetStringParam(UserAWPNavigatorNameId, value, UserID);
        }

        /// <summary>
        /// The base implementation returns 0 and discards assigned values; derived classes can
        /// override both.
        /// </summary>
        public virtual int B2BActorId
        {
            get
            {
                return 0;
            }
            set { }
        }

        /// <summary>
        /// The base implementation returns "" and discards assigned values.
        /// </summary>
        public virtual string B2BActorName
        {
            get
            {
                return "";
            }
            set { }
        }
    }
}
