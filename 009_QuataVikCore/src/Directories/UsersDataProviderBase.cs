/*
 * Maintains the user list, which is read with SQL rather than from a cache. MakeSQLCommand and
 * MakeUpdatedSQLCommand are both built by InnerMakeUpdatedSQLCommand on a master database
 * connection. BeforeFillRows resolves column ordinals from a reader, and ProcessDataReaderRow
 * turns each reader row into a UsersRow. The column list, the ordinal lookup and the row reader
 * all branch on SettingsHelper.SystemType, and only the Trade type reads a card number, so the
 * system type must stay the same across one fill. Most write methods take the caller's
 * SqlConnection, DeleteFromTablesAssociatedWithUser uses BOS.Connection(), and none of them
 * updates a cache TS.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using QuataVik.Core.ConnectionManagment;

namespace QuataVik.Core.Directories
{
    public class UsersDataProviderBase : UpdatableDataProviderBase<UsersRow, BusinessObjectsServerBase>
    {
        public UsersDataProviderBase(BusinessObjectsServerBase BOS) : base(BOS)
        {
            // Set in the constructor so the flag is in place before any fill runs.
            UsingSeperateConnection = true;
        }

        public short UserID => BOS.UserId;

        protected override SqlCommand MakeSQLCommand()
        {
            return InnerMakeUpdatedSQLCommand();
        }

        protected override SqlCommand MakeUpdatedSQLCommand(object Key)
        {
            return InnerMakeUpdatedSQLCommand(Key);
        }

        private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null)
        {
            // The connection comes from the connection manager's master database connection, not
            // from BOS.Connection().
            var cmd = new SqlCommand
            {
                Connection = BOS.ConnectionManager().CreateSQLMasterDBConnection(),
                CommandText = "SELECT fUSERID, fNAME, fCAPTION, fLOGIN, fADMIN "
            };
            // fCARDNUMBER is requested only for Trade; BeforeFillRows and ProcessDataReaderRow
            // read it under the same condition, so all three checks must stay in step.
            if (SettingsHelper.SystemType == SystemTypes.Trade)
            {
                cmd.CommandText += ", fCARDNUMBER ";
            }
            cmd.CommandText += ", fTS FROM USERS ";


            if (Key == null)
                cmd.CommandText += " ORDER BY fUSERID ";
            else
            {
                cmd.CommandText += " WHERE fUSERID = @UserID ";
                cmd.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = (short)Key;
            }

            return cmd;
        }

        /// <summary>
        /// Column positions are resolved once per reader in BeforeFillRows and reused for every
        /// row, so no name lookup happens per row.
        /// </summary>
        private int fUserIDOrdinal;
        private int fNameOrdinal;
        private int fCaptionOrdinal;
        private int fLoginOrdinal;
        private int fAdminOrdinal;
        private int fCardNumberOrdinal;

        private int fTSOrdinal;

        protected override void BeforeFillRows(SqlDataReader reader)
        {
            fUserIDOrdinal = reader.GetOrdinal("fUSERID");
            fNameOrdinal = reader.GetOrdinal("fNAME");
            fCaptionOrdinal = reader.GetOrdinal("fCAPTION");
            fLoginOrdinal = reader.GetOrdinal("fLOGIN");
            fAdminOrdinal = reader.GetOrdinal("fADMIN");
            if (SettingsHelper.SystemType == SystemTypes.Trade)
            {
                fCardNumberOrdinal = reader.GetOrdinal("fCARDNUMBER");
            } else {
                // Outside Trade there is no fCARDNUMBER column; 0 is only a placeholder, since
                // ProcessDataReaderRow never reads this ordinal there.
                fCardNumberOrdinal = 0;
            }
            fTSOrdinal = reader.GetOrdinal("fTS");
        }

        protected override void ProcessDataReaderRow(SqlDataReader reader)
        {
            // A fresh 8-byte array is made for each row, so each UsersRow owns its own TS bytes.
            var tS = new byte[8];
            reader.GetBytes(fTSOrdinal, 0, tS, 0, 8);
            // CardNumber ends up as an empty string outside Trade and when the column is NULL, and
            // is never null.
            string cardNumber = "";
            if (SettingsHelper.SystemType == SystemTypes.Trade)
            {
                if (!(reader.IsDBNull(fCardNumberOrdinal)))
                {
                    cardNumber = reader.GetString(fCardNumberOrdinal);
                } else
                {
                    cardNumber = "";
                }
            }
            // fNAME and fCAPTION are read with GetString, which throws on a NULL value, so those
            // columns must be filled for every user.
            var row =
                new UsersRow(reader.GetInt16(fUserIDOrdinal), reader.GetString(fNameOrdinal), 
                    reader.GetString(fCaptionOrdinal), reader.GetBoolean(fLoginOrdinal), reader.GetBoolean(fAdminOrdinal), cardNumber, tS);
            AddRow(row);
        }

        public void Add(string Name, string Caption, string Password, bool Login, bool Admin, SqlConnection conn)
        {
            // Name and Caption are cleaned, and the password is turned into the hash bytes that go
            // into the 16-byte @Password parameter.
            Name = SettingsHelper.RemoveIllegalChars(Name);
            Caption = SettingsHelper.RemoveIllegalChars(Caption);
            var passwordBytes = ConnectionsManager.GenerateMD5Hash(Password);
            using (var cmd = conn.CreateCommand())
            {
                // Probes the database for any routine with a @FirstUserID parameter, and the
                // result decides whether asp_addUser is sent that extra parameter. The same
                // command object is then switched to a stored procedure call.
                cmd.CommandText =
                     "SELECT DISTINCT SPECIFIC_NAME FROM INFORMATION_SCHEMA.PARAMETERS WHERE PARAMETER_NAME = '@FirstUserID' ";
                var firstUserVersion = cmd.ExecuteScalar() != null;

                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_addUser";
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenMaxUsrName()).Value = Name;
                cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;
                cmd.Parameters.Add("@Password", SqlDbType.VarBinary, 16).Value = passwordBytes;
                cmd.Parameters.Add("@Login", SqlDbType.Bit).Value = Login;
                cmd.Parameters.Add("@Admin", SqlDbType.Bit).Value = Admin;

                if (firstUserVersion)
                {
                    // Sent as 0, and only when the probe above found the parameter.
                    cmd.Parameters.Add("@FirstUserID", SqlDbType.SmallInt).Value = 0;
                }

                cmd.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                // A @Status of 2 means the name is already in use; the message shows the cleaned
                // name.
                if (Convert.ToInt32(cmd.Parameters["@Status"].Value) == 2)
                    throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, Name, Resources.UserName));
            }
        }

        public void Add(string Name, string Caption, string Password, string CardNumber, bool Login, bool Admin, SqlConnection conn)
        {
            Name = SettingsHelper.RemoveIllegalChars(Name);
            Caption = SettingsHelper.RemoveIllegalChars(Caption);
            var passwordBytes = ConnectionsManager.GenerateMD5Hash(Password);
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_addUserWithCardNumber";
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenMaxUsrName()).Value = Name;
                cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;
                cmd.Parameters.Add("@Password", SqlDbType.VarBinary, 16).Value = passwordBytes;
                cmd.Parameters.Add("@CardNumber", SqlDbType.NVarChar, 50).Value = CardNumber;
                cmd.Parameters.Add("@Login", SqlDbType.Bit).Value = Login;
                cmd.Parameters.Add("@Admin", SqlDbType.Bit).Value = Admin;

                cmd.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@Status"].Value) == 2)
                    throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, Name, Resources.UserName));
            }
        }

        public void Edit(short UserID, string Caption, string Password, bool ChangePassword, bool Login, bool Admin, byte[] TS, SqlConnection conn)
        {
            Caption = SettingsHelper.RemoveIllegalChars(Caption);
            // The password is hashed even when ChangePassword is false; the flag is passed to the
            // procedure alongside the hash.
            var passwordBytes = ConnectionsManager.GenerateMD5Hash(Password);
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_editUser";
                cmd.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;
                cmd.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;
                cmd.Parameters.Add("@Password", SqlDbType.VarBinary, 16).Value = passwordBytes;
                cmd.Parameters.Add("@ChangePassword", SqlDbType.Bit).Value = ChangePassword;
                cmd.Parameters.Add("@Login", SqlDbType.Bit).Value = Login;
                cmd.Parameters.Add("@Admin", SqlDbType.Bit).Value = Admin;
                cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
                    throw new ASException(Resources.RowChangedWhenEdited);
            }
        }

        /// <summary>
        /// Refuses to delete the signed-in user (BOS.UserId) or the user named exactly ADMIN,
        /// compared case-sensitively. None of the delete methods below call it themselves.
        /// </summary>
        public virtual void ValidateDelete(short UserID, string Name)
        {
            if (UserID == BOS.UserId)
                throw new ASException(Resources.UserCanntRemoveMyself);
            if (Name == "ADMIN")
                throw new ASException(string.Format(Resources.UserCanntRemoveADMIN, "ADMIN"));
        }

        public void DeleteFromUSERS(short UserID, byte[] TS, SqlConnection conn)
        {
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_deleteUser";
                cmd.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;
                cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();

                if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
                    throw new ASException(Resources.RowChangedWhenDeleted);
            }
        }

        /// <summary>
        /// Runs asp_deleteUserDBbyUser for the user and reads no output, so nothing here reports
        /// whether anything was removed.
        /// </summary>
        public void DeleteFromUSERDB(short UserID, SqlConnection conn)
        {
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "asp_deleteUserDBbyUser";
                cmd.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;
                cmd.ExecuteNonQuery();
            }
        }

        public virtual void DeleteFromTablesAssociatedWithUser(short UserID)
        {
            using (var cmd = new SqlCommand())
            {
                cmd.Connection = BOS.Connection();
                cmd.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;
                cmd.CommandText = "DELETE FROM STORAGEACCESS WHERE fUSERID = @UserID ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "DELETE FROM USERPARAMS WHERE fUSERID = @UserID ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "DELETE FROM USERACCESS WHERE fUSERID = @UserID ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Returns -1 when no user has this name. TOP(1) without ORDER BY returns any one match if
        /// several rows share the name.
        /// </summary>
        public short GetUserIDbyName(string Name, SqlConnection conn)
        {
            var userID = (short)-1;
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = "SELECT TOP(1) fUSERID FROM USERS WHERE fNAME = @Name ";
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, CommonConstants.LenMaxUsrName()).Value = Name;
                using (var reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                        userID = reader.GetInt16(reader.GetOrdinal("fUSERID"));
                }
            }
            return userID;
        }
    }

    /// <summary>
    /// Snapshot of one user whose setters are private, so values are set only through the
    /// constructor. Matched unboxes the key as short, so the key must be a boxed short, the same
    /// type used in InnerMakeUpdatedSQLCommand.
    /// </summary>
    public class UsersRow : IMatchedUpdateKey
    {
        public short UserID { get; private set; }
        public string Name { get; private set; }
        public string Caption { get; private set; }
        public bool Login { get; private set; }
        public bool Admin { get; private set; }
        public string CardNumber { get; private set; }
        public byte[] TS { get; private set; }

        public bool Matched(object key)
        {
            return (short)key == UserID;
        }

        public UsersRow(short UserID, string Name, string Caption, bool Login, bool Admin, string CardNumber, byte[] TS)
        {
            this.UserID = UserID;
            this.Name = Name;
            this.Caption = Caption;
            this.Login = Login;
            this.Admin = Admin;
            this.CardNumber = CardNumber;
            this.TS = TS;
        }
    }
}
