/*
 * Provides shared database, cache and service helpers around one server object held in the
 * protected BOS field, through which most instance methods reach connections, the connection
 * manager, caches, core parameters, transactions and the b2b and cloud clients. Most methods build
 * a SqlCommand on BOS.Connection(), on a new master connection from BOS.ConnectionManager(), or on
 * a connection the caller passes in, run one parameterized statement and map the result to a list,
 * dictionary, stream or single value. Per-user dialog values and layouts are saved as text bodies,
 * updating first and inserting only when no row matched, and are read back by matching loaders.
 * Backup helpers branch on SettingsHelper.IsLocalDatabase between local file calls and server-side
 * master routines. Other methods compute account check keys, resolve bank captions and user access
 * from the BOS caches, import banks, query cloud products and update responses, and switch the
 * database into and out of exclusive mode.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data;
using System.Data.SqlClient;
using System.Resources;
using QuataVik.Core.ConnectionManagment;
using QuataVik.b2b;
using QuataVik.Core.Directories;
using QuataVik.Core.DirectoriesInner;
using System.Text;
using System.Linq;
using QuataVik.Core.Text;
using System.ServiceModel;
using File = System.IO.File;
using QuataVik.Cloud.Client.AS7X;
using System.Security.Cryptography.X509Certificates;
using QuataVik.Cloud.Client;
using QuataVik.Cloud.Client.Directories;
using QuataVik.Core.b2bClient;

namespace QuataVik.Core
{
  public abstract class CommonServicesBase
    {
        /// <summary>
        /// Server object supplied by the constructor; connections, caches, parameters, transactions
        /// and clients are reached through it. The static GetDatabaseId and the plain string
        /// helpers such as GetSettlementAccountKey do not use it.
        /// </summary>
        protected BusinessObjectsServerBase BOS;

        /// <summary>
        /// Stores the given server object as it is, without any check, so a null argument only
        /// fails later, when a method dereferences BOS.
        /// </summary>
        public CommonServicesBase(BusinessObjectsServerBase BOS)
        {
            this.BOS = BOS;
        }


        /// <summary>
        /// Opens its own master-database connection, disposed when the call ends, and returns every
        /// fUSERID in USERS as short values in whatever order the server sends them, because the
        /// query has no ORDER BY. An empty table gives an empty list, never null.
        /// </summary>
        public List<short> GetListOfUsers()
        {
            int fUSERID = 0;
            List<short> retList = new List<short>();

            using (SqlConnection SQLMasterConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = SQLMasterConnection;
                command.CommandText = "SELECT fUSERID FROM USERS";

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    fUSERID = reader.GetOrdinal("fUSERID");

                    while (reader.Read())
                        retList.Add(reader.GetInt16(fUSERID));
                }
            }

            return retList;
        }

        /// <summary>
        /// Returns the ids of users that USERDB links to DBName, on a fresh master connection. The
        /// inner join with USERS drops USERDB rows whose user is no longer in USERS, and DISTINCT
        /// collapses duplicate links, so each id appears once. No match gives an empty list.
        /// </summary>
        public List<short> GetListOfPermittedUsers(string DBName)
        {
            int fUSERID = 0;
            List<short> retList = new List<short>();

            using (SqlConnection SQLMasterConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = SQLMasterConnection;
                command.CommandText = @"SELECT DISTINCT UD.fUSERID" +
                    " FROM USERDB AS UD INNER JOIN USERS AS U " +
                    "        ON UD.fUSERID = U.fUSERID" +
                    " WHERE UD.fDBNAME = @DBNAME";
                // Declared as NVarChar(20), so at most 20 characters of DBName are sent and a
                // longer name is compared in that shortened form.
                command.Parameters.Add("@DBNAME", SqlDbType.NVarChar, 20).Value = DBName;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    fUSERID = reader.GetOrdinal("fUSERID");

                    while (reader.Read())
                        retList.Add(reader.GetInt16(fUSERID));
                }
            }

            return retList;
        }

        /// <summary>
        /// Does nothing in emergency mode or when the connection manager has no current context.
        /// Otherwise the clearing is left to that context, under the same conditions
        /// StoreOperationContext uses for recording.
        /// </summary>
        public void ClearOperationContext()
        {
            if (!BOS.EmergencyMode)
            {
                ConnectionContext connectionContext = BOS.ConnectionManager().Context;
                if (connectionContext != null)
                {
                    connectionContext.ClearOperationContext();
                }
            }
        }

        /// <summary>
        /// Hands the window and operation names to the connection manager's current context. It
        /// skips silently in emergency mode or when there is no context, so a caller may invoke it
        /// without checking either condition.
        /// </summary>
        public void StoreOperationContext(string window, string operation)
        {
            if (!BOS.EmergencyMode)
            {
                ConnectionContext connectionContext = BOS.ConnectionManager().Context;
                if (connectionContext != null)
                {
                    connectionContext.StoreOperationContext(window, operation);
                }
            }
        }


        /// <summary>
        /// Loads previously stored dialog values.
        /// </summary>
        /// <param name="UserID">The user id.</param>
        /// <param name="name">The name. Name either dialog caption or window name.</param>
        /// <example>
        /// var values = BOS.CommonServices.LoadDialogValues(BOS.UserId, this.Text);
        /// try
        /// {
        ///     edOrderDate.EditValue = DateTime.Parse(values["edOrderDate"]);
        ///     edFromDate.EditValue = DateTime.Parse(values["edFromDate"]);
        ///     edToDate.EditValue = DateTime.Parse(values["edToDate"]);
        ///     edAcquisitionDate.EditValue = DateTime.Parse(values["edAcquisitionDate"]);
        /// }
        /// catch { }
        ///</example>
        /// <returns>Dictionary< name, value> if user values are stored on server, otherwise null.</returns>
        public Dictionary<string, string> LoadDialogValues(Int32 UserID, string name)
        {
            // Stays null unless a row exists for the user and name with fSTORE equal to 1, so a
            // caller gets null both when nothing was stored and when a row was saved with the
            // store flag off.
            Dictionary<string, string> retVal = null;

            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOS.Connection();
                command.CommandText = @"SELECT fSTORE, fBODY FROM DIALOGVALUES " +
                " WHERE fUSERID = @USERID AND fNAME = @NAME ";

                command.Parameters.Add("@USERID", SqlDbType.SmallInt).Value = UserID;
                command.Parameters.Add("@NAME", SqlDbType.NVarChar, CommonConstants.LenMaxUsrName()).Value = name;

                // With SequentialAccess the columns of a row must be read in select order, which
                // is why fSTORE (column 0) is read before fBODY (column 1).
                using (SqlDataReader reader = command.ExecuteReader(CommandBehavior.SequentialAccess))
                {
                    if (reader.HasRows)
                    {
                        // Only the first row is read; any further rows with the same user and name
                        // are ignored.
                        reader.Read();
                        if (reader.GetInt16(0) == 1)
                        {
                            string bodyValue = SettingsHelper.ColumnToString(reader, 1);
                            int si;
                            string name1, val1;

                            retVal = new Dictionary<string, string>();
                            // The body is split on CR LF, with empty entries removed.
                            // StoreDialogValues writes a first line that holds a single space;
                            // that line has no colon and fails the check below, so it never
                            // becomes a key.
                            foreach(string s in bodyValue.Split(new string[] { "\r\n" },
                                StringSplitOptions.RemoveEmptyEntries))
                            {
                                // The code treats si as the 1-based position of the colon. For
                                // "edName:abc", si is 7, the name is Left(6) = "edName" and the
                                // value is Mid(8) = "abc". A result of 1 or less means there is no
                                // colon, or a colon at the very start with an empty name, and the
                                // line is skipped.
                                si = s.InStr(":", true);

                                if (si <= 1) continue;

                                name1 = s.Left(si - 1);
                                // Only trailing whitespace is trimmed from the value. The name is
                                // kept exactly as written, so the keys match what
                                // StoreDialogValues saved.
                                val1 = s.Mid(si + 1).TrimEnd();

                                // Dictionary.Add throws ArgumentException if the same name occurs
                                // twice in the body. A body written by StoreDialogValues comes
                                // from a dictionary, so its keys are distinct.
                                retVal.Add(name1, val1);
                            }
                        }

                        reader.Close();
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Stores  dialog values in server DB.
        /// </summary>
        /// <param name="UserID">The user id.</param>
        /// <param name="Name">The name.</param>
        /// <param name="storeValues">if set to <c>true</c> [store values].</param>
        /// <param name="values">The values.</param>
        /// <example>
        /// BOS.CommonServices.StoreDialogValues(BOS.UserId, this.Text, this.cbStoreDialogValues.Checked,
        /// new Dictionary<string, string>()
        /// {
        ///     {"edOrderDate", edOrderDate.EditValue != null ? edOrderDate.EditValue.ToString() : ""},
        ///     {"edFromDate", edFromDate.EditValue != null ? edFromDate.EditValue.ToString() : ""},
        ///     {"edToDate", edToDate.EditValue != null ? edToDate.EditValue.ToString()  : ""},
        ///     {"edAcquisitionDate", edAcquisitionDate.EditValue != null ? edAcquisitionDate.EditValue.ToString() : ""}
        /// });
        /// </example>
        public void StoreDialogValues(Int32 UserID, string Name, bool storeValues, Dictionary<string, string> values)
        {
            // Serializes values into the layout LoadDialogValues parses: a first line holding one
            // space, then one Key:Value line per entry, each ended by AppendLine. A null
            // dictionary stores only the first line, and a null value gives an entry whose value
            // is empty. The row is then updated in place and inserted only when no row matched.
            StringBuilder sb = new StringBuilder();

            sb.AppendLine(" ");
            if (values != null)
            {
                foreach (var kvp in values)
                {
                    sb.Append(kvp.Key);
                    sb.Append(':');
                    sb.AppendLine(kvp.Value);
                }
            }

            string bodyVal = sb.ToString();

            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOS.Connection();
                command.CommandText = @"UPDATE DIALOGVALUES SET fSTORE = @STORE, fBODY = @BODY" +
                    " WHERE fUSERID = @USERID AND fNAME = @NAME ";

                command.Parameters.Add("@USERID", SqlDbType.SmallInt).Value = UserID;
                command.Parameters.Add("@NAME", SqlDbType.NVarChar, CommonConstants.LenMaxUsrName()).Value = Name;
                command.Parameters.Add("@STORE", SqlDbType.SmallInt).Value = storeValues ? 1 : 0;
                // Sized to the exact text length, so nothing is cut. The body is never empty,
                // because the space line is always present.
                command.Parameters.Add("@BODY", SqlDbType.NVarChar, bodyVal.Length).Value = bodyVal;

                // ExecuteNonQuery returns the number of rows the UPDATE changed. A result of 0
                // means this user and name have no row yet, so the same command, with all four
                // parameters still bound, is reused for the INSERT.
                if (command.ExecuteNonQuery() == 0)
                {
                    command.CommandText =
                        @"INSERT INTO DIALOGVALUES(fSTORE, fBODY, fUSERID, fNAME)
                  VALUES(@STORE, @BODY, @USERID, @NAME) ";

                    command.ExecuteNonQuery();
                }
            }
        }


      /// <summary>
      /// Returns the account with a computed check key. The text after the bank code is padded to
      /// 11 characters with LeftAlign; if that text is blank or missing, an empty string is
      /// returned. The bank code and the first LenBank()+1 padded characters are combined, and
      /// positions 1 to 11 of that string are weighted 2 and 1 in turn to produce the key.
      /// </summary>
      public string GetSettlementAccountKey(string ReceiverSettlAcc)
      {
          int i;
          string SettlAccResult = null;

          int elem, sum = 0;

          string BankCode = ReceiverSettlAcc.Left(CommonConstants.LenBank());
          string AccountNumber = ReceiverSettlAcc.Mid(CommonConstants.LenBank() + 1);

          if (string.IsNullOrWhiteSpace(AccountNumber))
              return "";
          
          AccountNumber = AccountNumber.LeftAlign(11);

          SettlAccResult = BankCode.Left(CommonConstants.LenBank()) +
              AccountNumber.Left(CommonConstants.LenBank() + 1);

          // Blanks left by the padding become zeros, so they count as the digit 0 in the sum
          // below.
          SettlAccResult = SettlAccResult.Replace(" ", "0");

          // Positions with i % 2 == 1 are doubled and even positions are kept as they are. A
          // doubled value above 9 is reduced to its digit sum: a 7 at position 1 becomes 14 and
          // then 1 + 14 - 10 = 5, while a 3 at position 2 stays 3. A character that does not parse
          // as a digit counts as 1 before weighting.
          for (i = 1; i <= 11; i++)
          {
              if (!Int32.TryParse(SettlAccResult.Mid(i, 1), out elem))
                  elem = 1;
              elem = elem * (1 + i % 2);
              sum = sum + (elem > 9 ? 1 + elem - 10 : elem);
              // The running sum is folded back whenever it passes 10, so after each step it lies
              // between 0 and 10. For example, 8 + 5 = 13 becomes 3, while exactly 10 is kept.
              sum = sum > 10 ? sum - 10 : sum;
          }

          // The key is 10 - sum, so a sum of 10 gives "0" and a sum of 3 gives "7". The result is
          // the bank code, the first LenBank()+1 padded account characters, the key, and then the
          // last 11 - (LenBank()+2) padded characters. The key therefore takes the place of one of
          // the 11 padded characters.
          return BankCode + AccountNumber.Left(CommonConstants.LenBank() + 1) +
                 Convert.ToString(10 - sum) +
                 AccountNumber.Right(11 - (CommonConstants.LenBank() + 1 + 1));
      }

      /// <summary>
      /// Compares only the first three characters of the account with a fixed code; the next two
      /// checks work the same way with their own codes. Nothing is trimmed, so an account with
      /// leading spaces does not match.
      /// </summary>
      public bool Is_AEB_Account(string SettlementAccount)
     {
         string bank = SettlementAccount.Left(3);
         return (bank == "163");
     }

      public bool Is_ACBA_Account(string SettlementAccount)
      {
          string bank = SettlementAccount.Left(3);
          return (bank == "220");
      }

      public bool Is_HSBC_Account(string SettlementAccount)
      {
          string bank = SettlementAccount.Left(3);
          return (bank == "217");
      }

      /// <summary>
      /// Joins the first LenBank() characters to the text from position LenBank()+3 onward. With
      /// the 1-based Mid positions used elsewhere in this class, the two characters right after the
      /// bank code are left out.
      /// </summary>
      public string GetEating6And7SSymbolsHSBCAccount(string SettlementAccount)
      {
          return (SettlementAccount.Left(CommonConstants.LenBank()) +
                  SettlementAccount.Mid(CommonConstants.LenBank() + 3));
      }

      /// <summary>
      /// For callers that need only the caption; the bank code found by the full overload is
      /// discarded.
      /// </summary>
      public string GetBankCaptionBySettlementAccount(string SettlementAccount)
      {
          string CodeOfBanks = "";

          return GetBankCaptionBySettlementAccount(SettlementAccount, out CodeOfBanks);
      }

      /// <summary>
      /// Gets the bank caption by settlement account.
      /// </summary>
      /// <param name="SettlementAccount">The settlement account.</param>
      /// <param name="BankCode">The BankCode.</param>
      /// <returns>bank name.</returns>
      public string GetBankCaptionBySettlementAccount(string SettlementAccount, out string BankCode)
      {
          // Returns an empty caption and an empty BankCode when the trimmed account is blank or no
          // bank is found. For the Armenia localization, the account padded to LenBank() is looked
          // up by bank code. Otherwise two characters at zero-based index 4 are looked up as an
          // IBAN code, which needs an account of at least 6 characters.
          String caption = "";

          BankCode = "";
          // Trim runs before the blank check, so an account made only of spaces gives an empty
          // caption. A null account throws NullReferenceException here.
          SettlementAccount = SettlementAccount.Trim();
          if (!string.IsNullOrWhiteSpace(SettlementAccount))
          {
              BanksRow item;
              if (SettingsHelper.Localization == Localizations.Armenia)
              {
                  string code = SettlementAccount.LeftAlign(CommonConstants.LenBank());

                  item = BOS.CacheBase().Banks().GetBankByCode(code, true);
              }
              else if (SettlementAccount.Length >= 6)
              {
                  // Substring(4, 2) takes the fifth and sixth characters; for "XX00AB1234" it
                  // takes "AB".
                  string IBANCode = SettlementAccount.Substring(4, 2);

                  item = BOS.CacheBase().Banks().GetBankByIBANCode(IBANCode, true);
              }
              else
              {
                  item = null;
              }

              if (item != null)
              {
                  caption = item.Caption;
                  // BankCode is taken from the cached bank row, not from the input, so it is the
                  // code as stored in the bank directory.
                  BankCode = item.Code;
              }  
          }

          return caption;
      }

        
        /// <summary>
        /// Loads  layoutslist for Salary, MatBonus and GroupDispatch documents.
        /// </summary>
        /// <param name="UserID">The user id.</param>
        /// <param name="LayoutName">Name of the layout.</param>
        /// <returns>List<LayoutRow></returns>
        public List<LayoutRow> LoadLayoutList(short UserID, string LayoutName)
        {
            // Returns null when the user has no layouts under LayoutName, and otherwise a list
            // with one LayoutRow per stored caption. UserID and Name in each row are copied from
            // the arguments, not read back from the table.
            List<LayoutRow> retVal = null;

            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOS.Connection();
                command.CommandText =  @"SELECT fTYPE, fBODY, fCAPTION FROM LAYOUTVALUES " +
                                        @" WHERE fUSERID = @UserID AND fNAME = @Name ";

                command.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;
                command.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = LayoutName;

                using (SqlDataReader reader = command.ExecuteReader(CommandBehavior.SequentialAccess))
                {
                    if (reader.HasRows)
                    {
                        // Ordinals are resolved once, after the reader opens. With
                        // SequentialAccess each row must then be read in the order fTYPE, fBODY,
                        // fCAPTION, and the object initializer below follows that order.
                        int fTYPE = reader.GetOrdinal("fTYPE"),
                            fBODY = reader.GetOrdinal("fBODY"),
                            fCAPTION = reader.GetOrdinal("fCAPTION");

                        retVal = new List<LayoutRow>();
                        while (reader.Read())
                        {
                            LayoutRow row = new LayoutRow()
                            {
                                UserID = UserID,
                                Name = LayoutName,
                                Type = (DataViewTypes)reader.GetByte(fTYPE),
                                Body = SettingsHelper.ColumnToString(reader, fBODY),
                                Caption = reader.GetString(fCAPTION),
                            };
                            retVal.Add(row);
                        }
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Stores the layout values.
        /// </summary>
        /// <param name="UserID">The user ID.</param>
        /// <param name="LayoutName">Name of the layout.</param>
        /// <param name="Caption">The caption.</param>
        /// <param name="LayoutType">Type of the layout.</param>
        /// <param name="BodyValue">The body value.</param>
        /// <example>
        /// BOS.CommonServices.StoreLayoutValues(BOS.UserId, this.Text, "#CUR", DataViewTypes.dvtXMLLayout, this.curButtons1.DataView.GetLayoutAsXml("IS_SALARY"))
        /// </example>
        public bool StoreLayoutValues(short UserID, string LayoutName, string Caption, 
                                     DataViewTypes LayoutType, string BodyValue)
        {
            // Saves one layout under the key made of user, name and caption. It first tries an
            // UPDATE of type and body and inserts only when nothing matched; the parameters are
            // bound once and used by both statements. Returns true when either statement changed a
            // row.
            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOS.Connection();
                command.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;
                command.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = LayoutName;
                command.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;
                // The enum is sent as a TinyInt, the same byte LoadLayoutList reads and casts back
                // to DataViewTypes.
                command.Parameters.Add("@Type", SqlDbType.TinyInt).Value = LayoutType;
                // Sized to the body's length. A null BodyValue throws NullReferenceException here,
                // before any SQL runs.
                command.Parameters.Add("@Body", SqlDbType.NVarChar, BodyValue.Length).Value = BodyValue;

                command.CommandText =   @"UPDATE LAYOUTVALUES SET fTYPE = @Type, fBODY = @Body  " +
                                        " WHERE fUSERID = @UserID AND fNAME = @Name AND fCAPTION = @Caption ";

                if (command.ExecuteNonQuery() == 0)
                {
                    command.CommandText = @"INSERT INTO LAYOUTVALUES(fTYPE, fBODY, fUSERID, fNAME, fCAPTION) " +
                        @"  VALUES(@Type, @Body, @UserID, @Name, @Caption)";

                    return (command.ExecuteNonQuery() != 0);
                }
                else
                    return true;
            }
        }


      /// <summary>
      /// Returns false without deleting when ExistsLayoutRow finds no row for this user, name and
      /// caption. Otherwise it deletes the matching rows and returns true if any were removed. The
      /// check and the delete are sent as two separate statements.
      /// </summary>
      public bool IsDeleteLayoutRow(short UserID, string LayoutName, string Caption)
        {
            if (ExistsLayoutRow(UserID, LayoutName, Caption))
            {
                using (SqlCommand command = new SqlCommand())
                {
                    command.Connection = BOS.Connection();
                    command.CommandText =
                        @" DELETE FROM LAYOUTVALUES " +
                        @" WHERE fUSERID = @UserID AND fNAME = @Name AND fCAPTION = @Caption ";

                    command.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;
                    command.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = LayoutName;
                    command.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;

                    return (command.ExecuteNonQuery() != 0);
                }
            }
            else
                return false;
        }

      /// <summary>
      /// The IF EXISTS batch always returns one value, 1 or 0, so ExecuteScalar does not return
      /// null here and the result maps directly to true or false.
      /// </summary>
      public bool ExistsLayoutRow(short UserID, string LayoutName, string Caption)
      {
          using (SqlCommand command = new SqlCommand())
          {
              command.Connection = BOS.Connection();
              command.CommandText =
                  @" IF EXISTS(SELECT fTYPE FROM LAYOUTVALUES " +
                  @" WHERE fUSERID = @UserID AND fNAME = @Name AND fCAPTION = @Caption) " +
                  @" SELECT 1 ELSE SELECT 0 ";

              command.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;
              command.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = LayoutName;
              command.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;

              return (Convert.ToInt16(command.ExecuteScalar()) > 0);
          }
      }

        
        /// <summary>
        /// Determines whether the specified user ID is admin.
        /// </summary>
        /// <param name="UserID">The user ID.</param>
        /// <param name="SQLMasterConnection">The SQL master connection.</param>
        /// <returns>
        ///   <c>true</c> if user is admin ; otherwise, <c>false</c>.
        /// </returns>
        public bool IsAdmin(Int16 UserID, SqlConnection SQLMasterConnection)
        {
            // Runs on the caller's master connection, which must already be open. If no user has
            // this id, no row comes back, ExecuteScalar returns null and Convert.ToBoolean turns
            // that into false.
            using (SqlCommand command = SQLMasterConnection.CreateCommand())
            {
                command.CommandText = "SELECT TOP(1) fADMIN FROM USERS WHERE fUSERID = @UserID";
                command.Parameters.Add("@UserID", SqlDbType.SmallInt).Value = UserID;

                return Convert.ToBoolean(command.ExecuteScalar());
            }
        }

        /// <summary>
        /// True only when Subsystem is listed in BOS.AvailableSubsystems; the user's rights play no
        /// part here.
        /// </summary>
        public bool CanAccessDB(short Subsystem)
        {
            return BOS.AvailableSubsystems.Contains(Subsystem);
        }

        /// <summary>
        /// Looks up the cached access row for the subsystem and access id. When the cache has no
        /// such row, the result is true, so access is granted by default. Otherwise View chooses
        /// the row's View flag, and the default chooses its Operation flag.
        /// </summary>
        public bool CurrentUserHasAccess(short Subsystem, short AccessID, 
            bool View = false)
        {
            UserAccessRow row = BOS.CacheBase().UserAccess().GetUserAccessBySubsystemAndAccessID(Subsystem, AccessID);

            if (row != null)
                return View ? row.View : row.Operation;
            else
                return true;
        }

        /// <summary>
        /// Returns true if the cached user access has been modified
        /// </summary>
        public bool CurrentUserAccessHasBeenModified()
        {
            // Leaves the decision entirely to the user access cache's own modification check.
            return BOS.CacheBase().UserAccess().UserAccessHasBeenModified();
        }


      /// <summary>
      /// Determines whether access is allowed; for Operation or View
      /// </summary>
      /// <param name="Subsystem"></param>
      /// <param name="AccessID"></param>
      /// <param name="View">if set to <c>true</c> [view].</param>
      /// <returns>
      ///   <c>true</c> if [is allowed operation or view] [the specified subsystem]; otherwise, <c>false</c>.
      /// </returns>
      public bool AllowOperationOrView(short Subsystem, short AccessID, bool View = false)
      {
          // Both conditions must hold. Because && short-circuits, the access row is not looked up
          // when the subsystem is unavailable. Together with the default in CurrentUserHasAccess,
          // an available subsystem with no access row is allowed.
          return (this.CanAccessDB(Subsystem) && this.CurrentUserHasAccess(Subsystem, AccessID, View));
      }

      /// <summary>
      /// Files the exists.
      /// </summary>
      /// <param name="serverName">Name of the server.</param>
      /// <param name="backupFile">The backup file.</param>
      public bool FileExists(string serverName, string backupFile)
      {
          // With a local database the path is checked on this machine's file system. Otherwise a
          // new connection to master on serverName is opened, disposed after the check, and a
          // server-side function tests the path, so the path is resolved on the server.
          if (SettingsHelper.IsLocalDatabase)
              return File.Exists(backupFile);
          else
          {
              //using master connection to view backup folder
              using (SqlConnection connection = BOS.ConnectionManager().CreateConnection("master", serverName, false))
              {
                  return FileExistsInner(connection, backupFile);
              }
          }
      }

      /// <summary>
      /// Same branching as the overload above, but on the caller's connection; in the local case
      /// the connection is not used at all.
      /// </summary>
      public bool FileExists(SqlConnection connection, string backupFile)
      {
          if (SettingsHelper.IsLocalDatabase)
              return File.Exists(backupFile);
          else
              return FileExistsInner(connection, backupFile);
      }

      /// <summary>
      /// Sends the path as NVarChar(4000) to master.dbo.asf_FileExists. Returns false when the
      /// query yields no row, and otherwise the bit the function returns.
      /// </summary>
      private bool FileExistsInner(SqlConnection connection, string backupFile)
      {
          using (SqlCommand command = connection.CreateCommand())
          {
              command.CommandText = "SELECT master.dbo.asf_FileExists(@BackupFile)";
              command.Parameters.Add("@BackupFile", SqlDbType.NVarChar, 4000).Value = backupFile;

              using (SqlDataReader reader = command.ExecuteReader())
              {
                  return reader.Read() && reader.GetBoolean(0);
              }
          }
      }

      /// <summary>
      /// Counts the parameters recorded for a routine named spName in master's
      /// INFORMATION_SCHEMA.PARAMETERS, whichever database the connection is currently on. A null
      /// name is sent as DBNull, which no equality matches, so the count is 0; an unknown name also
      /// gives 0.
      /// </summary>
      public int GetSpParamCount(SqlConnection connection, string spName)
      {
          using (SqlCommand command = connection.CreateCommand())
          {
              command.CommandText = @"SELECT COUNT(PARAMETER_NAME) FROM master.INFORMATION_SCHEMA.PARAMETERS WHERE specific_name = @SpName ";
              command.Parameters.Add("@SpName", SqlDbType.NVarChar, 128).Value = (object)spName ?? DBNull.Value;

              return Convert.ToInt32(command.ExecuteScalar());
          }
      }

      /// <summary>
      /// Returns last used backup directory for default instance.
      /// </summary>
      /// <returns>last used backup directory</returns>
      public string GetBackupDirectory(string serverName)
      {
          //using master connection b/c sp is called here
          using (SqlConnection connection = BOS.ConnectionManager().CreateConnection("master", serverName, false))
          {
              // Opens its own connection to master on serverName, reads the path through the
              // connection overload and disposes the connection afterwards.
              return GetBackupDirectory(connection);
          }
      }

      public string GetBackupDirectory(SqlConnection connection)
      {
          using (SqlCommand command = connection.CreateCommand())
          {
              command.CommandText = "\n" +
                  "EXEC master.dbo.xp_instance_regread N'HKEY_LOCAL_MACHINE',\n" +
	              "     N'Software\\Microsoft\\MSSQLServer\\MSSQLServer', N'BackupDirectory'";

              using (SqlDataReader reader = command.ExecuteReader())
              {
                  // xp_instance_regread returns the value name in column 0 and its data in column
                  // 1, so column 1 holds the directory. If no row comes back, an empty string is
                  // returned.
                  if (reader.Read())
                      return Convert.ToString(reader[1]);
                  else
                      return "";
              }
          }
      }

      /// <summary>
      /// With a local database the file is deleted directly and the connection is not used.
      /// Otherwise master.dbo.asp_DeleteFile removes it on the server through the given connection.
      /// </summary>
      public void DeleteBackupFile(SqlConnection connection, string file)
      {
          if (SettingsHelper.IsLocalDatabase)
          {
              // ջնջում է լոկալ ֆայլը
              try // Deleting backup files can be refused on Windows Server 2008 R2 Hyper-V; that error is caught below.
              {
                  System.IO.File.Delete(file);
             }
             catch (UnauthorizedAccessException e)
             {
                  // Only UnauthorizedAccessException is converted, into an ASException that names
                  // the file and carries the original message. Other IO exceptions reach the
                  // caller unchanged.
                  throw new ASException(string.Format(
                      Resources.IBAccessDenied + "\r\n" + Resources.File + ":{0}" + "\r\n" + "{1}"
                      , file, e.Message));
             }
          }
          else //Delete file on remote server
          {
              using (SqlCommand command = connection.CreateCommand())
              {
                  command.CommandType = CommandType.StoredProcedure;
                  command.CommandText = "master.dbo.asp_DeleteFile";

                  command.Parameters.Add("@BackupFile", SqlDbType.NVarChar, 4000).Value = file;

                  command.ExecuteNonQuery();
              }
          }
      }


      public void UpdateDBLastBackupDate(string DBName, DateTime? LastBackup)
      {
          // Sets fLASTBACKUP for DBName in master's DATABASES table on a fresh master connection;
          // if no row matches, nothing changes and no error is raised. A null LastBackup is stored
          // as NULL, which CheckLastBackup treats as a database that needs a backup.
          using (SqlConnection SQLMasterConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
          {
              using (SqlCommand cmd = SQLMasterConnection.CreateCommand())
              {
                  cmd.CommandText = "UPDATE DATABASES " +
                      "SET fLASTBACKUP = @LastBackup WHERE fDBNAME = @DBName ";

                  cmd.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = DBName;

                  // SmallDateTime keeps minutes only, so any seconds in the value are rounded away
                  // when it is stored.
                  cmd.Parameters.Add("@LastBackup", SqlDbType.SmallDateTime);
                  if (LastBackup.HasValue)
                      cmd.Parameters["@LastBackup"].Value = LastBackup.Value;
                  else
                      cmd.Parameters["@LastBackup"].Value = DBNull.Value;
                  cmd.ExecuteNonQuery();
              }
          }
      }

      /// <summary>
      /// Determines whether backup is needed.
      /// </summary>
      /// <param name="DBName">Name of the database.</param>
      /// <param name="SQLMasterConnection">The SQL master connection.</param>
      /// <returns>
      ///   <c>true</c> if backup is needed; otherwise, <c>false</c>.
      /// </returns>
      public bool CheckLastBackup(string DBName, SqlConnection SQLMasterConnection)
      {
          // Returns true, meaning a backup is needed, when the stored date is NULL or when at
          // least AutoBackUpInterval days lie between it and today. Only the dates are compared,
          // not the times. With an interval of 7, a backup 6 days ago gives 6 < 7 and false, while
          // one 7 days ago gives true; an interval of 0 always gives true. If DBName has no row,
          // backupDate keeps the default DateTime and the result is true.
          int fLASTBACKUP = 0; DateTime backupDate = new DateTime();

          using (SqlCommand command = SQLMasterConnection.CreateCommand())
          {
              command.CommandText = "SELECT fLASTBACKUP FROM DATABASES WHERE fDBNAME = @DBName";

              command.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = DBName;

            
              using (SqlDataReader reader = command.ExecuteReader())
              {
                  fLASTBACKUP = reader.GetOrdinal("fLASTBACKUP");

                  if (reader.Read())
                  {
                      if (reader.IsDBNull(fLASTBACKUP))
                          return true;
                      else
                          backupDate = reader.GetDateTime(fLASTBACKUP);
                  }
              }
          }


          return (!(DateTime.Now.Date - backupDate.Date < new TimeSpan(BOS.CoreParams().AutoBackUpInterval, 0, 0, 0)));
      }

      /// <summary>
      /// Gets the database comment. 
      /// </summary>
      /// <param name="DBName">Name of the database.</param>
      public string GetDatabaseComment(string DBName)
      {
          // Reads fCAPTION for DBName from master's DATABASES table on its own connection. An
          // empty string is returned when no row matches.
          using (SqlConnection SQLMasterConnection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
          {
              using (SqlCommand command = SQLMasterConnection.CreateCommand())
              {
                  command.CommandText = "SELECT fCAPTION FROM DATABASES WHERE fDBNAME = @DBName ";
                  command.Parameters.Add("@DBName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = DBName;

                  using (SqlDataReader reader = command.ExecuteReader())
                  {
                      if (reader.Read())
                          return reader.GetString(0);
                  }
              }
          }

          return "";
      }

      public string GetSqlObjectsInstalledVersion()
      {
          using (SqlConnection connection = BOS.ConnectionManager().CreateConnection("master", BOS.MasterSQLServer, false))
          {
              using (SqlCommand command = new SqlCommand())
              {
                  command.Connection = connection;
                  // Each version part is converted to varchar(10), so parts of any width are
                  // kept whole.
                  command.CommandText = "\n" +
                      " IF EXISTS (SELECT * FROM sys.assemblies WHERE [name] = 'Accountant.SqlObjects') " +
                      "     SELECT CONVERT(varchar(10), ASSEMBLYPROPERTY('Accountant.SqlObjects', 'VersionMajor')) + '.' + " +
                      "            CONVERT(varchar(10), ASSEMBLYPROPERTY('Accountant.SqlObjects', 'VersionMinor')) + '.' + " +
                      "            CONVERT(varchar(10), ASSEMBLYPROPERTY('Accountant.SqlObjects', 'VersionBuild')) + '.' + " +
                      "            CONVERT(varchar(10), ASSEMBLYPROPERTY('Accountant.SqlObjects', 'VersionRevision')) ";

                  using (SqlDataReader reader = command.ExecuteReader())
                  {
                      if (reader.Read())
                          return reader.GetString(0);
                      else //no Sql Objects
                          return "0.0.0.0";
                  }
              }
          }
      }

      /// <summary>
      /// Gets the database version by DB name.
      /// </summary>
      /// <param name="serverName">Name of the server.</param>
      /// <param name="databaseName">Name of the database.</param>
      /// <returns>Database version.</returns>
      public int GetDBVersionByDBName(string serverName, string databaseName)
      {
          // Connects to databaseName on serverName and reads the PARAMS row whose fPARID is 2. Its
          // fVALUE text is trimmed and converted to int, so text that is not a number throws
          // FormatException. Without such a row the result is 0.
          using (SqlConnection connection = BOS.ConnectionManager().CreateConnection(databaseName, serverName, false))
          {
              using (SqlCommand dbSqlCommand = connection.CreateCommand())
              {
                  dbSqlCommand.CommandText = "SELECT fVALUE FROM PARAMS WHERE fPARID = 2";

                  using (SqlDataReader reader = dbSqlCommand.ExecuteReader())
                  {
                      if (reader.Read())
                          return Convert.ToInt32(reader.GetString(reader.GetOrdinal("fVALUE")).Trim());
                  }
              }
          }

          return 0;
      }

      /// <summary>
      /// Loads the user report template.
      /// </summary>
      /// <param name="TemplateName">Name of the template.</param>
      /// <param name="Filename">The filename.</param>
      /// <returns>Template stream.</returns>
      /// <exception cref="ASException"></exception>
      public MemoryStream LoadUserReportTemplate(string TemplateName, ref string Filename)
      {
          // Finds the template of type 'U' with this name, copies its fTEMPLATE bytes into a new
          // MemoryStream rewound to position 0, and puts fFILE into Filename. Filename is reset
          // first, so it is empty whenever nothing is loaded. A blank name, a missing row, a null
          // fFILE or a blank file name all raise ASException, and the outer catch rewraps every
          // exception, these included, into a new ASException that keeps only the message.
          try
          {
              Filename = "";
              int BufferSize = 1000, j = 0;
              byte[] buffer = new byte[BufferSize];

              if (!string.IsNullOrWhiteSpace(TemplateName))
              {
                  MemoryStream output = new MemoryStream();

                  using (SqlCommand command = new SqlCommand())
                  {
                      command.Connection = BOS.Connection();
                      command.CommandText = @" SELECT fFILE, fTEMPLATE FROM TEMPLATES " +
                      " WHERE fTYPE='U' and fNAME = @NAME ";
                      command.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = TemplateName;

                      using (SqlDataReader reader = command.ExecuteReader(CommandBehavior.SequentialAccess))
                      {
                          // A null fFILE is handled like a missing row. Under SequentialAccess,
                          // column 0 has to be read before any bytes of column 1.
                          if (reader.Read() && !reader.IsDBNull(0))
                          {
                              Filename = reader.GetString(0);
                              if (string.IsNullOrWhiteSpace(Filename))
                              {
                                  throw new ASException(string.Format(Resources.UserReportTemplateFileNotExist, TemplateName));
                              }

                              // The blob is copied in 1000-byte chunks starting at offset j; the
                              // loop continues while a chunk comes back full, and the last partial
                              // chunk is written after it. For example, 2500 bytes are read as
                              // 1000, 1000 and 500, ending with j = 2000. Exactly 2000 bytes end
                              // with a read of 0 and an empty final write.
                              long numOfBytesRead = reader.GetBytes(1, 0, buffer, 0, BufferSize);
                              while (numOfBytesRead == BufferSize)
                              {
                                  output.Write(buffer, 0, BufferSize);
                                  output.Flush();

                                  j += BufferSize;

                                  numOfBytesRead = reader.GetBytes(1, j, buffer, 0, BufferSize);
                              }
                              output.Write(buffer, 0, Convert.ToInt32(numOfBytesRead));
                              output.Flush();
                          }
                          else
                          {
                              output = null;

                              throw new ASException(string.Format(Resources.UserReportTemplateNotFound, TemplateName));
                          }
                      }
                      if (output != null)
                          output.Flush();
                  }

                  output.Seek(0, SeekOrigin.Begin);

                  return output;

              }

              throw new ASException(string.Format(Resources.UserReportTemplateCodeEmpty));
          }
          catch (Exception ex)
          {
              throw new ASException(ex.Message);
          }
      }

      /// <summary>
      /// Loads the template of type 'D' named by template.Name. DATALENGTH is selected first so the
      /// buffer matches the blob size exactly and one GetBytes call fills it. A missing row or a
      /// NULL template leaves the stream empty instead of throwing; only a null template argument
      /// raises ASException.
      /// </summary>
      public MemoryStream LoadPrintTemplate(PrintTemplate template)
      {
          if (template != null)
          {
              MemoryStream output = new MemoryStream();

              using (SqlCommand command = new SqlCommand())
              {
                  command.Connection = BOS.Connection();

                  command.CommandText = @" SELECT cast(DATALENGTH(fTEMPLATE) AS int),fTEMPLATE FROM TEMPLATES " +
                      " WHERE fTYPE='D' and fNAME = @NAME ";
                  command.Parameters.Add("@NAME", SqlDbType.NVarChar, 20).Value = template.Name;

                  using (SqlDataReader reader = command.ExecuteReader(CommandBehavior.SequentialAccess))
                  {
                      if (reader.Read() && !reader.IsDBNull(0))
                      {
                          // DATALENGTH of a NULL blob is NULL, so the IsDBNull(0) check above also
                          // skips a NULL fTEMPLATE.
                          var MaxSize = reader.GetInt32(0);
                          byte[] buffer = new byte[MaxSize];
                          reader.GetBytes(1, 0, buffer, 0, MaxSize);

                          output.Write(buffer, 0, MaxSize);
                      }
                  }

                  output.Flush();
              }

              output.Seek(0, SeekOrigin.Begin);
              
              return output;
          }
          else
          {
              throw new ASException(Resources.PrintTemplateNotFound);
          }
      }

      /// <summary>
      /// Gets the data view definitions count.
      /// </summary>
      /// <param name="group">The group.</param>
      public Int32 GetDataViewDefinitionsCount(string group)
      {
          // Counts the enabled DATAVIEWDEF rows of the group in SQL alone. The handler filter that
          // GetDataViewDefinitions applies is not used, so this count can be higher than the
          // length of that list.
          Int32 value = 0;

          using (SqlCommand command = new SqlCommand())
          {
              command.Connection = BOS.Connection();
              command.CommandText = "select count(fNAME) from DATAVIEWDEF where fGROUP = @Group and fENABLED = 1";
              command.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = group;

              value = Convert.ToInt32(command.ExecuteScalar());
          }

          return value;
      }

      /// <summary>
      /// Gets the data view definitions.
      /// </summary>
      /// <param name="group">The group.</param>
      /// <returns>List<string> </returns>
      public List<string> GetDataViewDefinitions(string group)
      {
          // Returns the names of the group's enabled views, sorted by fNAME. When the metadata
          // supplies a settings handler for the group, it gets BOS first and is then asked, name
          // by name, whether each view is enabled. Without a handler every enabled row is kept.
          var handler = BOS.MetaDataInfo.DataViewSettingsHandler(group);

          if (handler != null)
              handler.SetBOS(this.BOS);

          List<string> list = new List<string>();

          using (SqlCommand command = new SqlCommand())
          {
              command.Connection = BOS.Connection();
              command.CommandText =
                  @" select fNAME from DATAVIEWDEF " +
                  @" where fGROUP = @Group and fENABLED = 1 " +
                  @" ORDER BY fNAME ";

              command.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = group;

              using (SqlDataReader reader = command.ExecuteReader())
              {
                  int fNAME = reader.GetOrdinal("fNAME");

                  while (reader.Read())
                  {
                      string PathRow = reader.GetString(fNAME);

                      if (handler == null || handler.IsViewEnabled(PathRow))
                          list.Add(PathRow);
                  }
              }
          }

          return list;
      }

      /// <summary>
      /// Imports the banks from b2b.
      /// </summary>
      /// <param name="countAdd">The number of added rows.</param>
      /// <param name="countUpdate">The count update.</param>
      public void ImportBanksFromB2B(out Int32 countAdd, out Int32 countUpdate)
      {
          // Fetches the bank list from the b2b service and disposes that client before any
          // database work. It then adds each bank whose code is not in the bank cache, and edits
          // each cached bank whose caption or SWIFT code differs. Every add or edit runs in its
          // own transaction: banks handled before a failure stay committed, the failing one is
          // rolled back, and its exception is rethrown. A null or empty list leaves both counts at
          // 0.
          BanksRow row;
          Bank[] banks;
          // Passed as an empty string to both Add and Edit.
          string placeOfOperation = "";
          countAdd = countUpdate = 0;

          using (QuataVik.b2b.b2bClient b2bClient = BOS.CreateB2BClient())
          {
              banks = b2bClient.GetBanks();
          }

          if (banks != null && banks.Length != 0)
          {
              string bankName = "";
              BanksDataProviderBase bankProvider = BOS.GetBanksDataProvider();

              foreach (var item in banks)
              {
                  row = BOS.CacheBase().Banks().GetBankByCode(item.Code, true);

                  if (row == null)
                  {
                      BOS.BeginTrans();

                      bankName = item.Name;
                      // A bank with State 8 gets the NotActive resource text, in parentheses,
                      // before its name. This prefix is applied only when a bank is added; Edit
                      // receives item.Name as given.
                      if (item.State == 8)
                          bankName = "(" + Resources.NotActive + ") " + bankName;
                      try
                      {
                          bankProvider.Add(item.Code, bankName, placeOfOperation, item.SWIFTCode);
                      }
                      catch
                      {
                          BOS.RollBackTrans();
                          throw;
                      }
                      countAdd++;

                      BOS.CommitTrans();
                  }
                  else
                  {
                      if (row.Caption != item.Name || row.SWIFTCODE != item.SWIFTCode)
                      {
                          BOS.BeginTrans();

                          try
                          {
                              // Edit receives the service's name and SWIFT code together with the
                              // TS value of the cached row.
                              bankProvider.Edit(item.Code, item.Name, placeOfOperation, item.SWIFTCode, row.TS);
                          }
                          catch
                          {
                              BOS.RollBackTrans();
                              throw;
                          }
                          countUpdate++;

                          BOS.CommitTrans();
                      }
                  }
              }
          }
      }

      /// <summary>
      /// Builds the supplier part of a message, with each present part on its own line that starts
      /// with CR LF. On Windows 8 or later the labels come from the resources in the current
      /// culture and the name is used as given. On older systems the labels are fetched in the
      /// English culture and the name is transliterated, by Armenian rules for the Armenia
      /// localization and by Georgian rules otherwise. A blank tax code or name leaves its line
      /// out, so if both are blank the result is empty.
      /// </summary>
      public string GetMessageBodySupplierInfo(string TaxCode, string Name)
      {
          bool IsOSVersionWindows8OrGreater = SettingsHelper.IsOSVersionWindows8OrGreater();

          StringBuilder sb = new StringBuilder();
          ResourceManager rm  = Resources.ResourceManager;

          if (!string.IsNullOrWhiteSpace(TaxCode))
          {
                sb.Append("\r\n");

                if (IsOSVersionWindows8OrGreater)
                {
                    sb.Append(Resources.SupplierTaxCode);
                    sb.Append(Resources.ArmenianBut);
                }
                else
                {
                    // GetString with EN_Culture asks explicitly for the English resource text,
                    // while the Resources properties used above follow the current culture.
                    sb.Append(rm.GetString("SupplierTaxCode", SettingsHelper.EN_Culture));
                    sb.Append(rm.GetString("ArmenianBut", SettingsHelper.EN_Culture));
                }

                // The tax code is appended unchanged in both branches; only the name is
                // transliterated.
                sb.Append(' ');
                sb.Append(TaxCode);
            }

          if (!string.IsNullOrWhiteSpace(Name))
          {
              sb.Append("\r\n");

              if (IsOSVersionWindows8OrGreater)
              {
                    sb.Append(Resources.SupplierName);
                    sb.Append(Resources.ArmenianBut);
                    sb.Append(' ');
                    sb.Append(Name);
                }
                else
                {
                    sb.Append(rm.GetString("SupplierName", SettingsHelper.EN_Culture));
                    sb.Append(rm.GetString("ArmenianBut", SettingsHelper.EN_Culture));
                    sb.Append(' ');
                    sb.Append(SettingsHelper.Localization == Localizations.Armenia ? Name.TranslitArmenian(false) :
                        Name.TranslitGeorgian());
                }
          }

          return sb.ToString();
      }

      /// <summary>
      /// Same layout and OS-based choice as GetMessageBodySupplierInfo, with buyer labels, except
      /// that the name line is always written. Even with a blank name, the result contains a CR LF
      /// and the name label.
      /// </summary>
      public string GetMessageBodyBuyerInfo(string TaxCode, string Name)
      {
          bool IsOSVersionWindows8OrGreater = SettingsHelper.IsOSVersionWindows8OrGreater();

          StringBuilder sb = new StringBuilder();
          ResourceManager rm = Resources.ResourceManager;

          if (!string.IsNullOrWhiteSpace(TaxCode))
          {
              sb.Append("\r\n");

              if (IsOSVersionWindows8OrGreater)
              {
                  sb.Append(Resources.BuyerTaxCode);
                  sb.Append(Resources.ArmenianBut);
              }
              else
              {
                  sb.Append(rm.GetString("BuyerTaxCode", SettingsHelper.EN_Culture));
                  sb.Append(rm.GetString("ArmenianBut", SettingsHelper.EN_Culture));
              }

              sb.Append(' ');
              sb.Append(TaxCode);
          }

          sb.Append("\r\n");

          if (IsOSVersionWindows8OrGreater)
          {
              sb.Append(Resources.BuyerName);
              sb.Append(Resources.ArmenianBut);
              sb.Append(' ');
              sb.Append(Name);
          }
          else
          {
              sb.Append(rm.GetString("BuyerName", SettingsHelper.EN_Culture));
              sb.Append(rm.GetString("ArmenianBut", SettingsHelper.EN_Culture));
              sb.Append(' ');
              sb.Append(SettingsHelper.Localization == Localizations.Armenia ? Name.TranslitArmenian(false) :
                  Name.TranslitGeorgian());
          }

          return sb.ToString();
      }

      /// <summary>
      /// Gets the name of the SQL server edition.
      /// </summary>
      /// <param name="connection">The connection.</param>
      /// <param name="sglServerVersion">The SGL server version.</param>
      public string GetSqlServerEdition(SqlConnection connection, out string sglServerVersion)
      {
          // Reads ServerProperty Edition and ProductVersion from the connection's server. The
          // edition is returned, and the dotted version string, which IsSqlObjectsUpToDate splits,
          // goes to the out parameter. Both stay empty if no row comes back.
          string retVal = "";
          sglServerVersion = "";

          using (SqlCommand command = connection.CreateCommand())
          {
              command.CommandText = "select ServerProperty('Edition'), ServerProperty('ProductVersion')";

              using (SqlDataReader reader = command.ExecuteReader())
              {
                  if (reader.Read())
                  {
                      retVal = reader.GetString(0);
                      sglServerVersion = reader.GetString(1);
                  }
              }
          }

          return retVal;
      }

      /// <summary>
      /// Static, so it needs no BOS. Returns the service_broker_guid of the named database from
      /// sys.databases, or Guid.Empty when the name is null or not found.
      /// </summary>
      public static Guid GetDatabaseId(SqlConnection connection, string databaseName)
      {
          Guid retVal = Guid.Empty;

          using (SqlCommand command = connection.CreateCommand())
          {
              command.CommandText = "select service_broker_guid from sys.databases where name = @DatabaseName";
              command.Parameters.Add("@DatabaseName", SqlDbType.NVarChar, 128).Value = (object)databaseName ?? DBNull.Value;

              using (SqlDataReader reader = command.ExecuteReader())
              {
                  if (reader.Read())
                      retVal = reader.GetGuid(0);
              }
          }

          return retVal;
      }
      
      /// <summary>
      /// Gets the application update response.
      /// </summary>
      /// <param name="appUpdateReq">The application update request.</param>
      /// <param name="message">The message.</param>
      public UpdateResponse GetApplicationUpdateResponse(UpdateRequest appUpdateReq, out string message)
      {
          // Returns null without contacting the cloud when the request has an empty msdbId or a
          // null KeySerialNumber. Otherwise it asks the cloud service for an update response and,
          // when that response requests it, creates and uploads the client certificate for the key
          // serial number through AppKeyTokensManager on a master connection. Any exception is
          // caught and its text placed in message, and the response already received is still
          // returned, so a non-null result can come with a non-empty message.
          UpdateResponse appUpdateRes = null;
          message = "";

          if (appUpdateReq.SQLServer.msdbId == Guid.Empty || appUpdateReq.KeySerialNumber == null) return null;

          try
          {
              using (CloudClient cloudClient = new CloudClient("", SettingsHelper.B2BCloudBaseAddress))
              {
                  appUpdateRes = cloudClient.AS7X.CheckApplicationUpdate(appUpdateReq);

                  // An empty KeySerialNumber passes the null check above but skips all certificate
                  // handling here.
                  if (appUpdateRes != null && !string.IsNullOrEmpty(appUpdateReq.KeySerialNumber))
                  {
                      if (appUpdateRes.GenerateCertificate || appUpdateRes.UploadCertificate)
                      {
                          using (SqlConnection connection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
                          {
                              AppKeyTokensManager MyManager = new AppKeyTokensManager(connection);
                              X509Certificate2 MyCertificate = MyManager.Certificate(appUpdateReq.KeySerialNumber);

                              // A certificate is created when none exists for the serial number or
                              // when the service asks for a new one, and it is then read back; the
                              // upload happens only if that read returns a certificate.
                              if (MyCertificate == null || appUpdateRes.GenerateCertificate)
                              {
                                  MyManager.CreateCertificate(appUpdateReq.KeySerialNumber);
                                  MyCertificate = MyManager.Certificate(appUpdateReq.KeySerialNumber);
                              }

                              if (MyCertificate != null && appUpdateRes.UploadCertificate)
                              {
                                  // Application, localization, version and server identity are
                                  // copied from the original request. The certificate is exported
                                  // with X509ContentType.Cert, which holds the public certificate
                                  // without a private key, and the service's CertificateUploadId
                                  // is sent back with it.
                                  UploadCertificateRequest request = new UploadCertificateRequest()
                                  {
                                      Application = appUpdateReq.Application,
                                      Localization = appUpdateReq.Localization,
                                      ApplicationVersion = appUpdateReq.ApplicationVersion,
                                      KeySerialNumber = appUpdateReq.KeySerialNumber,
                                      ServerName = appUpdateReq.SQLServer.Name,
                                      msdbId = appUpdateReq.SQLServer.msdbId,
                                      Certificate = MyCertificate.Export(X509ContentType.Cert),
                                      CertificateUploadId = appUpdateRes.CertificateUploadId
                                  };

                                  cloudClient.AS7X.UploadApplicationClientCertificate(request);
                              }
                          }

                      }
                  }
              }
          }
          catch (Exception e)
          {
              message = e.Message;
          }

          return appUpdateRes;
      }

      /// <summary>
      /// Maps the five states that exist in both enums, matched by name; any other DocumentState
      /// value becomes Undefined.
      /// </summary>
      public CommonConstants.b2bDocStates Decodeb2bDocState(DocumentState state)
      {
          switch (state)
          {
              case DocumentState.Confirmed:
                  return CommonConstants.b2bDocStates.Confirmed;
              case DocumentState.Pending:
                  return CommonConstants.b2bDocStates.Pending;
              case DocumentState.Rejected:
                  return CommonConstants.b2bDocStates.Rejected;
              case DocumentState.Sent:
                  return CommonConstants.b2bDocStates.Sent;
              case DocumentState.Proposed:
                  return CommonConstants.b2bDocStates.Proposed;
          }

          return CommonConstants.b2bDocStates.Undefined;
      }

      /// <summary>
      /// Reverse of Decodeb2bDocState for the five shared states. Undefined or any other value
      /// returns default(DocumentState), the member with value 0 if there is one.
      /// </summary>
      public DocumentState Encodeb2bDocState(CommonConstants.b2bDocStates state)
      {
          switch (state)
          {
              case CommonConstants.b2bDocStates.Confirmed:
                  return DocumentState.Confirmed;
              case CommonConstants.b2bDocStates.Pending:
                  return DocumentState.Pending;
              case CommonConstants.b2bDocStates.Rejected:
                  return DocumentState.Rejected;
              case CommonConstants.b2bDocStates.Sent:
                  return DocumentState.Sent;
              case CommonConstants.b2bDocStates.Proposed:
                  return DocumentState.Proposed;
          }

          return default(DocumentState);
      }


      /// <summary>
      /// Gets the good from barcode.
      /// </summary>
      /// <param name="barCode">The bar code.</param>
      /// <returns>b2bUnitedProductRowBase </returns>
      public b2bUnitedProductRowBase GetGoodFromBarCode(string barCode)
      {
          // Looks up one product by barcode through a cloud client created by BOS and maps it with
          // GetGoodFromCloudProduct, returning null when the service has no product. An
          // unreachable endpoint becomes an ASException with the IBEndpointNotFound text, and
          // every other error is rewrapped as an ASException with its message.
          try
          {
              b2bUnitedProductRowBase row = null;

              using (CloudClient cloudClient = BOS.CreateCloudClient())
              {
                  UnitedProduct unitedProduct = cloudClient.Directories.GetUnitedProduct(barCode);

                  if (unitedProduct != null)
                      row = GetGoodFromCloudProduct(unitedProduct);

                  return row;
              }
          }
          catch (EndpointNotFoundException)
          {
              throw new ASException(Resources.IBEndpointNotFound);
          }
          catch (Exception e)
          {
              throw new ASException(e.Message);
          }
      }

      /// <summary>
      /// IsWeight is the inverse of IsQuantitative. IsVatTaxable is nullable on the product, and
      /// .Value throws InvalidOperationException when it holds no value. CPACaption starts empty
      /// and is then filled from the CPA cache by the product's classifier code; it stays empty
      /// when that code is not cached.
      /// </summary>
      protected b2bUnitedProductRowBase GetGoodFromCloudProduct(UnitedProduct product)
      {
          b2bUnitedProductRowBase row = new b2bUnitedProductRowBase
          {
              Barcode = product.Barcode,
              Name = product.Name,
              CPACode = product.Classifier,
              IsWeight = !product.IsQuantitative,
              IsVatTaxable = product.IsVatTaxable.Value,
              Description = product.Description,
              CPACaption = string.Empty
          };

          CPAClassifierRow cpa = BOS.CacheBase().CPACodes.GetCPAByCode(row.CPACode);

          row.CPACaption = cpa == null ? string.Empty : cpa.Caption;

          return row;
      }

      /// <summary>
      /// Returns every product the cloud directory matches for the name, each mapped the same way
      /// as in the barcode lookup; no match gives an empty list. Errors are handled as in
      /// GetGoodFromBarCode.
      /// </summary>
      public List<b2bUnitedProductRowBase> GetGoodFromName(string name)
      {
          try
          {
              List<b2bUnitedProductRowBase> list = new List<b2bUnitedProductRowBase>();

              using (CloudClient cloudClient = BOS.CreateCloudClient())
              {
                  foreach (UnitedProduct product in cloudClient.Directories.GetUnitedProducts(name))
                      list.Add(GetGoodFromCloudProduct(product));

                  return list;
              }
          }
          catch (EndpointNotFoundException)
          {
              throw new ASException(Resources.IBEndpointNotFound);
          }
          catch (Exception e)
          {
              throw new ASException(e.Message);
          }
      }

      /// <summary>
      /// Returns true without further checks when the major part of the server version cannot be
      /// parsed or is below 12. From 12 on, it is true only when master holds dbo.asf_GetVersion
      /// with type FS, the sys.objects type for CLR scalar functions.
      /// </summary>
      public bool IsSqlObjectsUpToDate(SqlConnection connection, string databaseName)
      {
          bool retVal = true;

          string sqlInstalledVersion;
          GetSqlServerEdition(connection, out sqlInstalledVersion);

          string[] ver = sqlInstalledVersion.Split('.');

          short sqlMajorVersion;
          if (ver.Length > 0 && Int16.TryParse(ver[0], out sqlMajorVersion))
          {
              // 11.0.2100 -   sql 2012;   12.0.2000 -   sql 2014;  13.0.1601 -   sql 2016,   14.0.1000 -   sql 2017;  15.0.2000  -   sql 2019:
              if (sqlMajorVersion >= 12)
              {
                  // check if sql objects were deployed
                  using (SqlCommand command = connection.CreateCommand())
                  {
                      // ChangeDatabase switches the caller's own connection to master for the
                      // query and afterwards to databaseName. The connection must therefore be
                      // open, and it ends on databaseName whatever database it was on before.
                      command.Connection.ChangeDatabase("master");

                      command.CommandText = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[asf_GetVersion]') AND type = N'FS' ";
                      using (SqlDataReader reader = command.ExecuteReader())
                      {
                          retVal = reader.HasRows;
                      }

                      command.Connection.ChangeDatabase(databaseName);
                  }
              }
          }

          return retVal;
      }

      /// <summary>
      /// Sets the database exclusive mode on.
      /// </summary>
      public void SetDatabaseExclusiveModeOn()
      {
          // Marks exclusive mode in the core parameters, with the DBIsBeingUpgraded message, and
          // in the connection manager, then ends other sessions. The sessions chosen from
          // master..sysprocesses are those on the current database with a spid other than this
          // connection's and a program_name equal to this connection's application name; a null
          // application name is sent as DBNull and matches none.
          BOS.CoreParams().DBExclusiveMode = true;
          BOS.CoreParams().DBExclusiveModeMsg = Resources.DBIsBeingUpgraded;
          BOS.ConnectionManager().ExclusiveMode = true;

          using (SqlCommand command = new SqlCommand())
          {
              SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder(BOS.Connection().ConnectionString);

              command.Connection = BOS.Connection();
              command.CommandText =
                      " SELECT spid FROM master..sysprocesses " +
                      " WHERE dbid = DB_ID() AND spid != @@SPID AND program_name = @AppName";
              command.Parameters.Add("@AppName", SqlDbType.NVarChar, 128).Value = (object)builder.ApplicationName ?? DBNull.Value;

              //Store the spids to turn off
              List<Int16> spids = new List<Int16>();
              // All spids are collected and the reader is closed first, because the same command
              // and connection are reused for KILL. A connection cannot run another command while
              // a reader is still open on it, unless multiple active result sets are enabled.
              using (SqlDataReader reader = command.ExecuteReader())
              {
                  int fSpid = reader.GetOrdinal("spid");

                  while (reader.Read())
                      spids.Add(reader.GetInt16(fSpid));
              }

              // KILL takes no parameters; clearing them keeps @AppName from being sent with each
              // KILL batch.
              command.Parameters.Clear();

              //Kill the connections of all other applications
              foreach (var item in spids)
              {
                  // The spid read from the server is concatenated into the text, one KILL
                  // statement per session.
                  command.CommandText = " KILL " + item;

                  command.ExecuteNonQuery();
              }
          }
      }

      /// <summary>
      /// Sets the database exclusive mode off.
      /// </summary>
      public void SetDatabaseExclusiveModeOff()
      {
          // Resets only the three flags that SetDatabaseExclusiveModeOn sets; the sessions ended
          // there are not restored.
          BOS.CoreParams().DBExclusiveModeMsg = string.Empty;
          BOS.CoreParams().DBExclusiveMode = false;
          BOS.ConnectionManager().ExclusiveMode = false;
      }

      /// <summary>
      /// Writes to database log information if any exception occured.
      /// </summary>
      /// <param name="key">The key.</param>
      /// <param name="description">The description.</param>
      /// <param name="processId">The process identifier.</param>
      public void WriteToDbLog(string key, string description, int processId)
      {
          // Calls asp_addDbLog on a fresh master connection with the current database, user and
          // machine name, plus the given process id, key and description. Every exception,
          // including a failed connection, is swallowed, so a logging failure never reaches the
          // caller.
          try
          {
              using (SqlConnection connection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
              {
                  using (SqlCommand command = connection.CreateCommand())
                  {

                      command.CommandType = CommandType.StoredProcedure;
                      command.CommandText = "asp_addDbLog";

                      command.Parameters.Add("@DbName", SqlDbType.NVarChar, CommonConstants.LenDBName).Value = BOS.DatabaseName;
                      command.Parameters.Add("@UserId", SqlDbType.SmallInt).Value = BOS.UserId;
                      command.Parameters.Add("@MachineName", SqlDbType.NVarChar, 32).Value = System.Environment.MachineName;

                      command.Parameters.Add("@ProcessId", SqlDbType.Int).Value = processId;
                      // The parameter sizes limit the key to 8 characters, the description to 50
                      // and the machine name to 32; longer values are cut to those lengths when
                      // sent.
                      command.Parameters.Add("@Key", SqlDbType.NVarChar, 8).Value = key;
                      command.Parameters.Add("@Description", SqlDbType.NVarChar, 50).Value = description;

                      command.ExecuteNonQuery();
                  }
              }
          }
          catch
          {
              return;
          }
      }
      
      /// <summary>
      /// Gets the user id by user name.
      /// </summary>
      /// <param name="userName">Name of the user.</param>
      public short GetUserIdFromUserName(string userName)
    {
        // A blank name returns -1. The upper-cased name is first compared with BOS.UserName, which
        // returns BOS.UserId without using the cache. Otherwise the cached user list is searched
        // for a row whose Name equals the upper-cased name, and -1 is returned if none does.
        if (!string.IsNullOrWhiteSpace(userName))
        {
           if (userName.ToUpper() == BOS.UserName)
        return BOS.UserId;

           foreach (UsersRow row in BOS.CacheBase().Users.GetList())
            {
                if (row.Name == userName.ToUpper())
                    return row.UserID;
            }
        }

      return -1;
    }

        /// <summary>
        /// Returns the database server's clock, not the local one. The server converts it to
        /// smalldatetime, so the value is rounded to the minute and has no seconds.
        /// </summary>
        public DateTime GetServerDate()
        {
            using (SqlCommand command = new SqlCommand())
            {
                command.Connection = BOS.Connection();
                command.CommandText = "select CONVERT(smalldatetime, GETDATE())";

                return Convert.ToDateTime(command.ExecuteScalar());
            }
        }
    }
}
