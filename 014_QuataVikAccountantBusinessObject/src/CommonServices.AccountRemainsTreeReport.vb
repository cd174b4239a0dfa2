' Builds SQL Server commands for an account-remainders tree report but does not run them; each
' command gets the connection and report timeout from myBOS. NewGetAccRemForTreeView assembles one
' WITH query from up to four pairs of common table expressions. In each pair, a REM part sums
' ACCREST rows per account at a chosen grain, and a TURN part sums signed ENTRIES amounts dated
' after @DateEnd at that same grain. One SELECT per level joins each pair, applies the
' balance-type, currency and account filters, and the levels are glued with UNION and sorted.
' NewGetRemRows is independent and returns a flat grouped sum of entries up to @DateEnd.
Option Strict Off
Option Explicit On

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase



    Public Function NewGetAccRemForTreeView(
                                                ByVal SyntheticAcc As String,
                                                ByVal SyntAccBalanceType As String,
                                                ByVal RemDate As System.DateTime,
                                                ByVal ReportCurr As String,
                                                ByVal ReportCurrType As String,
                                    ByVal ShowPartners As Boolean, ByVal ShowAnalytic1 As Boolean, ByVal ShowAnalytic2 As Boolean, ByVal ShowNullRows As Boolean
                                                ) As SqlClient.SqlCommand


        ' Select list of the REM1 part; the account level fills the detail columns with -1 and
        ' empty strings so its rows line up column for column with the detail branches.
        Dim sSql1 As String = ""
        ' Select list of the TURN part; it is reset and rebuilt by each detail level, so every
        ' TURN part is finished before the next level overwrites it.
        Dim sSqlCore As String = ""
        Dim sSqlCTE1 As String = ""
        Dim sSqlTurn As String = ""
        ' Each sSqlBranchN first holds the GROUP BY of its REM part and is then reassigned to that
        ' level's outer SELECT, so the REM part must be concatenated before the reassignment.
        Dim sSqlBranch1 As String = ""
        ' Holds the GROUP BY of the TURN part; like sSqlCore it is rebuilt for each level.
        Dim sSqlOrderCore As String = ""
        ' Grows as levels are enabled; it ends up as the single ORDER BY applied to the whole
        ' UNION.
        Dim sSqlOrderBranch As String = ""

        Dim sSqlCTE2 As String = ""
        Dim sSqlTurn2 As String = ""
        Dim sSqlBranch2 As String = ""

        Dim sSqlCTE3 As String = ""
        Dim sSqlTurn3 As String = ""
        Dim sSqlBranch3 As String = ""

        Dim sSqlCTE4 As String = ""
        Dim sSqlTurn4 As String = ""
        Dim sSqlBranch4 As String = ""

        '****************************
        '*** Соединяем части SQL-запроса в нужном порядке *
        '****************************
        Dim oCmdReport As New SqlClient.SqlCommand
        With oCmdReport
            ' The command shares myBOS's connection; nothing here opens or closes it.
            .Connection = Me.myBOS.Connection
            .CommandTimeout = Me.myBOS.ReportQueryTimeout


            '*** 1. Получаем код корневого счета, под которого необходимо получить остатки и обороты
            '*** 2. Формируем код типа баланса:  0-баланс, 1-внебаланс, 2 - оба

            '****************************************************************
            '***  ЧАСТЬ запроса, получающая фактические остатки на дату нач. остатков
            '****************************************************************
            sSql1 = "SELECT C.fACC, -1 AS fPARTID, '' AS fPARTCODE, '' AS fANALYTIC1, '' AS fANALYTIC2 "
            sSqlCore = "SELECT E.fACC "
            sSqlCTE1 = "WITH REM1 AS ("

            ' Signed sums: an fDBCR of 0 counts the amount as negative, and any other value counts
            ' it as positive. For example, 100 with fDBCR 1 plus 30 with fDBCR 0 gives 70. ISNULL
            ' turns a sum over only NULL amounts into 0.
            Const sSqlSumPart As String = ", ISNULL(SUM(E.fSUMM * (CASE E.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fSUMM , ISNULL(SUM(E.fCURSUMM * (CASE E.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fCURSUMM "

            sSqlBranch1 = "GROUP BY C.fACC "
            sSqlOrderCore = "GROUP BY E.fACC "

            ' fPATH DESC puts a descendant such as "A!B" before its ancestor "A", because a string
            ' sorts after its own prefix. Child rows therefore precede their parent.
            sSqlOrderBranch = " ORDER BY fPATH DESC "

            ' Currency becomes part of the grain whenever a report currency is given or
            ' ReportCurrType is not "1". Only a blank ReportCurr together with type "1" merges all
            ' currencies of an account into one row. The same test is repeated at every level, so
            ' the columns stay consistent across the UNION.
            If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                sSql1 &= ", ISNULL(R.fCUR, '') AS fCUR  "
                sSqlCore &= ", E.fCUR "
                sSqlBranch1 &= ", R.fCUR "
                sSqlOrderCore &= ", E.fCUR "
                sSqlOrderBranch &= ", fCUR "
            End If

            ' This column list and the GROUP BY on the next line must stay in step, or SQL Server
            ' rejects the non-aggregated columns.
            sSql1 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1 AS BYAN1 , C.fANALYTIC2 AS BYAN2, C.fPATH, C.fPARENT"
            sSqlBranch1 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1, C.fANALYTIC2 , C.fPATH, C.fPARENT"

            ' The LEFT JOIN keeps chart accounts that have no ACCREST rows. Such accounts get fCUR
            ' '' through ISNULL and NULL sums. REM1 adds up all of an account's rest rows,
            ' including those that carry partner or analytic codes.
            sSqlCTE1 &= sSql1 & ", SUM(R.fREM) AS fREM, SUM(R.fCURREM) AS fCURREM   FROM CHARTOFACC AS C LEFT JOIN ACCREST AS R ON C.fACC = R.fACC " & sSqlBranch1
            ' The trailing comma lets the TURN1 part follow in the same WITH clause.
            sSqlCTE1 &= "), "


            sSqlTurn = " TURN1 AS ( " & sSqlCore & sSqlSumPart & " FROM ENTRIES AS E "
            ' Only entries strictly after @DateEnd are summed here, while the REM part carries no
            ' date filter.
            sSqlTurn &= " WHERE E.fDATE > @DateEnd "
            sSqlTurn &= " " & sSqlOrderCore
            sSqlTurn &= ") "
            ' UNION takes column names from this first SELECT and matches the later branches by
            ' position, so every branch must list its columns in this order. The '1' literal lets
            ' callers tell account rows from detail rows.
            sSqlBranch1 = "SELECT REM1.fACC, REM1.fPARTID, REM1.fPARTCODE, REM1.fANALYTIC1, REM1.fANALYTIC2, '1' AS fROWTYPE "
            If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                sSqlBranch1 &= ", REM1.fCUR "
            End If

            sSqlBranch1 &= ", REM1.fCAPTION, REM1.fTYPE, REM1.fLEAF, REM1.fIDENT, REM1.fOFFBALANCE, REM1.BYAN1 , REM1.BYAN2, REM1.fPATH, REM1.fPARENT , "
            ' REM values come out as fINITREM/fINITCURREM, and TURN values are renamed
            ' fREM/fCURREM. An account with no later entries gets NULL in the last two, because of
            ' the outer join.
            sSqlBranch1 &= "REM1.fREM AS fINITREM, REM1.fCURREM AS fINITCURREM , TURN1.fSUMM As fREM, TURN1.fCURSUMM AS fCURREM "
            sSqlBranch1 &= " FROM REM1 LEFT OUTER JOIN TURN1 ON REM1.fACC = TURN1.fACC "
            ' When currency is part of the grain, the turnover must match on currency too;
            ' otherwise each currency's turnover would attach to every currency row of the
            ' account.
            If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                sSqlBranch1 &= " AND REM1.fCUR = TURN1.fCUR "
            End If
            ' The always-true condition lets each later filter start with AND, whichever filters
            ' are added.
            sSqlBranch1 &= " WHERE 1 = 1"


            '**** Добавляем фильтр по коду типа баланса из диалога настроек
            Select Case SyntAccBalanceType
                ' "1" keeps rows with fOFFBALANCE = 0 and "2" keeps rows with fOFFBALANCE = 1; any
                ' other value adds no filter, so both kinds remain.
                Case "1" 'счета баланса
                    sSqlBranch1 &= " AND fOFFBALANCE = 0 "
                Case "2" 'счета внебаланса
                    sSqlBranch1 &= " AND fOFFBALANCE = 1 "
            End Select

            ' Rows with an empty currency stay in, which covers accounts whose fCUR came from
            ' ISNULL because they have no rest rows.
            If Not String.IsNullOrWhiteSpace(ReportCurr) Then
                sSqlBranch1 &= " AND (REM1.fCUR = @Cur OR REM1.fCUR = '') "
                ' @Cur is added once here and reused by the filters of levels 2 to 4, which are
                ' added under the same condition.
                oCmdReport.Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = ReportCurr
            End If
            If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                Dim accRow As BusinessObjects.Directories.AccountsCacheRow
                ' If the code is not found in the accounts cache, no account filter is added and
                ' the whole chart is reported.
                accRow = Me.myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim(), True)
                If (Not accRow Is Nothing) Then
                    If accRow.Leaf = True Then
                        ' A leaf account has no descendants, so an exact code match is enough.
                        sSqlBranch1 &= " AND REM1.fACC = @Account "
                        oCmdReport.Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                    Else
                        sSqlBranch1 &= " AND (REM1.fPATH LIKE @AccPath OR REM1.fACC = @Account) "
                        oCmdReport.Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                        ' The pattern is the parent's path plus "!%". A path "A!B" becomes
                        ' "A!B!%", which matches "A!B!C" but not "A!BC". The parent itself is kept
                        ' by the fACC = @Account alternative.
                        oCmdReport.Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = accRow.Path.Trim() & "!%"
                    End If
                End If
            End If

            '*******************************************
            '********* Добавляем аналитический уровень "партнеры"
            '*******************************************
            If ShowPartners Then
                ' Partner level: every shared builder is reset, so nothing from the account level
                ' leaks into these parts.
                sSqlCTE2 = "SELECT C.fACC "
                sSqlCore = "SELECT E.fACC "
                sSqlBranch2 = "GROUP BY C.fACC "
                sSqlOrderCore = "GROUP BY E.fACC "
                If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                    sSqlCTE2 &= ", ISNULL(R.fCUR, '') AS fCUR  "
                    sSqlCore &= ", E.fCUR "
                    sSqlBranch2 &= ", R.fCUR "
                    sSqlOrderCore &= ", E.fCUR "
                End If


                ' Within one path and currency, partner rows (fPARTID above 0) sort before the
                ' account row's -1.
                sSqlOrderBranch &= ", fPARTID DESC"

                sSqlCTE2 &= ",  R.fPARTID, '' AS fANALYTIC1, '' AS fANALYTIC2 "
                sSqlBranch2 &= ", R.fPARTID "

                sSqlCTE2 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1 AS BYAN1 , C.fANALYTIC2 AS BYAN2, C.fPATH, C.fPARENT"
                sSqlBranch2 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1, C.fANALYTIC2 , C.fPATH, C.fPARENT"

                ' Only rest rows with a positive partner id on accounts whose fIDENT is 1 qualify.
                ' The WHERE on R also drops accounts that have no rest rows.
                sSqlCTE2 = "REM2 AS (" & sSqlCTE2 & ", SUM(R.fREM) AS fREM, SUM(R.fCURREM) AS fCURREM  FROM CHARTOFACC AS C LEFT JOIN ACCREST AS R ON C.fACC = R.fACC " & _
                        " WHERE R.fPARTID > 0 and C.fIDENT = 1 " & _
                        sSqlBranch2
                sSqlCTE2 &= "), "


                sSqlCore &= ", E.fPARTID "
                sSqlOrderCore &= ", E.fPARTID"
                sSqlTurn2 = " TURN2 AS ( " & sSqlCore & sSqlSumPart & " FROM ENTRIES AS E "
                sSqlTurn2 &= " WHERE E.fPARTID > 0 "
                sSqlTurn2 &= " AND E.fDATE > @DateEnd "
                sSqlTurn2 &= " " & sSqlOrderCore
                sSqlTurn2 &= ") "

                ' The '2' row type marks partner rows, and the partner code comes from PARTNERS.
                sSqlBranch2 = "SELECT REM2.fACC, REM2.fPARTID, IsNull(PART.fPARTCODE, '') AS fPARTCODE, REM2.fANALYTIC1, REM2.fANALYTIC2, '2' AS fROWTYPE "
                If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                    sSqlBranch2 &= ", REM2.fCUR "
                End If
                ' The partner name occupies the position of fCAPTION, so after the UNION it
                ' appears under fCAPTION.
                sSqlBranch2 &= ", IsNull(PART.fCAPTION, '') AS fPARTCAPTION , REM2.fTYPE, REM2.fLEAF, REM2.fIDENT, REM2.fOFFBALANCE, REM2.BYAN1 , REM2.BYAN2, REM2.fPATH, REM2.fPARENT "
                sSqlBranch2 &= ", REM2.fREM AS fINITREM, REM2.fCURREM AS fINITCURREM, TURN2.fSUMM As fREM, TURN2.fCURSUMM AS fCURREM "
                sSqlBranch2 &= " FROM REM2 "
                sSqlBranch2 &= " LEFT OUTER JOIN TURN2 "
                sSqlBranch2 &= " ON REM2.fACC = TURN2.fACC "
                sSqlBranch2 &= "                               AND REM2.fPARTID = TURN2.fPARTID "
                If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                    sSqlBranch2 &= " AND REM2.fCUR = TURN2.fCUR"
                End If
                ' The inner join drops REM2 rows whose partner id has no PARTNERS row.
                sSqlBranch2 &= " JOIN PARTNERS AS PART ON REM2.fPARTID = PART.fPARTID "
                sSqlBranch2 &= " WHERE 1 = 1"

                '**** Добавляем фильтр по коду типа баланса из диалога настроек
                Select Case SyntAccBalanceType
                    Case "1" 'счета баланса
                        sSqlBranch2 &= " AND fOFFBALANCE = 0 "
                    Case "2" 'счета внебаланса
                        sSqlBranch2 &= " AND fOFFBALANCE = 1 "
                End Select

                If Not String.IsNullOrWhiteSpace(ReportCurr) Then
                    sSqlBranch2 &= " AND (REM2.fCUR = @Cur OR REM2.fCUR = '') "
                End If
                ' These filters use @Account and @AccPath, which were added in the account-level
                ' section under the same lookup result, so no parameter is added twice.
                If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                    Dim accRow As BusinessObjects.Directories.AccountsCacheRow
                    accRow = Me.myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim(), True)
                    If (Not accRow Is Nothing) Then
                        If accRow.Leaf = True Then
                            sSqlBranch2 &= " AND REM2.fACC = @Account "
                        Else
                            sSqlBranch2 &= " AND (REM2.fPATH LIKE @AccPath OR REM2.fACC = @Account) "
                        End If
                    End If
                End If

            End If


            '************************************************************
            '********* Добавляем аналитический уровень "аналитика 1"
            '************************************************************
            If ShowAnalytic1 Then
                ' Analytic-1 level, rebuilt from scratch. Its grain includes the partner only when
                ' the partner level is also shown.
                sSqlCTE3 = "SELECT C.fACC "
                sSqlCore = "SELECT E.fACC "
                sSqlBranch3 = "GROUP BY C.fACC "
                sSqlOrderCore = "GROUP BY E.fACC "
                If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                    sSqlCTE3 &= ", ISNULL(R.fCUR, '') AS fCUR  "
                    sSqlCore &= ", E.fCUR "
                    sSqlBranch3 &= ", R.fCUR "
                    sSqlOrderCore &= ", E.fCUR "
                End If

                sSqlOrderBranch &= ", fANALYTIC1 DESC "

                If ShowPartners Then
                    ' With partners shown, analytic-1 remainders are split per partner, and the
                    ' partner code is fetched later through PARTNERS.
                    sSqlCTE3 &= ", R.fPARTID, R.fANALYTIC1, '' AS fANALYTIC2 "
                    sSqlBranch3 &= ", R.fPARTID, R.fANALYTIC1 "
                Else
                    sSqlCTE3 &= ", -1 AS fPARTID, '' AS fPARTCODE, R.fANALYTIC1, '' AS fANALYTIC2 "
                    sSqlBranch3 &= ", R.fANALYTIC1 "
                End If


                sSqlCTE3 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1 AS BYAN1 , C.fANALYTIC2 AS BYAN2, C.fPATH, C.fPARENT"
                sSqlBranch3 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1, C.fANALYTIC2 , C.fPATH, C.fPARENT"

                ' Only rest rows with a non-empty analytic-1 code, on accounts whose fANALYTIC1
                ' flag is 1, qualify.
                sSqlCTE3 = "REM3 AS (" & sSqlCTE3 & ", SUM(R.fREM) AS fREM, SUM(R.fCURREM) AS fCURREM " & _
                          " FROM CHARTOFACC AS C LEFT JOIN ACCREST AS R ON C.fACC = R.fACC " & _
                          " WHERE R.fANALYTIC1 <> '' and C.fANALYTIC1 = 1  " & _
                            sSqlBranch3
                sSqlCTE3 &= "), "
                If ShowPartners Then
                    sSqlCore &= ", E.fPARTID, E.fANALYTIC1 "
                    sSqlOrderCore &= ", E.fPARTID, E.fANALYTIC1 "
                Else
                    sSqlCore &= ",  E.fANALYTIC1 "
                    sSqlOrderCore &= ", E.fANALYTIC1 "
                End If
                sSqlTurn3 = " TURN3 AS ( " & sSqlCore & sSqlSumPart & " FROM ENTRIES AS E "
                sSqlTurn3 &= " WHERE E.fANALYTIC1 <> '' "
                sSqlTurn3 &= " AND E.fDATE > @DateEnd "
                sSqlTurn3 &= " " & sSqlOrderCore
                sSqlTurn3 &= ") "

                '*** Добавляем аналитику-партнер

                If ShowPartners Then
                    ' In both arms the caption comes from ANALYTICGROUPS1, and only the source of
                    ' fPARTCODE differs.
                    sSqlBranch3 = " SELECT REM3.fACC, REM3.fPARTID, IsNull(PART.fPARTCODE, '') AS fPARTCODE, REM3.fANALYTIC1, REM3.fANALYTIC2, '3' AS fROWTYPE "
                    If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                        sSqlBranch3 &= ", REM3.fCUR "
                    End If
                    sSqlBranch3 &= ", IsNull(AN1.fCAPTION, '') AS fCAPTION "
                Else
                    sSqlBranch3 = "SELECT REM3.fACC, REM3.fPARTID, REM3.fPARTCODE, REM3.fANALYTIC1, REM3.fANALYTIC2, '3' AS fROWTYPE "
                    If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                        sSqlBranch3 &= ", REM3.fCUR "
                    End If
                    sSqlBranch3 &= ", IsNull(AN1.fCAPTION, '') AS fCAPTION "
                End If

                sSqlBranch3 &= ", REM3.fTYPE, REM3.fLEAF, REM3.fIDENT, REM3.fOFFBALANCE, REM3.BYAN1 , REM3.BYAN2, REM3.fPATH, REM3.fPARENT "
                sSqlBranch3 &= ", REM3.fREM AS fINITREM, REM3.fCURREM AS fINITCURREM, TURN3.fSUMM As fREM, TURN3.fCURSUMM AS fCURREM "
                sSqlBranch3 &= " FROM REM3 "
                sSqlBranch3 &= " LEFT OUTER JOIN TURN3 "
                sSqlBranch3 &= " ON REM3.fACC = TURN3.fACC AND REM3.fANALYTIC1 = TURN3.fANALYTIC1 "
                If ShowPartners Then
                    ' The partner is matched only when REM3 and TURN3 were grouped by partner.
                    sSqlBranch3 &= "   AND REM3.fPARTID = TURN3.fPARTID "
                End If
                If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                    sSqlBranch3 &= " AND REM3.fCUR = TURN3.fCUR "
                End If

                If ShowPartners Then
                    ' Partners are optional here (LEFT JOIN), but the analytic-1 code must exist
                    ' in ANALYTICGROUPS1, because that join is inner.
                    sSqlBranch3 &= "  LEFT OUTER JOIN PARTNERS AS PART ON REM3.fPARTID = PART.fPARTID  " & _
                        " JOIN ANALYTICGROUPS1 AS AN1 ON REM3.fANALYTIC1 = AN1.fCODE "
                Else
                    sSqlBranch3 &= " JOIN ANALYTICGROUPS1 AS AN1 ON REM3.fANALYTIC1 = AN1.fCODE "
                End If
                sSqlBranch3 &= " WHERE 1 = 1"

                '**** Добавляем фильтр по коду типа баланса из диалога настроек
                Select Case SyntAccBalanceType
                    Case "1" 'счета баланса
                        sSqlBranch3 &= " AND fOFFBALANCE = 0 "
                    Case "2" 'счета внебаланса
                        sSqlBranch3 &= " AND fOFFBALANCE = 1 "
                End Select

                If Not String.IsNullOrWhiteSpace(ReportCurr) Then
                    sSqlBranch3 &= " AND (REM3.fCUR = @Cur OR REM3.fCUR = '') "
                End If
                If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                    Dim accRow As BusinessObjects.Directories.AccountsCacheRow
                    accRow = Me.myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim(), True)
                    If (Not accRow Is Nothing) Then
                        If accRow.Leaf = True Then
                            sSqlBranch3 &= " AND REM3.fACC = @Account "
                        Else
                            sSqlBranch3 &= " AND (REM3.fPATH LIKE @AccPath OR REM3.fACC = @Account) "
                        End If
                    End If

                End If

            End If


            '****************************************************************
            '********* Добавляем аналитический уровень "аналитика 2"
            '****************************************************************
            If ShowAnalytic2 Then
                ' Analytic-2 level. Its grain depends on which of the partner and analytic-1
                ' levels are shown, which gives four cases below.
                sSqlCTE4 = "SELECT C.fACC "
                sSqlCore = "SELECT E.fACC "
                sSqlBranch4 = "GROUP BY C.fACC "
                sSqlOrderCore = "GROUP BY E.fACC "
                If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                    sSqlCTE4 &= ", ISNULL(R.fCUR, '') AS fCUR  "
                    sSqlCore &= ", E.fCUR "
                    sSqlBranch4 &= ", R.fCUR "
                    sSqlOrderCore &= ", E.fCUR "
                End If

                sSqlOrderBranch &= ", fANALYTIC2 DESC "

                ' ShowAnalytic1 <> False is the same test as ShowAnalytic1. The first arm groups
                ' by partner, analytic 1 and analytic 2.
                If ShowPartners AndAlso ShowAnalytic1 <> False Then
                    sSqlCTE4 &= ", R.fPARTID, R.fANALYTIC1, R.fANALYTIC2 "
                    sSqlBranch4 &= ", R.fPARTID, R.fANALYTIC1, R.fANALYTIC2 "
                ElseIf ShowPartners Then
                    sSqlCTE4 &= ", R.fPARTID, '' AS fANALYTIC1, R.fANALYTIC2 "
                    sSqlBranch4 &= ", R.fPARTID, R.fANALYTIC2 "
                ElseIf ShowAnalytic1 Then
                    sSqlCTE4 &= ", -1 AS fPARTID, '' AS fPARTCODE, R.fANALYTIC1, R.fANALYTIC2 "
                    sSqlBranch4 &= ", R.fANALYTIC1, R.fANALYTIC2 "
                Else
                    sSqlCTE4 &= ", -1 AS fPARTID, '' AS fPARTCODE, '' AS fANALYTIC1, R.fANALYTIC2 "
                    sSqlBranch4 &= ", R.fANALYTIC2 "
                End If
                sSqlCTE4 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1 AS BYAN1 , C.fANALYTIC2 AS BYAN2, C.fPATH, C.fPARENT"
                sSqlBranch4 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1, C.fANALYTIC2 , C.fPATH, C.fPARENT"

                ' Only rest rows with a non-empty analytic-2 code, on accounts whose fANALYTIC2
                ' flag is 1, qualify.
                sSqlCTE4 = "REM4 AS (" & sSqlCTE4 & ", SUM(R.fREM) AS fREM, SUM(R.fCURREM) AS fCURREM " & _
                          " FROM CHARTOFACC AS C LEFT JOIN ACCREST AS R ON C.fACC = R.fACC " & _
                          " WHERE R.fANALYTIC2 <> '' and C.fANALYTIC2 = 1  " & _
                          sSqlBranch4
                sSqlCTE4 &= "), "

                If ShowPartners AndAlso ShowAnalytic1 <> False Then
                    sSqlCore &= ", E.fPARTID, E.fANALYTIC1, E.fANALYTIC2 "
                    sSqlOrderCore &= ", E.fPARTID, E.fANALYTIC1, E.fANALYTIC2 "
                ElseIf ShowPartners Then
                    sSqlCore &= ", E.fPARTID, E.fANALYTIC2 "
                    sSqlOrderCore &= ", E.fPARTID, E.fANALYTIC2 "
                ElseIf ShowAnalytic1 Then
                    sSqlCore &= ",  E.fANALYTIC1, E.fANALYTIC2 "
                    sSqlOrderCore &= ", E.fANALYTIC1, E.fANALYTIC2 "
                Else
                    sSqlCore &= ", E.fANALYTIC2 "
                    sSqlOrderCore &= ", E.fANALYTIC2 "
                End If

                sSqlTurn4 = " TURN4 AS ( " & sSqlCore & sSqlSumPart & " FROM ENTRIES AS E "
                sSqlTurn4 &= " WHERE E.fANALYTIC2 <> '' "
                sSqlTurn4 &= " AND E.fDATE > @DateEnd "
                sSqlTurn4 &= " " & sSqlOrderCore
                sSqlTurn4 &= ") "

                If ShowPartners Then
                    sSqlBranch4 = " SELECT REM4.fACC, REM4.fPARTID, IsNull(PART.fPARTCODE, '') AS fPARTCODE, REM4.fANALYTIC1, REM4.fANALYTIC2, '4' AS fROWTYPE "
                    If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                        sSqlBranch4 &= ", REM4.fCUR "
                    End If
                    sSqlBranch4 &= ", IsNull(AN2.fCAPTION, '') AS fCAPTION "
                Else
                    sSqlBranch4 = " SELECT REM4.fACC, REM4.fPARTID, REM4.fPARTCODE, REM4.fANALYTIC1, REM4.fANALYTIC2, '4' AS fROWTYPE "
                    If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                        sSqlBranch4 &= ", REM4.fCUR "
                    End If
                    sSqlBranch4 &= ", IsNull(AN2.fCAPTION, '') AS fCAPTION "
                End If

                sSqlBranch4 &= ", REM4.fTYPE, REM4.fLEAF, REM4.fIDENT, REM4.fOFFBALANCE, REM4.BYAN1 , REM4.BYAN2, REM4.fPATH, REM4.fPARENT "
                sSqlBranch4 &= ", REM4.fREM AS fINITREM, REM4.fCURREM AS fINITCURREM, TURN4.fSUMM As fREM, TURN4.fCURSUMM AS fCURREM "
                sSqlBranch4 &= " FROM REM4 "
                sSqlBranch4 &= "LEFT OUTER JOIN TURN4 "
                sSqlBranch4 &= "ON REM4.fACC = TURN4.fACC AND REM4.fANALYTIC2 = TURN4.fANALYTIC2 "
                ' The join keys follow the grain: each dimension included in REM4 and TURN4 must
                ' also be matched here.
                If ShowPartners AndAlso ShowAnalytic1 <> False Then
                    sSqlBranch4 &= "  AND REM4.fPARTID = TURN4.fPARTID AND REM4.fANALYTIC1 = TURN4.fANALYTIC1 "
                ElseIf ShowPartners Then
                    sSqlBranch4 &= "  AND REM4.fPARTID = TURN4.fPARTID "
                ElseIf ShowAnalytic1 Then
                    sSqlBranch4 &= "  AND REM4.fANALYTIC1 = TURN4.fANALYTIC1 "
                End If
                If Not String.IsNullOrWhiteSpace(ReportCurr) OrElse ReportCurrType <> "1" Then
                    sSqlBranch4 &= " AND REM4.fCUR = TURN4.fCUR "
                End If

                ' Partner and analytic-1 lookups are LEFT joins, while the analytic-2 lookup is
                ' inner, so an analytic-2 code missing from ANALYTICGROUPS2 drops the row.
                If ShowPartners AndAlso ShowAnalytic1 <> False Then
                    sSqlBranch4 &= "  LEFT OUTER JOIN PARTNERS AS PART ON REM4.fPARTID = PART.fPARTID " & _
                        "  LEFT OUTER JOIN ANALYTICGROUPS1 AS AN1 ON REM4.fANALYTIC1 = AN1.fCODE " & _
                        "  JOIN ANALYTICGROUPS2 AS AN2 ON REM4.fANALYTIC2 = AN2.fCODE "
                ElseIf ShowPartners Then
                    sSqlBranch4 &= "  LEFT OUTER JOIN PARTNERS AS PART ON REM4.fPARTID = PART.fPARTID " & _
                       "  JOIN ANALYTICGROUPS2 AS AN2 ON REM4.fANALYTIC2 = AN2.fCODE "
                ElseIf ShowAnalytic1 Then
                    sSqlBranch4 &= "  LEFT OUTER JOIN ANALYTICGROUPS1 AS AN1 ON REM4.fANALYTIC1 = AN1.fCODE " & _
                        "  JOIN ANALYTICGROUPS2 AS AN2 ON REM4.fANALYTIC2 = AN2.fCODE "
                Else
                    sSqlBranch4 &= " JOIN ANALYTICGROUPS2 AS AN2 ON REM4.fANALYTIC2 = AN2.fCODE "
                End If

                sSqlBranch4 &= " WHERE 1 = 1"

                ' ShowNullRows is read only here. When it is False, a row stays only if some
                ' comparison proves non-zero; zero remainders with no matching turnover (NULL) are
                ' dropped.
                If ShowNullRows = False Then
                    sSqlBranch4 &= " AND (REM4.fREM <> 0 OR REM4.fCURREM <> 0 OR TURN4.fSUMM <> 0 OR TURN4.fCURSUMM <> 0) "
                End If

                '**** Добавляем фильтр по коду типа баланса из диалога настроек
                Select Case SyntAccBalanceType
                    Case "1" 'счета баланса
                        sSqlBranch4 &= " AND fOFFBALANCE = 0 "
                    Case "2" 'счета внебаланса
                        sSqlBranch4 &= " AND fOFFBALANCE = 1 "
                End Select

                If Not String.IsNullOrWhiteSpace(ReportCurr) Then
                    sSqlBranch4 &= " AND (REM4.fCUR = @Cur OR REM4.fCUR = '') "
                End If
                If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                    Dim accRow As BusinessObjects.Directories.AccountsCacheRow
                    accRow = Me.myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim(), True)
                    If (Not accRow Is Nothing) Then
                        If accRow.Leaf = True Then
                            sSqlBranch4 &= " AND REM4.fACC = @Account "
                        Else
                            sSqlBranch4 &= " AND (REM4.fPATH LIKE @AccPath OR REM4.fACC = @Account) "
                        End If
                    End If

                End If

            End If

            '********************************************************************
            '*******   Соединяем отдельные части SQL-запроса в нужнм порядке
            '********************************************************************
            Dim sSqlAdd As String = ""
            ' The eight flag combinations each get one arm. The part order is always the enabled
            ' WITH parts (REM then TURN per level), then branch 1, then the enabled branches
            ' joined with UNION, which also removes duplicate rows.
            If ShowPartners = False AndAlso ShowAnalytic1 = False AndAlso ShowAnalytic2 = False Then
                sSqlAdd = sSqlCTE1 & sSqlTurn & sSqlBranch1
            ElseIf ShowPartners = True AndAlso ShowAnalytic1 = False AndAlso ShowAnalytic2 = False Then
                ' The ", " between parts continues the WITH list started by "WITH REM1 AS (",
                ' after the closing ") " of each TURN part.
                sSqlAdd = sSqlCTE1 & sSqlTurn & ", " & sSqlCTE2 & sSqlTurn2 & sSqlBranch1 & " UNION " & sSqlBranch2
            ElseIf ShowPartners = True AndAlso ShowAnalytic1 = True AndAlso ShowAnalytic2 = False Then
                sSqlAdd = sSqlCTE1 & sSqlTurn & ", " & sSqlCTE2 & sSqlTurn2 & ", " & sSqlCTE3 & sSqlTurn3 & sSqlBranch1 & " UNION " & sSqlBranch2 & " UNION " & sSqlBranch3
            ElseIf ShowPartners = True AndAlso ShowAnalytic1 = False AndAlso ShowAnalytic2 = True Then
                sSqlAdd = sSqlCTE1 & sSqlTurn & ", " & sSqlCTE2 & sSqlTurn2 & ", " & sSqlCTE4 & sSqlTurn4 & sSqlBranch1 & " UNION " & sSqlBranch2 & " UNION " & sSqlBranch4
            ElseIf ShowPartners = True AndAlso ShowAnalytic1 = True AndAlso ShowAnalytic2 = True Then
                sSqlAdd = sSqlCTE1 & sSqlTurn & ", " & sSqlCTE2 & sSqlTurn2 & ", " & sSqlCTE3 & sSqlTurn3 & ", " & sSqlCTE4 & sSqlTurn4 & sSqlBranch1 & " UNION " & sSqlBranch2 & " UNION " & sSqlBranch3 & " UNION " & sSqlBranch4
            ElseIf ShowPartners = False AndAlso ShowAnalytic1 = True AndAlso ShowAnalytic2 = False Then
                sSqlAdd = sSqlCTE1 & sSqlTurn & ", " & sSqlCTE3 & sSqlTurn3 & sSqlBranch1 & " UNION " & sSqlBranch3
            ElseIf ShowPartners = False AndAlso ShowAnalytic1 = False AndAlso ShowAnalytic2 = True Then
                sSqlAdd = sSqlCTE1 & sSqlTurn & ", " & sSqlCTE4 & sSqlTurn4 & sSqlBranch1 & " UNION " & sSqlBranch4
            ElseIf ShowPartners = False Then
                If ShowAnalytic1 = True Then
                    If ShowAnalytic2 = True Then
                        sSqlAdd = sSqlCTE1 & sSqlTurn & ", " & sSqlCTE3 & sSqlTurn3 & ", " & sSqlCTE4 & sSqlTurn4 & sSqlBranch1 & " UNION " & sSqlBranch3 & " UNION " & sSqlBranch4
                    End If
                End If
            End If

            ' fACC DESC is the final tie-breaker after path, currency and the detail codes.
            sSqlOrderBranch &= ", fACC desc  "
            .CommandText = sSqlAdd & sSqlOrderBranch
            ' SmallDateTime keeps minutes but not seconds, so RemDate is rounded when it is sent.
            .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = RemDate
        End With

        Return oCmdReport

    End Function



    Public Function NewGetRemRows(ByVal SyntheticAcc As String,
                                       ByVal SyntAccBalanceType As String,
                                       ByVal RemDate As System.DateTime,
                                       ByVal ReportCurr As String,
                                   ByVal ReportCurrType As String,
                                   ByVal ShowLastLevel As Boolean,
                                   ByVal ShowPartners As Boolean,
                                   ByVal ShowAnalytics1 As Boolean,
                                   ByVal ShowAnalytics2 As Boolean
                                       ) As SqlClient.SqlCommand

        ' The inner join with CHARTOFACC drops entries whose account is not in the chart, and
        ' every CHARTOFACC column selected also appears in the GROUP BY.
        Dim oCmdReport As New SqlClient.SqlCommand() With {
            .Connection = Me.myBOS.Connection(),
            .CommandTimeout = Me.myBOS.ReportQueryTimeout,
            .CommandText =
                "SELECT E.fACC, E.fPARTID, E.fANALYTIC1 AS ANALYTIC1CODE, E.fANALYTIC2 as ANALYTIC2CODE , E.fCUR, " &
                "C.fCAPTION, C.fPATH, C.fPARENT " &
                ", ISNULL(SUM(E.fSUMM * (CASE E.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fREM " &
                ", ISNULL(SUM(E.fCURSUMM * (CASE E.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fCURREM " &
                "FROM ENTRIES AS E join CHARTOFACC AS C ON E.fACC = C.fACC " &
                "WHERE fDATE <= @DateEnd " &
                "GROUP BY E.fACC, C.fCAPTION, C.fPATH, C.fPARENT, E.fPARTID, E.fANALYTIC1, E.fANALYTIC2, E.fCUR  "
        }
        ' @DateEnd is the only parameter, and the command is returned unexecuted.
        oCmdReport.Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = RemDate

        Return oCmdReport

    End Function

End Class
