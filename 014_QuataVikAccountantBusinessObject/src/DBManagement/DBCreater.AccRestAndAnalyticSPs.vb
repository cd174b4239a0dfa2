' Installs the accounting module's stored procedures on the SQL Server database reached through
' the inherited connection field. Each Create method builds one SqlCommand. For every procedure it
' calls DeleteSP with that procedure's name, then runs a CREATE PROCEDURE batch through
' ExecuteNonQuery, reusing the same command by swapping CommandText. The procedures cover draft
' entries, account remainders, both analytic group tables, formulas, patterns and services. Most
' write procedures share two conventions: an @Status output that is 1 on success or 2 when the
' code is already taken, and an fTS match plus an @RowCount output, so a caller can tell that a
' row changed or vanished since it was read.
Imports System.Data.SqlClient
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.DBManagement.DBCreaterBase
Imports QuataVik.Accountant.BusinessObjects.Accounts
Imports QuataVik.Accountant.BusinessObjects.CashOrders
Imports QuataVik.Accountant.BusinessObjects.Currency
Imports QuataVik.Accountant.BusinessObjects.Partners

Namespace DBManagement
Partial Friend Class DBCreater
	Inherits DBCreaterBase

#Region " Private Drafts "
	''' <summary>
	''' Creates the three procedures that read, append and clear draft entries grouped under a
	''' uniqueidentifier base value.
	''' </summary>
	Protected Sub CreateSPsDraftEntries()
		' One command object serves every CREATE in this method; only its CommandText changes
		' between executions, and Using disposes it when the method ends.
		Using cmd As New SqlCommand
			With cmd
				'----------------------------------------------------------------
				DeleteSP("asp_LoadDraftEntries", Nothing)

				' The connection is assigned once, before the first ExecuteNonQuery, and the later
				' batches in this method reuse it, so it has to be open by the time this method
				' runs.
				.Connection = connection
				' Left outer joins keep every draft row even when its partner or analytic code has
				' no match or is NULL. IsNull then turns the missing code and captions into empty
				' strings, so an entry with no debit partner returns fPARTDBCODE = '' instead of
				' dropping out. Rows come back ordered by fTRANS.
				.CommandText = _
				 "CREATE PROCEDURE asp_LoadDraftEntries " & _
				"  @BaseISN uniqueidentifier " & _
				"  AS " & _
				"  SELECT E.fACCDB, E.fACCCR, E.fPARTDBID, E.fPARTCRID " & _
				"       , E.fANALYTIC1DB, E.fANALYTIC2DB, E.fANALYTIC1CR, E.fANALYTIC2CR " & _
				"       , E.fCURRCODEDB, E.fCURRCODECR " & _
				"       , E.fSUMM, E.fCURSUMM, E.fTRANS " & _
				"       , E.fOP, E.fCOMMENT " & _
				"       , IsNull(PARTDB.fPARTCODE, '') AS fPARTDBCODE " & _
				"       , IsNull(PARTDB.fCAPTION , '') AS fPARTDBCAPTION " & _
				"       , IsNull(PARTCR.fPARTCODE, '') AS fPARTCRCODE " & _
				"       , IsNull(PARTCR.fCAPTION , '') AS fPARTCRCAPTION " & _
				"       , IsNull(ANALYTIC1DB.fCAPTION    , '') AS fANALYTIC1DBCAPTION " & _
				"       , IsNull(ANALYTIC1CR.fCAPTION    , '') AS fANALYTIC1CRCAPTION " & _
				"       , IsNull(ANALYTIC2DB.fCAPTION    , '') AS fANALYTIC2DBCAPTION " & _
				"       , IsNull(ANALYTIC2CR.fCAPTION    , '') AS fANALYTIC2CRCAPTION " & _
				"  FROM DRAFTENTRIES AS E " & _
				"    LEFT OUTER JOIN PARTNERS AS PARTDB " & _
				"                 ON (E.fPARTDBID = PARTDB.fPARTID) " & _
				"    LEFT OUTER JOIN PARTNERS AS PARTCR " & _
				"                 ON (E.fPARTCRID = PARTCR.fPARTID) " & _
				"    LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1DB " & _
				"                 ON (E.fANALYTIC1DB = ANALYTIC1DB.fCODE) " & _
				"    LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1CR " & _
				"                 ON (E.fANALYTIC1CR = ANALYTIC1CR.fCODE) " & _
				"    LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2DB " & _
				"                 ON (E.fANALYTIC2DB = ANALYTIC2DB.fCODE) " & _
				"    LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2CR " & _
				"                 ON (E.fANALYTIC2CR = ANALYTIC2CR.fCODE) " & _
				"  WHERE E.fBASE = @BaseISN " & _
				"  ORDER BY E.fTRANS "
				.ExecuteNonQuery()

				'------------------------------------------------------------------
				DeleteSP("asp_StoreDraftEntry", Nothing)

				' Inserts one draft row with no duplicate check, so calling it twice with the same
				' values yields two rows. @BaseISN is stored in fBASE, the column that the load
				' and delete procedures filter on.
				.CommandText = _
				    "CREATE PROCEDURE asp_StoreDraftEntry " & _
					"  @AccDb nvarchar(12) " & _
					", @AccCr nvarchar(12) " & _
					", @PartDbID int " & _
					", @PartCrID int " & _
					", @Analytic1Db nvarchar(12) " & _
					", @Analytic2Db nvarchar(12) " & _
					", @Analytic1Cr nvarchar(12) " & _
					", @Analytic2Cr nvarchar(12) " & _
					", @CurrCodeDb nchar(3) " & _
					", @CurrCodeCr nchar(3) " & _
					", @Summ money " & _
					", @CurSumm money " & _
					", @BaseISN uniqueidentifier " & _
					", @Comment nvarchar(255) " & _
					", @Op char(1) " & _
					", @Trans smallint " & _
					"  AS " & _
					"    INSERT INTO DRAFTENTRIES(fACCDB, fACCCR, fPARTDBID, fPARTCRID " & _
					"                          , fANALYTIC1DB, fANALYTIC2DB, fANALYTIC1CR, fANALYTIC2CR " & _
					"                          , fCURRCODEDB, fCURRCODECR " & _
					"                          , fSUMM, fCURSUMM, fBASE, fCOMMENT, fOP, fTRANS) " & _
					"                     VALUES(@AccDb, @AccCr, @PartDbID, @PartCrID " & _
					"                          , @Analytic1Db, @Analytic2Db, @Analytic1Cr, @Analytic2Cr " & _
					"                          , @CurrCodeDb, @CurrCodeCr " & _
					"                          , @Summ, @CurSumm, @BaseISN, @Comment, @Op, @Trans) "
				.ExecuteNonQuery()

				'------------------------------------------------------------------
				DeleteSP("asp_deleteDraftEntries", Nothing)

				' Removes every draft row whose fBASE equals @BaseISN, the same grouping
				' asp_LoadDraftEntries reads; rows under other base values are untouched.
				.CommandText = _
				 "CREATE PROCEDURE asp_deleteDraftEntries " & _
				"  @BaseISN uniqueidentifier " & _
				"  AS " & _
				"  DELETE FROM DRAFTENTRIES " & _
				"    WHERE fBASE = @BaseISN "
				.ExecuteNonQuery()

			End With
		End Using
	End Sub
