' Builds SQL Server commands, without running them, that read chart-of-accounts rows and their
' stored remainders for remainder reports. Each method starts from CHARTOFACC and may sum ACCREST
' per account and per enabled dimension: currency, partner and two analytic groups. It can also
' narrow the rows to one account, or to the subtree below it, found through the account cache. The
' two New...Rem methods add a second query over ENTRIES that sums signed amounts posted after the
' report date, so each row carries both the stored remainder and the later movement. Every command
' is bound to myBOS.Connection with the report timeout and returned for the caller to execute.
Imports QuataVik.Accountant.BusinessObjects.FavoriteReportCommons
Imports QuataVik.Accountant.BusinessObjects.Directories

Partial Public Class CommonServices
  Inherits QuataVik.Core.CommonServicesBase

#Region "Reports"

#Region "REM"

  ''' <summary>
  ''' Yields one row per account and per combination of enabled dimensions, with captions for
  ''' partners and analytic groups. The aggregation sits in the CTE named REM so the outer SELECT
  ''' can add caption joins without repeating them in GROUP BY. Three strings grow in parallel: the
  ''' CTE column list, its GROUP BY and the final ORDER BY. A column added to one must also go into
  ''' the matching place in the others, or SQL Server rejects the query.
  ''' </summary>
  Public Function GetCOARowsForRemsFlat(ByVal SyntheticAcc As String, ByVal SyntAccBalanceType As String, ByVal ReportCurr As String, ByVal ReportCurrType As String, ByVal ShowLastLevel As Boolean, ByVal ShowPartners As Boolean, ByVal ShowAnalytics1 As Boolean, ByVal ShowAnalytics2 As Boolean) As SqlClient.SqlCommand
    Dim OrderBy1 As String = ""
    Dim OrderFlatSQLGroupStr As String = ""
    Dim FlatSQLJoinStr As String = ""
    Dim fFullFlatSQL As New SqlClient.SqlCommand

    With fFullFlatSQL
      .Connection = myBOS.Connection
      .CommandTimeout = myBOS.ReportQueryTimeout
      .CommandText = " With REM AS ( " & _
                     "      SELECT S.fACC, S.fCAPTION, S.fTYPE, S.fLEAF, S.fIDENT, S.fANALYTIC1, S.fANALYTIC2 " & _
                     "        , S.fOFFBALANCE, S.fCURRENCIES, S.fPATH, S.fPARENT "
      OrderFlatSQLGroupStr = " GROUP BY S.fACC, S.fCAPTION, S.fTYPE, S.fLEAF, S.fIDENT, S.fANALYTIC1, S.fANALYTIC2 " & _
                             " , S.fOFFBALANCE, S.fCURRENCIES, S.fPATH, S.fPARENT "

      ' ORDER BY uses bare column names because it applies to the outer SELECT over REM, where the
      ' S and R aliases no longer exist.
      OrderBy1 = " ORDER BY fPATH DESC "

#Region "Partner, Currency"
      ' The currency column is included when a specific currency is requested or when the currency
      ' type is anything other than "1". The same test recurs throughout the file so that the
      ' currency column, its grouping and its join always appear together.
      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        .CommandText &= ", R.fCUR "
        OrderBy1 = OrderBy1 & " , fCUR "
        OrderFlatSQLGroupStr = OrderFlatSQLGroupStr & " , R.fCUR "
      End If
      If ShowPartners Then
        .CommandText &= ", R.fPARTID "
        OrderBy1 = OrderBy1 & " , fPARTID DESC "
        OrderFlatSQLGroupStr = OrderFlatSQLGroupStr & " , R.fPARTID "
      End If
      If ShowAnalytics1 Then
        ' The R analytic columns are aliased because the CTE already exposes S.fANALYTIC1 and
        ' S.fANALYTIC2, and a CTE cannot expose two columns with the same name.
        .CommandText &= ", R.fANALYTIC1 AS ANALYTIC1CODE "
        OrderBy1 = OrderBy1 & " , ANALYTIC1CODE DESC "
        OrderFlatSQLGroupStr = OrderFlatSQLGroupStr & " ,  R.fANALYTIC1 "
      End If
      If ShowAnalytics2 Then
        .CommandText &= ", R.fANALYTIC2 AS ANALYTIC2CODE "
        OrderBy1 = OrderBy1 & " , ANALYTIC2CODE DESC "
        OrderFlatSQLGroupStr = OrderFlatSQLGroupStr & " ,  R.fANALYTIC2 "
      End If
#End Region

      ' The LEFT OUTER JOIN keeps chart accounts that have no ACCREST rows. For those accounts the
      ' sums and the R dimension columns come back NULL.
      .CommandText &= "      , SUM(R.fREM) AS fREM, SUM(R.fCURREM) AS fCURREM" & _
                      "        FROM CHARTOFACC AS S " & _
                      "       LEFT OUTER JOIN ACCREST AS R " & _
                      "             ON S.fACC = R.fACC "

      ' With an account code, the cache lookup decides between an exact match and a subtree. A
      ' code the cache does not know, or a leaf account, restricts the result to that single
      ' account and requires a non-empty currency list.
      If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
        Dim rootAccount = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim, True)
        If rootAccount Is Nothing OrElse rootAccount.Leaf Then
          .CommandText &= " WHERE S.fACC = @Account AND fCURRENCIES <> '' "
          .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
        Else
          ' For a group account the subtree is found by path prefix. ShowLastLevel keeps only leaf
          ' descendants that have currencies. Otherwise the group itself (through @Account) and
          ' all its descendants are kept, provided leaves carry currencies and non-leaf rows have
          ' an empty list.
          If ShowLastLevel Then
            .CommandText = .CommandText & " WHERE S.fPATH LIKE @AccPath " & _
              "AND S.fCURRENCIES <> '' AND S.fLEAF = 1 "
          Else
            .CommandText = .CommandText & " WHERE (S.fPATH LIKE @AccPath OR S.fACC = @Account) " & _
              "   AND ((S.fCURRENCIES <> '' AND S.fLEAF = 1) " & _
              "    OR  (S.fCURRENCIES  = '' AND S.fLEAF = 0)) "
            .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
          End If
          ' The trailing "!%" matches only paths that continue after a "!" following the root's
          ' path. For example, a root path " 10!20 " trims to "10!20" and gives "10!20!%", which
          ' matches "10!20!30" but neither "10!20" nor "10!200". That is why the root needs the
          ' separate @Account condition.
          .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = rootAccount.Path.Trim & "!%"
        End If
      Else
        ' Without an account code, the same leaf/non-leaf currency rule is applied to the whole
        ' chart.
        If ShowLastLevel Then
          .CommandText = .CommandText & " WHERE S.fCURRENCIES <> '' AND S.fLEAF = 1 "
        Else
          .CommandText = .CommandText & " WHERE ((S.fCURRENCIES <> '' AND S.fLEAF = 1) " & _
            "    OR  (S.fCURRENCIES  = '' AND S.fLEAF = 0)) "
        End If
      End If

      ' Every branch above has already emitted a WHERE, so these filters can begin with AND. "1"
      ' keeps only fOFFBALANCE = 0, "2" keeps only fOFFBALANCE = 1, and any other value applies no
      ' balance filter.
      Select Case SyntAccBalanceType
        Case "1"
          .CommandText = .CommandText & " AND S.fOFFBALANCE = 0 "
        Case "2"
          .CommandText = .CommandText & " AND S.fOFFBALANCE = 1 "
      End Select

      ' The GROUP BY must come after the WHERE and closes the CTE. The outer SELECT then returns
      ' every REM column, followed by any caption columns.
      .CommandText = .CommandText &
                     OrderFlatSQLGroupStr &
                     " )  SELECT REM.* "

      FlatSQLJoinStr = " FROM REM "

      ' Caption joins are LEFT OUTER and wrapped in IsNull, so a missing partner or analytic code
      ' gives an empty caption instead of dropping the row.
      If ShowPartners Then
        .CommandText = .CommandText & ", IsNull(P.fPARTCODE, '') AS fPARTCODE, IsNull(P.fCAPTION, '') AS fPARTCAPTION "
        FlatSQLJoinStr = FlatSQLJoinStr & " LEFT OUTER JOIN PARTNERS AS P " & _
          "      ON REM.fPARTID = P.fPARTID "
      End If

      If ShowAnalytics1 Then
        .CommandText = .CommandText & ", IsNull(A1.fCAPTION, '') AS fANALYTIC1CAPTION "
        FlatSQLJoinStr = FlatSQLJoinStr & " LEFT OUTER JOIN ANALYTICGROUPS1 AS A1 " & _
          "      ON REM.ANALYTIC1CODE = A1.fCODE "
      End If

      If ShowAnalytics2 Then
        .CommandText = .CommandText & ", IsNull(A2.fCAPTION, '') AS fANALYTIC2CAPTION "
        FlatSQLJoinStr = FlatSQLJoinStr & " LEFT OUTER JOIN ANALYTICGROUPS2 AS A2 " & _
          "      ON REM.ANALYTIC2CODE = A2.fCODE "
      End If

      ' FROM, the joins and ORDER BY are appended only after all optional caption columns are in
      ' the select list, which must precede FROM.
      .CommandText = .CommandText &
                     FlatSQLJoinStr & _
                     OrderBy1

    End With

    Return fFullFlatSQL
  End Function

  ''' <summary>
  ''' Applies the same grouping and filtering as GetCOARowsForRemsFlat, but in a single SELECT
  ''' without a CTE or caption joins, so partner and analytic values come back as raw codes only.
  ''' The filtering blocks of the two methods mirror each other; keep them in step when changing
  ''' either.
  ''' </summary>
  Public Function GetCOARowsForRems(ByVal SyntheticAcc As String, ByVal SyntAccBalanceType As String, ByVal ReportCurr As String, ByVal ReportCurrType As String, ByVal ShowLastLevel As Boolean, ByVal ShowPartners As Boolean, ByVal ShowAnalytics1 As Boolean, ByVal ShowAnalytics2 As Boolean) As SqlClient.SqlCommand
    Dim OrderBy1 As String = ""
    Dim FullFlatSQL As New SqlClient.SqlCommand
    Dim ColumnsFlatSQLBaseStr As String = ""
    Dim OrderFlatSQLGroupStr As String = ""
    ColumnsFlatSQLBaseStr = " SELECT " & _
                            "  S.fACC, S.fCAPTION, S.fTYPE, S.fLEAF, S.fIDENT, S.fANALYTIC1, S.fANALYTIC2 " & _
                            " , S.fOFFBALANCE, S.fCURRENCIES, S.fPATH, S.fPARENT "

    OrderFlatSQLGroupStr = " GROUP BY S.fACC, S.fCAPTION, S.fTYPE, S.fLEAF, S.fIDENT, S.fANALYTIC1, S.fANALYTIC2 " & _
                           " , S.fOFFBALANCE, S.fCURRENCIES, S.fPATH, S.fPARENT "


    With FullFlatSQL
      .Connection = myBOS.Connection
      .CommandTimeout = myBOS.ReportQueryTimeout
      .CommandText = ColumnsFlatSQLBaseStr

      ' Here ORDER BY can use table-qualified columns because it sits in the same SELECT as the
      ' GROUP BY that lists them.
      OrderBy1 = " ORDER BY S.fPATH DESC "

#Region "Partner, Currency"
      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        .CommandText &= ", R.fCUR "
        OrderBy1 = OrderBy1 & " , R.fCUR "
        OrderFlatSQLGroupStr = OrderFlatSQLGroupStr & " , R.fCUR "
      End If
      If ShowPartners Then
        .CommandText &= ", R.fPARTID "
        OrderBy1 = OrderBy1 & " , R.fPARTID DESC "
        OrderFlatSQLGroupStr = OrderFlatSQLGroupStr & " , R.fPARTID "
      End If
      If ShowAnalytics1 Then
        .CommandText &= ", R.fANALYTIC1 AS ANALYTIC1CODE "
        OrderBy1 = OrderBy1 & " , R.fANALYTIC1 DESC "
        OrderFlatSQLGroupStr = OrderFlatSQLGroupStr & " ,  R.fANALYTIC1 "
      End If
      If ShowAnalytics2 Then
        .CommandText &= ", R.fANALYTIC2 AS ANALYTIC2CODE "
        OrderBy1 = OrderBy1 & " , R.fANALYTIC2 DESC "
        OrderFlatSQLGroupStr = OrderFlatSQLGroupStr & " ,  R.fANALYTIC2 "
      End If
#End Region

      .CommandText = .CommandText & ", SUM(R.fREM) AS fREM, SUM(R.fCURREM) AS fCURREM" & _
                      "  FROM CHARTOFACC AS S LEFT JOIN ACCREST AS R " & _
                      "ON S.fACC = R.fACC "

      If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
        Dim rootAccount = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim, True)
        ' An unknown code or a leaf account filters to that exact account, as in the flat variant.
        If rootAccount Is Nothing OrElse rootAccount.Leaf Then
          .CommandText &= " WHERE S.fACC = @Account AND fCURRENCIES <> '' "
          .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
        Else
          If ShowLastLevel Then
            .CommandText = .CommandText & " WHERE S.fPATH LIKE @AccPath " & _
              "AND S.fCURRENCIES <> '' AND S.fLEAF = 1 "
          Else
            .CommandText = .CommandText & " WHERE (S.fPATH LIKE @AccPath OR S.fACC = @Account) " & _
              "   AND ((S.fCURRENCIES <> '' AND S.fLEAF = 1) " & _
              "    OR  (S.fCURRENCIES  = '' AND S.fLEAF = 0)) "
            .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
          End If
          .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = rootAccount.Path.Trim & "!%"
        End If
      Else
        If ShowLastLevel Then
          .CommandText = .CommandText & " WHERE S.fCURRENCIES <> '' AND S.fLEAF = 1 "
        Else
          .CommandText = .CommandText & " WHERE ((S.fCURRENCIES <> '' AND S.fLEAF = 1) " & _
            "    OR  (S.fCURRENCIES  = '' AND S.fLEAF = 0)) "
        End If
      End If

      Select Case SyntAccBalanceType
        Case "1"
          .CommandText = .CommandText & " AND S.fOFFBALANCE = 0 "
        Case "2"
          .CommandText = .CommandText & " AND S.fOFFBALANCE = 1 "
      End Select

      ' SQL Server requires GROUP BY before ORDER BY and after WHERE, so these two appends must
      ' stay last.
      .CommandText &= OrderFlatSQLGroupStr
      .CommandText &= OrderBy1
    End With

    Return FullFlatSQL
  End Function

  ''' <summary>
  ''' Returns plain chart rows with no remainders. "WHERE 1 = 1" lets each optional filter begin
  ''' with AND. An account code matches only that exact account, with no cache lookup and no subtree
  ''' expansion.
  ''' </summary>
  Public Function NewGetCOARowsForRems(ByVal SyntheticAcc As String, ByVal SyntAccBalanceType As String) As SqlClient.SqlCommand
    Dim FullFlatSQL As New SqlClient.SqlCommand

    With FullFlatSQL
      .Connection = myBOS.Connection
      .CommandTimeout = myBOS.ReportQueryTimeout
      .CommandText = " SELECT fACC, fCAPTION, fLEAF, fTYPE, fIDENT, fANALYTIC1, fANALYTIC2, fOFFBALANCE " & _
                     " FROM CHARTOFACC  " & _
                     " WHERE 1 = 1 "

      If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
        .CommandText &= " AND fACC = @Account "
        .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
      End If
      Select Case SyntAccBalanceType
        Case "1"
          .CommandText = .CommandText & " AND fOFFBALANCE = 0 "
        Case "2"
          .CommandText = .CommandText & " AND fOFFBALANCE = 1 "
      End Select

    End With

    Return FullFlatSQL
  End Function

  Public Function NewGetOnlyAccRemRows(ByVal SyntheticAcc As String, ByVal SyntAccBalanceType As String, ByVal RemDate As Date,
    ByVal ReportCurr As String, ByVal ReportCurrType As String, ByVal ShowLastLevel As Boolean, _
                                        ByVal ShowNullRows As Boolean) As SqlClient.SqlCommand
    Dim FlatSQLSelectStr As String = ""
    Dim FlatSQL1Str As String = ""
    Dim FlatSQL2Str As String = ""
    Dim FlatSQLWhereStr As String = ""
    Dim OrderBy1 As String = ""
    Dim FullFlatSQL As New SqlClient.SqlCommand
    Dim CurOutsideSQL As String = ""
    Dim WithSQL As String = ""
    Dim TurnGroupSQL As String = ""
    Dim TurnSumSQL As String = ""
    With FullFlatSQL
      .Connection = myBOS.Connection
      .CommandTimeout = myBOS.ReportQueryTimeout

      FlatSQLSelectStr = "SELECT INITREM.fACC "

      ' Leaf-only listings sort by account code. Hierarchical listings sort by path descending and
      ' also carry fPARENT.
      If Not ShowLastLevel Then
        OrderBy1 = "ORDER BY INITREM.fPATH DESC "
      Else
        OrderBy1 = "ORDER BY INITREM.fACC "
      End If

      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fCUR "
        OrderBy1 = OrderBy1 & ", INITREM.fCUR "
      End If

      FlatSQL1Str = "SELECT C.fACC "
      FlatSQL2Str = "SELECT E.fACC "

      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        ' ISNULL turns the currency of accounts without ACCREST rows into '', so those rows still
        ' pass the '' branch of the currency filter below. Grouping uses R.fCUR itself, which
        ' places all such NULLs in one group.
        FlatSQL1Str = FlatSQL1Str & ", ISNULL(R.fCUR, '') AS fCUR  "
        FlatSQL2Str = FlatSQL2Str & ", E.fCUR "
      End If

      TurnGroupSQL = "GROUP BY C.fACC "
      TurnSumSQL = "GROUP BY E.fACC "


      FlatSQL1Str = FlatSQL1Str & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1 AS BYAN1, C.fANALYTIC2 AS BYAN2, C.fPATH "
      TurnGroupSQL = TurnGroupSQL & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1, C.fANALYTIC2, C.fPATH "

      If Not ShowLastLevel Then
        FlatSQL1Str = FlatSQL1Str & ", C.fPARENT "
        TurnGroupSQL = TurnGroupSQL & ", C.fPARENT "
      End If


      ' ISNULL on the sums gives 0, not NULL, for accounts that have no ACCREST rows.
      WithSQL = "WITH INITREM AS ( " & FlatSQL1Str & ", isnull(SUM(R.fREM),0) AS fREM, isnull(SUM(R.fCURREM),0) AS fCURREM  "
      ' In last-level mode the inner JOIN drops accounts that have no ACCREST rows. Otherwise the
      ' LEFT JOIN keeps every chart account, groups included, so the hierarchy stays complete.
      If ShowLastLevel Then
        WithSQL &= "FROM CHARTOFACC AS C JOIN ACCREST AS R ON C.fACC = R.fACC  "
      Else
        WithSQL &= "FROM CHARTOFACC AS C LEFT JOIN ACCREST AS R ON C.fACC = R.fACC  "
      End If
      WithSQL &= TurnGroupSQL
      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        WithSQL = WithSQL & " , R.fCUR "
      End If
      WithSQL &= "), "

      ' Each entry amount is signed by fDBCR: 0 counts as negative and any other value as
      ' positive. For example, later entries of 100 with fDBCR = 1 and 30 with fDBCR = 0 give
      ' fSUMM = 100 - 30 = 70.
      TurnSumSQL = " TURN AS ( " & FlatSQL2Str & ", ISNULL(SUM(E.fSUMM * (CASE E.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fSUMM , ISNULL(SUM(E.fCURSUMM * (CASE E.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fCURSUMM " & _
                   " FROM ENTRIES AS E " & _
                   " WHERE E.fDATE > @DateEnd " & _
                   TurnSumSQL

      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        TurnSumSQL = TurnSumSQL & " , E.fCUR "
      End If

      TurnSumSQL = TurnSumSQL & ") "

      FlatSQLSelectStr = FlatSQLSelectStr & _
        ", INITREM.fCAPTION, INITREM.fTYPE, INITREM.fLEAF, INITREM.fIDENT" & _
        ", INITREM.fOFFBALANCE , INITREM.fPATH, INITREM.BYAN1, INITREM.BYAN2 "

      If Not ShowLastLevel Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fPARENT "
      End If

      FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fREM AS fINITREM, INITREM.fCURREM AS fINITCURREM" & _
                         " , TURN.fSUMM As fREM, TURN.fCURSUMM AS fCURREM"

      ' The LEFT OUTER JOIN keeps accounts with no later entries, but their TURN columns come back
      ' NULL, not 0. When currency is enabled, the join also requires equal currencies, so
      ' movement in one currency attaches only to the remainder row of that currency.
      CurOutsideSQL = " FROM INITREM " & _
        " LEFT OUTER JOIN TURN " & _
        " ON INITREM.fACC = TURN.fACC "
      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        CurOutsideSQL = CurOutsideSQL & " AND INITREM.fCUR = TURN.fCUR "
      End If

      FlatSQLWhereStr = "WHERE 1 = 1 "

      Select Case SyntAccBalanceType
        Case "1"
          FlatSQLWhereStr = FlatSQLWhereStr & " AND INITREM.fOFFBALANCE = 0 "
        Case "2"
          FlatSQLWhereStr = FlatSQLWhereStr & " AND INITREM.fOFFBALANCE = 1 "
      End Select


      ' Unlike GetCOARowsForRems, a code the cache does not know adds no account filter here, so
      ' the whole chart is returned. A leaf root matches exactly. A group root matches its
      ' descendants by path, and matches itself only outside last-level mode.
      If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
        Dim rootAccount = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim, True)
        If rootAccount IsNot Nothing Then
          If rootAccount.Leaf Then
            FlatSQLWhereStr &= " AND INITREM.fACC = @Account "
            .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
          Else
            If ShowLastLevel Then
              FlatSQLWhereStr = FlatSQLWhereStr & " AND (INITREM.fPATH LIKE @AccPath " & _
                "AND INITREM.fLEAF = 1) "
            Else
              FlatSQLWhereStr = FlatSQLWhereStr & " AND (INITREM.fPATH LIKE @AccPath OR INITREM.fACC = @Account) "
              .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
            End If
            .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = rootAccount.Path.Trim & "!%"
          End If
        End If
      End If

      ' A non-blank ReportCurr always satisfies the currency test above, so INITREM.fCUR exists
      ' whenever this filter is added. Rows whose currency is '' are kept alongside the requested
      ' currency.
      If Not String.IsNullOrWhiteSpace(ReportCurr) Then
        FlatSQLWhereStr = FlatSQLWhereStr & " AND (INITREM.fCUR = @Cur or INITREM.fCUR = '') "
        .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = ReportCurr
      End If

      ' Zero rows are removed only in last-level mode. A NULL TURN value makes its comparison
      ' unknown. So a row with zero remainders and no later entries is excluded, while any single
      ' non-zero value keeps it.
      If Not ShowNullRows Then
        If ShowLastLevel Then
          FlatSQLWhereStr = FlatSQLWhereStr & " AND (INITREM.fREM <> 0 OR INITREM.fCURREM <> 0 OR TURN.fSUMM <> 0 OR TURN.fCURSUMM <> 0) "
        End If
      End If

      ' The parts must join in this order: CTEs, select list, FROM with joins, WHERE, ORDER BY.
      ' The "), " already appended to WithSQL separates the two CTEs.
      .CommandText = WithSQL & _
        TurnSumSQL & _
        FlatSQLSelectStr & _
        CurOutsideSQL & _
        FlatSQLWhereStr & _
        OrderBy1

      ' @DateEnd is added last but is used inside the TURN CTE. Entries whose fDATE equals it are
      ' excluded because the comparison is strict.
      .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = RemDate
    End With

    Return FullFlatSQL
  End Function

  ''' <summary>
  ''' Extends NewGetOnlyAccRemRows with optional partner and analytic dimensions. Each enabled
  ''' dimension is added in step to several places: the INITREM select and grouping, the TURN select
  ''' and grouping, the join between the two, the ORDER BY, and a caption join. Dimensions sort
  ''' ascending in last-level mode and descending otherwise.
  ''' </summary>
  Public Function NewGetAccRemRowsByPartAndAnalytics(ByVal SyntheticAcc As String, ByVal SyntAccBalanceType As String, ByVal RemDate As Date,
    ByVal ReportCurr As String, ByVal ReportCurrType As String, ByVal ShowLastLevel As Boolean,
                                                     ByVal ShowPartners As Boolean, _
                                                     ByVal ShowAnalytic1 As Boolean, _
                                                     ByVal ShowAnalytic2 As Boolean, _
                                                     ByVal ShowNullRows As Boolean) As SqlClient.SqlCommand
    Dim FlatSQLSelectStr As String = ""
    Dim FlatSQL1Str As String = ""
    Dim FlatSQL2Str As String = ""
    Dim FlatSQLWhereStr As String = ""
    Dim OrderBy1 As String = ""
    Dim FullFlatSQL As New SqlClient.SqlCommand
    Dim CurOutsideSQL As String = ""
    Dim WithSQL As String = ""
    Dim TurnGroupSQL As String = ""
    Dim TurnSumSQL As String = ""
    With FullFlatSQL
      .Connection = myBOS.Connection
      .CommandTimeout = myBOS.ReportQueryTimeout

      FlatSQLSelectStr = "SELECT INITREM.fACC "

      If ShowLastLevel Then
        OrderBy1 = "ORDER BY INITREM.fACC "
      Else
        OrderBy1 = "ORDER BY INITREM.fPATH DESC "
      End If

      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fCUR "
        OrderBy1 = OrderBy1 & ", INITREM.fCUR "
      End If

      FlatSQL1Str = "SELECT C.fACC "
      FlatSQL2Str = "SELECT E.fACC "

      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        FlatSQL1Str = FlatSQL1Str & ", ISNULL(R.fCUR, '') AS fCUR  "
        FlatSQL2Str = FlatSQL2Str & ", E.fCUR "
      End If

      TurnGroupSQL = "GROUP BY C.fACC "
      TurnSumSQL = "GROUP BY E.fACC "
      ' The four strings grown here must stay aligned. A column selected in a CTE but missing from
      ' its GROUP BY, or present in one CTE but not the other, makes the query fail.
      If ShowPartners Then
        FlatSQL1Str = FlatSQL1Str & ", R.fPARTID "
        TurnGroupSQL = TurnGroupSQL & ", R.fPARTID"
        FlatSQL2Str = FlatSQL2Str & ", E.fPARTID "
        TurnSumSQL = TurnSumSQL & ", E.fPARTID"
        If ShowLastLevel Then
          OrderBy1 = OrderBy1 & ", INITREM.fPARTID "
        Else
          OrderBy1 = OrderBy1 & ", INITREM.fPARTID DESC"
        End If
      End If

      If ShowAnalytic1 Then
        FlatSQL1Str = FlatSQL1Str & ", R.fANALYTIC1  "
        TurnGroupSQL = TurnGroupSQL & ", R.fANALYTIC1 "
        FlatSQL2Str = FlatSQL2Str & ", E.fANALYTIC1 "
        TurnSumSQL = TurnSumSQL & ", E.fANALYTIC1"
        If ShowLastLevel Then
          OrderBy1 = OrderBy1 & ", INITREM.fANALYTIC1 "
        Else
          OrderBy1 = OrderBy1 & ", INITREM.fANALYTIC1 DESC"
        End If
      End If

      If ShowAnalytic2 Then
        FlatSQL1Str = FlatSQL1Str & ", R.fANALYTIC2  "
        TurnGroupSQL = TurnGroupSQL & ", R.fANALYTIC2"
        FlatSQL2Str = FlatSQL2Str & ", E.fANALYTIC2  "
        TurnSumSQL = TurnSumSQL & ", E.fANALYTIC2"
        If ShowLastLevel Then
          OrderBy1 = OrderBy1 & ", INITREM.fANALYTIC2 "
        Else
          OrderBy1 = OrderBy1 & ", INITREM.fANALYTIC2 DESC"
        End If
      End If
      ' The chart's own analytic fields are renamed BYAN1/BYAN2 because R.fANALYTIC1/2 may already
      ' be selected under the plain names, and CTE column names must be unique.
      FlatSQL1Str = FlatSQL1Str & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1 AS BYAN1 , C.fANALYTIC2 AS BYAN2, C.fPATH "
      TurnGroupSQL = TurnGroupSQL & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fOFFBALANCE, C.fANALYTIC1, C.fANALYTIC2, C.fPATH"

      If Not ShowLastLevel Then
        FlatSQL1Str = FlatSQL1Str & ", C.fPARENT "
        TurnGroupSQL = TurnGroupSQL & ", C.fPARENT "
      End If

      ' These sums are not wrapped in ISNULL. So outside last-level mode, accounts without ACCREST
      ' rows return NULL for fINITREM and fINITCURREM.
      WithSQL = "WITH INITREM AS (" & FlatSQL1Str & ", SUM(R.fREM) AS fREM, SUM(R.fCURREM) AS fCURREM  "
      If ShowLastLevel Then
        WithSQL &= "FROM CHARTOFACC AS C JOIN ACCREST AS R ON C.fACC = R.fACC  "
      Else
        WithSQL &= "FROM CHARTOFACC AS C LEFT JOIN ACCREST AS R ON C.fACC = R.fACC  "
      End If
      WithSQL &= TurnGroupSQL
      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        WithSQL = WithSQL & " , R.fCUR "
      End If
      WithSQL &= "), "

      TurnSumSQL = " TURN AS ( " & FlatSQL2Str & ", ISNULL(SUM(E.fSUMM * (CASE E.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fSUMM , ISNULL(SUM(E.fCURSUMM * (CASE E.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fCURSUMM " & _
                    " FROM ENTRIES AS E " & _
                    " WHERE E.fDATE > @DateEnd " & _
                    TurnSumSQL

      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        TurnSumSQL = TurnSumSQL & " , E.fCUR "
      End If

      TurnSumSQL = TurnSumSQL & ") "

      FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fCAPTION, INITREM.fTYPE, INITREM.fLEAF, INITREM.fIDENT" & _
      ", INITREM.fOFFBALANCE , INITREM.BYAN1, INITREM.BYAN2, INITREM.fPATH "


      If Not ShowLastLevel Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fPARENT "
      End If

      If ShowPartners Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fPARTID"
      End If

      If ShowAnalytic1 Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fANALYTIC1 "
      End If

      If ShowAnalytic2 Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fANALYTIC2 "
      End If

      FlatSQLSelectStr = FlatSQLSelectStr & ", INITREM.fREM AS fINITREM, INITREM.fCURREM AS fINITCURREM" & _
                         " , TURN.fSUMM As fREM, TURN.fCURSUMM AS fCURREM"

      If ShowPartners Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", IsNull(PART.fPARTCODE, '') AS fPARTCODE, IsNull(PART.fCAPTION, '') AS fPARTCAPTION "
      End If

      If ShowAnalytic1 Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", IsNull(AN1.fCAPTION, '') AS fANALYTIC1CAPTION "
      End If

      If ShowAnalytic2 Then
        FlatSQLSelectStr = FlatSQLSelectStr & ", IsNull(AN2.fCAPTION, '') AS fANALYTIC2CAPTION "
      End If

      CurOutsideSQL = " FROM INITREM " & _
        " LEFT OUTER JOIN TURN " & _
        " ON INITREM.fACC = TURN.fACC "
      ' These equality conditions match TURN rows to the same partner and analytic values. A NULL
      ' value on either side matches nothing, which leaves that row's TURN columns NULL.
      If ShowPartners Then
        CurOutsideSQL = CurOutsideSQL & " AND INITREM.fPARTID = TURN.fPARTID "
      End If

      If ShowAnalytic1 Then
        CurOutsideSQL = CurOutsideSQL & " AND INITREM.fANALYTIC1 = TURN.fANALYTIC1 "
      End If

      If ShowAnalytic2 Then
        CurOutsideSQL = CurOutsideSQL & " AND INITREM.fANALYTIC2 = TURN.fANALYTIC2 "
      End If

      If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then
        CurOutsideSQL = CurOutsideSQL & " AND INITREM.fCUR = TURN.fCUR "
      End If

      ' Caption joins are LEFT JOINs paired with IsNull in the select list, so unknown codes give
      ' empty captions and keep the row.
      If ShowPartners Then
        CurOutsideSQL = CurOutsideSQL & " LEFT JOIN PARTNERS AS PART ON INITREM.fPARTID = PART.fPARTID "
      End If

      If ShowAnalytic1 Then
        CurOutsideSQL = CurOutsideSQL & " LEFT JOIN ANALYTICGROUPS1 AS AN1 ON INITREM.fANALYTIC1 = AN1.fCODE "
      End If

      If ShowAnalytic2 Then
        CurOutsideSQL = CurOutsideSQL & " LEFT JOIN ANALYTICGROUPS2 AS AN2 ON INITREM.fANALYTIC2 = AN2.fCODE "
      End If

      ' This string has no trailing space, so each filter appended after it must begin with one.
      FlatSQLWhereStr = "WHERE 1 = 1"

      Select Case SyntAccBalanceType
        Case "1"
          FlatSQLWhereStr = FlatSQLWhereStr & " AND INITREM.fOFFBALANCE = 0 "
        Case "2"
          FlatSQLWhereStr = FlatSQLWhereStr & " AND INITREM.fOFFBALANCE = 1 "
      End Select

      ' The account, currency and zero-row filters follow the same rules as in
      ' NewGetOnlyAccRemRows, including adding no account filter for a code the cache does not
      ' know.
      If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
        Dim rootAccount = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAcc.Trim, True)
        If rootAccount IsNot Nothing Then
          If rootAccount.Leaf Then
            FlatSQLWhereStr &= " AND INITREM.fACC = @Account "
            .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
          Else
            If ShowLastLevel Then
              FlatSQLWhereStr = FlatSQLWhereStr & " AND (INITREM.fPATH LIKE @AccPath " & _
                "AND INITREM.fLEAF = 1) "
            Else
              FlatSQLWhereStr = FlatSQLWhereStr & " AND (INITREM.fPATH LIKE @AccPath OR INITREM.fACC = @Account) "
              .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
            End If
            .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = rootAccount.Path.Trim & "!%"
          End If
        End If
      End If

      If Not String.IsNullOrWhiteSpace(ReportCurr) Then
        FlatSQLWhereStr = FlatSQLWhereStr & " AND (INITREM.fCUR = @Cur OR INITREM.fCUR = '') "
        .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = ReportCurr
      End If

      If Not ShowNullRows Then
        If ShowLastLevel Then
          FlatSQLWhereStr = FlatSQLWhereStr & " AND (INITREM.fREM <> 0 OR INITREM.fCURREM <> 0 OR TURN.fSUMM <> 0 OR TURN.fCURSUMM <> 0) "
        End If
      End If

      ' The assembly order matches NewGetOnlyAccRemRows. @DateEnd, added below, feeds the strict
      ' date comparison inside TURN.
      .CommandText = WithSQL & _
        TurnSumSQL & _
        FlatSQLSelectStr & _
        CurOutsideSQL & _
        FlatSQLWhereStr & _
        OrderBy1

      .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = RemDate
    End With

    Return FullFlatSQL
  End Function

#End Region


#End Region

End Class
