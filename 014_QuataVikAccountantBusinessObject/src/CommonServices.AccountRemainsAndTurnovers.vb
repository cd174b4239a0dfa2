' Computes account balances and debit/credit turnovers from the database, each as a pair of
' amounts: one in the account's currency (the "Curr" outputs) and one held in the SUMM columns
' (the "NCC" outputs). Every method creates its own SqlCommand on the shared myBOS.Connection with
' the report timeout, so that connection must already be open before any call. Each method either
' builds SQL text with optional filters or calls a stored procedure, then sums the reader's rows
' into ByRef outputs. Currency filtering in the stored-procedure paths happens in .NET after
' reading: a blank currency code sums every currency together. GetTurnFullByAccount chains
' GetRemByAccount and GetTurnByAccount to derive an opening balance from the closing balance and
' the period's turnover.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core

Partial Public Class CommonServices
    Inherits CommonServicesBase

#Region " Fields "
#End Region

    ''' <summary>
    ''' Reads summed current and initial balances from ACCREST for one account, partner and
    ''' currency, optionally narrowed by one or both analytic codes. Only the first row is read, and
    ''' the WHERE clause fixes every GROUP BY column to a single value, so the query yields at most
    ''' one row. When no row exists, InitNCCRem and InitCurrRem come back as 0 and bHasRows as
    ''' False, but NCCRem and CurrRem keep whatever value the caller passed in.
    ''' </summary>
    Public Sub GetInitRemOptionalAnalytics(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal Analytic1Code As String, ByVal Analytic2Code As String, ByVal CurrCode As String, _
    ByRef InitNCCRem As Decimal, ByRef InitCurrRem As Decimal, Optional ByRef NCCRem As Decimal = 0, Optional ByRef CurrRem As Decimal = 0, Optional ByRef bHasRows As Boolean = False)
        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' The trailing space in each fragment keeps the conditions appended below from
                ' running into the previous keyword.
                .CommandText = " Select SUM(fREM) As fREM, SUM(fCURREM) As fCURREM, SUM(fINITREM) As fINITREM " & _
                " , SUM(fINITCURREM) As fINITCURREM " & _
                " FROM ACCREST " & _
                " WHERE fACC = @Acc And fPARTID = @PartID " & _
                " "
                ' Analytic filters are added only for non-blank codes, so a blank code means the
                ' balance covers all values of that analytic.
                If Not String.IsNullOrWhiteSpace(Analytic1Code) Then
                    .CommandText &= " And fANALYTIC1 = @Analytic1 "
                    .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1Code
                End If
                If Not String.IsNullOrWhiteSpace(Analytic2Code) Then
                    .CommandText &= " And fANALYTIC2 = @Analytic2 "
                    .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2Code
                End If
                ' The currency condition and GROUP BY must come after all optional WHERE
                ' conditions, which is why the analytic columns are added to the grouping in a
                ' second pass below.
                .CommandText &= " And fCUR = @CurrCode " & _
                " GROUP BY fACC, fPARTID, fCUR "
                ' Grouping by an analytic column that the WHERE clause already pins to one value
                ' does not split the result. It keeps the query valid if the select list ever
                ' names that column.
                If Not String.IsNullOrWhiteSpace(Analytic1Code) Then
                    .CommandText &= ", fANALYTIC1 "
                End If
                If Not String.IsNullOrWhiteSpace(Analytic2Code) Then
                    .CommandText &= ", fANALYTIC2 "
                End If
                ' Named parameters can be added after the text is built; SqlClient binds them by
                ' name, not by position.
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                ' The initial balances are reset before reading so the no-row case returns zeros.
                ' The current balances are deliberately left untouched here.
                InitNCCRem = 0
                InitCurrRem = 0
                Using rd As SqlDataReader = .ExecuteReader
                    With rd
                        ' HasRows is taken before Read, so it reports whether the grouped query
                        ' produced a row at all.
                        bHasRows = .HasRows
                        If .Read Then
                            InitNCCRem = .GetDecimal(.GetOrdinal("fINITREM"))
                            InitCurrRem = .GetDecimal(.GetOrdinal("fINITCURREM"))
                            NCCRem = .GetDecimal(.GetOrdinal("fREM"))
                            CurrRem = .GetDecimal(.GetOrdinal("fCURREM"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

#Region "Remain"
    ''' <summary>
    ''' Gives the balance of an account at dRemDate through the shared inner routine, using the
    ''' plain procedure because no base identifier is passed.
    ''' </summary>
    Public Sub GetRemByAccount(ByVal SyntheticAcc As String, ByVal CurrCode As String, ByVal dRemDate As Date, _
    ByRef dRemCurr As Decimal, ByRef dRemNCC As Decimal)
        GetRemByAccountInner(SyntheticAcc, CurrCode, dRemDate, dRemCurr, dRemNCC)

    End Sub

    ''' <summary>
    ''' Same as GetRemByAccount, but passes BaseISN so the inner routine switches to the netting
    ''' procedure. A Guid.Empty BaseISN equals Nothing for a Guid, so it falls back to the plain
    ''' procedure.
    ''' </summary>
    Public Sub GetRemByAccountForAccNetting(ByVal SyntheticAcc As String, ByVal CurrCode As String, ByVal dRemDate As Date, ByVal BaseISN As Guid,
                                            ByRef dRemCurr As Decimal, ByRef dRemNCC As Decimal)
        GetRemByAccountInner(SyntheticAcc, CurrCode, dRemDate, dRemCurr, dRemNCC, BaseISN)
    End Sub

    ''' <summary>
    ''' Both outputs start at 0 and stay 0 when the account code is blank or ExistRemByAccount
    ''' returns False. Otherwise the result is whatever dRemCurr and dRemNCC hold after
    ''' ExistRemByAccount, minus the amounts the date procedure returns for the matching currency.
    ''' </summary>
    Private Sub GetRemByAccountInner(ByVal SyntheticAcc As String, ByVal CurrCode As String, ByVal dRemDate As Date, ByRef dRemCurr As Decimal,
                                     ByRef dRemNCC As Decimal, Optional BaseISN As Guid = Nothing)

        Dim idxCurr As Integer
        Dim idxNCC As Integer
        Dim idxCurrSumm As Integer
        Dim dRemCurrAppDate, dRemNCCAppDate As Decimal
        ' These accumulate the procedure's rows separately and are subtracted only once at the
        ' end, after the reader is closed.
        dRemCurrAppDate = 0
        dRemNCCAppDate = 0
        dRemCurr = 0
        dRemNCC = 0
        ' CurrCode must not be Nothing, because Trim would throw. A blank code selects every
        ' currency in the filter below.
        CurrCode = CurrCode.Trim

        'Account
        If Not String.IsNullOrWhiteSpace(SyntheticAcc) AndAlso _
            ExistRemByAccount(SyntheticAcc, CurrCode, dRemCurr, dRemNCC) Then
            Using sqlComm As SqlCommand = New SqlCommand
                With sqlComm
                    .Connection = Me.myBOS.Connection
                    .CommandTimeout = Me.myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure
                    ' With a value type, comparing to Nothing compares to its default, so this
                    ' tests for Guid.Empty. The netting procedure is the only one that receives
                    ' @BaseISN.
                    If (BaseISN = Nothing) Then
                        .CommandText = "asp_getTurnUpToDateByAccount"
                    Else
                        .CommandText = "asp_getTurnUpToDateByAccountForAccNetting"
                        .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
                    End If
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate

                    Using rdTurnOver As SqlDataReader = .ExecuteReader
                        With rdTurnOver
                            ' Ordinals are resolved once before the loop. The procedure must
                            ' return columns fCUR, SUMM and CURSUMM, or GetOrdinal throws.
                            idxCurr = .GetOrdinal("fCUR")
                            idxNCC = .GetOrdinal("SUMM")
                            idxCurrSumm = .GetOrdinal("CURSUMM")
                            While .Read
                                ' Currency codes from the database are trimmed before comparing,
                                ' so a padded "USD " row matches CurrCode "USD". With a blank
                                ' CurrCode, amounts of different currencies are added together.
                                If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(idxCurr).Trim = CurrCode Then
                                    dRemCurrAppDate += .GetDecimal(idxCurrSumm)
                                    dRemNCCAppDate += .GetDecimal(idxNCC)
                                End If
                            End While
                        End With
                    End Using
                End With
            End Using
            ' Worked example: if ExistRemByAccount leaves 500 in dRemNCC and the procedure's
            ' matching rows sum to 120 in SUMM, dRemNCC ends as 380.
            dRemCurr -= dRemCurrAppDate
            dRemNCC -= dRemNCCAppDate

        End If


    End Sub

    ''' <summary>
    ''' All outputs are optional ByRef amounts, so callers can pick only the figures they need. The
    ''' default empty CurrCode sums all currencies.
    ''' </summary>
    Public Sub GetTurnFullByAccount(ByVal SyntheticAcc As String,
                                    ByVal dBeginDate As Date, ByVal dEndDate As Date,
                                    Optional ByVal CurrCode As String = "",
                                    Optional ByRef dRemBeginCurr As Decimal = 0, Optional ByRef dDbTurnCurr As Decimal = 0,
                                    Optional ByRef dCrTurnCurr As Decimal = 0, Optional ByRef dRemEndCurr As Decimal = 0,
                                    Optional ByRef dRemBeginNCC As Decimal = 0, Optional ByRef dDbTurnNCC As Decimal = 0,
                                    Optional ByRef dCrTurnNCC As Decimal = 0, Optional ByRef dRemEndNCC As Decimal = 0)
        ' The closing balance at dEndDate is fetched first; the opening balance is then derived
        ' from it rather than queried separately.
        GetRemByAccount(SyntheticAcc, CurrCode, dEndDate, dRemEndCurr, dRemEndNCC)
        GetTurnByAccount(SyntheticAcc, CurrCode, dBeginDate, dEndDate, dDbTurnCurr, dCrTurnCurr, dDbTurnNCC, dCrTurnNCC)
        ' Debits are taken out and credits added back when walking from the closing to the opening
        ' balance. Example: closing 1000, debit 300, credit 100 gives an opening balance of 800.
        dRemBeginCurr = dRemEndCurr - dDbTurnCurr + dCrTurnCurr
        dRemBeginNCC = dRemEndNCC - dDbTurnNCC + dCrTurnNCC
    End Sub

    ''' <summary>
    ''' Splits the turnover of one account between dBeginDate and dEndDate into debit and credit
    ''' totals, each in currency and in SUMM terms. All four outputs are zeroed first, so an empty
    ''' result returns zeros.
    ''' </summary>
    Public Sub GetTurnByAccount(ByVal SyntheticAcc As String, ByVal CurrCode As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByRef dDbTurnCurr As Decimal, ByRef dCrTurnCurr As Decimal, ByRef dDbTurnNCC As Decimal, ByRef dCrTurnNCC As Decimal)
        dDbTurnCurr = 0
        dCrTurnCurr = 0
        dDbTurnNCC = 0
        dCrTurnNCC = 0
        Dim idxCurr As Integer
        Dim idxNCC As Integer
        Dim idxDBCR As Integer
        Dim idxCurrSumm As Integer
        ' A Nothing CurrCode throws here; a blank one disables the currency filter in the loop.
        CurrCode = CurrCode.Trim

        Using sqlComm As New SqlCommand
            sqlComm.Connection = Me.myBOS.Connection
            sqlComm.CommandTimeout = Me.myBOS.ReportQueryTimeout
            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.CommandText = "asp_getTurnOverByAccount"
            With sqlComm
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate
            End With
            Using rdTurnOver As SqlDataReader = sqlComm.ExecuteReader
                With rdTurnOver
                    idxCurr = .GetOrdinal("fCUR")
                    idxDBCR = .GetOrdinal("fDBCR")
                    idxNCC = .GetOrdinal("SUMM")
                    idxCurrSumm = .GetOrdinal("CURSUMM")
                    While .Read
                        ' fDBCR True marks a debit row and False a credit row. Rows of other
                        ' currencies are skipped unless CurrCode is blank.
                        If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(idxCurr).Trim = CurrCode Then
                            If .GetBoolean(idxDBCR) Then
                                dDbTurnCurr += .GetDecimal(idxCurrSumm)
                                dDbTurnNCC += .GetDecimal(idxNCC)
                            Else
                                dCrTurnCurr += .GetDecimal(idxCurrSumm)
                                dCrTurnNCC += .GetDecimal(idxNCC)
                            End If
                        End If
                    End While
                End With
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Sums entries that debit one account and credit another by joining each debit leg of ENTRIES
    ''' to the credit leg with the same fBASE and fTRANS. Blank account or currency codes and a
    ''' partner id of -1 each drop that filter. Both outputs are zeroed first and stay zero when
    ''' either given account is missing from the cache.
    ''' </summary>
    Public Sub GetTurnByDebitAndCreditAccounts(ByVal SyntheticAccDb As String, ByVal SyntheticAccCr As String, ByVal CurrCodeDb As String, ByVal CurrCodeCr As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByRef dTurnCurr As Decimal, ByRef dTurnNCC As Decimal, Optional ByVal intPartDbID As Integer = -1, Optional ByVal intPartCrID As Integer = -1)
        dTurnCurr = 0
        dTurnNCC = 0
        Dim idxNCC As Integer
        Dim idxCurrSumm As Integer

        Using sqlComm As New SqlCommand
            With sqlComm
                .Connection = Me.myBOS.Connection
                .CommandTimeout = Me.myBOS.ReportQueryTimeout
                .CommandText = " Select  " & _
                " Sum(ENTRDb.fSUMM) As SUMM "
                ' When the debit currency equals myBOS.NCC, the currency amount is summed from the
                ' credit leg rather than the debit leg.
                If CurrCodeDb = myBOS.NCC Then
                    .CommandText &= ", Sum(ENTRCr.fCURSUMM) As CURSUMM "
                Else
                    .CommandText &= ", Sum(ENTRDb.fCURSUMM) As CURSUMM "
                End If
                .CommandText &= "  FROM ENTRIES As ENTRDb " & _
                "          INNER JOIN ENTRIES As ENTRCr " & _
                "                  On (ENTRDb.fBASE = ENTRCr.fBASE And ENTRDb.fTRANS = ENTRCr.fTRANS " & _
                "                    And ENTRCr.fDBCR = 0 And ENTRDb.fDBCR = 1) "
                ' The account is matched by chart-of-accounts path. A leaf account matches its
                ' exact path. A non-leaf account gets "!%" appended, so LIKE matches only the
                ' paths below it.
                If Not String.IsNullOrWhiteSpace(SyntheticAccDb) Then
                    Dim accountCDb As AccountsCacheRow = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAccDb.Trim, True)
                    ' Exit Sub here happens before the command runs, so the outputs keep the zeros
                    ' set above.
                    If accountCDb Is Nothing Then Exit Sub
                    .CommandText &= "         INNER JOIN CHARTOFACC As COADb " & _
                    "                  On (ENTRDb.fACC    = COADb.fACC And COADb.fPATH Like @AccPathDb) "
                    .Parameters.Add("@AccPathDb", SqlDbType.NVarChar, 106).Value = accountCDb.Path.Trim & If(accountCDb.Leaf, "", "!%")
                End If
                If Not String.IsNullOrWhiteSpace(SyntheticAccCr) Then
                    Dim accountCCr As AccountsCacheRow = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAccCr.Trim, True)
                    If accountCCr Is Nothing Then Exit Sub
                    ' The credit account is matched against the debit row's correspondent account
                    ' (fACCCOR), not against the joined credit leg's own account.
                    .CommandText &= "         INNER JOIN CHARTOFACC As COACr " & _
                    "                  On (ENTRDb.fACCCOR = COACr.fACC And COACr.fPATH Like @AccPathCr) "
                    .Parameters.Add("@AccPathCr", SqlDbType.NVarChar, 106).Value = accountCCr.Path.Trim & If(accountCCr.Leaf, "", "!%")
                End If
                ' BETWEEN includes both dBeginDate and dEndDate.
                .CommandText &= " WHERE ENTRDb.fDATE BETWEEN @DateBegin And @DateEnd " & _
                " "
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate
                If Not String.IsNullOrWhiteSpace(CurrCodeDb) Then
                    .CommandText &= " And ENTRDb.fCUR = @CurrCodeDb "
                    .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3).Value = CurrCodeDb
                End If
                If Not String.IsNullOrWhiteSpace(CurrCodeCr) Then
                    ' The credit-side currency is also read from the debit row, through its
                    ' correspondent currency column.
                    .CommandText &= " And ENTRDb.fCURCOR = @CurrCodeCr "
                    .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3).Value = CurrCodeCr
                End If
                ' -1 is the sentinel for "no partner filter"; any other value, including 0,
                ' filters the debit row's partner.
                If intPartDbID <> -1 Then
                    .CommandText &= " And ENTRDb.fPARTID = @PartDbID "
                    .Parameters.Add("@PartDbID", SqlDbType.Int).Value = intPartDbID
                End If
                If intPartCrID <> -1 Then
                    .CommandText &= " And ENTRDb.fPARTIDCOR = @PartCrID "
                    .Parameters.Add("@PartCrID", SqlDbType.Int).Value = intPartCrID
                End If
                ' Grouping by debit account gives one row per matched account when a non-leaf path
                ' covers several, and the loop below adds them together.
                .CommandText &= " GROUP BY ENTRDb.fACC "
                Using rdTurnOver As SqlDataReader = .ExecuteReader
                    With rdTurnOver
                        idxNCC = .GetOrdinal("SUMM")
                        idxCurrSumm = .GetOrdinal("CURSUMM")
                        While .Read
                            dTurnCurr += .GetDecimal(idxCurrSumm)
                            dTurnNCC += .GetDecimal(idxNCC)
                        End While
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns debit and credit turnovers of an account, optionally limited to analytic groups, and
    ''' picks one of four procedures by which analytic codes are non-blank. Each non-blank code must
    ''' resolve in the cache. Otherwise nothing is queried and all outputs remain zero.
    ''' </summary>
    Public Sub GetTurnByAccAndAlayticGroups(ByVal SyntheticAcc As String, ByVal Analytic1 As String, ByVal Analytic2 As String, ByVal CurrCode As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByRef dDbTurnCurr As Decimal, ByRef dCrTurnCurr As Decimal, ByRef dDbTurnNCC As Decimal, ByRef dCrTurnNCC As Decimal)
        dDbTurnCurr = 0
        dCrTurnCurr = 0
        dDbTurnNCC = 0
        dCrTurnNCC = 0
        Dim idxCurr As Integer
        Dim idxNCC As Integer
        Dim idxDBCR As Integer
        Dim idxCurrSumm As Integer
        ' Analytic1 and Analytic2 are trimmed below as well, so none of CurrCode, Analytic1 or
        ' Analytic2 may be Nothing.
        CurrCode = CurrCode.Trim

        Dim analyticGr1 As AnalyticGroup1CacheRow = myBOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1.Trim, True)
        Dim analyticGr2 As AnalyticGroup2CacheRow = myBOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2.Trim, True)
        ' The query runs only when every non-blank analytic code was found in the cache. A blank
        ' code with no cache row is allowed, and a non-blank code with no cache row blocks the
        ' query.
        If (String.IsNullOrWhiteSpace(Analytic1) AndAlso String.IsNullOrWhiteSpace(Analytic2)) OrElse (String.IsNullOrWhiteSpace(Analytic2) AndAlso analyticGr1 IsNot Nothing) OrElse (String.IsNullOrWhiteSpace(Analytic1) AndAlso analyticGr2 IsNot Nothing) OrElse (analyticGr1 IsNot Nothing AndAlso analyticGr2 IsNot Nothing) Then

            Using sqlComm As New SqlCommand
                With sqlComm
                    .Connection = Me.myBOS.Connection
                    .CommandTimeout = Me.myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure
                    If String.IsNullOrWhiteSpace(Analytic1) AndAlso String.IsNullOrWhiteSpace(Analytic2) Then
                        .CommandText = "asp_getTurnOverByAccount"
                    ElseIf Not String.IsNullOrWhiteSpace(Analytic1) AndAlso Not String.IsNullOrWhiteSpace(Analytic2) Then
                        .CommandText = "asp_getTurnOverByAccPartnerAndAnalytics"
                        ' The partner-and-analytics procedures always receive a partner id here;
                        ' -1 is the same value GetTurnByPartnerAndAnalytics uses when no partner
                        ' is given.
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = -1
                        ' Accumulative groups get "!%" appended so their child paths match.
                        ' Non-accumulative groups match only their own path.
                        .Parameters.Add("@An1Path", SqlDbType.NVarChar, 106).Value = analyticGr1.Path.Trim & If(analyticGr1.Accumulative, "!%", "")
                        .Parameters.Add("@An2Path", SqlDbType.NVarChar, 106).Value = analyticGr2.Path.Trim & If(analyticGr2.Accumulative, "!%", "")
                    ElseIf Not String.IsNullOrWhiteSpace(Analytic1) Then
                        .CommandText = "asp_getTurnOverByAccPartnerAndAnalytic1"
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = -1
                        .Parameters.Add("@An1Path", SqlDbType.NVarChar, 106).Value = analyticGr1.Path.Trim & If(analyticGr1.Accumulative, "!%", "")
                    ElseIf Not String.IsNullOrWhiteSpace(Analytic2) Then
                        .CommandText = "asp_getTurnOverByAccPartnerAndAnalytic2"
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = -1
                        .Parameters.Add("@An2Path", SqlDbType.NVarChar, 106).Value = analyticGr2.Path.Trim & If(analyticGr2.Accumulative, "!%", "")
                    End If

                    ' Account and date parameters are shared by all four procedures, so they are
                    ' added after the branch that picked the procedure.
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate
                    Using rdTurnOver As SqlDataReader = .ExecuteReader
                        With rdTurnOver
                            idxCurr = .GetOrdinal("fCUR")
                            idxDBCR = .GetOrdinal("fDBCR")
                            idxNCC = .GetOrdinal("SUMM")
                            idxCurrSumm = .GetOrdinal("CURSUMM")
                            While .Read
                                ' Same client-side currency filter and debit/credit split as in
                                ' GetTurnByAccount.
                                If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(idxCurr).Trim = CurrCode Then
                                    If .GetBoolean(idxDBCR) Then
                                        dDbTurnCurr += .GetDecimal(idxCurrSumm)
                                        dDbTurnNCC += .GetDecimal(idxNCC)
                                    Else
                                        dCrTurnCurr += .GetDecimal(idxCurrSumm)
                                        dCrTurnNCC += .GetDecimal(idxNCC)
                                    End If
                                End If
                            End While
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Like GetTurnByAccAndAlayticGroups, but with a partner id. With no analytics it uses the
    ''' partner procedure, or the account procedure when intPartID is -1. The same cache check
    ''' guards the query, so unresolved non-blank codes leave all outputs zero.
    ''' </summary>
    Public Sub GetTurnByPartnerAndAnalytics(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal Analytic1 As String, ByVal Analytic2 As String, ByVal CurrCode As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByRef dDbTurnCurr As Decimal, ByRef dCrTurnCurr As Decimal, ByRef dDbTurnNCC As Decimal, ByRef dCrTurnNCC As Decimal)
        Dim idxCurr As Integer
        Dim idxNCC As Integer
        Dim idxDBCR As Integer
        Dim idxCurrSumm As Integer
        ' Records that the account procedure was chosen, because that procedure is the one call
        ' here that must not receive @PartID.
        Dim GetTurnByAccount1 As Boolean = False
        dDbTurnCurr = 0
        dCrTurnCurr = 0
        dDbTurnNCC = 0
        dCrTurnNCC = 0
        CurrCode = CurrCode.Trim

        ' Here the codes go to the cache untrimmed, unlike GetTurnByAccAndAlayticGroups, so padded
        ' codes may resolve differently between the two methods.
        Dim analyticGr1 As AnalyticGroup1CacheRow = myBOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1, True)
        Dim analyticGr2 As AnalyticGroup2CacheRow = myBOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2, True)
        If (String.IsNullOrWhiteSpace(Analytic1) AndAlso String.IsNullOrWhiteSpace(Analytic2)) OrElse (String.IsNullOrWhiteSpace(Analytic2) AndAlso analyticGr1 IsNot Nothing) OrElse (String.IsNullOrWhiteSpace(Analytic1) AndAlso analyticGr2 IsNot Nothing) OrElse (analyticGr1 IsNot Nothing AndAlso analyticGr2 IsNot Nothing) Then
            Using sqlComm As New SqlCommand
                With sqlComm
                    .Connection = Me.myBOS.Connection
                    .CommandTimeout = Me.myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure
                    If String.IsNullOrWhiteSpace(Analytic1) AndAlso String.IsNullOrWhiteSpace(Analytic2) Then
                        ' The -1 partner sentinel only matters when both analytic codes are blank.
                        ' The analytic procedures below receive intPartID as given, even -1.
                        If intPartID <> -1 Then
                            .CommandText = "asp_getTurnOverByPartner"
                        Else
                            .CommandText = "asp_getTurnOverByAccount"
                            GetTurnByAccount1 = True
                        End If
                    ElseIf String.IsNullOrWhiteSpace(Analytic2) Then
                        .CommandText = "asp_getTurnOverByAccPartnerAndAnalytic1"
                        ' The cache check above guarantees analyticGr1 is not Nothing on this
                        ' branch, because Analytic1 is non-blank and Analytic2 is blank.
                        .Parameters.Add("@An1Path", SqlDbType.NVarChar, 106).Value = analyticGr1.Path.Trim & If(analyticGr1.Accumulative, "!%", "")
                    ElseIf String.IsNullOrWhiteSpace(Analytic1) Then
                        .CommandText = "asp_getTurnOverByAccPartnerAndAnalytic2"
                        .Parameters.Add("@An2Path", SqlDbType.NVarChar, 106).Value = analyticGr2.Path.Trim & If(analyticGr2.Accumulative, "!%", "")
                    Else
                        .CommandText = "asp_getTurnOverByAccPartnerAndAnalytics"
                        .Parameters.Add("@An1Path", SqlDbType.NVarChar, 106).Value = analyticGr1.Path.Trim & If(analyticGr1.Accumulative, "!%", "")
                        .Parameters.Add("@An2Path", SqlDbType.NVarChar, 106).Value = analyticGr2.Path.Trim & If(analyticGr2.Accumulative, "!%", "")
                    End If
                    ' Adding @PartID for the account procedure would pass it a parameter it is not
                    ' called with elsewhere in this class, so the flag keeps it out.
                    If Not GetTurnByAccount1 Then .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate
                    Using rdTurnOver As SqlDataReader = .ExecuteReader
                        With rdTurnOver
                            idxCurr = .GetOrdinal("fCUR")
                            idxDBCR = .GetOrdinal("fDBCR")
                            idxNCC = .GetOrdinal("SUMM")
                            idxCurrSumm = .GetOrdinal("CURSUMM")
                            While .Read
                                ' Worked example: with CurrCode "EUR", a debit row "EUR", CURSUMM
                                ' 50, SUMM 55 adds 50 to dDbTurnCurr and 55 to dDbTurnNCC. A "USD"
                                ' row is skipped.
                                If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(idxCurr).Trim = CurrCode Then
                                    If .GetBoolean(idxDBCR) Then
                                        dDbTurnCurr += .GetDecimal(idxCurrSumm)
                                        dDbTurnNCC += .GetDecimal(idxNCC)
                                    Else
                                        dCrTurnCurr += .GetDecimal(idxCurrSumm)
                                        dCrTurnNCC += .GetDecimal(idxNCC)
                                    End If
                                End If
                            End While
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub
#End Region

End Class
