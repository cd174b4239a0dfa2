' Builds, but does not run, a parameterized SQL Server query for an account remainder and turnover
' report over a date range. Its first CTE (REM) sums stored remainders per chart account. TURN_REM
' holds the signed sum of entries dated after the period, and TURN_DB and TURN_CR hold debit and
' credit turnovers inside it. The final select joins all of these on the same key. Optional
' currency, partner and analytic dimensions are appended to every select list, group list, join
' condition and sort in step, so the four row sets always share one key.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.RegisterRecords
Imports QuataVik.Accountant.BusinessObjects.Reporting.CommonReports
Imports QuataVik.Accountant.BusinessObjects.My.Resources
Imports Quatavik.Core.GE
Imports System.IO
Imports System.Xml.Serialization
Imports QuataVik.Accountant.BusinessObjects.Reporting

Partial Public Class CommonServices
    Inherits CommonServicesBase

    Friend Function NewCreateRSForAccRemAndTurnOver(ByVal SyntheticAcc As String, _
                                                     ByVal SyntAccBalanceType As String, ByVal DateBegin As Date, _
                                                     ByVal DateEnd As Date, ByVal ReportCurr As String, _
                                                     ByVal ReportCurrType As String, _
                                                     ByVal ShowLastLevel As Boolean, _
                                                     ByVal ShowPartners As Boolean, _
                                                     ByVal ShowAnalytic1 As Boolean, _
                                                     ByVal ShowAnalytic2 As Boolean, _
                                                     ByVal ShowNullRows As Boolean) As SqlCommand
        Dim mMyJoins As String = ""
        ' The first string is REM's select list and the second its GROUP BY list. The fourth is
        ' the outer select, and the fifth, third and sixth are the join conditions to TURN_REM,
        ' TURN_DB and TURN_CR. mFieldsGroupAll1 is the shared select and group list for the three
        ' ENTRIES-based CTEs.
        Dim mTempStr1, mTempStr2, mTempStr3, mTempStr4, mTempStr5, mTempStr6 As String, mFieldsGroupAll1 As String
        Dim mMyOrder As String

        Dim mCom As New SqlCommand
        With mCom
            .Connection = myBOS.Connection
            .CommandTimeout = myBOS.ReportQueryTimeout
            mTempStr1 = "SELECT C.fACC "
            mFieldsGroupAll1 = "fACC "
            mTempStr2 = "C.fACC "
            mTempStr4 = "SELECT REM.fACC "
            mTempStr5 = "REM.fACC = TURN_REM.fACC "
            mTempStr3 = "REM.fACC = TURN_DB.fACC "
            mTempStr6 = "REM.fACC = TURN_CR.fACC "
            ' With the hierarchy shown, rows sort by path descending, and each later key appended
            ' below also gets DESC so the whole sort runs one way.
            If ShowLastLevel = False Then mMyOrder = "ORDER BY REM.fPATH DESC " _
            Else mMyOrder = "ORDER BY REM.fACC "
            ' Currency becomes a key when a report currency is given or the currency type is not
            ' "1"; with an empty currency and type "1", all currencies are summed into one row per
            ' account.
            If String.IsNullOrWhiteSpace(ReportCurr) = False OrElse ReportCurrType <> "1" Then
                mTempStr1 &= ", ISNULL(R.fCUR, '') AS fCUR "
                mTempStr2 &= ", R.fCUR "
                mFieldsGroupAll1 &= ", fCUR"
                mTempStr4 &= ", REM.fCUR "
                mMyOrder &= ", REM.fCUR "
                If ShowLastLevel = False Then mMyOrder &= "DESC "
                mTempStr5 &= " AND REM.fCUR = TURN_REM.fCUR "
                mTempStr3 &= " AND REM.fCUR = TURN_DB.fCUR "
                mTempStr6 &= " AND REM.fCUR = TURN_CR.fCUR "
            End If
            If ShowPartners = True Then
                mTempStr1 &= ", ISNULL(R.fPARTID, -1) AS fPARTID "
                mTempStr2 &= ", R.fPARTID "
                mFieldsGroupAll1 &= ", fPARTID "
                mTempStr4 &= ", REM.fPARTID, ISNULL(PART.fPARTCODE, '') AS fPARTCODE , ISNULL(PART.fCAPTION, '') AS fPARTCAPTION "
                mMyOrder &= ", REM.fPARTID "
                If ShowLastLevel = False Then mMyOrder &= "DESC "
                mTempStr5 &= " AND REM.fPARTID = TURN_REM.fPARTID "
                mTempStr3 &= " AND REM.fPARTID = TURN_DB.fPARTID "
                mTempStr6 &= " AND REM.fPARTID = TURN_CR.fPARTID "
                ' Partner captions are joined after the CTEs, and the outer join keeps rows whose
                ' partner has no match, showing an empty code and caption.
                mMyJoins &= "LEFT OUTER JOIN PARTNERS AS PART " & _
                            "     ON REM.fPARTID = PART.fPARTID "
            End If
            If ShowAnalytic1 = True Then
                mTempStr1 &= ", ISNULL(R.fANALYTIC1, '') AS fANALYTIC1 "
                mTempStr2 &= ", R.fANALYTIC1 "
                mFieldsGroupAll1 &= ", fANALYTIC1 "
                mTempStr4 &= ", REM.fANALYTIC1, ISNULL(AN1.fCAPTION, '') AS fANALYTIC1CAPTION "
                mMyOrder &= ", REM.fANALYTIC1 "
                If ShowLastLevel = False Then mMyOrder &= "DESC "
                mTempStr5 &= " AND REM.fANALYTIC1 = TURN_REM.fANALYTIC1 "
                mTempStr3 &= " AND REM.fANALYTIC1 = TURN_DB.fANALYTIC1 "
                mTempStr6 &= " AND REM.fANALYTIC1 = TURN_CR.fANALYTIC1 "
                mMyJoins &= "LEFT OUTER JOIN ANALYTICGROUPS1 AS AN1 " & _
                            "     ON REM.fANALYTIC1 = AN1.fCODE "
            End If
            If ShowAnalytic2 = True Then
                mTempStr1 &= ", ISNULL(R.fANALYTIC2, '') AS fANALYTIC2 "
                mTempStr2 &= ", R.fANALYTIC2 "
                mFieldsGroupAll1 &= ", fANALYTIC2 "
                mTempStr4 &= ", REM.fANALYTIC2, ISNULL(AN2.fCAPTION, '') AS fANALYTIC2CAPTION "
                mMyOrder &= ", REM.fANALYTIC2 "
                If ShowLastLevel = False Then mMyOrder &= "DESC "
                mTempStr5 &= " AND REM.fANALYTIC2 = TURN_REM.fANALYTIC2 "
                mTempStr3 &= " AND REM.fANALYTIC2 = TURN_DB.fANALYTIC2 "
                mTempStr6 &= " AND REM.fANALYTIC2 = TURN_CR.fANALYTIC2 "
                mMyJoins &= "LEFT OUTER JOIN ANALYTICGROUPS2 AS AN2 " & _
                            "     ON REM.fANALYTIC2 = AN2.fCODE "
            End If
            ' The chart's analytic flags are aliased fBYAN1 and fBYAN2 so they do not collide with
            ' the fANALYTIC1 and fANALYTIC2 grouping columns taken from ACCREST.
            mTempStr1 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fANALYTIC1 AS fBYAN1 , C.fANALYTIC2 AS fBYAN2, C.fOFFBALANCE, C.fPATH "
            mTempStr2 &= ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fANALYTIC1 , C.fANALYTIC2, C.fOFFBALANCE, C.fPATH "
            mTempStr4 &= ", REM.fCAPTION, REM.fTYPE, REM.fLEAF, REM.fIDENT , REM.fBYAN1, REM.fBYAN2, REM.fOFFBALANCE, REM.fPATH "
            ' fPARENT is selected and grouped only in hierarchy mode, where the caller receives
            ' parent links along with the rows.
            If ShowLastLevel = False Then
                mTempStr1 &= ", C.fPARENT "
                mTempStr4 &= ", REM.fPARENT "
                mTempStr2 &= ", C.fPARENT "
            End If
            mTempStr1 &= ", ISNULL(SUM(R.fREM),0) AS fREM, ISNULL(SUM(R.fCURREM),0) AS fCURREM "
            ' The reported fREM is the stored remainder with entries after @DateEnd taken back
            ' out. For example, a remainder of 1000 with a later debit of 200 (fDBCR 1, +200) and
            ' a later credit of 50 (fDBCR 0, −50) gives TURN_REM 150 and a reported 850.
            mTempStr4 &= ", (REM.fREM - ISNULL(TURN_REM.fSUMM, 0)) AS fREM , " & _
                         "(REM.fCURREM - ISNULL(TURN_REM.fCURSUMM, 0)) AS fCURREM , " & _
                         "ISNULL(TURN_DB.fSUMM, 0) As fTURNDBSUMM, " & _
                         "ISNULL(TURN_DB.fCURSUMM, 0) AS fTURNDBCURSUMM , " & _
                         "ISNULL(TURN_CR.fSUMM, 0) As fTURNCRSUMM, " & _
                         "ISNULL(TURN_CR.fCURSUMM, 0) AS fTURNCRCURSUMM "
            .CommandText = "WITH REM AS ( " & _
                            mTempStr1 & _
                           " FROM CHARTOFACC AS C "
            ' Last-level mode keeps only accounts that have ACCREST rows. Hierarchy mode keeps
            ' every chart account, and ISNULL turns a missing remainder into 0.
            If ShowLastLevel = True Then
                .CommandText &= "INNER JOIN ACCREST AS R "
            Else
                .CommandText &= "LEFT OUTER JOIN ACCREST AS R "
            End If
            ' Each ENTRIES CTE groups by the same column list as REM, so each join finds at most
            ' one row per key and no turnover is counted twice. BETWEEN includes both period ends.
            .CommandText &= "     ON C.fACC = R.fACC " & _
                            "GROUP BY " & _
                              mTempStr2 & _
                            " ), TURN_REM AS ( " & _
                            "     SELECT " & _
                                 mFieldsGroupAll1 & _
                            "      , SUM(CASE fDBCR WHEN 0 Then -fSUMM ELSE fSUMM END) AS fSUMM " & _
                            "     , SUM(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS fCURSUMM " & _
                            "     FROM ENTRIES " & _
                            "     WHERE fDATE > @DateEnd " & _
                            "     GROUP BY " & _
                                    mFieldsGroupAll1 & _
                            " ), TURN_DB AS ( " & _
                            "     SELECT " & _
                                 mFieldsGroupAll1 & _
                            "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " & _
                            "     FROM ENTRIES " & _
                            "     WHERE fDBCR = 1 AND fDATE BETWEEN @DateBegin AND @DateEnd " & _
                            "     GROUP BY " & _
                                    mFieldsGroupAll1 & _
                            " ), TURN_CR AS ( " & _
                            "     SELECT " & _
                                 mFieldsGroupAll1 & _
                            "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " & _
                            "     FROM ENTRIES " & _
                            "     WHERE fDBCR = 0 AND fDATE BETWEEN @DateBegin AND @DateEnd " & _
                            "     GROUP BY " & _
                                    mFieldsGroupAll1 & _
                            " ) " & _
                             mTempStr4 & _
                           " FROM REM LEFT OUTER JOIN TURN_REM " & _
                            "     ON (" & mTempStr5 & ")" & _
                           " LEFT OUTER JOIN TURN_DB " & _
                            "     ON (" & mTempStr3 & ")" & _
                           " LEFT OUTER JOIN TURN_CR " & _
                            "     ON (" & mTempStr6 & ") " & mMyJoins & _
                           " WHERE 1 = 1 "

            ' Only the values "1" and "2" filter on fOFFBALANCE; any other value returns both on-
            ' and off-balance accounts.
            Select Case SyntAccBalanceType
                'Հաշվեկշռային հաշիվներ
                Case "1"
                    .CommandText &= " AND REM.fOFFBALANCE = 0 "
                    'Արտահաշվեկշռային հաշիվներ
                Case "2"
                    .CommandText &= " AND REM.fOFFBALANCE = 1 "
            End Select

            ' The account is looked up in the cache by its trimmed code; if it is not found there,
            ' no account filter is added and every account qualifies.
            If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                Dim fAcc As AccountsCacheRow = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim(), True)
                If Not fAcc Is Nothing Then
                    ' A leaf account is matched exactly by code.
                    If fAcc.Leaf Then
                        .CommandText &= " AND REM.fACC = @Account "
                        .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                    Else
                        ' Last-level mode keeps only leaves under the account's path. Hierarchy
                        ' mode also keeps the parent account itself through @Account.
                        If ShowLastLevel = True Then
                            .CommandText &= " AND (REM.fPATH LIKE @AccPath AND REM.fLEAF = 1) "
                        Else
                            .CommandText &= " AND (REM.fPATH LIKE @AccPath OR REM.fACC = @Account) "
                            .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                        End If
                        ' The "!" separator before the wildcard limits matches to descendants. A
                        ' path "A!B" becomes "A!B!%", which matches "A!B!C" but not "A!BC" or
                        ' "A!B" itself.
                        .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = fAcc.Path.Trim() & "!%"
                    End If
                End If
            End If

            If String.IsNullOrWhiteSpace(ReportCurr) = False Then
                ' Rows with an empty currency are kept as well; these are accounts with no ACCREST
                ' row, whose currency ISNULL turned into ''.
                .CommandText &= " AND (REM.fCUR = @Cur or REM.fCUR = '') "
                .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = ReportCurr
            End If

            ' Zero rows are dropped only in last-level mode, with the same expressions as the
            ' selected amounts. In hierarchy mode every row stays, whatever ShowNullRows says.
            If ShowNullRows = False Then
                If ShowLastLevel = True Then
                    .CommandText &= " AND (REM.fREM - ISNULL(TURN_REM.fSUMM, 0) <> 0 OR " & _
                                    "      REM.fCURREM - ISNULL(TURN_REM.fCURSUMM, 0) <> 0 OR " & _
                                    "      ISNULL(TURN_DB.fSUMM, 0) <> 0 OR ISNULL(TURN_DB.fCURSUMM, 0) <> 0 OR " & _
                                    "      ISNULL(TURN_CR.fSUMM, 0) <> 0 OR ISNULL(TURN_CR.fCURSUMM, 0) <> 0) "
                End If
            End If

            ' The sort must follow the WHERE clause, so it is appended after every filter.
            .CommandText &= mMyOrder
            ' Both dates are bound as SmallDateTime, whose range is narrower than .NET Date, so
            ' dates outside it fail when the command is executed.
            .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
            .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
        End With
        Return mCom
    End Function
End Class
