/*
 * Builds the master database schema on the given SqlConnection. It creates tables for users,
 * registered databases, user-to-database links, tokens and app-key tokens. It then creates the
 * stored procedures that add, edit and delete their rows, and finally writes a Version extended
 * property. Some columns, tables and procedures exist only for certain SettingsHelper.SystemType
 * values, and the procedure builders test the same system types as the table builders, so each
 * procedure matches the columns created for that type. The user and database edit and delete
 * procedures match a row on its fTS timestamp as well as its key and return the affected row
 * count.
 */
using System;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Logging;


namespace QuataVik.Core.DBManagement
{
    public class MasterDBCreater : DBCreaterBase
    {
        public MasterDBCreater(SqlConnection conn) : base (conn)
        {
        }

        public void Create()
        {
            // Tables, procedures and views are created in that order. The version property is
            // written last, so it is set only after the schema steps have run without an
            // exception.
            CreateTables();
            CreateStoredProcedures();
            CreateViews();
            AddOrEditVersionProperty(DBManagerBase.SQLMasterDBVersions.DBV_7004);
        }

        public void CreateTables()
        {           
            CreateTableUsers();
            CreateTableDATABASES();
            CreateTableUSERDB();
			CreateTableTOKENS();
			CreateTableAPPKEYTOKENS();
			// Only SalesManagement gets DEVICES and only Accountant and Trade get DBLOG; other
			// system types get neither.
			if (SettingsHelper.SystemType == SystemTypes.SalesManagement)
			{
				CreateDevicesTable();
			}
			else if (SettingsHelper.SystemType == SystemTypes.Accountant || SettingsHelper.SystemType == SystemTypes.Trade)
			{
				CreateTableDBLOG();
			}
		}

		public override void CreateStoredProcedures()
		{
			CreateSPsUsers();
			CreateSPsDATABASES();
			CreateSPsUSERDB();
			// Mirrors CreateTables: the DBLOG procedure is created only for the system types that
			// have the DBLOG table.
			if (SettingsHelper.SystemType == SystemTypes.Accountant || SettingsHelper.SystemType == SystemTypes.Trade)
			{
				CreateSPsDBLOG();
			}
		}

		/// <summary>
		/// Creates nothing; Create still calls it in its fixed sequence.
		/// </summary>
		public override void CreateViews()
		{
		}

        public void AddOrEditVersionProperty(DBManagerBase.SQLMasterDBVersions SQLMasterDBVersion)
        {
			using (var command = connection.CreateCommand())
			{
				var version = (int)SQLMasterDBVersion;
				// The enum's integer value is concatenated into the batch as a number. IF EXISTS
				// chooses between sp_updateextendedproperty and sp_addextendedproperty depending
				// on whether a property named Version is found, so rerunning overwrites the value
				// instead of failing.
				command.CommandText = " IF EXISTS (SELECT [value] FROM sys.extended_properties WHERE [name] = N'Version') "
									+ "      EXEC sp_updateextendedproperty @name = N'Version' "
									+ "                                   , @value = " + version
									+ "  ELSE "
									+ "      EXEC sp_addextendedproperty @name = N'Version' "
									+ "                                , @value = " + version + " ";
				command.ExecuteNonQuery();
			}
        }
        #region Tables       
        
        protected void CreateTableUsers()
		{
			using (var command = new SqlCommand())
			{
				command.Connection = connection;

				// fPASSWORD holds MD5_Size bytes. fTS is a SQL Server timestamp that changes on
				// every update of the row, and it is the value the edit and delete procedures
				// compare.
				command.CommandText = "CREATE TABLE USERS ( fUSERID smallint               NOT NULL "
									+ ", fNAME nvarchar(" + CommonConstants.LenMaxUsrName() + ") NOT NULL "
									+ ", fCAPTION nvarchar(" + CommonConstants.CaptionLen + ") NOT NULL "
									+ ", fLOGIN bit                 NOT NULL "
									+ ", fADMIN bit                 NOT NULL "
									+ ", fPASSWORD varbinary(" + CommonConstants.MD5_Size + ") NOT NULL ";
				// fCARDNUMBER exists only on Trade, matching the card-number procedures that are
				// created only for Trade.
				if (SettingsHelper.SystemType == SystemTypes.Trade)
				{
					command.CommandText += ", fCARDNUMBER nvarchar(" + CommonConstants.CaptionLen + ") NULL ";
				}
				command.CommandText += ", fTS timestamp                NOT NULL " + " ) ";
				command.ExecuteNonQuery();

				// fUSERID is the clustered key and fNAME is unique, so the database itself rejects
				// a second user with the same name, even one inserted outside asp_addUser.
				command.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_USERS ON USERS (fUSERID)";
				command.ExecuteNonQuery();

				command.CommandText = "CREATE UNIQUE           INDEX U_NAME   ON USERS (fNAME)";
				command.ExecuteNonQuery();
			}
		}