#End Region

#Region " Account rests "
	''' <summary>
	''' Creates the procedures that query and maintain ACCREST, whose rows are matched on account,
	''' partner, both analytic codes and currency and carry the fINITREM/fINITCURREM and
	''' fREM/fCURREM amounts.
	''' </summary>
	Protected Sub CreateSPsAccRest()
		Using cmd As New SqlCommand
			With cmd
				'----------------------------------------------------------------
				DeleteSP("asp_getRemByAccount", Nothing)

				.Connection = connection
				' Totals across every partner and analytic combination of the account, giving one
				' result row per currency. For example, rows (USD, 100), (USD, 50) and (EUR, 20)
				' give USD REM 150 and EUR REM 20. An account with no rows returns an empty result
				' rather than zeros.
				.CommandText = _
				    "CREATE PROCEDURE asp_getRemByAccount " & _
					"  @Acc nvarchar(12) " & _
					"  AS " & _
					"    SELECT fCUR " & _
					"         , Sum(fREM)    AS REM " & _
					"         , Sum(fCURREM) AS CURREM " & _
					"    FROM ACCREST " & _
					"    WHERE fACC = @Acc " & _
					"    GROUP BY fCUR "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_getRemByPartner", Nothing)

				' Same per-currency totals narrowed to one partner of the account; the analytic
				' codes are still summed over.
				.CommandText = _
				    "CREATE PROCEDURE asp_getRemByPartner " & _
					"  @Acc nvarchar(12) " & _
					", @PartID int " & _
					"  AS " & _
					"    SELECT fCUR " & _
					"         , Sum(fREM)    AS REM " & _
					"         , Sum(fCURREM) AS CURREM " & _
					"    FROM ACCREST " & _
					"    WHERE fACC = @Acc AND fPARTID = @PartID " & _
					"    GROUP BY fCUR "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_getRemByAnalytic1", Nothing)

				' Narrowed to one first-level analytic code, summing across partners and
				' second-level codes.
				.CommandText = _
				    "CREATE PROCEDURE asp_getRemByAnalytic1 " & _
					"  @Acc nvarchar(12) " & _
					", @Analytic1 nvarchar(12) " & _
					"  AS " & _
					"    SELECT fCUR " & _
					"         , Sum(fREM)    AS REM " & _
					"         , Sum(fCURREM) AS CURREM " & _
					"    FROM ACCREST " & _
					"    WHERE fACC = @Acc AND fANALYTIC1 = @Analytic1 " & _
					"    GROUP BY fCUR "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_getRemByAnalytic2", Nothing)

				' Mirrors asp_getRemByAnalytic1 but filters on fANALYTIC2, summing across partners
				' and first-level codes.
				.CommandText = _
				    "CREATE PROCEDURE asp_getRemByAnalytic2 " & _
					"  @Acc nvarchar(12) " & _
					", @Analytic2 nvarchar(12) " & _
					"  AS " & _
					"    SELECT fCUR " & _
					"         , Sum(fREM)    AS REM " & _
					"         , Sum(fCURREM) AS CURREM " & _
					"    FROM ACCREST " & _
					"    WHERE fACC = @Acc AND fANALYTIC2 = @Analytic2 " & _
					"    GROUP BY fCUR "
				.ExecuteNonQuery()

				'------------------------------------------------------------------
				DeleteSP("asp_addAccRestRow", Nothing)

				' Insert-if-absent on the full five-column key. When that combination already
				' exists, @Status returns 2 and nothing is written; otherwise the row is inserted
				' with both initial and current amounts and @Status is 1.
				.CommandText = _
		  	    "CREATE PROCEDURE asp_addAccRestRow " & _
					"  @Acc nvarchar(12) " & _
					", @PartID int " & _
					", @Analytic1 nvarchar(12) " & _
  					", @Analytic2 nvarchar(12) " & _
					", @CurrCode nchar(3) " & _
					", @InitRemNC money " & _
					", @InitRemCur money " & _
					", @RemNC money " & _
					", @RemCur money " & _
					", @Status int OUTPUT " & _
					"  AS " & _
					"  IF EXISTS( SELECT * FROM ACCREST " & _
					"               WHERE fACC = @Acc AND fPARTID = @PartID " & _
					"                 AND fANALYTIC1 = @Analytic1 AND fANALYTIC2 = @Analytic2 " & _
					"                 AND fCUR = @CurrCode) " & _
					"      SET @Status = 2 " & _
					"    ELSE " & _
					"      BEGIN " & _
					"        INSERT INTO ACCREST(fACC, fPARTID, fANALYTIC1, fANALYTIC2, fCUR " & _
					"                          , fINITREM, fINITCURREM " & _
					"                          , fREM, fCURREM) " & _
					"                     VALUES(@Acc, @PartID, @Analytic1, @Analytic2, @CurrCode " & _
					"                          , @InitRemNC, @InitRemCur " & _
					"                          , @RemNC, @RemCur) " & _
					"        SET @Status = 1 " & _
					"      END "
				.ExecuteNonQuery()

				'------------------------------------------------------------------
				DeleteSP("asp_updateAccRestRow", Nothing)

				' Overwrites all four amounts on the row matching the full key. @RowCount is 0
				' when no such row exists, so a caller can tell a missing row from an update.
				' Unlike the catalog tables below, there is no fTS check here.
				.CommandText = _
		  	    "CREATE PROCEDURE asp_updateAccRestRow " & _
					"  @Acc nvarchar(12) " & _
					", @PartID int " & _
 					", @Analytic1 nvarchar(12) " & _
 					", @Analytic2 nvarchar(12) " & _
					", @CurrCode nchar(3) " & _
					", @InitRemNC money " & _
					", @InitRemCur money " & _
					", @RemNC money " & _
					", @RemCur money " & _
					", @RowCount int OUTPUT " & _
					"  AS " & _
					"  UPDATE ACCREST " & _
					"    SET fINITREM = @InitRemNC, fINITCURREM = @InitRemCur " & _
					"      , fREM = @RemNC, fCURREM = @RemCur " & _
					"  WHERE fACC = @Acc AND fPARTID = @PartID " & _
					"    AND fANALYTIC1 = @Analytic1 AND fANALYTIC2 = @Analytic2 AND fCUR = @CurrCode " & _
					"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

				'------------------------------------------------------------------
				DeleteSP("asp_updateRem", Nothing)

				' Subtracts rather than sets. With fREM 500 and @RemNC 120, the row becomes 380; a
				' negative argument raises the balance instead. Only fREM and fCURREM move, and
				' the initial amounts stay as they were. @RowCount 0 means the key matched nothing
				' and no balance changed.
				.CommandText = _
					    "CREATE PROCEDURE asp_updateRem " & _
						"  @Acc nvarchar(12) " & _
						", @PartID int " & _
 						", @Analytic1 nvarchar(12) " & _
 						", @Analytic2 nvarchar(12) " & _
						", @CurrCode nchar(3) " & _
						", @RemNC money " & _
						", @RemCur money " & _
						", @RowCount int OUTPUT " & _
						"  AS " & _
						"  UPDATE ACCREST " & _
						"    SET fREM = fREM - @RemNC " & _
						"      , fCURREM = fCURREM - @RemCur " & _
						"  WHERE fACC = @Acc AND fPARTID = @PartID " & _
						"    AND fANALYTIC1 = @Analytic1 AND fANALYTIC2 = @Analytic2 AND fCUR = @CurrCode " & _
						"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

				'------------------------------------------------------------------
				DeleteSP("asp_deleteAccRestRow", Nothing)

				' Removes the rows matching the full key; @RowCount reports how many were deleted,
				' 0 when the key was absent.
				.CommandText = _
					    "CREATE PROCEDURE asp_deleteAccRestRow " & _
						"  @Acc nvarchar(12) " & _
						", @PartID int " & _
  						", @Analytic1 nvarchar(12) " & _
  						", @Analytic2 nvarchar(12) " & _
						", @CurrCode nchar(3) " & _
						", @RowCount int OUTPUT " & _
						"  AS " & _
						"  DELETE FROM ACCREST " & _
						"    WHERE fACC = @Acc AND fPARTID = @PartID " & _
						"      AND fANALYTIC1 = @Analytic1 AND fANALYTIC2 = @Analytic2 AND fCUR = @CurrCode " & _
						"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

			End With
		End Using
	End Sub
#End Region

#Region " Analytic Groups 1 "
	''' <summary>
	''' Creates add, edit, delete and code-rename procedures for ANALYTICGROUPS1;
	''' CreateSPsAnalyticGroups2 builds the same four with identical text apart from the table name.
	''' </summary>
	Protected Friend Sub CreateSPsAnalyticGroups1()
		Using cmd As New SqlCommand
			With cmd
				'----------------------------------------------------------------
				DeleteSP("asp_addAnalyticGroup1", Nothing)

				.Connection = connection
				' Rejects a code already present with @Status 2 and inserts nothing. Otherwise it
				' stores the group, including fPATH and fPARENT as given, and returns 1. Neither
				' the path nor the parent is checked against existing rows.
				.CommandText = _
 				    "CREATE PROCEDURE asp_addAnalyticGroup1 " & _
					"  @Code nvarchar(12) " & _
					", @Caption nvarchar(255) " & _
					", @Accumulative bit " & _
					", @Path nvarchar(104) " & _
					", @Parent nchar(12) " & _
					", @Status int OUTPUT " & _
					"  AS " & _
					"  IF EXISTS( SELECT * FROM ANALYTICGROUPS1 " & _
					"               WHERE fCODE = @Code) " & _
					"      SET @Status = 2 " & _
					"    ELSE " & _
					"      BEGIN " & _
					"        INSERT INTO ANALYTICGROUPS1(fCODE, fCAPTION, fACCUMULATIVE, fPATH, fPARENT) " & _
					"                             VALUES(@Code, @Caption, @Accumulative, @Path, @Parent) " & _
					"        SET @Status = 1 " & _
					"      END "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_editAnalyticGroup1", Nothing)

				' Optimistic update: the row changes only if fTS still equals the @TS the caller
				' read. @RowCount 0 therefore means the group was edited or deleted meanwhile, or
				' the code is unknown. fCODE itself is not changed here;
				' asp_EditOnlyAnalyticGroup1Code does that.
				.CommandText = _
		  	    "CREATE PROCEDURE asp_editAnalyticGroup1 " & _
					"  @Code nvarchar(12) " & _
					", @Caption nvarchar(255) " & _
					", @Accumulative bit " & _
					", @Path nvarchar(104) " & _
					", @Parent nchar(12) " & _
					", @TS varbinary(8) " & _
					", @RowCount int OUTPUT " & _
					"  AS " & _
					"  UPDATE ANALYTICGROUPS1 " & _
					"    SET fCAPTION = @Caption " & _
					"      , fACCUMULATIVE = @Accumulative " & _
					"      , fPATH = @Path " & _
					"      , fPARENT = @Parent " & _
					"  WHERE fCODE = @Code AND fTS = @TS " & _
					"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_deleteAnalyticGroup1", Nothing)

				' Deletes only when both the code and @TS match, leaving @RowCount 0 for a stale
				' version or an unknown code.
				.CommandText = _
				    "CREATE PROCEDURE asp_deleteAnalyticGroup1 " & _
					"  @Code nvarchar(12) " & _
					", @TS varbinary(8) " & _
					", @RowCount int OUTPUT " & _
					"  AS " & _
					"  DELETE FROM ANALYTICGROUPS1 " & _
					"    WHERE fCODE = @Code AND fTS = @TS " & _
					"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_EditOnlyAnalyticGroup1Code", Nothing)

				' Renames a code and replaces its path. The EXISTS test looks for @NewCode across
				' the whole table, including the row being renamed, so passing the unchanged code
				' returns @Status 2. On that branch @RowCount is never assigned, so read @Status
				' first. On the update branch @Status is 1 even when @RowCount is 0 because @TS
				' was stale. Rows whose fPARENT holds the old code are not touched here.
				.CommandText = _
				    "CREATE PROCEDURE asp_EditOnlyAnalyticGroup1Code " & _
					"  @OldCode nvarchar(12) " & _
					", @NewCode nvarchar(12) " & _
					", @Path nvarchar(104) " & _
					", @TS varbinary(8) " & _
					", @Status int OUTPUT " & _
					", @RowCount int OUTPUT " & _
					"  AS " & _
					"  IF EXISTS( SELECT * FROM ANALYTICGROUPS1 " & _
					"               WHERE fCODE = @NewCode) " & _
					"      SET @Status = 2 " & _
					"    ELSE " & _
					"      BEGIN " & _
					"        UPDATE ANALYTICGROUPS1 " & _
					"          SET fCODE = @NewCode " & _
					"            , fPATH = @Path " & _
					"        WHERE fCODE = @OldCode AND fTS = @TS " & _
					"        SET @RowCount = @@ROWCOUNT " & _
					"        SET @Status = 1 " & _
					"      END "
				.ExecuteNonQuery()

			End With
		End Using
	End Sub
#End Region

#Region " Analytic Groups 2 "
	''' <summary>
	''' Same four procedures as CreateSPsAnalyticGroups1, aimed at ANALYTICGROUPS2.
	''' </summary>
	Protected Friend Sub CreateSPsAnalyticGroups2()
		Using cmd As New SqlCommand
			With cmd
				'----------------------------------------------------------------
				DeleteSP("asp_addAnalyticGroup2", Nothing)

				.Connection = connection
				' A duplicate code gives @Status 2 with no insert; otherwise the group is inserted
				' and @Status is 1.
				.CommandText = _
				    "CREATE PROCEDURE asp_addAnalyticGroup2 " & _
					"  @Code nvarchar(12) " & _
					", @Caption nvarchar(255) " & _
					", @Accumulative bit " & _
					", @Path nvarchar(104) " & _
					", @Parent nchar(12) " & _
					", @Status int OUTPUT " & _
					"  AS " & _
					"  IF EXISTS( SELECT * FROM ANALYTICGROUPS2 " & _
					"               WHERE fCODE = @Code) " & _
					"      SET @Status = 2 " & _
					"    ELSE " & _
					"      BEGIN " & _
					"        INSERT INTO ANALYTICGROUPS2(fCODE, fCAPTION, fACCUMULATIVE, fPATH, fPARENT) " & _
					"                             VALUES(@Code, @Caption, @Accumulative, @Path, @Parent) " & _
					"        SET @Status = 1 " & _
					"      END "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_editAnalyticGroup2", Nothing)

				' Updates only if fTS still equals @TS; @RowCount 0 flags a stale or missing row.
				' The code is not changed here.
				.CommandText = _
				    "CREATE PROCEDURE asp_editAnalyticGroup2 " & _
					"  @Code nvarchar(12) " & _
					", @Caption nvarchar(255) " & _
					", @Accumulative bit " & _
					", @Path nvarchar(104) " & _
					", @Parent nchar(12) " & _
					", @TS varbinary(8) " & _
					", @RowCount int OUTPUT " & _
					"  AS " & _
					"  UPDATE ANALYTICGROUPS2 " & _
					"    SET fCAPTION = @Caption " & _
					"      , fACCUMULATIVE = @Accumulative " & _
					"      , fPATH = @Path " & _
					"      , fPARENT = @Parent " & _
					"  WHERE fCODE = @Code AND fTS = @TS " & _
					"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_deleteAnalyticGroup2", Nothing)

				' Delete guarded by both code and @TS, with @RowCount 0 when nothing matched.
				.CommandText = _
				    "CREATE PROCEDURE asp_deleteAnalyticGroup2 " & _
					"  @Code nvarchar(12) " & _
					", @TS varbinary(8) " & _
					", @RowCount int OUTPUT " & _
					"  AS " & _
					"  DELETE FROM ANALYTICGROUPS2 " & _
					"    WHERE fCODE = @Code AND fTS = @TS " & _
					"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_EditOnlyAnalyticGroup2Code", Nothing)

				' Renaming to any existing code, the current one included, gives @Status 2 and
				' leaves @RowCount unassigned. Otherwise @Status is 1, and @RowCount shows whether
				' @TS matched.
				.CommandText = _
				    "CREATE PROCEDURE asp_EditOnlyAnalyticGroup2Code " & _
					"  @OldCode nvarchar(12) " & _
					", @NewCode nvarchar(12) " & _
					", @Path nvarchar(104) " & _
					", @TS varbinary(8) " & _
					", @Status int OUTPUT " & _
					", @RowCount int OUTPUT " & _
					"  AS " & _
					"  IF EXISTS( SELECT * FROM ANALYTICGROUPS2 " & _
					"               WHERE fCODE = @NewCode) " & _
					"      SET @Status = 2 " & _
					"    ELSE " & _
					"      BEGIN " & _
					"        UPDATE ANALYTICGROUPS2 " & _
					"          SET fCODE = @NewCode " & _
					"            , fPATH = @Path " & _
					"        WHERE fCODE = @OldCode AND fTS = @TS " & _
					"        SET @RowCount = @@ROWCOUNT " & _
					"        SET @Status = 1 " & _
					"      END "
				.ExecuteNonQuery()

			End With
		End Using
	End Sub
