/*
 * Lists the SQL Server sessions this application has open on the current database, read from
 * master.dbo.sysprocesses, and can kill one of them. The overridden hooks split the work. The
 * command builders produce the query. ProcessDataReaderRow turns reader rows into
 * DatabaseConnectionsRow objects using ordinals that BeforeFillRows must cache first.
 * AfterFillRows needs the complete Rows set to derive blocking state. User names come from a USERS
 * dictionary read once from the master database and matched against the user id parsed from each
 * session's context_info.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using QuataVik.Core.ConnectionManagment;

namespace QuataVik.Core.Reports
{
	public class DatabaseConnectionsDataProvider : UpdatableDataProviderBase<DatabaseConnectionsRow, BusinessObjectsServerBase>
	{
		/// <summary>
		/// The user dictionary is built once here, so users added later show as Unknown until a new
		/// provider is created.
		/// </summary>
		public DatabaseConnectionsDataProvider(BusinessObjectsServerBase BOS) : base(BOS) { UsersDictionary = GetUsersDictionary(); }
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
			using (SqlCommand cmd = new SqlCommand())
			{
				cmd.Connection = BOS.Connection();
				SqlConnectionStringBuilder b = new SqlConnectionStringBuilder(BOS.Connection().ConnectionString);
				// Sessions are limited to the current database, to a program_name equal to the
				// Application Name in BOS's connection string, and to a non-empty login name.
				cmd.CommandText =
	  " SELECT hostprocess, hostname, login_time, last_batch, spid, blocked, context_info " +
	  " FROM master.dbo.sysprocesses " +
	  " WHERE dbid = DB_ID() AND program_name = @ProgramName " +
	  " AND loginame <> '' ";
				cmd.Parameters.AddWithValue("@ProgramName", b.ApplicationName ?? "");
				// A non-null Key narrows the query to one session id so a single row can be
				// refreshed; with a null Key every matching session is returned.
				if (Key != null)
				{
					cmd.CommandText += " AND spid = @SPID";
					cmd.Parameters.AddWithValue("@SPID", Key);
				}
				return cmd;
			}
		}

		private int fHostProcessOrdinal;
		private int fHostNameOrdinal;
		private int fLoginTimeOrdinal;
		private int fLastTimeOrdinal;
		private int fSPIDOrdinal;
		private int fContextInfoOrdinal;
		private int fBlockedOrdinal;

		protected override void BeforeFillRows(SqlDataReader reader)
		{
			fHostProcessOrdinal = reader.GetOrdinal("hostprocess");
			fHostNameOrdinal = reader.GetOrdinal("hostname");
			fLoginTimeOrdinal = reader.GetOrdinal("login_time");
			fLastTimeOrdinal = reader.GetOrdinal("last_batch");
			fSPIDOrdinal = reader.GetOrdinal("spid");
			fBlockedOrdinal = reader.GetOrdinal("blocked");
			fContextInfoOrdinal = reader.GetOrdinal("context_info");
		}

		protected override void ProcessDataReaderRow(SqlDataReader reader)
		{
			bool fIsOK = true;
			// A reader row is skipped when a row with the same SPID is already collected and this
			// row's hostprocess parses as an integer; otherwise it is added, even for a repeated
			// SPID.
			foreach (DatabaseConnectionsRow row in Rows)
			{
				int hostProcess;
				if (row.SPID == reader.GetInt16(fSPIDOrdinal) && int.TryParse(reader.GetString(fHostProcessOrdinal), out hostProcess))
				{
					fIsOK = false;
					break;
				}
			}
			if (fIsOK)
			{
				DatabaseConnectionsRow row = new DatabaseConnectionsRow();
				row.HostName = reader.GetString(fHostNameOrdinal).Trim();
				row.LoginTime = reader.GetDateTime(fLoginTimeOrdinal).ToString();
				row.LastTime = reader.GetDateTime(fLastTimeOrdinal).ToString();
				row.SPID = reader.GetInt16(fSPIDOrdinal);
				row.Blocked = reader.GetInt16(fBlockedOrdinal);
				// Locked starts as 1 for a session blocked by another and 0 otherwise;
				// AfterFillRows may later raise it to 2 or 3.
				if (row.Blocked != 0)
				{
					row.Locked = 1;
				}
				else
				{
					row.Locked = 0;
				}

				byte[] buffer = new byte[ConnectionContext.ConnectionContextLength];
				// context_info is read into a buffer of fixed ConnectionContextLength and parsed
				// for the user id, window caption and operation.
				reader.GetBytes(fContextInfoOrdinal, 0, buffer, 0, ConnectionContext.ConnectionContextLength);
				ConnectionContext connectionContext = new ConnectionContext(BOS.Connection());
				connectionContext.Parse(buffer);

				User currentUser;
				// Sessions whose context user id is not in USERS keep UserID -1 from the row
				// constructor and show as Unknown.
				if (UsersDictionary.TryGetValue(connectionContext.UserID, out currentUser))
				{
					row.UserID = connectionContext.UserID;
					row.User = currentUser.Name;
					row.UserName = currentUser.Caption;
				}
				else
				{
					row.User = "Unknown";
					row.UserName = "Unknown";
				}

				row.Window = connectionContext.WindowCaption;
				row.Operation = connectionContext.Operation;
				AddRow(row);
			}
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			foreach (DatabaseConnectionsRow item in Rows)
			{
				// Marks each blocker found in Rows: a blocker that is itself blocked (1 or 2)
				// becomes 2, and any other blocker becomes 3. For example, if SPID 55 is blocked
				// by 60 and 60 is blocked by 70, then 55 stays 1, 60 goes from 1 to 2, and 70 goes
				// from 0 to 3. A blocker missing from Rows changes nothing.
				if (item.Blocked != 0)
				{
					foreach (DatabaseConnectionsRow row in Rows)
					{
						if (row.SPID == item.Blocked)
						{
							if (row.Locked == 1 || row.Locked == 2)
							{
								row.Locked = 2;
								break;
							}
							else
							{
								row.Locked = 3;
								break;
							}
						}
					}
				}
			}
			foreach (DatabaseConnectionsRow item in Rows)
			{
				// Maps the final Locked code to the displayed State text.
				switch (item.Locked)
				{
					case (0):
						{
							item.State = "Non Blocked/Not Blockes";
							break;
						}
					case (1):
						{
							item.State = "Blocked/Not Blockes";
							break;
						}
					case (2):
						{
							item.State = "Blocked/Blockes";
							break;
						}
					case (3):
						{
							item.State = "Non Blocked/Blockes";
							break;
						}
				}
			}
		}

		private Dictionary<short, User> UsersDictionary;
		private Dictionary<short, User> GetUsersDictionary()
		{
			Dictionary<short, User> users = new Dictionary<short, User>();
			using (SqlConnection connection = BOS.ConnectionManager().CreateSQLMasterDBConnection())
			{
				using (SqlCommand cmd = new SqlCommand())
				{
					cmd.Connection = connection;
					cmd.CommandText =
				  @" SELECT fUSERID, fNAME, fCAPTION FROM USERS";
					using (SqlDataReader reader = cmd.ExecuteReader())
					{
						int fUserIDOrdinal = reader.GetOrdinal("fUSERID");
						int fNameOrdinal = reader.GetOrdinal("fNAME");
						int fCaptionOrdinal = reader.GetOrdinal("fCAPTION");
						while (reader.Read())
						{
							User record = new User();
							record.ID = reader.GetInt16(fUserIDOrdinal);
							record.Name = reader.GetString(fNameOrdinal);
							record.Caption = reader.GetString(fCaptionOrdinal);
							users.Add(record.ID, record);
						}
					}
				}
				return users;
			}
		}

		public void KillConnection(short SPID)
		{
			using (SqlCommand cmd = new SqlCommand())
			{
				cmd.Connection = BOS.Connection();
				cmd.CommandText = "SELECT @@SPID";
				object res = cmd.ExecuteScalar();
				// The provider's own session, found with SELECT @@SPID on BOS.Connection(), cannot
				// be killed; an attempt throws ASException.
				if (res != null && (short)res == SPID)
				{
					throw new ASException(Resources.CannotCloseCurrentConnection);
				}
				cmd.CommandText = "KILL " + SPID;
				cmd.ExecuteNonQuery();
			}
		}

		private class User
		{
			public short ID { get; set; }
			public string Name { get; set; }
			public string Caption { get; set; }
		}

	}

	public class DatabaseConnectionsRow : IMatchedUpdateKey
	{
		public string HostName { get; set; }
		public short UserID { get; set; }
		public string User { get; set; }
		public string UserName { get; set; }
		public string Window { get; set; }
		public string Operation { get; set; }
		public string LoginTime { get; set; }
		public string LastTime { get; set; }
		public short SPID { get; set; }
		public string State { get; set; }
		public short Blocked { get; set; }
		public short Locked { get; set; }
		public DatabaseConnectionsRow()
		{
			HostName = "";
			UserID = -1;
			User = "";
			UserName = "";
			Window = "";
			Operation = "";
			LoginTime = "";
			LastTime = "";
			State = "";
		}

		public bool Matched(object key)
		{
			// The key must be a boxed short; unboxing any other type throws InvalidCastException.
			return (short)key == SPID;
		}
	}
}