		protected void CreateTableDATABASES()
		{
			using (var command = new SqlCommand())
			{
				command.Connection = connection;

				command.CommandText = "CREATE TABLE DATABASES ( "
									+ "   fDBNAME nvarchar(" + CommonConstants.DBNameSystemLen + ") NOT NULL "
									+ " , fCAPTION nvarchar(" + CommonConstants.CaptionLen + ") NOT NULL "
									+ " , fLASTBACKUP smalldatetime                 NULL "
									+ " , fSERVERNAME nvarchar(" + CommonConstants.ServerNameLen + ") NULL ";
				// The optional column depends on the system type: Accountant adds fPSMODE, Trade
				// adds fBACKOFFICEDBNAME, and other types add neither.
				if (SettingsHelper.SystemType == SystemTypes.Accountant)
				{
					command.CommandText += ", fPSMODE bit NULL ";
				}
				else if (SettingsHelper.SystemType == SystemTypes.Trade)
				{
					command.CommandText += ", fBACKOFFICEDBNAME nvarchar(" + CommonConstants.DBNameSystemLen + ") NULL ";
				}
				command.CommandText += " , fTS timestamp NOT NULL ) ";
				command.ExecuteNonQuery();

				command.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_DATABASES ON DATABASES (fDBNAME)";
				command.ExecuteNonQuery();

				// Registers the master database itself as the first row, captioned with its name
				// followed by ' Database'. The name is bound as an NVarChar parameter of
				// DBNameSystemLen.
				command.CommandText = "INSERT INTO DATABASES(fDBNAME, fCAPTION)        VALUES(@DBName, @DBName + ' Database') ";
				command.Parameters.Add("@DBName", System.Data.SqlDbType.NVarChar, CommonConstants.DBNameSystemLen).Value = SettingsHelper.SQLMasterDB;
				command.ExecuteNonQuery();
			}
		}

		protected void CreateTableUSERDB()
		{
			using (var command = new SqlCommand())
			{
				command.Connection = connection;

				command.CommandText = "CREATE TABLE USERDB ( "
									+ "   fUSERID smallint             NOT NULL "
									+ " , fDBNAME nvarchar(" + CommonConstants.DBNameSystemLen + ") NOT NULL "
									+ " , fSUBSYSTEM smallint         NOT NULL "    //default(1)
									+ "       CONSTRAINT SubSys DEFAULT 1"
									+ " , fTS timestamp            NOT NULL ) ";
				command.ExecuteNonQuery();

				// The unique key spans user, database and subsystem, so a user can be linked to
				// one database under several subsystems, but not twice under the same one.
				// fSUBSYSTEM takes 1 when an insert omits it.
				command.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_USERDB ON USERDB (fUSERID, fDBNAME, fSUBSYSTEM)";
				command.ExecuteNonQuery();
			}
		}

		public void CreateTableTOKENS()
		{
			using (var command = new SqlCommand())
			{
				command.Connection = connection;

				// fTOKEN and fACCOUNTEMAIL are nullable. The unique index on fAPP allows one row
				// per application value.
				command.CommandText = "CREATE TABLE TOKENS ( "
									+ "   fAPP smallint NOT NULL "
									+ " , fTOKEN nvarchar(2000) "
									+ " , fACCOUNTEMAIL nvarchar( " + CommonConstants.LenEmail + ") ) ";

				command.ExecuteNonQuery();

				command.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_TOKENS ON TOKENS(fAPP) ";
				command.ExecuteNonQuery();
			}
		}