#End Region

#Region " Formulas "
	Protected Sub CreateSPsFormulas()
		Using cmd As New SqlCommand
			With cmd
				'----------------------------------------------------------------
				DeleteSP("asp_addFormula", Nothing)

				.Connection = connection
				' @Expression is nvarchar(max) and stored exactly as given; a duplicate code
				' returns @Status 2 and inserts nothing.
				.CommandText = _
				 "CREATE PROCEDURE asp_addFormula " & _
				"  @Code nvarchar(20) " & _
				", @Caption nvarchar(50) " & _
				", @Expression nvarchar(max) " & _
				", @Status int OUTPUT " & _
				"  AS " & _
				"  IF EXISTS( SELECT * FROM FORMULAS " & _
				"               WHERE fCODE = @Code) " & _
				"      SET @Status = 2 " & _
				"    ELSE " & _
				"      BEGIN " & _
				"        INSERT INTO FORMULAS(fCODE, fCAPTION, fEXPRESSION) " & _
				"                      VALUES(@Code, @Caption, @Expression) " & _
				"        SET @Status = 1 " & _
				"      END "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_editFormula", Nothing)

				' Changes only the caption and expression; @RowCount is 0 when fTS no longer
				' equals @TS or the code is unknown.
				.CommandText = _
				  "CREATE PROCEDURE asp_editFormula " & _
				"  @Code nvarchar(20) " & _
				", @Caption nvarchar(50) " & _
				", @Expression nvarchar(max) " & _
				", @TS varbinary(8) " & _
				", @RowCount int OUTPUT " & _
				"  AS " & _
				"  UPDATE FORMULAS " & _
				"    SET fCAPTION = @Caption " & _
				"      , fEXPRESSION = @Expression " & _
				"  WHERE fCODE = @Code AND fTS = @TS " & _
				"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

				'----------------------------------------------------------------
				DeleteSP("asp_deleteFormula", Nothing)

				' Removes the formula only when both the code and @TS match; @RowCount 0 means
				' nothing was deleted.
				.CommandText = _
				 "CREATE PROCEDURE asp_deleteFormula " & _
				"  @Code nvarchar(20) " & _
				", @TS varbinary(8) " & _
				", @RowCount int OUTPUT " & _
				"  AS " & _
				"  DELETE FROM FORMULAS " & _
				"    WHERE fCODE = @Code AND fTS = @TS " & _
				"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

			End With
		End Using
	End Sub
