' Computes account turnovers from the ENTRIES table, then checks and stores account remains
' against the sign each synthetic account type allows. GetTurnByDebitAndCreditAccAndAnalytics
' builds a SQL sum over entries filtered by debit and corresponding account paths, analytic
' groups, currencies and partners. VerifyRemains starts from the balances GetInitRem returns and
' walks the rows of asp_VerifyRemains as a running balance, passing each value to
' CheckSyntAccountRemains. StoreRemAccount derives new remains from whole-range totals plus the
' entered amount, runs the same check before writing, and then calls asp_updateAccRestRow. All
' methods share myBOS's connection and caches, and a partner ID of -1 means no partner filter.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.Support

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase


#Region "RestTurn"

    ''' <summary>
    ''' Sums entry amounts in a date range, narrowing by each non-blank filter: debit and
    ''' corresponding account, two analytic groups per side, currencies and partner IDs. Results
    ''' come back through dTurnNCC (from fSUMM) and dTurnCurr (from fCURSUMM). A blank string or a
    ''' -1 partner ID leaves that filter out of the query.
    ''' </summary>
    Public Sub GetTurnByDebitAndCreditAccAndAnalytics(ByVal SyntheticAccDb As String, ByVal SyntheticAccCr As String, _
                                                      ByVal AnalyticGroupDb1 As String, ByVal AnalyticGroupDb2 As String, _
                                                      ByVal AnalyticGroupCr1 As String, ByVal AnalyticGroupCr2 As String, _
                                                      ByVal CurrCodeDb As String, ByVal CurrCodeCr As String, _
                                                      ByVal dBeginDate As Date, ByVal dEndDate As Date, _
                                                      ByRef dTurnCurr As Decimal, ByRef dTurnNCC As Decimal, _
                                                      Optional ByVal intPartDbID As Integer = -1, _
                                                      Optional ByVal intPartCrID As Integer = -1)
        ' Outputs are reset first, so an early Return for an unknown code or an empty result
        ' leaves both at zero rather than at the caller's values.
        dTurnCurr = 0
        dTurnNCC = 0
        Using sc As New SqlCommand
            With sc
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout

                ' The query is built in pieces: the FROM clause here, one INNER JOIN for each
                ' supplied account or analytic filter, then the WHERE conditions. Values always go
                ' in as parameters; only fixed clause text is concatenated.
                .CommandText = " Select " & _
                                   "  Sum(ENTR.fSUMM) As SUMM ," & _
                                   " Sum(ENTR.fCURSUMM) As CURSUMM " & _
                                   " FROM ENTRIES As ENTR "

                If Not String.IsNullOrWhiteSpace(SyntheticAccDb) Then
                    Dim currentSyntAcc As AccountsCacheRow = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAccDb.Trim, True)
                    ' An account code missing from the cache ends the method with zero turnovers
                    ' instead of running the query without that filter.
                    If currentSyntAcc Is Nothing Then Return
                    .CommandText &= "         INNER JOIN CHARTOFACC As COADb " & _
                                            "                 On (ENTR.fACC    = COADb.fACC And COADb.fPATH Like @AccPathDb) "
                    ' For a non-leaf account the pattern is its path followed by !%, so LIKE
                    ' matches every account whose path continues below it. For example, path 20
                    ' gives 20!%, which matches 20!1 and 20!1!3 but not 20 or 201. A leaf account
                    ' gets no wildcard and matches only its own path.
                    .Parameters.Add("@AccPathDb", SqlDbType.NVarChar, 106).Value = currentSyntAcc.Path.Trim & _
                                                                                    If(currentSyntAcc.Leaf = False, "!%", "")
                End If

                If Not String.IsNullOrWhiteSpace(AnalyticGroupDb1) Then
                    Dim currentGroup1 As AnalyticGroup1CacheRow = myBOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(AnalyticGroupDb1.Trim, True)
                    If currentGroup1 Is Nothing Then Return
                    .CommandText &= "         INNER JOIN ANALYTICGROUPS1 As ANDb1 " & _
                                        "                 On (ENTR.fANALYTIC1 = ANDb1.fCODE And ANDb1.fPATH Like @An1PathDb) "
                    ' Analytic groups use the same path rule, but here the wildcard is added when
                    ' the group is Accumulative rather than when it is not a leaf.
                    .Parameters.Add("@An1PathDb", SqlDbType.NVarChar, 106).Value = currentGroup1.Path.Trim & If(currentGroup1.Accumulative = True, "!%", "")
                End If

                If Not String.IsNullOrWhiteSpace(AnalyticGroupDb2) Then
                    Dim currentGroup2 As AnalyticGroup2CacheRow = myBOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(AnalyticGroupDb2.Trim, True)
                    If currentGroup2 Is Nothing Then Return
                    .CommandText &= "  INNER JOIN ANALYTICGROUPS2 As ANDb2 " & _
                                        "         On (ENTR.fANALYTIC2 = ANDb2.fCODE And ANDb2.fPATH Like @An2PathDb) "
                    .Parameters.Add("@An2PathDb", SqlDbType.NVarChar, 106).Value = currentGroup2.Path.Trim & If(currentGroup2.Accumulative = True, "!%", "")
                End If

                ' The corresponding side repeats the joins against fACCCOR, fANALYTIC1COR and
                ' fANALYTIC2COR. It uses separate aliases, so debit and corresponding filters can
                ' be combined in one query.
                If Not String.IsNullOrWhiteSpace(SyntheticAccCr) Then
                    Dim currentCorrSyntAcc As AccountsCacheRow = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAccCr.Trim, True)
                    If currentCorrSyntAcc Is Nothing Then Return
                    .CommandText &= "   INNER JOIN CHARTOFACC As COACr  " & _
                                        "         On (ENTR.fACCCOR = COACr.fACC And COACr.fPATH Like @AccPathCr) "
                    .Parameters.Add("@AccPathCr", SqlDbType.NVarChar, 106).Value = currentCorrSyntAcc.Path.Trim & _
                                                                                    If(currentCorrSyntAcc.Leaf = False, "!%", "")
                End If

                If Not String.IsNullOrWhiteSpace(AnalyticGroupCr1) Then
                    Dim currentCorrGroup1 As AnalyticGroup1CacheRow = myBOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(AnalyticGroupCr1.Trim, True)
                    If currentCorrGroup1 Is Nothing Then Return
                    .CommandText &= "  INNER JOIN ANALYTICGROUPS1 As ANCr1 " & _
                                        "       On (ENTR.fANALYTIC1COR = ANCr1.fCODE And ANCr1.fPATH Like @An1PathCr) "
                    .Parameters.Add("@An1PathCr", SqlDbType.NVarChar, 106).Value = currentCorrGroup1.Path.Trim & If(currentCorrGroup1.Accumulative = True, "!%", "")
                End If

                If Not String.IsNullOrWhiteSpace(AnalyticGroupCr2) Then
                    Dim currentCorrGroup2 As AnalyticGroup2CacheRow = myBOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(AnalyticGroupCr2.Trim, True)
                    If currentCorrGroup2 Is Nothing Then Return
                    .CommandText &= "  INNER JOIN ANALYTICGROUPS2 As ANCr2 " & _
                                        "         On (ENTR.fANALYTIC2COR = ANCr2.fCODE And ANCr2.fPATH Like @An2PathCr) "
                    .Parameters.Add("@An2PathCr", SqlDbType.NVarChar, 106).Value = currentCorrGroup2.Path.Trim & If(currentCorrGroup2.Accumulative = True, "!%", "")
                End If
                ' Only rows with fDBCR = 1 are summed, and the BETWEEN range includes both the
                ' begin and the end date.
                .CommandText &= " WHERE ENTR.fDATE BETWEEN @DateBegin And @DateEnd And ENTR.fDBCR = 1 "
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate
                ' Currency codes are passed untrimmed as NChar(3) parameters and compared with
                ' fCUR and fCURCOR.
                If Not String.IsNullOrWhiteSpace(CurrCodeDb) Then
                    .CommandText &= " And ENTR.fCUR = @CurrCodeDb "
                    .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3).Value = CurrCodeDb
                End If
                If Not String.IsNullOrWhiteSpace(CurrCodeCr) Then
                    .CommandText &= " And ENTR.fCURCOR = @CurrCodeCr "
                    .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3).Value = CurrCodeCr
                End If

                ' -1 is the no-partner default; any other value, including 0, adds an exact match
                ' on fPARTID or fPARTIDCOR.
                If intPartDbID <> -1 Then
                    .CommandText &= " And ENTR.fPARTID = @PartDbID "
                    .Parameters.Add("@PartDbID", SqlDbType.Int).Value = intPartDbID
                End If
                If intPartCrID <> -1 Then
                    .CommandText &= " And ENTR.fPARTIDCOR = @PartCrID "
                    .Parameters.Add("@PartCrID", SqlDbType.Int).Value = intPartCrID
                End If

                ' Grouping by fACC gives one row per matched debit account, so a non-leaf filter
                ' can return several rows, which the loop adds up. With no matching entries there
                ' are no rows, and the outputs stay zero.
                .CommandText &= " GROUP BY ENTR.fACC "

                Using dr As SqlDataReader = .ExecuteReader
                    With dr
                        Dim SummOrdinal As Integer = .GetOrdinal("SUMM")
                        Dim CurrSummOrdinal As Integer = .GetOrdinal("CURSUMM")
                        Do While .Read
                            dTurnCurr += (.GetDecimal(CurrSummOrdinal))
                            dTurnNCC += (.GetDecimal(SummOrdinal))
                        Loop
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Replays the movements of one account, partner, analytics and currency combination, starting
    ''' from its initial remains. It throws on the first returned row where the running balance
    ''' breaks the account's sign rule.
    ''' </summary>
    Public Sub VerifyRemains(ByVal SyntAccountRow As AccountsCacheRow, ByVal intPartID As Integer, _
                             ByVal Analytic1Code As String, ByVal Analytic2Code As String, _
                             ByVal CurrCode As String, _
                             Optional ByVal MustVerifyWithOutParamsRemByDayOnRed As Boolean = False)
        ' The work is skipped for Type 3 accounts. It is also skipped when
        ' myBOS.Params.RemByDayOnRed is off, unless the caller forces it. Because of OrElse, Type
        ' 3 returns even when verification is forced.
        If SyntAccountRow.Type = "3" OrElse (Not MustVerifyWithOutParamsRemByDayOnRed AndAlso Not myBOS.Params.RemByDayOnRed) Then Return

        Dim dBeginTurnCurr As Decimal
        Dim dBeginTurnNCC As Decimal
        Dim dBeginRemCurr As Decimal
        Dim dBeginRemNCC As Decimal

        Dim RemType As Boolean
        Dim SummOrdinal As Integer, CurrSummOrdinal As Integer, DateOrdinal As Integer
        Dim EntryDate As Date
        Dim currentPartRow As PartnersCacheRow = Nothing
        ' The partner row is needed only for its PartCode in error messages. An unknown ID is
        ' rejected here, before any query runs.
        If intPartID <> -1 Then
            currentPartRow = myBOS.Cache.Partners.GetPartnerByID(intPartID, True)
            If currentPartRow Is Nothing Then Throw New ASException(String.Format(Resources.PartnerIDIsNotExist, intPartID))
        End If
        GetInitRem(SyntAccountRow.Acc, intPartID, Analytic1Code, Analytic2Code, CurrCode, dBeginTurnCurr, dBeginTurnNCC, dBeginRemNCC, dBeginRemCurr, RemType)
        Using sc As New SqlCommand
            With sc
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_VerifyRemains"
                With .Parameters
                    ' The procedure gets CommonConstants.minOPDate as @Date with the same account,
                    ' partner, analytic and currency keys. It returns SUMM, CURSUMM and fDATE
                    ' columns.
                    .Add("@Date", SqlDbType.SmallDateTime).Value = CommonConstants.minOPDate
                    .Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAccountRow.Acc
                    .Add("@PartID", SqlDbType.Int).Value = intPartID
                    .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1Code
                    .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2Code
                    .Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                End With
                Using dr As SqlDataReader = .ExecuteReader
                    With dr
                        SummOrdinal = .GetOrdinal("SUMM")
                        CurrSummOrdinal = .GetOrdinal("CURSUMM")
                        DateOrdinal = .GetOrdinal("fDATE")
                        ' Each row is subtracted from the running balance and checked at once, in
                        ' the order the procedure returns the rows. Example: a starting NCC remain
                        ' of 100 with rows of SUMM 40 and then 70 gives 60, then -10; for a Type 1
                        ' account the second row throws.
                        Do While .Read
                            dBeginRemNCC -= .GetDecimal(SummOrdinal)
                            dBeginRemCurr -= .GetDecimal(CurrSummOrdinal)
                            EntryDate = .GetDateTime(DateOrdinal)
                            ' PartnerCode is blank when no partner is given. The row's date is
                            ' passed already formatted, so the check does not look up a last entry
                            ' date.
                            CheckSyntAccountRemains(SyntAccountRow, intPartID, If(currentPartRow Is Nothing, "", currentPartRow.PartCode), CurrCode, dBeginRemNCC, dBeginRemCurr, Analytic1Code, Analytic2Code, EntryDate.FormatDDMMYY)
                        Loop
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Enforces the sign rule of a synthetic account: Type 1 may not go below zero and Type 2 may
    ''' not go above zero. The rule is tested separately on NCCRem and CurrRem, and any other type
    ''' passes. On a violation it always throws, choosing one of eight messages by which of partner,
    ''' analytic 1 and analytic 2 are present.
    ''' </summary>
    Public Sub CheckSyntAccountRemains(ByVal SyntAccountRow As AccountsCacheRow, ByVal intPartID As Integer, ByVal PartnerCode As String, ByVal CurrCode As String, ByVal NCCRem As Decimal, ByVal CurrRem As Decimal, ByVal Analytic1Code As String, ByVal Analytic2Code As String, Optional ByVal FormatDate As String = "")
        Select Case SyntAccountRow.Type
            Case "1"
                If NCCRem < 0 OrElse CurrRem < 0 Then
                    ' The tests run from fewest keys to most, so each later test can assume the
                    ' earlier cases were excluded. Example: no partner, Analytic1 A and a blank
                    ' Analytic2 fail the first two tests and throw the Analytic1 message at the
                    ' third.
                    If intPartID = -1 AndAlso String.IsNullOrWhiteSpace(Analytic1Code) AndAlso String.IsNullOrWhiteSpace(Analytic2Code) Then
                        ' Without a FormatDate, as in calls from StoreRemAccount, the message
                        ' shows the last entry date for the account and currency.
                        Throw New ASException(String.Format(Resources.ExistPasiveRemByDate, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, CurrCode).FormatDDMMYY, FormatDate)))
                    End If
                    If intPartID = -1 AndAlso String.IsNullOrWhiteSpace(Analytic1Code) Then Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytic2, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, CurrCode).FormatDDMMYY, FormatDate), Analytic2Code))
                    If intPartID = -1 AndAlso String.IsNullOrWhiteSpace(Analytic2Code) Then Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytic1, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, CurrCode).FormatDDMMYY, FormatDate), Analytic1Code))
                    If intPartID = -1 Then Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytics, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, CurrCode).FormatDDMMYY, FormatDate), Analytic1Code, Analytic2Code))
                    ' From here a partner is present, so messages include PartnerCode and the date
                    ' lookup uses the GetLastEntriesDate overload that takes intPartID.
                    If String.IsNullOrWhiteSpace(Analytic1Code) AndAlso String.IsNullOrWhiteSpace(Analytic2Code) Then Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPart, PartnerCode, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, intPartID, CurrCode).FormatDDMMYY, FormatDate)))
                    If String.IsNullOrWhiteSpace(Analytic1Code) Then Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytic2, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, intPartID, CurrCode).FormatDDMMYY, FormatDate), PartnerCode, Analytic2Code))
                    If String.IsNullOrWhiteSpace(Analytic2Code) Then Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytic1, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, intPartID, CurrCode).FormatDDMMYY, FormatDate), PartnerCode, Analytic1Code))
                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytics, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, intPartID, CurrCode).FormatDDMMYY, FormatDate), PartnerCode, Analytic1Code, Analytic2Code))
                End If
            ' Type 2 mirrors Type 1 with the sign reversed: zero is allowed, and any positive
            ' NCCRem or CurrRem throws, with the same eight-way message choice.
            Case "2"
                If NCCRem > 0 OrElse CurrRem > 0 Then
                    If intPartID = -1 AndAlso String.IsNullOrWhiteSpace(Analytic1Code) AndAlso String.IsNullOrWhiteSpace(Analytic2Code) Then Throw New ASException(String.Format(Resources.ExistActiveRemByDate, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, CurrCode).FormatDDMMYY, FormatDate)))
                    If intPartID = -1 AndAlso String.IsNullOrWhiteSpace(Analytic1Code) Then Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytic2, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, CurrCode).FormatDDMMYY, FormatDate), Analytic2Code))
                    If intPartID = -1 AndAlso String.IsNullOrWhiteSpace(Analytic2Code) Then Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytic1, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, CurrCode).FormatDDMMYY, FormatDate), Analytic1Code))
                    If intPartID = -1 Then Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytics, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, CurrCode).FormatDDMMYY, FormatDate), Analytic1Code, Analytic2Code))
                    If String.IsNullOrWhiteSpace(Analytic1Code) AndAlso String.IsNullOrWhiteSpace(Analytic2Code) Then Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPart, PartnerCode, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, intPartID, CurrCode).FormatDDMMYY, FormatDate)))
                    If String.IsNullOrWhiteSpace(Analytic1Code) Then Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytic2, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, intPartID, CurrCode).FormatDDMMYY, FormatDate), PartnerCode, Analytic2Code))
                    If String.IsNullOrWhiteSpace(Analytic2Code) Then Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytic1, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, intPartID, CurrCode).FormatDDMMYY, FormatDate), PartnerCode, Analytic1Code))
                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytics, SyntAccountRow.Acc, If(String.IsNullOrWhiteSpace(FormatDate), GetLastEntriesDate(SyntAccountRow.Acc, intPartID, CurrCode).FormatDDMMYY, FormatDate), PartnerCode, Analytic1Code, Analytic2Code))
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Records an entered remain for an account, partner, analytics and currency combination and
    ''' updates its stored rest row. The new remains are the entered amount, signed by IsDebit, plus
    ''' the turnover minus the existing remain over the range from minOPDate to maxOPDate.
    ''' </summary>
    Public Sub StoreRemAccount(ByVal SyntAccountRow As AccountsCacheRow, ByVal intPartID As Integer, _
                               ByVal Analytic1Code As String, ByVal Analytic2Code As String, ByVal CurrCode As String, _
                               ByVal dRemNCC As Decimal, ByVal dRemCurr As Decimal, ByVal IsDebit As Boolean)

        Dim dBeginTurnCurr As Decimal
        Dim dBeginTurnNCC As Decimal
        Dim dBeginRemCurr As Decimal
        Dim dBeginRemNCC As Decimal

        Dim currentPartRow As PartnersCacheRow = Nothing
        ' With no partner and no analytics, the account-level totals come from
        ' GetTurnByAccAndAlayticGroups. Otherwise GetTurnByPartnerAndAnalytics is used, after any
        ' partner ID has been checked against the cache. Both fill the four totals ByRef, in the
        ' order turn-currency, rem-currency, turn-NCC, rem-NCC.
        If intPartID = -1 AndAlso String.IsNullOrWhiteSpace(Analytic1Code) AndAlso String.IsNullOrWhiteSpace(Analytic2Code) Then
            GetTurnByAccAndAlayticGroups(SyntAccountRow.Acc, Analytic1Code, Analytic2Code, CurrCode, CommonConstants.minOPDate, CommonConstants.maxOPDate, dBeginTurnCurr, dBeginRemCurr, dBeginTurnNCC, dBeginRemNCC)
        Else
            If intPartID <> -1 Then
                currentPartRow = myBOS.Cache.Partners.GetPartnerByID(intPartID, True)
                If currentPartRow Is Nothing Then Throw New ASException(String.Format(Resources.PartnerIDIsNotExist, intPartID))
            End If
            GetTurnByPartnerAndAnalytics(SyntAccountRow.Acc, intPartID, Analytic1Code, Analytic2Code, CurrCode, CommonConstants.minOPDate, CommonConstants.maxOPDate, dBeginTurnCurr, dBeginRemCurr, dBeginTurnNCC, dBeginRemNCC)
        End If

        ' Example: a debit with dRemNCC 500, dBeginTurnNCC 200 and dBeginRemNCC 300 gives 500 +
        ' 200 - 300 = 400. As a credit the same figures give -500 + 200 - 300 = -600.
        Dim NCCRem As Decimal = If(IsDebit, 1, -1) * dRemNCC + dBeginTurnNCC - dBeginRemNCC
        ' When CurrCode equals myBOS.NCC, the currency remain is built from the NCC amounts, so
        ' both remains come out equal. Otherwise the currency amount and currency totals are used.
        Dim CurrRem As Decimal = If(IsDebit, 1, -1) * If(CurrCode = myBOS.NCC, dRemNCC, dRemCurr) + If(CurrCode = myBOS.NCC, dBeginTurnNCC - dBeginRemNCC, dBeginTurnCurr - dBeginRemCurr)

        Using sc As New SqlCommand
            With sc
                .Connection = myBOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_updateAccRestRow"
                With .Parameters
                    .Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAccountRow.Acc
                    .Add("@PartID", SqlDbType.Int).Value = intPartID
                    .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1Code
                    .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2Code
                    .Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                    .Add("@RemNC", SqlDbType.Money).Value = NCCRem
                    .Add("@RemCur", SqlDbType.Money).Value = CurrRem
                    .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    ' Type 3 accounts skip the sign check and send the entered amounts, signed by
                    ' IsDebit, as the initial remains.
                    If SyntAccountRow.Type = "3" Then
                        .Add("@InitRemNC", SqlDbType.Money).Value = If(IsDebit, 1, -1) * dRemNCC
                        .Add("@InitRemCur", SqlDbType.Money).Value = If(IsDebit, 1, -1) * dRemCurr
                    Else
                        ' The check runs before ExecuteNonQuery, so a remain with the wrong sign
                        ' throws and nothing is written.
                        CheckSyntAccountRemains(SyntAccountRow, intPartID, If(currentPartRow Is Nothing, "", currentPartRow.PartCode), CurrCode, NCCRem, CurrRem, Analytic1Code, Analytic2Code)
                        ' After a passing check, a Type 1 account has both remains at or above
                        ' zero, so its entered amounts are sent unchanged. A Type 2 account has
                        ' both at or below zero and sends the entered amounts negated. Accounts of
                        ' any other type send no @InitRemNC or @InitRemCur.
                        If SyntAccountRow.Type = "1" Then
                            If CurrRem >= 0 AndAlso NCCRem >= 0 Then
                                .Add("@InitRemNC", SqlDbType.Money).Value = dRemNCC
                                .Add("@InitRemCur", SqlDbType.Money).Value = dRemCurr
                            End If
                        ElseIf SyntAccountRow.Type = "2" Then
                            If CurrRem <= 0 AndAlso NCCRem <= 0 Then
                                .Add("@InitRemNC", SqlDbType.Money).Value = -dRemNCC
                                .Add("@InitRemCur", SqlDbType.Money).Value = -dRemCurr
                            End If
                        End If

                    End If
                End With
                .ExecuteNonQuery()
                ' The procedure reports the affected rows in @RowCount. Zero means no stored row
                ' was updated, and that is raised as RowChangedWhenEdited.
                If CInt(.Parameters("@RowCount").Value) = 0 Then Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
            End With
        End Using
    End Sub

#End Region

End Class