		public void CreateTableAPPKEYTOKENS()
		{
			using (var command = new SqlCommand())
			{
				command.Connection = connection;

				// Keyed by fKEY, sized by KeyLen. fTOKEN is required, while fCERT holds optional
				// binary data of any length.
				command.CommandText = "CREATE TABLE APPKEYTOKENS ( "
									+ "   fKEY nvarchar ( " + (short)CommonConstants.KeyLen + ") NOT NULL "
									+ " , fTOKEN nvarchar(2000) NOT NULL"
									+ " , fCERT varbinary(max) NULL ) ";

				command.ExecuteNonQuery();

				command.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_APPKEYTOKENS ON APPKEYTOKENS(fKEY) ";
				command.ExecuteNonQuery();
			}
		}

		public void CreateDevicesTable()
		{
			using (var command = new SqlCommand())
			{
				command.Connection = connection;

				// The composite key lets one device appear once for each of several databases. The
				// three time columns are nullable, so a new device row needs only its ids.
				command.CommandText = "create table DEVICES \r\n"
					+ "( \r\n"
					+ "  fDEVICEID uniqueidentifier not null \r\n"
					+ ", fDBNAME nvarchar(" + CommonConstants.DBNameSystemLen.ToString() + ") not null \r\n"
					+ ", fLASTUPLOADTIME datetime null \r\n"
					+ ", fDOCLASTDOWNLOADTIME datetime null \r\n"
					+ ", fLASTDOWNLOADTIME datetime null \r\n"
					+ ")";
				command.ExecuteNonQuery();
				command.CommandText = "create unique clustered index PK_DEVICES on DEVICES(fDEVICEID, fDBNAME)";
				command.ExecuteNonQuery();
			}
		}

		public void CreateTableDBLOG()
		{
			using (var command = connection.CreateCommand())
			{
				// fDATETIME defaults to getdate(), and asp_addDbLog leaves it out of its INSERT so
				// the server stamps the time.
				command.CommandText = "CREATE TABLE DBLOG ( "
									+ "   fDBNAME nvarchar(" + CommonConstants.DBNameSystemLen + ") NOT NULL "
									+ " , fUSERID smallint             NOT NULL "
									+ " , fMACHINENAME nvarchar(" + CommonConstants.MachineNameLen + ") NOT NULL "
									+ " , fDATETIME smalldatetime         NOT NULL DEFAULT getdate() "
									+ " , fPROCESSID int NOT NULL "
									+ " , fKEY nvarchar (" + CommonConstants.KeyLen + ") NOT NULL "
									+ " , fDESCRIPTION nvarchar(" + CommonConstants.DescriptionLen + ") NOT NULL ) ";
				command.ExecuteNonQuery();

				// The log has no unique key, only non-unique indexes on time, database and user.
				command.CommandText = "CREATE INDEX I_DATETIME  ON DBLOG (fDATETIME) ";
				command.ExecuteNonQuery();

				command.CommandText = "CREATE INDEX I_DBNAME    ON DBLOG (fDBNAME) ";
				command.ExecuteNonQuery();

				command.CommandText = "CREATE INDEX I_USERID    ON DBLOG (fUSERID) ";
				command.ExecuteNonQuery();
			}
		}

		#endregion

		#region Stored Procedures