#End Region

#Region " Patterns "
	''' <summary>
	''' Only the delete procedure for PATTERNS is created here.
	''' </summary>
	Protected Sub CreateSPsPatterns()
		Using cmd As New SqlCommand
			With cmd
				'----------------------------------------------------------------
				DeleteSP("asp_deletePattern", Nothing)

				.Connection = connection
				' Pattern codes are at most 8 characters. The same code-plus-@TS guard applies,
				' and @RowCount 0 means nothing was deleted.
				.CommandText = _
				    "CREATE PROCEDURE asp_deletePattern " & _
					"  @Code nvarchar(8) " & _
					", @TS varbinary(8) " & _
					", @RowCount int OUTPUT " & _
					"  AS " & _
					"  DELETE FROM PATTERNS " & _
					"    WHERE fCODE = @Code AND fTS = @TS " & _
					"  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

			End With
		End Using
	End Sub
#End Region


#Region " Service "

	''' <summary>
	''' Creates procedures for SERVICES. Unlike the other catalogs, a service is addressed by the
	''' integer fSERVID after insert, and the add and edit procedures hand back the row's fTS so the
	''' caller can keep editing without rereading it.
	''' </summary>
	Protected Sub CreateSPsServices()
		Using cmd As New SqlCommand
			With cmd
				'-----------------------------------------------------------------------------
				DeleteSP("asp_addService", Nothing)

				.Connection = connection
				' The OUTPUT clause copies the new row's fTS into the table variable @T, and @TS
				' is read from there. @ServID comes from @@IDENTITY, the last identity value
				' produced in the session. On a duplicate @ServCode, @Status is 2 and both @TS and
				' @ServID are left unassigned.
				.CommandText =
			 "CREATE PROCEDURE asp_addService " &
			 "  @ServCode nvarchar(20) " &
			 ", @Caption nvarchar(200) " &
			 ", @FullCaption nvarchar(255) " &
			 ", @Unit nchar(3) " &
			 ", @CPACode nvarchar(10) " &
			 ", @Acc nvarchar(12) " &
			 ", @BarCode nvarchar(20)" &
			 ", @VAT bit " &
			 ", @B2BExported bit " &
			 ", @TS varbinary(8) OUTPUT " &
			 ", @Status int OUTPUT " &
			 ", @ServID int OUTPUT " &
			 ", @BODY nvarchar(3000) " &
			 "  AS " &
			 "  IF EXISTS( SELECT * FROM SERVICES " &
			 "               WHERE fSERVCODE = @ServCode) " &
			 "      SET @Status = 2 " &
			 "    ELSE " &
			 "      BEGIN " &
			 "        DECLARE @T table(fTS varbinary(8)) " &
			 "        INSERT INTO SERVICES(fSERVCODE, fCAPTION, fFULLCAPTION, fUNIT, fCPACODE, fACC, fBARCODE, fVAT, fEXPORTEDB2B, fBODY) " &
			 "                     OUTPUT inserted.fTS INTO @T " &
			 "                     VALUES(@ServCode, @Caption, @FullCaption, @Unit, @CPACode, @Acc, @BarCode, @VAT, @B2BExported, @BODY) " &
			 "        SET @TS = (SELECT fTS FROM @T) " &
			 "        SET @Status = 1 " &
			 "        SET @ServID = @@IDENTITY " &
			 "      END "
				.ExecuteNonQuery()

				'-----------------------------------------------------------------------------	

				DeleteSP("asp_editService", Nothing)

				' The update is guarded by fTS = @TSI. OUTPUT captures the row's post-update fTS
				' into @T, which is returned as @TSO. When the guard fails, @T stays empty, so
				' @RowCount is 0 and @TSO is NULL. The service code and the B2B flag are not
				' changed here.
				.CommandText =
				 "CREATE PROCEDURE asp_editService " &
				 "  @ServID int " &
				 ", @Caption nvarchar(200) " &
				 ", @FullCaption nvarchar(255) " &
				 ", @Unit nchar(3) " &
				 ", @CPACode nvarchar(10) " &
				 ", @Acc nvarchar(12) " &
				 ", @BarCode nvarchar(20)" &
				 ", @VAT bit " &
				 ", @BODY nvarchar(3000) " &
				 ", @TSI varbinary(8) " &
				 ", @TSO varbinary(8) OUTPUT " &
				 ", @RowCount int OUTPUT " &
				 "  AS " &
				 "  DECLARE @T table(fTS varbinary(8)) " &
				 "  UPDATE SERVICES " &
				 "    SET fCAPTION = @Caption " &
				 "      , fFULLCAPTION = @FullCaption " &
				 "      , fUNIT = @Unit " &
				 "      , fCPACODE = @CPACode " &
				 "      , fACC = @Acc " &
				 "      , fBARCODE = @BarCode " &
				 "      , fVAT = @VAT " &
				 "      , fBODY = @BODY " &
				 "  OUTPUT inserted.fTS INTO @T " &
				 "  WHERE fSERVID = @ServID AND fTS = @TSI " &
				 "  SET @RowCount = @@ROWCOUNT " &
				 "  SET @TSO = (SELECT fTS FROM @T) "
				.ExecuteNonQuery()

				'-----------------------------------------------------------------------------	

				DeleteSP("asp_EditOnlyServCode", Nothing)

				' Renames the service code for a known fSERVID. As with the analytic codes, EXISTS
				' checks the whole table, so the unchanged code returns @Status 2 and leaves
				' @RowCount unassigned. Unlike asp_editService, this procedure returns no fTS
				' value.
				.CommandText =
				 "CREATE PROCEDURE asp_EditOnlyServCode " &
				 "  @ServID int " &
				 ", @NewServCode nvarchar(20) " &
				 ", @TS varbinary(8) " &
				 ", @Status int OUTPUT " &
				 ", @RowCount int OUTPUT " &
				 "  AS " &
				 "  IF EXISTS( SELECT * FROM SERVICES " &
				 "               WHERE fSERVCODE = @NewServCode) " &
				 "      SET @Status = 2 " &
				 "    ELSE " &
				 "      BEGIN " &
				 "        UPDATE SERVICES " &
				 "          SET fSERVCODE = @NewServCode " &
				 "        WHERE fSERVID = @ServID AND fTS = @TS " &
				 "        SET @RowCount = @@ROWCOUNT " &
				 "        SET @Status = 1 " &
				 "      END "
				.ExecuteNonQuery()

				'-----------------------------------------------------------------------------	

				DeleteSP("asp_EditServiceB2BData", Nothing)

				' Sets only the export flag. There is no @RowCount, so a stale @TSI or an unknown
				' id shows up only as a NULL @TSO, because @T receives no row.
				.CommandText =
			 "CREATE PROCEDURE asp_EditServiceB2BData " &
			 "  @ServID int " &
			 ", @B2BExported bit " &
			 ", @TSI varbinary(8) " &
			 ", @TSO varbinary(8) OUTPUT " &
			 " " &
			 "  AS " &
			 "  DECLARE @T table(fTS varbinary(8)) " &
			 "  UPDATE SERVICES " &
			 "      SET fEXPORTEDB2B = @B2BExported " &
			 "      OUTPUT inserted.fTS INTO @T " &
			 "      WHERE fSERVID = @ServID AND fTS = @TSI " &
			 "    SET @TSO = (SELECT fTS FROM @T) "
				.ExecuteNonQuery()


				'-----------------------------------------------------------------------------	

				DeleteSP("asp_deleteService", Nothing)

				' Deletes by id and version; @RowCount is 0 when the service is gone or its fTS no
				' longer equals @TS.
				.CommandText =
				 "CREATE PROCEDURE asp_deleteService " &
				 "  @ServID int " &
				 ", @TS varbinary(8) " &
				 ", @RowCount int OUTPUT " &
				 "  AS " &
				 "  DELETE FROM SERVICES " &
				 "    WHERE fSERVID = @ServID AND fTS = @TS " &
				 "  SET @RowCount = @@ROWCOUNT "
				.ExecuteNonQuery()

			End With
		End Using
	End Sub

#End Region

End Class
End Namespace
