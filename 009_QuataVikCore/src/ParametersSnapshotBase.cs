/*
 * Loads every common parameter, and optionally one user's parameters, into dictionaries once at
 * construction, then answers typed lookups from memory with no further queries. Values written to
 * the database afterwards are not seen. The Get*Param methods read only common values, while the
 * GetUser*Param methods prefer the user value and fall back to the common one. A missing value
 * gives "" for strings and ASException for the other types, and the conversion rules match
 * ParamManagerBase.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace QuataVik.Core
{
    /// <summary>
    /// Снимок параметров базы. Предназначен для удобного и быстрого доступа к 
    /// параметрам базы. Не использовать в параметрах, которые могут меняться во время сеанса работы
    /// 
    /// </summary>
    public class ParametersSnapshotBase
    {
        /// <summary>
        /// This is keyed by fPARID and filled once in LoadData; the getters only read it.
        /// </summary>
        protected Dictionary<short, string> Parameters;
        // параметры пользователя
        protected Dictionary<short, string> UserParameters;

        /// <summary>
        /// User ID -1 means no user: UserParameters stays empty, so the user getters return common
        /// values.
        /// </summary>
        protected ParametersSnapshotBase(SqlConnection connection)
        {
            LoadData(connection, -1);
        }

        protected ParametersSnapshotBase(SqlConnection connection, short userid)
        {
            LoadData(connection, userid);
        }

        /// <summary>
        /// Each call replaces both dictionaries rather than merging into them. Dictionary.Add
        /// throws if the reader returns the same ID twice.
        /// </summary>
        private void LoadData(SqlConnection connection, short userid)
        {
            Parameters = new Dictionary<short, string>();
            using (SqlCommand OpQuery = new SqlCommand())
            {
                OpQuery.Connection = connection;
                OpQuery.CommandText = "select fPARID, fVALUE from PARAMS with(nolock)";
                using (SqlDataReader R = OpQuery.ExecuteReader())
                {
                    while (R.Read())
                        Parameters.Add(R.GetInt16(0), R.GetString(1));
                }
            }
            // This is always created, so user lookups work on an empty dictionary when no user was
            // given.
            UserParameters = new Dictionary<short, string>();
            if (userid != -1)
                using (SqlCommand OpQuery = new SqlCommand())
                {
                    OpQuery.Connection = connection;
                    OpQuery.CommandText = "select fPARAMID, fVALUE from USERPARAMS with(nolock) where fUSERID = @USERID";
                    OpQuery.Parameters.Add("@USERID", System.Data.SqlDbType.SmallInt).Value = userid;
                    using (SqlDataReader R = OpQuery.ExecuteReader())
                    {
                        while (R.Read())
                            UserParameters.Add(R.GetInt16(0), R.GetString(1));
                    }
                }
        }

        /// <summary>
        /// TryGetValue leaves res null when the ID is absent, and callers treat null as missing.
        /// </summary>
        protected string GetParamValue(short ParID)
        {
            string res;
            Parameters.TryGetValue(ParID, out res);
            return res;
        }

        /// <summary>
        /// For example, a user row for ID 35 wins; without it the common value for 35 is returned,
        /// and null if neither exists.
        /// </summary>
        private string GetUserParamValue(short ParID)
        {
            string res;
            if (UserParameters.TryGetValue(ParID, out res))
                return res;

            return GetParamValue(ParID);
        }

        public string GetStringParam(short ParID)
        {
            string res = GetParamValue(ParID);
            switch (res)
            {
                case null:
                    return "";
                default:
                    return res.ToString();
            }
        }

        public string GetUserStringParam(short ParID)
        {
            string res = GetUserParamValue(ParID);
            switch (res)
            {
                case null:
                    return "";
                default:
                    return res.ToString();
            }
        }

        /// <summary>
        /// Blank text or "00000000" gives null; any other value is parsed as YYYYMMDD.
        /// </summary>
        public DateTime? GetDateParam(short ParID)
        {
            string res = GetParamValue(ParID);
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

        public DateTime? GetUserDateParam(short ParID)
        {
            string res = GetUserParamValue(ParID);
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
        /// A missing ID throws, while text that is not an integer gives 0.
        /// </summary>
        public int GetIntegerParam(short ParID)
        {
            string res = GetParamValue(ParID);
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
        /// This looks up the user value first, then the common one, with the same missing and parse
        /// rules.
        /// </summary>
        public int GetUserIntegerParam(short ParID)
        {
            string res = GetUserParamValue(ParID);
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

        public decimal GetDecimalParam(short ParID)
        {
            string res = GetParamValue(ParID);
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

        public decimal GetUserDecimalParam(short ParID)
        {
            string res = GetUserParamValue(ParID);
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
        /// A missing ID throws; otherwise the text goes through the CBool extension.
        /// </summary>
        public bool GetBoolParam(short ParID)
        {
            string res = GetParamValue(ParID);
            switch (res)
            {
                case null:
                    throw new ASException(string.Format(QuataVik.Core.Resources.ParameterNotFound, ParID));
                default:
                    return res.CBool();
            }
        }

        public bool GetUserBoolParam(short ParID)
        {
            string res = GetUserParamValue(ParID);
            switch (res)
            {
                case null:
                    throw new ASException(string.Format(QuataVik.Core.Resources.ParameterNotFound, ParID));
                default:
                    return res.CBool();
            }
        }
    }
}