		protected void CreateSPsUsers()
		{
			using (var command = new SqlCommand())
			{
				// CREATE PROCEDURE fails when a procedure of that name already exists, so each one
				// here is preceded by DeleteSP for the same name. The command's Connection is set
				// once and reused for every statement in this method.
				DeleteSP("asp_addUser");

				command.Connection = connection;
				// Status 2 means the name is taken and nothing is inserted; status 1 means the
				// user was added. The new ID is MAX(fUSERID) + 1, or 0 when the table is empty, so
				// with IDs 0, 1 and 4 the new user gets 5. @RowExists only tells whether any row
				// was read, because an empty table leaves it NULL.
				command.CommandText = "CREATE PROCEDURE asp_addUser "
									+ "   @Name nvarchar(" + CommonConstants.LenMaxUsrName() + ") "
									+ " , @Caption nvarchar(" + CommonConstants.CaptionLen + ") "
									+ " , @Password varbinary(" + CommonConstants.MD5_Size + ") "
									+ " , @Login bit "
									+ " , @Admin bit "
									+ " , @Status int OUTPUT "
									+ "   AS "
									+ "     IF EXISTS (SELECT fNAME FROM USERS WHERE fNAME = @Name) "
									+ "       SET @Status = 2 "
									+ "     ELSE "
									+ "       BEGIN "
									+ "         DECLARE @UserID smallint "
									+ "         DECLARE @RowExists bit "
									+ "         SELECT @RowExists = fUSERID FROM USERS "
									+ "         IF @RowExists IS NOT NULL "
									+ "           SELECT @UserID = MAX(fUSERID) + 1 FROM USERS "
									+ "         ELSE "
									+ "           SELECT @UserID = 0 "
									+ "         INSERT INTO USERS(fUSERID, fNAME, fCAPTION, fPASSWORD, fLOGIN, fADMIN) "
                    + "                    VALUES(@UserID, @Name, @Caption, @Password, @Login, @Admin) "
									+ "         SET @Status = 1 "
									+ "       END ";
				command.ExecuteNonQuery();

				// The card-number variant repeats the same ID and status logic with fCARDNUMBER
				// added. It is created only on Trade, where that column exists.
				if (SettingsHelper.SystemType == SystemTypes.Trade)
				{
					DeleteSP("asp_addUserWithCardNumber");

					command.CommandText = "CREATE PROCEDURE asp_addUserWithCardNumber "
										+ "   @Name nvarchar(" + CommonConstants.LenMaxUsrName() + ") "
										+ " , @Caption nvarchar(" + CommonConstants.CaptionLen + ") "
										+ " , @Password varbinary(" + CommonConstants.MD5_Size + ") "
										+ " , @Login bit "
										+ " , @Admin bit "
										+ " , @CardNumber nvarchar(" + CommonConstants.CaptionLen + ") "
										+ " , @Status int OUTPUT "
										+ "   AS "
										+ "     IF EXISTS (SELECT fNAME FROM USERS WHERE fNAME = @Name) "
										+ "       SET @Status = 2 "
										+ "     ELSE "
										+ "       BEGIN "
										+ "         DECLARE @UserID smallint "
										+ "         DECLARE @RowExists bit "
										+ "         SELECT @RowExists = fUSERID FROM USERS "
										+ "         IF @RowExists IS NOT NULL "
										+ "           SELECT @UserID = MAX(fUSERID) + 1 FROM USERS "
										+ "         ELSE "
										+ "           SELECT @UserID = 0 "
										+ "         INSERT INTO USERS(fUSERID, fNAME, fCAPTION, fPASSWORD, fLOGIN, fADMIN, fCARDNUMBER) "
										+ "                    VALUES(@UserID, @Name, @Caption, @Password, @Login, @Admin, @CardNumber) "
										+ "         SET @Status = 1 "
										+ "       END ";
					command.ExecuteNonQuery();
				}

				DeleteSP("asp_editUser");

				// Updates caption and the login and admin flags, and also the password when
				// @ChangePassword is 1. The fTS condition leaves alone a row that changed after
				// the caller read it, and @RowCount then returns 0 instead of 1.
				command.CommandText = "CREATE PROCEDURE asp_editUser "
									+ "   @UserID smallint "
									+ " , @Caption nvarchar(" + CommonConstants.CaptionLen + ") "
									+ " , @Password varbinary(" + CommonConstants.MD5_Size + ") "
									+ " , @ChangePassword bit "
									+ " , @Login bit "
									+ " , @Admin bit "
									+ " , @TS varbinary(" + CommonConstants.TSLen + ") "
									+ " , @RowCount int OUTPUT "
									+ "   AS "
									+ "     IF @ChangePassword = 1 "
									+ "       UPDATE USERS "
									+ "         SET fCAPTION = @Caption, fPASSWORD = @Password, fLOGIN = @Login, fADMIN = @Admin "
									+ "       WHERE fUSERID = @UserID AND fTS = @TS "
									+ "     ELSE "
									+ "       UPDATE USERS "
									+ "         SET fCAPTION = @Caption, fLOGIN = @Login, fADMIN = @Admin "
									+ "       WHERE fUSERID = @UserID AND fTS = @TS "
									+ "     SET @RowCount = @@ROWCOUNT ";
				command.ExecuteNonQuery();

				if (SettingsHelper.SystemType == SystemTypes.Trade)
				{
					DeleteSP("asp_editUserWithCardNumber");

					command.CommandText = "CREATE PROCEDURE asp_editUserWithCardNumber "
										+ "   @UserID smallint "
										+ " , @Caption nvarchar(" + CommonConstants.CaptionLen + ") "
										+ " , @Password varbinary(" + CommonConstants.MD5_Size + ") "
										+ " , @ChangePassword bit "
										+ " , @Login bit "
										+ " , @Admin bit "
										+ " , @CardNumber nvarchar(" + CommonConstants.CaptionLen + ") "
										+ " , @TS varbinary(" + CommonConstants.TSLen + ") "
										+ " , @RowCount int OUTPUT "
										+ "   AS "
										+ "     IF @ChangePassword = 1 "
										+ "       UPDATE USERS "
										+ "         SET fCAPTION = @Caption, fPASSWORD = @Password, fLOGIN = @Login, fADMIN = @Admin, fCARDNUMBER = @CardNumber "
										+ "       WHERE fUSERID = @UserID AND fTS = @TS "
										+ "     ELSE "
										+ "       UPDATE USERS "
										+ "         SET fCAPTION = @Caption, fLOGIN = @Login, fADMIN = @Admin, fCARDNUMBER = @CardNumber "
										+ "       WHERE fUSERID = @UserID AND fTS = @TS "
										+ "     SET @RowCount = @@ROWCOUNT ";
					command.ExecuteNonQuery();
				}

				DeleteSP("asp_deleteUser");

				// Deletes only when both ID and timestamp match, reporting the row count like
				// asp_editUser. The user's USERDB links are removed separately by
				// asp_deleteUserDBbyUser.
				command.CommandText = "CREATE PROCEDURE asp_deleteUser "
									+ "   @UserID smallint "
									+ " , @TS varbinary(" + CommonConstants.TSLen + ") "
									+ " , @RowCount int OUTPUT "
									+ "   AS "
									+ "     DELETE FROM USERS "
									+ "     WHERE fUSERID = @UserID AND fTS = @TS "
									+ "     SET @RowCount = @@ROWCOUNT ";
				command.ExecuteNonQuery();
			}
		}

