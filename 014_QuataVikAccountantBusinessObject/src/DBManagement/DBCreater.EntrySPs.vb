' Builds the ENTRIES-related stored procedures in a SQL Server database by sending one CREATE
' PROCEDURE batch after another through a single SqlCommand on the class's connection. The
' procedures load, insert and delete entries by their base identifier. They also compute period
' turnovers and signed movements after a date, filtered by account, partner and analytic groups,
' and list ledger rows joined to the chart of accounts. Each CREATE is preceded by a DeleteSP call
' with the same procedure name. Larger bodies are assembled from T-SQL fragments held in local
' strings, which are later reassigned or appended to, so the text each procedure receives depends
' on the order of the blocks.
Imports QuataVik.Core
Imports QuataVik.Core.DBManagement
Imports System.Data.SqlClient

Namespace DBManagement

  Partial Friend Class DBCreater
    Inherits DBCreaterBase

#Region " Protected Methods "

    ''' <summary>
    ''' Creates every entry-related procedure in a fixed sequence, and the fragment variables
    ''' declared along the way carry state from one block to the next. An exception from any
    ''' ExecuteNonQuery leaves the method at that point, so procedures created before it remain and
    ''' those after it are not created.
    ''' </summary>
    Protected Sub CreateSPsEntries()
      ' A single command object is reused for every procedure, with only CommandText replaced
      ' between executions. The Using block disposes it however the method exits.
      Using command As New SqlCommand
        With command

          '---------------------Get Entries by BaseISN-------------------
          DeleteSP("asp_LoadEntries", Nothing)
          ' The connection is assigned once and kept for all later executions. It must already be
          ' open, because ExecuteNonQuery does not open it. The DeleteSP call above runs before
          ' this assignment and is given only a name and Nothing.
          .Connection = Me.connection
          ' Each CommandText is a batch of its own, which SQL Server requires because CREATE
          ' PROCEDURE must be the first statement in its batch. The LEFT OUTER JOINs keep entries
          ' that have no partner or analytic code, and IsNull turns their missing captions into
          ' empty strings. Rows come back ordered by transaction number, and within a transaction
          ' the fDBCR = 1 rows come before the fDBCR = 0 rows because of DESC.
          .CommandText = _
              "CREATE PROCEDURE asp_LoadEntries " & _
            "  @BaseISN uniqueidentifier " & _
            "  AS " & _
              " SELECT E.fACC, E.fACCCOR, E.fPARTID, E.fPARTIDCOR " & _
              "      , E.fANALYTIC1, E.fANALYTIC1COR, E.fANALYTIC2, E.fANALYTIC2COR " & _
              "      , E.fCUR, E.fCURCOR, E.fSUMM, E.fCURSUMM " & _
              "      , E.fTRANS, E.fDATE " & _
              "      , E.fDOCNUM, E.fOP, E.fCOMMENT, E.fSYSTEMGENERATE " & _
              "      , E.fUSERID, E.fDBCR " & _
              "      , IsNull(PART.fPARTCODE   , '') AS fPARTCODE " & _
              "      , IsNull(PART.fCAPTION    , '') AS fPARTCAPTION " & _
              "      , IsNull(PARTCOR.fPARTCODE, '') AS fPARTCORCODE " & _
              "      , IsNull(PARTCOR.fCAPTION , '') AS fPARTCORCAPTION " & _
              "      , IsNull(ANALYTIC1.fCAPTION    , '') AS fANALYTIC1CAPTION " & _
              "      , IsNull(ANALYTIC1COR.fCAPTION , '') AS fANALYTIC1CORCAPTION " & _
              "      , IsNull(ANALYTIC2.fCAPTION    , '') AS fANALYTIC2CAPTION " & _
              "      , IsNull(ANALYTIC2COR.fCAPTION , '') AS fANALYTIC2CORCAPTION " & _
              " FROM ENTRIES AS E " & _
              "   LEFT OUTER JOIN PARTNERS AS PART " & _
              "                ON (E.fPARTID = PART.fPARTID) " & _
              "   LEFT OUTER JOIN PARTNERS AS PARTCOR " & _
              "                ON (E.fPARTIDCOR = PARTCOR.fPARTID) " & _
              "   LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1 " & _
              "                ON (E.fANALYTIC1 = ANALYTIC1.fCODE) " & _
              "   LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1COR " & _
              "                ON (E.fANALYTIC1COR = ANALYTIC1COR.fCODE) " & _
              "   LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2 " & _
              "                ON (E.fANALYTIC2 = ANALYTIC2.fCODE) " & _
              "   LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2COR " & _
              "                ON (E.fANALYTIC2COR = ANALYTIC2COR.fCODE) " & _
              " WHERE E.fBASE = @BaseISN " & _
              " ORDER BY E.fTRANS, E.fDBCR DESC "
          ' Only the procedure is created here, so the command carries no parameters. Callers
          ' supply the @-parameters declared inside the procedure text when they execute it.
          .ExecuteNonQuery()

          '---------------------Store Entry-------------------
          DeleteSP("asp_StoreEntry", Nothing)
          ' VB's & turns the integer literals into text, so "nvarchar(" & 12 & ")" yields
          ' nvarchar(12). Character arguments longer than the declared parameter length are
          ' silently truncated by SQL Server when the procedure is called. The procedure inserts
          ' exactly one row and returns no generated key.
          .CommandText = _
            "CREATE PROCEDURE asp_StoreEntry " & _
            "  @Date smalldatetime " & _
            ", @Acc nvarchar(" & 12 & ") " & _
            ", @AccCor nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @PartIDCor int " & _
            ", @Analytic1Cor nvarchar(" & 12 & ") " & _
            ", @Analytic2Cor nvarchar(" & 12 & ") " & _
            ", @CurrCode nchar(" & 3 & ") " & _
            ", @CurrCodeCor nchar(" & 3 & ") " & _
            ", @DbCr bit " & _
            ", @Summ money " & _
            ", @CurSumm money " & _
            ", @BaseISN uniqueidentifier " & _
            ", @DocNum nvarchar(" & 13 & ") " & _
            ", @Comment nvarchar(" & 255 & ") " & _
            ", @SystemGenerate bit " & _
            ", @Op char(1) " & _
            ", @UserID smallint " & _
            ", @Trans smallint " & _
            "  AS " & _
            "" & _
            "    INSERT INTO ENTRIES(fDATE, fACC, fACCCOR, fPARTID, fPARTIDCOR " & _
            "                      , fANALYTIC1, fANALYTIC1COR " & _
            "                      , fANALYTIC2, fANALYTIC2COR " & _
            "                      , fCUR, fCURCOR " & _
            "                      , fDBCR, fSUMM, fCURSUMM " & _
            "                      , fBASE, fDOCNUM, fCOMMENT, fSYSTEMGENERATE " & _
            "                      , fOP, fUSERID, fTRANS) " & _
            "                 VALUES(@Date, @Acc, @AccCor, @PartID, @PartIDCor " & _
            "                      , @Analytic1, @Analytic1Cor " & _
            "                      , @Analytic2, @Analytic2Cor " & _
            "                      , @CurrCode, @CurrCodeCor " & _
            "                      , @DbCr, @Summ, @CurSumm " & _
            "                      , @BaseISN, @DocNum, @Comment, @SystemGenerate " & _
            "                      , @Op, @UserID, @Trans) "
          ' If DeleteSP is removed or renamed, this CREATE fails when asp_StoreEntry already
          ' exists, because CREATE PROCEDURE does not replace an existing procedure.
          .ExecuteNonQuery()

          '---------------------Delete Entries-------------------
          DeleteSP("asp_deleteEntries", Nothing)
          ' Removes every entry whose fBASE equals the given identifier, whatever its account or
          ' date. An identifier with no entries deletes nothing and raises no error.
          .CommandText = _
            "CREATE PROCEDURE asp_deleteEntries " & _
            "  @BaseISN uniqueidentifier " & _
            "  AS " & _
            "" & _
            "    DELETE FROM ENTRIES " & _
            "    WHERE fBASE = @BaseISN "
          ' The delete procedure has no return value, so callers that need the affected row count
          ' must read it from the execution result.
          .ExecuteNonQuery()

          '-------------------------------------------------------- Additional -----------------------------------------------------------------
          '---------------------Get TurnOver by Account-------------------
          DeleteSP("asp_getTurnOverByAccount", Nothing)
          ' BETWEEN includes both @DateBegin and @DateEnd. Grouping by fDBCR and fCUR gives up to
          ' two rows per currency. For example, USD entries of 100 and 50 with fDBCR = 1 and one
          ' of 30 with fDBCR = 0 yield (USD, 1, 150) and (USD, 0, 30).
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnOverByAccount " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "" & _
            "    SELECT fCUR, fDBCR " & _
            "         , Sum(fSUMM)    AS SUMM " & _
            "         , Sum(fCURSUMM) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc " & _
            "      AND fDATE BETWEEN @DateBegin AND @DateEnd " & _
            "    GROUP BY fDBCR, fCUR "
          ' An account with no entries in the period returns an empty result set rather than rows
          ' of zeros.
          .ExecuteNonQuery()

          '---------------------Get TurnOver by Account and Analytics-------------------
          Dim [select] As String = ""
          ' The fragment ends inside its WHERE clause so that the ELSE branch below can append
          ' "AND fPARTID = @PartID" before GROUP BY. The INNER JOINs drop entries whose analytic
          ' code has no group row or whose group path does not match the LIKE pattern the caller
          ' passes.
          [select] = " SELECT fCUR, fDBCR " & _
                   "         , Sum(fSUMM)    AS SUMM " & _
                   "         , Sum(fCURSUMM) AS CURSUMM " & _
                   "    FROM ENTRIES AS ENTR " & _
                   "       INNER JOIN ANALYTICGROUPS1 AS AN1 " & _
                   "            ON (ENTR.fANALYTIC1 = AN1.fCODE AND AN1.fPATH LIKE @An1Path) " & _
                   "       INNER JOIN ANALYTICGROUPS2 AS AN2 " & _
                   "            ON (ENTR.fANALYTIC2 = AN2.fCODE AND AN2.fPATH LIKE @An2Path) " & _
                   "    WHERE fACC = @Acc " & _
                   "            AND fDATE BETWEEN @DateBegin AND @DateEnd "
          ' groupBy is spliced in after both branches. It is not reassigned until the
          ' turnover-up-to-date blocks further down, so the analytic1-only and analytic2-only
          ' turnover procedures reuse it unchanged.
          Dim groupBy As String = " GROUP BY fDBCR, fCUR "

          ' Both @An1Path and @An2Path are declared nvarchar(106), wider than the 12-character
          ' codes, because they are matched against group paths rather than codes.
          DeleteSP("asp_getTurnOverByAccPartnerAndAnalytics", Nothing)
          ' The assembled body reads "IF @PartID = -1 SELECT … GROUP BY … ELSE SELECT … AND
          ' fPARTID = @PartID GROUP BY …". A partner ID of -1 therefore means every partner.
          ' Without BEGIN/END, each branch is exactly one SELECT statement.
          .CommandText = _
          "CREATE PROCEDURE asp_getTurnOverByAccPartnerAndAnalytics " & _
          "  @Acc nvarchar(" & 12 & ") " & _
          ", @PartID int " & _
          ", @An1Path nvarchar(" & 106 & ") " & _
          ", @An2Path nvarchar(" & 106 & ") " & _
          ", @DateBegin smalldatetime " & _
          ", @DateEnd smalldatetime " & _
        "  AS " & _
        "    IF @PartID = -1 " & [select] & groupBy & _
        "    ELSE " & [select] & _
        "      AND fPARTID = @PartID " & groupBy
          ' Executing the batch only stores the procedure. Errors in the concatenated text are
          ' reported here, at creation time, and not when the procedure is first called.
          .ExecuteNonQuery()

          '------- 1
          [select] = " SELECT fCUR, fDBCR " & _
                   "         , Sum(fSUMM)    AS SUMM " & _
                   "         , Sum(fCURSUMM) AS CURSUMM " & _
                   "    FROM ENTRIES AS ENTR " & _
                   "       INNER JOIN ANALYTICGROUPS1 AS AN1 " & _
                   "            ON (ENTR.fANALYTIC1 = AN1.fCODE AND AN1.fPATH LIKE @An1Path) " & _
                   "    WHERE fACC = @Acc " & _
                   "            AND fDATE BETWEEN @DateBegin AND @DateEnd "

          ' The fragment reassigned just above keeps only the ANALYTICGROUPS1 join, so fANALYTIC2
          ' is not filtered and @An2Path is not declared for this procedure.
          DeleteSP("asp_getTurnOverByAccPartnerAndAnalytic1", Nothing)
          ' The same IF/ELSE layout as the two-analytic version is used, with -1 again standing
          ' for all partners and the earlier groupBy text reused.
          .CommandText = _
           "CREATE PROCEDURE asp_getTurnOverByAccPartnerAndAnalytic1 " & _
           "  @Acc nvarchar(" & 12 & ") " & _
           ", @PartID int " & _
           ", @An1Path nvarchar(" & 106 & ") " & _
           ", @DateBegin smalldatetime " & _
           ", @DateEnd smalldatetime " & _
           "  AS " & _
           "    IF @PartID = -1 " & [select] & groupBy & _
           "    ELSE " & [select] & _
           "      AND fPARTID = @PartID " & groupBy
          .ExecuteNonQuery()

          '------- 2
          [select] = " SELECT fCUR, fDBCR " & _
                    "         , Sum(fSUMM)    AS SUMM " & _
                    "         , Sum(fCURSUMM) AS CURSUMM " & _
                    "    FROM ENTRIES AS ENTR " & _
                    "       INNER JOIN ANALYTICGROUPS2 AS AN2 " & _
                    "            ON (ENTR.fANALYTIC2 = AN2.fCODE AND AN2.fPATH LIKE @An2Path) " & _
                    "    WHERE fACC = @Acc " & _
                    "            AND fDATE BETWEEN @DateBegin AND @DateEnd "

          ' The fragment now joins only ANALYTICGROUPS2 on fANALYTIC2, mirroring the
          ' analytic1-only procedure with the other analytic dimension.
          DeleteSP("asp_getTurnOverByAccPartnerAndAnalytic2", Nothing)
          ' Only @An2Path is declared, matching the single join in the current fragment text.
          ' Adding @An1Path here would leave it unused.
          .CommandText = _
           "CREATE PROCEDURE asp_getTurnOverByAccPartnerAndAnalytic2 " & _
           "  @Acc nvarchar(" & 12 & ") " & _
           ", @PartID int " & _
           ", @An2Path nvarchar(" & 106 & ") " & _
           ", @DateBegin smalldatetime " & _
           ", @DateEnd smalldatetime " & _
           "  AS " & _
           "    IF @PartID = -1 " & [select] & groupBy & _
           "    ELSE " & [select] & _
           "      AND fPARTID = @PartID " & groupBy
          .ExecuteNonQuery()

          '---------------------Get TurnOver by Account and Partner-------------------
          DeleteSP("asp_getTurnOverByPartner", Nothing)
          ' Unlike the analytic turnovers, there is no -1 branch here: fPARTID is always compared
          ' with @PartID, so -1 matches only entries stored with that partner ID.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnOverByPartner " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "" & _
            "    SELECT fCUR, fDBCR " & _
            "         , Sum(fSUMM)    AS SUMM " & _
            "         , Sum(fCURSUMM) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc AND fPARTID = @PartID " & _
            "      AND fDATE BETWEEN @DateBegin AND @DateEnd " & _
            "    GROUP BY fDBCR, fCUR "
          ' The result has the same fCUR, fDBCR, SUMM, CURSUMM shape as the plain account
          ' turnover, so callers can read both the same way.
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account-------------------
          DeleteSP("asp_getTurnUpToDateByAccount", Nothing)
          ' Only entries dated strictly after @Date are counted. Each amount is signed by side:
          ' fDBCR = 0 rows contribute negative values, and all others positive. Because the
          ' grouping is still by fDBCR while fDBCR is not selected, a currency can return two
          ' rows. For example, USD +100 (fDBCR 1) and -30 (fDBCR 0) come back as two USD rows, and
          ' the caller must add them to get 70.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByAccount " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            "  AS " & _
            "" & _
            "    SELECT fCUR " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc " & _
            "      AND fDATE > @Date " & _
            "    GROUP BY fDBCR, fCUR "
          ' Dates equal to @Date are excluded, so an entry on @Date itself is not counted in this
          ' result.
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account for AccNetting-------------------
          DeleteSP("asp_getTurnUpToDateByAccountForAccNetting", Nothing)
          ' The OR adds every entry belonging to @BaseISN regardless of its date. A row dated
          ' after @Date that also has that base is still counted once, because each row either
          ' passes the WHERE or does not.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByAccountForAccNetting " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            ", @BaseISN uniqueidentifier " & _
            "  AS " & _
            "" & _
            "    SELECT fCUR " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc " & _
            "      AND (fDATE > @Date OR fBASE = @BaseISN) " & _
            "    GROUP BY fDBCR, fCUR "
          ' An @BaseISN that matches no entries leaves this result equal to that of
          ' asp_getTurnUpToDateByAccount.
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account and Analytic1-------------------
          DeleteSP("asp_getTurnUpToDateByAccountAndAnalytic1", Nothing)
          ' fANALYTIC1 is matched by exact code, not by group path as in the turnover-by-analytics
          ' procedures, so entries in child groups are not included.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByAccountAndAnalytic1 " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            "  AS " & _
            "" & _
            "    SELECT fCUR " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc AND fANALYTIC1 = @Analytic1 " & _
            "      AND fDATE > @Date " & _
            "    GROUP BY fDBCR, fCUR "
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account and Analytic2-------------------
          DeleteSP("asp_getTurnUpToDateByAccountAndAnalytic2", Nothing)
          ' This is the analytic2 counterpart of the previous procedure, again matched by exact
          ' code and dated strictly after @Date.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByAccountAndAnalytic2 " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            "  AS " & _
            "" & _
            "    SELECT fCUR " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc AND fANALYTIC2 = @Analytic2 " & _
            "      AND fDATE > @Date " & _
            "    GROUP BY fDBCR, fCUR "
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Partner-------------------
          DeleteSP("asp_getTurnUpToDateByPartner", Nothing)
          ' The partner filter here is unconditional, with no -1 shortcut, as in
          ' asp_getTurnOverByPartner.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByPartner " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Date smalldatetime " & _
            "  AS " & _
            "" & _
            "    SELECT fCUR " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc AND fPARTID = @PartID " & _
            "      AND fDATE > @Date " & _
            "    GROUP BY fDBCR, fCUR "
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account and Partner for AccNetting-------------------
          DeleteSP("asp_getTurnUpToDateByPartnerForAccNetting", Nothing)
          ' Combines the partner filter with the base-identifier OR. The parentheses keep the
          ' account and partner conditions applied to the rows brought in by @BaseISN as well.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByPartnerForAccNetting " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Date smalldatetime " & _
            ", @BaseISN uniqueidentifier " & _
            "  AS " & _
            "" & _
            "    SELECT fCUR " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
            "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc AND fPARTID = @PartID " & _
            "      AND (fDATE > @Date OR fBASE = @BaseISN) " & _
            "    GROUP BY fDBCR, fCUR "
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account, Partner and Analytics-------------------
          [select] = "    SELECT fCUR " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
                   "    FROM ENTRIES " & _
                   "    WHERE fACC = @Acc AND fANALYTIC1 = @Analytic1  " & _
                   "       AND fANALYTIC2 =@Analytic2 AND fDATE > @Date "
          ' Same clause as before with different spacing. It is reassigned because the fragments
          ' below also need it to follow their WHERE text.
          groupBy = "    GROUP BY fDBCR, fCUR "
          DeleteSP("asp_getTurnUpToDateByPartnerAndAnalytics", Nothing)
          ' With @PartID = -1 the partner condition is dropped and only account, both analytic
          ' codes and the date are applied. The signed sums behave as in the simpler up-to-date
          ' procedures.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByPartnerAndAnalytics " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            "  AS " & _
            "    IF @PartID = -1 " & [select] & groupBy & _
            "    ELSE " & [select] & _
            "      AND fPARTID = @PartID " & groupBy
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account, Partner and Analytics for AccNetting-------------------
          [select] = "    SELECT fCUR " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
                   "    FROM ENTRIES " & _
                   "    WHERE fACC = @Acc AND fANALYTIC1 = @Analytic1  " & _
                   "       AND fANALYTIC2 =@Analytic2 AND (fDATE > @Date OR fBASE = @BaseISN) "
          ' Reassigned again with the same content. The analytic1 and analytic2 blocks that follow
          ' rely on this value and on the one set for them.
          groupBy = " GROUP BY fDBCR, fCUR "

          ' This is the partner-and-analytics variant with the @BaseISN OR added to the date
          ' condition inside the reused fragment.
          DeleteSP("asp_getTurnUpToDateByPartnerAndAnalyticsForAccNetting", Nothing)
          ' @BaseISN is used only inside [select], so it is available in both the -1 branch and
          ' the partner branch.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByPartnerAndAnalyticsForAccNetting " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            ", @BaseISN uniqueidentifier " & _
            "  AS " & _
            "    IF @PartID = -1 " & [select] & groupBy & _
            "    ELSE " & [select] & _
            "      AND fPARTID = @PartID " & groupBy
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account, Partner and Analytic 1-------------------
          [select] = " SELECT fCUR " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
                   "    FROM ENTRIES " & _
                   "    WHERE fACC = @Acc AND fANALYTIC1 = @Analytic1  " & _
                   "                AND fDATE > @Date "

          ' The fragment reassigned above filters only by fANALYTIC1, so @Analytic2 is neither
          ' declared nor applied in the next procedure.
          groupBy = " GROUP BY fDBCR, fCUR "
          DeleteSP("asp_getTurnUpToDateByPartnerAndAnalytic1", Nothing)
          ' A partner ID of -1 again skips the partner condition. Any other value is appended as
          ' "AND fPARTID = @PartID" to the fragment's WHERE.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByPartnerAndAnalytic1 " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            "  AS " & _
            "    IF @PartID = -1 " & [select] & groupBy & _
            "    ELSE " & [select] & _
            "      AND fPARTID = @PartID " & groupBy
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account, Partner and Analytic 1 for AccNetting-------------------
          [select] = " SELECT fCUR " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
                   "    FROM ENTRIES " & _
                   "    WHERE fACC = @Acc AND fANALYTIC1 = @Analytic1  " & _
                   "                AND (fDATE > @Date OR fBASE = @BaseISN) "
          ' This value also serves the two analytic2 procedures below, which do not reassign
          ' groupBy themselves, so changing it here changes them too.
          groupBy = " GROUP BY fDBCR, fCUR "
          DeleteSP("asp_getTurnUpToDateByPartnerAndAnalytic1ForAccNetting", Nothing)
          ' Same layout as the analytic1 procedure, with the date condition widened to include
          ' every entry of @BaseISN.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByPartnerAndAnalytic1ForAccNetting " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            ", @BaseISN uniqueidentifier " & _
            "  AS " & _
            "    IF @PartID = -1 " & [select] & groupBy & _
            "    ELSE " & [select] & _
            "      AND fPARTID = @PartID " & groupBy
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account, Partner and Analytic 2-------------------
          [select] = " SELECT fCUR " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
                   "    FROM ENTRIES " & _
                   "    WHERE fACC = @Acc AND fANALYTIC2 = @Analytic2  " & _
                   "                AND fDATE > @Date "

          ' The fragment reassigned above switches the exact-code filter to fANALYTIC2, while
          ' groupBy still holds the text set for the analytic1 netting procedure.
          DeleteSP("asp_getTurnUpToDateByPartnerAndAnalytic2", Nothing)
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByPartnerAndAnalytic2 " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            "  AS " & _
            "    IF @PartID = -1 " & [select] & groupBy & _
            "    ELSE " & [select] & _
            "      AND fPARTID = @PartID " & groupBy
          .ExecuteNonQuery()

          '---------------------Get TurnUpToDate by Account, Partner and Analytic 2 for AccNetting-------------------
          [select] = " SELECT fCUR " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS SUMM " & _
                   "         , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS CURSUMM " & _
                   "    FROM ENTRIES " & _
                   "    WHERE fACC = @Acc AND fANALYTIC2 = @Analytic2  " & _
                   "                AND (fDATE > @Date OR fBASE = @BaseISN) "

          DeleteSP("asp_getTurnUpToDateByPartnerAndAnalytic2ForAccNetting", Nothing)
          ' This is the last use of the [select] and groupBy pair. Later blocks build their text
          ' from the trial-balance fragments instead.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnUpToDateByPartnerAndAnalytic2ForAccNetting " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @Date smalldatetime " & _
            ", @BaseISN uniqueidentifier " & _
            "  AS " & _
            "    IF @PartID = -1 " & [select] & groupBy & _
            "    ELSE " & [select] & _
            "      AND fPARTID = @PartID " & groupBy
          .ExecuteNonQuery()

          '---------------------Get Turn by Partner group by Date-------------------
          DeleteSP("asp_getTurnByPartnerGroupByDate", Nothing)
          ' Returns one row per date up to and including @Date, for a single side (@DBCR) and a
          ' single currency. Grouping by fPARTID and fACC adds no extra rows because the WHERE
          ' already fixes both. The amounts are unsigned sums, ordered from the earliest date
          ' onward.
          .CommandText = _
            "CREATE PROCEDURE asp_getTurnByPartnerGroupByDate " & _
            "  @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @CurrCode nchar(" & 3 & ") " & _
            ", @Date smalldatetime " & _
            ", @DBCR bit " & _
            "  AS " & _
            "" & _
            "    SELECT fDATE " & _
            "         , Sum(fSUMM)    AS SUMM " & _
            "         , Sum(fCURSUMM) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fACC = @Acc AND fPARTID = @PartID " & _
            "      AND fDBCR = @DBCR AND fCUR = @CurrCode " & _
            "      AND fDATE <= @Date " & _
            "    GROUP BY fDATE, fPARTID, fACC " & _
            "    ORDER BY fDATE "
          ' An empty result means the partner has no entries of that side and currency on or
          ' before @Date.
          .ExecuteNonQuery()

          '---------------------Verify Remains-------------------
          DeleteSP("asp_VerifyRemains", Nothing)
          ' Every dimension is matched by equality, so only entries with exactly these account,
          ' partner, analytic codes and currency are included, dated on or after @Date. Each
          ' date's total is signed (fDBCR 0 becomes negative), and the rows come newest first. For
          ' example, entries on one day of +200 and -50 give that day SUMM 150.
          .CommandText = _
            "CREATE PROCEDURE asp_VerifyRemains " & _
            "  @Date smalldatetime " & _
            ", @Acc nvarchar(" & 12 & ") " & _
            ", @PartID int " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @CurrCode nchar(" & 3 & ") " & _
            "  AS " & _
            "" & _
            "    SELECT fDATE " & _
            "         , SUM(fSUMM    * (CASE fDBCR when 0 then -1 else 1 END)) AS SUMM " & _
            "         , SUM(fCURSUMM * (CASE fDBCR when 0 then -1 else 1 END)) AS CURSUMM " & _
            "    FROM ENTRIES " & _
            "    WHERE fDATE >= @Date AND fACC = @Acc AND fPARTID = @PartID " & _
            "          AND fANALYTIC1 = @Analytic1 AND fANALYTIC2 = @Analytic2 AND fCUR = @CurrCode " & _
            "    GROUP BY fDATE " & _
            "    ORDER BY fDATE DESC "
          ' Unlike the up-to-date procedures, the sign is applied by multiplication inside SUM and
          ' the grouping excludes fDBCR, so each date yields one row.
          .ExecuteNonQuery()

          '---------------------Get Trial Balance by Account-------------------
          Dim selectTB As String = ""
          ' fromTB holds the FROM clause and base joins. The analytic join fragments defined later
          ' must be spliced in after it and before any WHERE text.
          Dim fromTB As String = ""
          ' whereTB is the leaf-account filter. It is extended with a partner condition before the
          ' partner procedures and rebuilt without it before the analytic-value procedures.
          Dim whereTB As String = ""
          ' selectTB2 holds both a join and a complete WHERE clause. It replaces whereTB in
          ' non-leaf branches rather than being added to it.
          Dim selectTB2 As String = ""
          ' orderByTB is appended last in every branch, so no fragment may follow it.
          Dim orderByTB As String = ""

          ' The column list ends without a trailing comma. The analytic column fragments begin
          ' with a comma so they can be placed directly after it and before fromTB. fCAPTION and
          ' fPATH describe the correspondent account, not fACC.
          selectTB = " SELECT E.fACC, E.fACCCOR, E.fPARTID, E.fPARTIDCOR " & _
                     "      , E.fCUR, E.fCURCOR, E.fSUMM, E.fCURSUMM " & _
                     "      , E.fDBCR, E.fTRANS, E.fDATE, E.fBASE " & _
                     "      , E.fCOMMENT, E.fOP, E.fDOCNUM " & _
                     "      , COACOR.fCAPTION AS fCAPTION, COACOR.fPATH AS fPATH " & _
                     "      , IsNull(PART.fPARTCODE   , '') AS fPARTCODE " & _
                     "      , IsNull(PART.fCAPTION    , '') AS fPARTCAPTION " & _
                     "      , IsNull(PARTCOR.fPARTCODE, '') AS fPARTCORCODE " & _
                     "      , IsNull(PARTCOR.fCAPTION , '') AS fPARTCORCAPTION "

          ' The INNER JOIN on fACCCOR drops entries whose correspondent account has no CHARTOFACC
          ' row. The two PARTNERS joins are outer, so entries without a partner stay in the result
          ' with empty codes and captions.
          fromTB = " FROM ENTRIES AS E " & _
                   "        INNER JOIN CHARTOFACC AS COACOR " & _
                   "                ON (E.fACCCOR = COACOR.fACC) " & _
                   "   LEFT OUTER JOIN PARTNERS AS PART " & _
                   "                ON (E.fPARTID = PART.fPARTID) " & _
                   "   LEFT OUTER JOIN PARTNERS AS PARTCOR " & _
                   "                ON (E.fPARTIDCOR = PARTCOR.fPARTID) "

          ' Used when @Leaf = 1, where @Acc is compared by equality with E.fACC.
          whereTB = " WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd " & _
                    "   AND E.fACC = @Acc "

          ' For non-leaf accounts @Acc is a LIKE pattern on COA.fPATH, so one call can cover every
          ' account whose path matches it. Any wildcard must be part of the value the caller
          ' passes.
          selectTB2 = "        INNER JOIN CHARTOFACC AS COA " & _
                      "                 ON (E.fACC = COA.fACC) " & _
                      " WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd " & _
                      "   AND COA.fPATH like @Acc "

          ' Ordering by date, base and transaction keeps the rows of each base document together
          ' within a day.
          orderByTB = " ORDER BY E.fDATE, E.fBASE, E.fTRANS "

          ' @Acc is declared nvarchar(106), wide enough for a path pattern, because the same
          ' parameter serves as an exact account in the leaf branch and as a pattern in the other.
          DeleteSP("asp_getTAcc", Nothing)
          ' The assembled text is "IF @Leaf = 1 <select><from><where leaf><order> ELSE
          ' <select><from><path join and where><order>". Each branch is one SELECT, so no
          ' BEGIN/END is needed.
          .CommandText = _
            "CREATE PROCEDURE asp_getTAcc " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "    IF @Leaf = 1 " & selectTB & fromTB & whereTB & orderByTB & _
            "    ELSE " & selectTB & fromTB & selectTB2 & orderByTB

          .ExecuteNonQuery()

          ' Returns the analytic1 code and caption for both sides of the entry. The IsNull calls
          ' give empty captions where the outer join finds no group.
          Dim selectANTB1 As String = _
                     " , E.fANALYTIC1 as fANALYTIC1CODE, IsNull(ANALYTIC1.fCAPTION, '') AS fANALYTIC1CAPTION " & _
                     " , E.fANALYTIC1COR AS fANALYTIC1CORCODE, IsNull(ANALYTIC1COR.fCAPTION, '') AS fANALYTIC1CORCAPTION "
          ' Outer joins, so adding analytic captions never removes entries whose analytic codes
          ' have no group row.
          Dim joinANTB1 As String = " LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1 " & _
              "ON (E.fANALYTIC1 = ANALYTIC1.fCODE) " & _
              " LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1COR " & _
              "ON (E.fANALYTIC1COR = ANALYTIC1COR.fCODE) "
          ' The analytic2 counterpart of the column fragment above, with the same leading comma so
          ' it can be chained after either selectTB or selectANTB1.
          Dim selectANTB2 As String = _
                     " , E.fANALYTIC2 AS fANALYTIC2CODE, IsNull(ANALYTIC2.fCAPTION, '') AS fANALYTIC2CAPTION " & _
                     " , E.fANALYTIC2COR AS fANALYTIC2CORCODE, IsNull(ANALYTIC2COR.fCAPTION, '') AS fANALYTIC2CORCAPTION "
          ' Its aliases differ from those in joinANTB1, so both join fragments can be combined in
          ' one statement, as the procedures below do.
          Dim joinANTB2 As String = " LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2 " & _
                     "ON (E.fANALYTIC2 = ANALYTIC2.fCODE) " & _
                     " LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2COR " & _
                     "ON (E.fANALYTIC2COR = ANALYTIC2COR.fCODE) "

          ' The fragments are ordered column lists before fromTB and extra joins before the WHERE
          ' text. Reordering them produces invalid SQL that fails only when this batch is
          ' executed.
          DeleteSP("asp_getTAccByAnalytic1", Nothing)
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccByAnalytic1 " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "" & _
            "    IF @Leaf = 1 " & selectTB & selectANTB1 & fromTB & joinANTB1 & whereTB & orderByTB & _
            "    ELSE " & selectTB & selectANTB1 & fromTB & joinANTB1 & selectTB2 & orderByTB

          .ExecuteNonQuery()

          ' The same structure as the analytic1 listing, with the analytic2 column and join
          ' fragments.
          DeleteSP("asp_getTAccByAnalytic2", Nothing)
          .CommandText = _
                 "CREATE PROCEDURE asp_getTAccByAnalytic2 " & _
                 "  @Acc nvarchar(" & 106 & ") " & _
                 ", @Leaf bit " & _
                 ", @DateBegin smalldatetime " & _
                 ", @DateEnd smalldatetime " & _
                 "  AS " & _
                 "" & _
                 "    IF @Leaf = 1 " & selectTB & selectANTB2 & fromTB & joinANTB2 & whereTB & orderByTB & _
                 "    ELSE " & selectTB & selectANTB2 & fromTB & joinANTB2 & selectTB2 & orderByTB

          .ExecuteNonQuery()

          ' Combines both analytic fragments, so each row carries both analytic codes and captions
          ' for the entry and its correspondent side.
          DeleteSP("asp_getTAccByAnalytics", Nothing)
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccByAnalytics " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "" & _
            "    IF @Leaf = 1 " & selectTB & selectANTB1 & selectANTB2 & fromTB & joinANTB1 & joinANTB2 & whereTB & orderByTB & _
            "    ELSE " & selectTB & selectANTB1 & selectANTB2 & fromTB & joinANTB1 & joinANTB2 & selectTB2 & orderByTB

          .ExecuteNonQuery()

          '---------------------Get Trial Balance by Account and Partner-------------------
          Dim whereTBP As String = _
             " WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd " & _
         "   AND E.fPARTID = @PartID "

          ' From here whereTB becomes date, account and partner. The four partner procedures below
          ' depend on this appended clause until whereTB is rebuilt before the analytic-value
          ' procedures.
          whereTB += "   AND E.fPARTID = @PartID "
          ' The partner condition is appended after the path LIKE, so the non-leaf branch also
          ' restricts to @PartID.
          selectTB2 += "   AND E.fPARTID = @PartID "

          ' whereTBP, defined just above, filters by date and partner only. It is used when no
          ' account is given.
          DeleteSP("asp_getTAccByPartner", Nothing)
          ' An empty @Acc skips both account branches and lists the partner's entries across all
          ' accounts. Otherwise @Leaf picks exact match or path pattern. The inner IF/ELSE forms
          ' one statement, so the outer ELSE pairs with IF @Acc <> ''.
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccByPartner " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @PartID int " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "" & _
            "    IF @Acc <> '' " & _
            "       IF @Leaf = 1 " & selectTB & fromTB & whereTB & orderByTB & _
            "       ELSE " & selectTB & fromTB & selectTB2 & orderByTB & _
            "    ELSE " & selectTB & fromTB & whereTBP & orderByTB
          .ExecuteNonQuery()

          '---------------------Get Trial Balance by Account, Partner and Analytic 1-------------------
          DeleteSP("asp_getTAccByPartnerAndAnalytic1", Nothing)
          ' The same three-way choice as asp_getTAccByPartner, with analytic1 columns added before
          ' fromTB and their joins added after it.
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccByPartnerAndAnalytic1 " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @PartID int " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "    IF @Acc <> '' " & _
            "       IF @Leaf = 1 " & selectTB & selectANTB1 & fromTB & joinANTB1 & whereTB & orderByTB & _
            "       ELSE " & selectTB & selectANTB1 & fromTB & joinANTB1 & selectTB2 & orderByTB & _
            "    ELSE " & selectTB & selectANTB1 & fromTB & joinANTB1 & whereTBP & orderByTB
          .ExecuteNonQuery()

          '---------------------Get Trial Balance by Account, Partner and Analytic 2-------------------
          DeleteSP("asp_getTAccByPartnerAndAnalytic2", Nothing)
          ' The analytic2 version of the partner listing, built from the same partner-restricted
          ' whereTB and selectTB2.
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccByPartnerAndAnalytic2 " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @PartID int " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "    IF @Acc <> '' " & _
            "       IF @Leaf = 1 " & selectTB & selectANTB2 & fromTB & joinANTB2 & whereTB & orderByTB & _
            "       ELSE " & selectTB & selectANTB2 & fromTB & joinANTB2 & selectTB2 & orderByTB & _
            "    ELSE " & selectTB & selectANTB2 & fromTB & joinANTB2 & whereTBP & orderByTB
          .ExecuteNonQuery()

          '---------------------Get Trial Balance by Account, Partner and Analytics-------------------
          DeleteSP("asp_getTAccByPartnerAndAnalytics", Nothing)
          ' The last procedure that uses the partner-restricted fragments. Both analytic
          ' dimensions are joined with outer joins, so no entries are lost by adding them.
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccByPartnerAndAnalytics " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @PartID int " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "    IF @Acc <> '' " & _
            "       IF @Leaf = 1 " & selectTB & selectANTB1 & selectANTB2 & fromTB & joinANTB1 & joinANTB2 & whereTB & orderByTB & _
            "       ELSE " & selectTB & selectANTB1 & selectANTB2 & fromTB & joinANTB1 & joinANTB2 & selectTB2 & orderByTB & _
            "    ELSE " & selectTB & selectANTB1 & selectANTB2 & fromTB & joinANTB1 & joinANTB2 & whereTBP & orderByTB
          ' After this execution whereTB, whereTBP and selectTB2 are reset, so later procedures no
          ' longer filter by partner.
          .ExecuteNonQuery()

          '---------------------Get Trial Balance by Account, Partner, Analytics and specified value of Analytics-------------------
          Dim whereAn1 As String = " AND E.fANALYTIC1 = @Analytic1"
          ' Both clauses start with AND and are appended right after whichever WHERE text a branch
          ' uses, before orderByTB.
          Dim whereAn2 As String = " AND E.fANALYTIC2 = @Analytic2"

          ' The rebuild drops the partner condition appended earlier. Without it, the procedures
          ' below would reference @PartID, which they do not declare, and their creation would
          ' fail.
          whereTB = " WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd " & _
                    "   AND E.fACC = @Acc "
          ' whereTBP now filters by date only. With @Acc empty, the procedures below list entries
          ' from every account in the period that carry the given analytic code.
          whereTBP = " WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd "

          ' The text is restored to its original form without the appended partner clause, for the
          ' same reason as whereTB above.
          selectTB2 = "        INNER JOIN CHARTOFACC AS COA " & _
                      "                 ON (E.fACC = COA.fACC) " & _
                      " WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd " & _
                      "   AND COA.fPATH like @Acc "

          ' The analytic1 value is matched exactly against E.fANALYTIC1 in all three branches, on
          ' top of the date and the account or path condition.
          DeleteSP("asp_getTAccforAnalytic1", Nothing)
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccforAnalytic1 " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "    IF @Acc <> '' " & _
            "       IF @Leaf = 1 " & selectTB & selectANTB1 & fromTB & joinANTB1 & whereTB & whereAn1 & orderByTB & _
            "       ELSE " & selectTB & selectANTB1 & fromTB & joinANTB1 & selectTB2 & whereAn1 & orderByTB & _
            "    ELSE " & selectTB & selectANTB1 & fromTB & joinANTB1 & whereTBP & whereAn1 & orderByTB
          .ExecuteNonQuery()

          ' Filters by an analytic1 code but returns both analytics' columns, so each row also
          ' shows its analytic2 code and caption.
          DeleteSP("asp_getTAccforAnalytic1ByAnalytic2", Nothing)
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccforAnalytic1ByAnalytic2 " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @Analytic1 nvarchar(" & 12 & ") " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "    IF @Acc <> '' " & _
            "       IF @Leaf = 1 " & selectTB & selectANTB1 & selectANTB2 & fromTB & joinANTB1 & joinANTB2 & whereTB & whereAn1 & orderByTB & _
            "       ELSE " & selectTB & selectANTB1 & selectANTB2 & fromTB & joinANTB1 & joinANTB2 & selectTB2 & whereAn1 & orderByTB & _
            "    ELSE " & selectTB & selectANTB1 & selectANTB2 & fromTB & joinANTB1 & joinANTB2 & whereTBP & whereAn1 & orderByTB
          .ExecuteNonQuery()

          ' The analytic2 counterpart of asp_getTAccforAnalytic1, restricting E.fANALYTIC2 to the
          ' given code.
          DeleteSP("asp_getTAccforAnalytic2", Nothing)
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccforAnalytic2 " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "    IF @Acc <> '' " & _
            "       IF @Leaf = 1 " & selectTB & selectANTB2 & fromTB & joinANTB2 & whereTB & whereAn2 & orderByTB & _
            "       ELSE " & selectTB & selectANTB2 & fromTB & joinANTB2 & selectTB2 & whereAn2 & orderByTB & _
            "    ELSE " & selectTB & selectANTB2 & fromTB & joinANTB2 & whereTBP & whereAn2 & orderByTB
          .ExecuteNonQuery()

          ' The fragments are chained with analytic2 first, so analytic2 columns precede analytic1
          ' columns. This changes column positions compared with
          ' asp_getTAccforAnalytic1ByAnalytic2, but not column names.
          DeleteSP("asp_getTAccforAnalytic2byAnalytic1", Nothing)
          .CommandText = _
            "CREATE PROCEDURE asp_getTAccforAnalytic2byAnalytic1 " & _
            "  @Acc nvarchar(" & 106 & ") " & _
            ", @Analytic2 nvarchar(" & 12 & ") " & _
            ", @Leaf bit " & _
            ", @DateBegin smalldatetime " & _
            ", @DateEnd smalldatetime " & _
            "  AS " & _
            "    IF @Acc <> '' " & _
            "       IF @Leaf = 1 " & selectTB & selectANTB2 & selectANTB1 & fromTB & joinANTB2 & joinANTB1 & whereTB & whereAn2 & orderByTB & _
            "       ELSE " & selectTB & selectANTB2 & selectANTB1 & fromTB & joinANTB2 & joinANTB1 & selectTB2 & whereAn2 & orderByTB & _
            "    ELSE " & selectTB & selectANTB2 & selectANTB1 & fromTB & joinANTB2 & joinANTB1 & whereTBP & whereAn2 & orderByTB
          ' This is the final procedure created by the method. The Using block then disposes the
          ' command, without closing the shared connection.
          .ExecuteNonQuery()

        End With
      End Using
    End Sub

#End Region

  End Class

End Namespace