		protected void CreateSPsDATABASES()
		{
			using (var command = new SqlCommand())
			{
				DeleteSP("asp_addDatabase");

				command.Connection = connection;
				// Status 2 means already registered in DATABASES, 3 means a SQL Server database of
				// that name exists in sys.databases, and 1 means inserted. The checks run in that
				// order, so a name present in both places reports 2.
				command.CommandText = "CREATE PROCEDURE asp_addDatabase "
									+ "   @DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
									+ " , @Caption nvarchar(" + CommonConstants.CaptionLen + ") "
									+ " , @Status int OUTPUT "
									+ "   AS "
									+ "     IF EXISTS (SELECT fDBNAME FROM DATABASES WHERE fDBNAME = @DBName) "
									+ "       SET @Status = 2 "
									+ "     ELSE IF EXISTS (SELECT name FROM sys.databases WHERE name = @DBName) "
									+ "       SET @Status = 3 "
									+ "     ELSE "
									+ "       BEGIN "
									+ "         INSERT INTO DATABASES(fDBNAME, fCAPTION) "
                    + "                        VALUES(@DBName, @Caption) "
									+ "         SET @Status = 1 "
									+ "       END ";
				command.ExecuteNonQuery();

				// Created only on Accountant, the only system type whose DATABASES table has
				// fPSMODE.
				if (SettingsHelper.SystemType == SystemTypes.Accountant)
				{
					DeleteSP("asp_addDatabaseWithPS");

					command.Connection = connection;
					command.CommandText = "CREATE PROCEDURE asp_addDatabaseWithPS "
										+ "   @DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
										+ " , @Caption nvarchar(" + CommonConstants.CaptionLen + ") "
										+ " , @PSMode bit "
										+ " , @Status int OUTPUT "
										+ "   AS "
										+ "     IF EXISTS (SELECT fDBNAME FROM DATABASES WHERE fDBNAME = @DBName) "
										+ "       SET @Status = 2 "
										+ "     ELSE IF EXISTS (SELECT name FROM sys.databases WHERE name = @DBName) "
										+ "       SET @Status = 3 "
										+ "     ELSE "
										+ "       BEGIN "
										+ "         INSERT INTO DATABASES(fDBNAME, fCAPTION, fPSMODE) "
                    + "                        VALUES(@DBName, @Caption, @PSMode) "
										+ "         SET @Status = 1 "
										+ "       END ";
					command.ExecuteNonQuery();
				}

				DeleteSP("asp_addDatabaseWithServerName");

				command.Connection = connection;
				// The parameter list and INSERT are assembled in pieces because @PSMode and
				// fPSMODE appear only on Accountant. On other types the procedure takes name,
				// caption and server name only, with the same status codes as asp_addDatabase.
				command.CommandText = "CREATE PROCEDURE asp_addDatabaseWithServerName "
									+ "   @DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
									+ " , @Caption nvarchar(" + CommonConstants.CaptionLen + ") ";
				if (SettingsHelper.SystemType == SystemTypes.Accountant)
				{
					command.CommandText += ", @PSMode bit ";
				}
				command.CommandText += ", @ServerName nvarchar(" + CommonConstants.ServerNameLen + ") "
									+ " , @Status int OUTPUT "
									+ "   AS "
									+ "     IF EXISTS (SELECT fDBNAME FROM DATABASES WHERE fDBNAME = @DBName) "
									+ "       SET @Status = 2 "
									+ "     ELSE IF EXISTS (SELECT name FROM sys.databases WHERE name = @DBName) "
									+ "       SET @Status = 3 "
									+ "     ELSE "
									+ "       BEGIN ";
				if (SettingsHelper.SystemType == SystemTypes.Accountant)
				{
					command.CommandText += "        INSERT INTO DATABASES(fDBNAME, fCAPTION, fPSMODE, fSERVERNAME) "
                            + "                        VALUES(@DBName, @Caption, @PSMode, @ServerName) ";
				}
				else
				{
					command.CommandText += "        INSERT INTO DATABASES(fDBNAME, fCAPTION, fSERVERNAME) "
                            + "                        VALUES(@DBName, @Caption, @ServerName) ";
				}
				command.CommandText += "            SET @Status = 1 "
									+ "       END ";
				command.ExecuteNonQuery();

				DeleteSP("asp_editDatabase");

				// Changes only the caption, guarded by the row timestamp like the user procedures.
				command.CommandText = "CREATE PROCEDURE asp_editDatabase "
									+ "   @DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
									+ " , @Caption nvarchar(" + CommonConstants.CaptionLen + ") "
									+ " , @TS varbinary(" + CommonConstants.TSLen + ") "
									+ " , @RowCount int OUTPUT "
									+ "   AS "
									+ "     UPDATE DATABASES "
									+ "       SET fCAPTION = @Caption "
									+ "     WHERE fDBNAME = @DBName AND fTS = @TS "
									+ "     SET @RowCount = @@ROWCOUNT ";
				command.ExecuteNonQuery();

				DeleteSP("asp_EditOnlyDBServerName");

				// Changes only fSERVERNAME under the same timestamp check. A successful update
				// also changes fTS, so a caller must read the row again before its next edit.
				command.CommandText = "CREATE PROCEDURE asp_EditOnlyDBServerName "
									+ "   @DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
									+ " , @ServerName nvarchar(" + CommonConstants.ServerNameLen + ") "
									+ " , @TS varbinary(" + CommonConstants.TSLen + ") "
									+ " , @RowCount int OUTPUT "
									+ "   AS "
									+ "     UPDATE DATABASES "
									+ "       SET fSERVERNAME = @ServerName "
									+ "     WHERE fDBNAME = @DBName AND fTS = @TS "
									+ "     SET @RowCount = @@ROWCOUNT ";
				command.ExecuteNonQuery();

				// Created only on Trade, matching the fBACKOFFICEDBNAME column.
				if (SettingsHelper.SystemType == SystemTypes.Trade)
				{
					DeleteSP("asp_EditOnlyBackOfficeDBName");

					command.CommandText = "CREATE PROCEDURE asp_EditOnlyBackOfficeDBName "
										+ "   @DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
										+ " , @BackOfficeDBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
										+ " , @TS varbinary(" + CommonConstants.TSLen + ") "
										+ " , @RowCount int OUTPUT "
										+ "   AS "
										+ "     UPDATE DATABASES "
										+ "       SET fBACKOFFICEDBNAME = @BackOfficeDBName "
										+ "     WHERE fDBNAME = @DBName AND fTS = @TS "
										+ "     SET @RowCount = @@ROWCOUNT ";
					command.ExecuteNonQuery();
				}

				DeleteSP("asp_deleteDatabase");

				// Removes only the DATABASES row; its USERDB links are removed by
				// asp_deleteUserDBbyDatabase.
				command.CommandText = "CREATE PROCEDURE asp_deleteDatabase "
									+ "   @DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
									+ " , @TS varbinary(" + CommonConstants.TSLen + ") "
									+ " , @RowCount int OUTPUT "
									+ "   AS "
									+ "     DELETE FROM DATABASES "
									+ "     WHERE fDBNAME = @DBName AND fTS = @TS "
									+ "     SET @RowCount = @@ROWCOUNT ";
				command.ExecuteNonQuery();
			}
		}

		protected void CreateSPsUSERDB()
		{
			using (var command = new SqlCommand())
			{
				DeleteSP("asp_addUserDB");

				command.Connection = connection;
				// A plain insert with no status output. A repeated user, database and subsystem
				// triple violates PK_USERDB, and the call fails.
				command.CommandText = "CREATE PROCEDURE asp_addUserDB "
									+ "   @UserID smallint, "
									+ "@DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
									+ " , @Subsystem smallint "
									+ "   AS "
									+ "     INSERT INTO USERDB (fUSERID, fDBNAME, fSUBSYSTEM) "
                    + "                 VALUES (@UserID, @DBName, @Subsystem) ";
				command.ExecuteNonQuery();

				DeleteSP("asp_deleteUserDBbyDatabase");

				// Removes every link for a database, whatever the user or subsystem, and uses no
				// timestamp check.
				command.CommandText = "CREATE PROCEDURE asp_deleteUserDBbyDatabase "
									+ "   @DBName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
									+ "   AS "
									+ "     DELETE FROM USERDB "
									+ "     WHERE fDBNAME = @DBName ";
				command.ExecuteNonQuery();

				DeleteSP("asp_deleteUserDBbyUser");

				command.CommandText = "CREATE PROCEDURE asp_deleteUserDBbyUser "
									+ "   @UserID smallint "
									+ "   AS "
									+ "     DELETE FROM USERDB "
									+ "     WHERE fUSERID = @UserID ";
				command.ExecuteNonQuery();
			}
		}

		protected void CreateSPsDBLOG()
		{
			using (var command = connection.CreateCommand())
			{
				DeleteSP("asp_addDbLog");

				// Inserts one log row from the caller's values; the time comes from the column
				// default.
				command.CommandText = "CREATE PROCEDURE asp_addDbLog "
									+ "   @DbName nvarchar(" + CommonConstants.DBNameSystemLen + ") "
									+ " , @UserId smallint "
									+ " , @MachineName nvarchar(" + CommonConstants.MachineNameLen + ") "
									+ " , @ProcessId int "
									+ " , @Key nvarchar (" + CommonConstants.KeyLen + ") "
									+ " , @Description nvarchar(" + CommonConstants.DescriptionLen + ") "
									+ "   AS "
									+ "     INSERT INTO DBLOG(fDBNAME, fUSERID, fMACHINENAME, fPROCESSID, fKEY, fDESCRIPTION) "
									+ "                VALUES(@DbName, @UserId, @MachineName, @ProcessId, @Key, @Description) ";
				command.ExecuteNonQuery();
			}
		}
		#endregion
	}
}
