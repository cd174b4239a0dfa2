' Builds an account turnover statement filtered by a first- or second-level analytic code, and
' reads stored opening and current balances for a single balance key. GetTAccountDataByAnalytics
' works in three steps. It fills header data from the cache, sums the opening balance as of the
' day before the period, and then reads entries either from a stored procedure or from a query it
' builds itself. It turns each entry into a TAccountRow and adds to the turnover totals as it
' goes. The closing balance is the opening balance plus those totals. GetInitRem reads one ACCREST
' row for an exact account, partner, analytics and currency key, returning zeros or leaving
' outputs unchanged when no row matches.
Option Strict On
Option Explicit On
Option Infer Off

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Math
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.ServiceModel
Imports System.Text
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.WCFRemoting
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.BusinessObjects.Classifiers
Imports QuataVik.Core.Client

Partial Public Class CommonServices

    Inherits CommonServicesBase

    ''' <summary>
    ''' Получение оборотной ведомости по аналитике
    ''' </summary>
    ''' <param name="dBeginDate">Дата начала периода</param>
    ''' <param name="dEndDate">Дата конца периода</param>
    ''' <param name="syntheticAcc">Код счета, необязательный параметр</param>
    ''' <param name="currCode">Код валюты, необязательный параметр</param>
    ''' <param name="analytic1Code">Код аналитики 1-го уровня</param>
    ''' <param name="analytic2Code">Код аналитики 2-го уровня</param>
    ''' <param name="showAnalytic1">Выводить аналитику 1-го уровня</param>
    ''' <param name="showAnalytic2">Выводить аналитику 2-го уровня</param>
    ''' <param name="groupByCorrObject">Группировать по корреспондирующему счету</param>
    ''' <param name="showMonthlyTurn">Показывать помесячно обороты в разрезе корреспондирующего счета</param>
    ''' <returns>Оборотная ведомость по счету с корреспонденциями в разрезе аналитики, счета,
    ''' валюты (если указана валюта), партнеров (если партнер по кор. счету представлен аналитикой)
    ''' кор.счетов.</returns>
    Public Function GetTAccountDataByAnalytics(ByVal dBeginDate As Date, ByVal dEndDate As Date,
                                                ByVal syntheticAcc As String, ByVal currCode As String,
                                                ByVal analytic1Code As String, ByVal analytic2Code As String,
                                                ByVal showAnalytic1 As Boolean, ByVal showAnalytic2 As Boolean,
                                                ByVal groupByCorrObject As Boolean, ByVal showMonthlyTurn As Boolean,
                                                ByVal oldVersion As Boolean,
                                                Optional ByVal orderByOrderNum As Boolean = False) As TAccountData

        ' An analytic level takes part in the report only when its code is not empty or
        ' whitespace; these flags drive the header, the opening balance, the SQL text and which
        ' reader ordinals are looked up.
        Dim boAnalytic1 As Boolean
        boAnalytic1 = (Not String.IsNullOrWhiteSpace(analytic1Code))
        Dim boAnalytic2 As Boolean
        boAnalytic2 = (Not String.IsNullOrWhiteSpace(analytic2Code))
        'Заполнение общих данных
        Dim myReturnTAcc As New TAccountData
        ' The row list is created up front so callers get an empty list, not Nothing, when no
        ' entries match.
        myReturnTAcc.TAccountRows = New List(Of TAccountRow)

        ' -- Аналитика --
        If boAnalytic1 Then
            myReturnTAcc.Analytic1Code = analytic1Code

            Dim ag1Row As AnalyticGroup1CacheRow
            ' A code missing from the cache leaves the caption unset rather than failing the
            ' report.
            ag1Row = myBOS.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(analytic1Code, True)
            If (ag1Row IsNot Nothing) Then
                myReturnTAcc.Analytic1Caption = ag1Row.Caption
            End If

        ElseIf boAnalytic2 Then
            myReturnTAcc.Analytic2Code = analytic2Code

            Dim ag2Row As AnalyticGroup2CacheRow
            ag2Row = myBOS.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(analytic2Code, True)
            If (ag2Row IsNot Nothing) Then
                myReturnTAcc.Analytic2Caption = ag2Row.Caption
            End If
        End If

        ' -- Счет --
        Dim asRow As AccountsCacheRow

        ' The account is optional; without it, no header account fields are filled, AccLeaf stays
        ' False and the opening balance is gathered from the analytic remains rows instead.
        If Not String.IsNullOrWhiteSpace(syntheticAcc) Then
            asRow = myBOS.Cache.Accounts().GetAccountByCode(syntheticAcc.Trim(), True)
            If asRow Is Nothing Then
                ' An account code that the cache cannot resolve stops the report with a localized
                ' message that quotes the trimmed code.
                Throw New ASException(String.Format(Resources.Resources.AccNotExist, syntheticAcc.Trim()))
            End If

            myReturnTAcc.AccountCode = asRow.Acc
            myReturnTAcc.AccCaption = asRow.Caption
            ' Leaf decides later whether entries are matched by exact account code or by every
            ' account under this one's path.
            myReturnTAcc.AccLeaf = asRow.Leaf
            myReturnTAcc.AccIdent = asRow.Ident
            myReturnTAcc.AccType = asRow.Type
            myReturnTAcc.AccPath = asRow.Path
        End If

        ' -- расчет остатка на начало --

        Dim dbcurrRem As Decimal = 0
        ' Scratch outputs for each per-account balance call; each call's results are added into
        ' dbcurrRem and dbRem, which hold the running signed opening balance in currency and in
        ' national currency.
        Dim cracurrCorr As Decimal = 0

        Dim dbRem As Decimal = 0
        Dim draRem As Decimal = 0


        ' currCode must not be Nothing, since Trim is called on it; an empty value means all
        ' currencies in the filter below and in the row check.
        currCode = currCode.Trim()
        If Not String.IsNullOrWhiteSpace(syntheticAcc) Then
            If myReturnTAcc.AccLeaf Then
                If (boAnalytic1) Then
                    ' The balance is taken as of the day before the period starts, so it is the
                    ' opening balance of the period; for a period beginning on the 1st it is the
                    ' balance at the end of the previous day.
                    GetRemByAnalytic1(myReturnTAcc.AccountCode, analytic1Code, currCode, dBeginDate.AddDays(-1), dbcurrRem, dbRem)
                ElseIf (boAnalytic2) Then
                    GetRemByAnalytic2(myReturnTAcc.AccountCode, analytic2Code, currCode, dBeginDate.AddDays(-1), dbcurrRem, dbRem)
                End If
            Else
                ' For a non-leaf account, the opening balance is the sum over the leaf accounts
                ' the cache lists under it for this currency; for example, two leaves holding 500
                ' and -200 give an opening balance of 300.
                For Each liOfAcc As AccountsCacheRow In myBOS.Cache.Accounts().GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, myReturnTAcc.AccountCode, currCode, False, True)
                    If (boAnalytic1) Then
                        GetRemByAnalytic1(liOfAcc.Acc, analytic1Code, currCode, dBeginDate.AddDays(-1), cracurrCorr, draRem)
                    ElseIf (boAnalytic2) Then
                        GetRemByAnalytic2(liOfAcc.Acc, analytic2Code, currCode, dBeginDate.AddDays(-1), cracurrCorr, draRem)
                    End If
                    dbcurrRem += cracurrCorr
                    dbRem += draRem
                Next
            End If
        Else
            If boAnalytic1 Then
                ' With no account given, the analytic's remains rows supply the account and
                ' currency pairs to sum, and each pair's own currency code is passed to the
                ' balance call.
                Dim remList As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = GetAnalytic1RemainsRows(analytic1Code, currCode)
                For Each rem1In As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode In remList
                    GetRemByAnalytic1(rem1In.AccCode, myReturnTAcc.Analytic1Code, rem1In.CurrCode, dBeginDate.AddDays(-1), cracurrCorr, draRem)
                    dbcurrRem += cracurrCorr
                    dbRem += draRem
                Next
            ElseIf boAnalytic2 Then
                Dim remList As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = GetAnalytic2RemainsRows(analytic2Code, currCode)
                For Each rem1In As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode In remList
                    GetRemByAnalytic2(rem1In.AccCode, myReturnTAcc.Analytic2Code, rem1In.CurrCode, dBeginDate.AddDays(-1), cracurrCorr, draRem)
                    dbcurrRem += cracurrCorr
                    dbRem += draRem
                Next
            End If
        End If

        With myReturnTAcc
            ' The signed opening totals are handed to SplitRem together with the account type,
            ' which fills the debit and credit opening fields in both currency and national
            ' currency.
            SplitRem(dbcurrRem, .StartRemDbCurr, .StartRemCrCurr, .AccType)
            SplitRem(dbRem, .StartRemDbNCC, .StartRemCrNCC, .AccType)
        End With

        ' -- вывод проводок по корреспондирующим счетам --
        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' The old path calls a stored procedure chosen by the filtering analytic and by
                ' whether the other level is shown; only the procedure name, the parameters and
                ' the result columns matter here.
                If oldVersion Then
                    .CommandType = System.Data.CommandType.StoredProcedure
                    If boAnalytic1 Then
                        If showAnalytic2 Then
                            .CommandText = "asp_getTAccforAnalytic1ByAnalytic2"
                        Else
                            .CommandText = "asp_getTAccforAnalytic1"
                        End If
                        .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = analytic1Code
                    ElseIf boAnalytic2 Then
                        If showAnalytic1 Then
                            .CommandText = "asp_getTAccforAnalytic2byAnalytic1"
                        Else
                            .CommandText = "asp_getTAccforAnalytic2"
                        End If
                        .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = analytic2Code
                    End If
                    .Parameters.Add("@Leaf", SqlDbType.Bit).Value = myReturnTAcc.AccLeaf
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate
                    ' Without an account, an empty string is passed as @Acc.
                    If String.IsNullOrWhiteSpace(myReturnTAcc.AccountCode) Then
                        .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = ""
                    Else
                        If myReturnTAcc.AccLeaf Then
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = myReturnTAcc.AccountCode
                        Else
                            ' For a parent account, the procedure gets a LIKE pattern of the
                            ' account path followed by "!%", which matches the paths of accounts
                            ' nested under it.
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = myReturnTAcc.AccPath + "!%"
                        End If
                    End If
                Else
                    ' TEMP_ENTRIES splits each entry's amount by fDBCR: an entry with fDBCR = 1
                    ' puts fSUMM into fSUMMADB and 0 into fSUMMACR, and the other way round
                    ' otherwise; the same is done for the currency amounts.
                    .CommandText = " WITH TEMP_ENTRIES AS ( " +
                                   "      SELECT E.fACC, E.fACCCOR, E.fPARTID, E.fPARTIDCOR, E.fCUR, E.fCURCOR" +
                                   "      , (CASE WHEN E.fDBCR = 1 THEN E.fSUMM ELSE 0 END) AS fSUMMADB" +
                                   "      , (CASE WHEN E.fDBCR = 1 THEN 0 ELSE E.fSUMM END) AS fSUMMACR" +
                                   "      , (CASE WHEN E.fDBCR = 1 THEN E.fCURSUMM ELSE 0 END) AS fCURSUMMADB" +
                                   "      , (CASE WHEN E.fDBCR = 1 THEN 0 ELSE E.fCURSUMM END) AS fCURSUMMACR" +
                                   "      , E.fDBCR, E.fTRANS, E.fDATE, E.fBASE, E.fCOMMENT, E.fOP, E.fDOCNUM" +
                                   "      , COACOR.fCAPTION AS fCAPTION, COACOR.fPATH AS fPATH" +
                                   "      , IsNull(PART.fPARTCODE   , '') AS fPARTCODE" +
                                   "      , IsNull(PART.fCAPTION    , '') AS fPARTCAPTION" +
                                   "      , IsNull(PARTCOR.fPARTCODE, '') AS fPARTCORCODE" +
                                   "      , IsNull(PARTCOR.fCAPTION , '') AS fPARTCORCAPTION "

                    ' Analytic columns and joins are added only when that level filters or is
                    ' shown; the GetOrdinal calls after execution test the same conditions, so
                    ' both places must change together or GetOrdinal will not find a column.
                    If boAnalytic1 OrElse showAnalytic1 Then
                        .CommandText += ", E.fANALYTIC1 as fANALYTIC1CODE, IsNull(ANALYTIC1.fCAPTION, '') AS fANALYTIC1CAPTION " +
                                               ", E.fANALYTIC1COR AS fANALYTIC1CORCODE, IsNull(ANALYTIC1COR.fCAPTION, '') AS fANALYTIC1CORCAPTION "
                    End If

                    If boAnalytic2 OrElse showAnalytic2 Then
                        .CommandText += ", E.fANALYTIC2 AS fANALYTIC2CODE, IsNull(ANALYTIC2.fCAPTION, '') AS fANALYTIC2CAPTION " +
                                              ", E.fANALYTIC2COR AS fANALYTIC2CORCODE, IsNull(ANALYTIC2COR.fCAPTION, '') AS fANALYTIC2CORCAPTION "
                    End If

                    ' The order number requires the DOCUMENTS inner join added below, so when it
                    ' is requested, entries whose fBASE has no matching document fall out of the
                    ' report.
                    If orderByOrderNum Then
                        .CommandText += ", D.fORDERNUM AS fORDERNUM "
                    End If

                    ' ROW_NUMBER gives every entry a unique number in date, base and transaction
                    ' order; the compact step keeps the lowest number of each group and uses it to
                    ' join back to a single representative entry.
                    .CommandText += "    , CONVERT(int, ROW_NUMBER() OVER(ORDER BY E.fDATE, E.fBASE, E.fTRANS)) AS fROWNUM" +
                                    "      FROM ENTRIES AS E " +
                                    "          INNER JOIN CHARTOFACC AS COACOR " +
                                    "                  ON (E.fACCCOR = COACOR.fACC) "

                    ' CHARTOFACC is joined a second time only for the path filter on a parent
                    ' account that is added to the WHERE clause below.
                    If Not myReturnTAcc.AccLeaf AndAlso Not String.IsNullOrWhiteSpace(myReturnTAcc.AccountCode) Then
                        .CommandText += "      INNER JOIN CHARTOFACC AS COA " +
                                        "              ON (E.fACC = COA.fACC) "
                    End If
                    .CommandText += "     LEFT OUTER JOIN PARTNERS AS PART " +
                                    "                  ON (E.fPARTID = PART.fPARTID) " +
                                    "     LEFT OUTER JOIN PARTNERS AS PARTCOR " +
                                    "                  ON (E.fPARTIDCOR = PARTCOR.fPARTID) "

                    If boAnalytic1 OrElse showAnalytic1 Then
                        .CommandText += " LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1 " +
                                        "              ON (E.fANALYTIC1 = ANALYTIC1.fCODE) " +
                                        " LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1COR " +
                                        "              ON (E.fANALYTIC1COR = ANALYTIC1COR.fCODE) "
                    End If

                    If boAnalytic2 OrElse showAnalytic2 Then
                        .CommandText += " LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2 " +
                                        "              ON (E.fANALYTIC2 = ANALYTIC2.fCODE) " +
                                        " LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2COR " +
                                        "              ON (E.fANALYTIC2COR = ANALYTIC2COR.fCODE) "
                    End If

                    If orderByOrderNum Then
                        .CommandText += " INNER JOIN DOCUMENTS AS D " +
                                        "              ON (E.fBASE = D.fISN) "
                    End If

                    ' BETWEEN includes both ends, so entries dated on dEndDate are part of the
                    ' turnover.
                    .CommandText += "     WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd  "

                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate

                    If boAnalytic1 Then
                        .CommandText += "   AND E.fANALYTIC1 = @Analytic1 "
                        .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = analytic1Code
                    End If

                    If boAnalytic2 Then
                        .CommandText += "   AND E.fANALYTIC2 = @Analytic2 "
                        .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = analytic2Code
                    End If

                    If Not String.IsNullOrWhiteSpace(myReturnTAcc.AccountCode) Then
                        If myReturnTAcc.AccLeaf Then
                            .CommandText += " AND E.fACC = @Acc "
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = myReturnTAcc.AccountCode
                        Else
                            ' Entries of a parent account are matched by path, using the pattern
                            ' of the account path followed by "!%", through the COA join added
                            ' above.
                            .CommandText += " AND COA.fPATH LIKE @Acc "
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = myReturnTAcc.AccPath + "!%"
                        End If
                    End If

                    .CommandText += " ) " +
                                    ", TEMP_ENTRIES_COMPACT AS ( "

                    ' The grouping mode sets the granularity of report rows: one per base and
                    ' transaction, one per corresponding account, or one per corresponding account
                    ' per calendar month. Example: two entries of one transaction numbered 5 and 7
                    ' with debits 100 and 50 become a single row that shows entry 5's details and
                    ' a debit of 150.
                    If Not groupByCorrObject Then
                        .CommandText += " SELECT fBASE, fTRANS, MIN(fROWNUM) AS fROWNUM " +
                                        ", SUM(fSUMMADB) AS fSUMMADB, SUM(fSUMMACR) AS fSUMMACR " +
                                        ", SUM(fCURSUMMADB) AS fCURSUMMADB, SUM(fCURSUMMACR) AS fCURSUMMACR " +
                                        " FROM TEMP_ENTRIES " +
                                        " GROUP BY fBASE, fTRANS "
                    Else
                        If showMonthlyTurn Then
                            .CommandText += " SELECT fACCCOR, YEAR(fDATE) AS fDATE_YEAR, MONTH(fDATE) AS fDATE_MONTH, MIN(fROWNUM) AS fROWNUM " +
                                            ", SUM(fSUMMADB) AS fSUMMADB, SUM(fSUMMACR) AS fSUMMACR " +
                                            ", SUM(fCURSUMMADB) AS fCURSUMMADB, SUM(fCURSUMMACR) AS fCURSUMMACR " +
                                            " FROM TEMP_ENTRIES " +
                                            " GROUP BY fACCCOR, YEAR(fDATE), MONTH(fDATE)  "
                        Else
                            .CommandText += " SELECT fACCCOR, MIN(fROWNUM) AS fROWNUM " +
                                  ", SUM(fSUMMADB) AS fSUMMADB, SUM(fSUMMACR) AS fSUMMACR " +
                                  ", SUM(fCURSUMMADB) AS fCURSUMMADB, SUM(fCURSUMMACR) AS fCURSUMMACR " +
                                  " FROM TEMP_ENTRIES " +
                                  " GROUP BY fACCCOR "
                        End If
                    End If

                    ' Appends fCUR to the GROUP BY list that was just written, so amounts in
                    ' different currencies are never summed into the same row when a currency is
                    ' requested.
                    If Not String.IsNullOrWhiteSpace(currCode) Then
                        .CommandText += ", fCUR"
                    End If

                    ' The final SELECT takes descriptive columns from the representative entry and
                    ' the summed amounts from the compact group.
                    .CommandText += " ) " +
                        " SELECT E.fACC, E.fACCCOR, E.fPARTID, E.fPARTIDCOR, E.fCUR, E.fCURCOR " +
                        ", CE.fSUMMADB, CE.fSUMMACR, CE.fCURSUMMADB, CE.fCURSUMMACR " +
                        ", E.fDBCR, E.fTRANS, E.fDATE, E.fBASE, E.fCOMMENT, E.fOP, E.fDOCNUM " +
                        ", E.fCAPTION, E.fPATH, E.fPARTCODE, E.fPARTCAPTION, E.fPARTCORCODE, E.fPARTCORCAPTION "

                    If boAnalytic1 OrElse showAnalytic1 Then
                        .CommandText += ", E.fANALYTIC1CODE, E.fANALYTIC1CAPTION, E.fANALYTIC1CORCODE, E.fANALYTIC1CORCAPTION "
                    End If

                    If boAnalytic2 OrElse showAnalytic2 Then
                        .CommandText += ", E.fANALYTIC2CODE, E.fANALYTIC2CAPTION, E.fANALYTIC2CORCODE, E.fANALYTIC2CORCAPTION "
                    End If

                    Dim strOrderNum As String
                    strOrderNum = String.Empty

                    If orderByOrderNum Then
                        .CommandText += ", E.fORDERNUM "
                        strOrderNum = ", E.fORDERNUM "
                    End If

                    .CommandText += " FROM TEMP_ENTRIES_COMPACT AS CE " +
                        " INNER JOIN TEMP_ENTRIES AS E "

                    ' The join on fROWNUM as well as the group keys makes each group produce
                    ' exactly one row, because row numbers are unique.
                    If Not groupByCorrObject Then
                        .CommandText += "     ON (E.fBASE = CE.fBASE AND E.fTRANS = CE.fTRANS AND E.fROWNUM = CE.fROWNUM) " +
                                        " ORDER BY E.fDATE" + strOrderNum + ", E.fBASE, E.fTRANS "
                    Else
                        ' Monthly rows are ordered by year and month first, so each month's
                        ' corresponding accounts appear together.
                        If showMonthlyTurn Then
                            .CommandText += "     ON (E.fACCCOR = CE.fACCCOR AND YEAR(E.fDATE) = CE.fDATE_YEAR AND " +
                                "MONTH(E.fDATE) = CE.fDATE_MONTH AND E.fROWNUM = CE.fROWNUM) " +
                                " ORDER BY CE.fDATE_YEAR, CE.fDATE_MONTH, E.fACCCOR "
                        Else
                            .CommandText += "     ON (E.fACCCOR = CE.fACCCOR AND E.fROWNUM = CE.fROWNUM) " +
                                            " ORDER BY E.fACCCOR "
                        End If
                    End If

                End If

                Dim bIsCrRow As Boolean
                Dim iDateOrd, iTransOrd, iOpOrd, iBaseOrd As Integer
                Dim iCommentOrd As Integer, iOldAccOrd, iAccCorOrd As Integer
                Dim iDBCROrd, iSummOrd, iCurSummOrd As Integer
                Dim iPartIDOrd, iPartIDCorOrd, iDocNumOrd As Integer
                Dim iAnalytic1CodeOrd, iAnalytic1CaptOrd As Integer
                Dim iAnalytic1CodeCorOrd, iAnalytic1CaptCorOrd As Integer
                Dim iAnalytic2CodeOrd, iAnalytic2CaptOrd As Integer
                Dim iAnalytic2CodeCorOrd, iAnalytic2CaptCorOrd As Integer
                Dim iPartOrd, iPartCorOrd As Integer, iPartCaptOrd, iPartCaptCorOrd As Integer
                Dim iAccCaptionCorOrd, iAccPathCorOrd As Integer
                Dim iCurrDbOrd, iCurrCrOrd As Integer
                Dim iSumm1Ord, iSumm2Ord, iCurSumm1Ord, iCurSumm2Ord As Integer
                Dim iAnalyticCorOrd, iAnalyticCaptCorOrd As Integer

                ' Ordinals are looked up once, before the loop, and then reused for every row.
                Using rd As SqlClient.SqlDataReader = .ExecuteReader()

                    With rd
                        iDateOrd = .GetOrdinal("fDATE")
                        iDocNumOrd = .GetOrdinal("fDOCNUM")
                        iBaseOrd = .GetOrdinal("fBASE")
                        iTransOrd = .GetOrdinal("fTRANS")
                        iDBCROrd = .GetOrdinal("fDBCR")
                        iOpOrd = .GetOrdinal("fOP")
                        iCommentOrd = .GetOrdinal("fCOMMENT")
                        iOldAccOrd = .GetOrdinal("fACC")
                        iAccCorOrd = .GetOrdinal("fACCCOR")
                        iAccCaptionCorOrd = .GetOrdinal("fCAPTION")
                        iAccPathCorOrd = .GetOrdinal("fPATH")
                        iCurrDbOrd = .GetOrdinal("fCUR")
                        iCurrCrOrd = .GetOrdinal("fCURCOR")
                        iPartIDOrd = .GetOrdinal("fPARTID")
                        iPartIDCorOrd = .GetOrdinal("fPARTIDCOR")
                        iPartOrd = .GetOrdinal("fPARTCODE")
                        iPartCorOrd = .GetOrdinal("fPARTCORCODE")
                        iPartCaptOrd = .GetOrdinal("fPARTCAPTION")
                        iPartCaptCorOrd = .GetOrdinal("fPARTCORCAPTION")

                        ' The procedure returns one unsigned amount per entry, while the query
                        ' returns amounts already split into debit and credit columns.
                        If oldVersion Then
                            iSumm1Ord = .GetOrdinal("fSUMM")
                            iCurSumm1Ord = .GetOrdinal("fCURSUMM")
                        Else
                            iSumm1Ord = .GetOrdinal("fSUMMADB")
                            iSumm2Ord = .GetOrdinal("fSUMMACR")
                            iCurSumm1Ord = .GetOrdinal("fCURSUMMADB")
                            iCurSumm2Ord = .GetOrdinal("fCURSUMMACR")
                        End If

                        If boAnalytic1 OrElse showAnalytic1 Then
                            iAnalytic1CodeOrd = .GetOrdinal("fANALYTIC1CODE")
                            iAnalytic1CaptOrd = .GetOrdinal("fANALYTIC1CAPTION")
                            iAnalytic1CodeCorOrd = .GetOrdinal("fANALYTIC1CORCODE")
                            iAnalytic1CaptCorOrd = .GetOrdinal("fANALYTIC1CORCAPTION")
                        End If

                        If boAnalytic2 OrElse showAnalytic2 Then
                            iAnalytic2CodeOrd = .GetOrdinal("fANALYTIC2CODE")
                            iAnalytic2CaptOrd = .GetOrdinal("fANALYTIC2CAPTION")
                            iAnalytic2CodeCorOrd = .GetOrdinal("fANALYTIC2CORCODE")
                            iAnalytic2CaptCorOrd = .GetOrdinal("fANALYTIC2CORCAPTION")
                        End If

                        ' The single corresponding analytic column follows the filtering level,
                        ' with level 1 taking priority when both are set, like the header above.
                        If boAnalytic1 Then
                            iAnalyticCorOrd = .GetOrdinal("fANALYTIC1CORCODE")
                            iAnalyticCaptCorOrd = .GetOrdinal("fANALYTIC1CORCAPTION")
                        ElseIf boAnalytic2 Then
                            iAnalyticCorOrd = .GetOrdinal("fANALYTIC2CORCODE")
                            iAnalyticCaptCorOrd = .GetOrdinal("fANALYTIC2CORCAPTION")
                        End If

                    End With

                    Do While rd.Read()
                        ' Проверка кода валюты
                        If String.IsNullOrWhiteSpace(currCode) OrElse rd.GetString(iCurrDbOrd).Trim() = currCode Then
                            Dim newTAcc As New TAccountRow
                            With newTAcc
                                .AccountCode = myReturnTAcc.AccountCode
                                .CurrCode = currCode
                                .PartCode = myReturnTAcc.PartCode
                                .PartID = myReturnTAcc.PartID

                                ' When fDBCR is true, the entry's own account, currency and
                                ' partner form the debit side and the corresponding ones form the
                                ' credit side; when it is false, the two sides are swapped.
                                bIsCrRow = rd.GetBoolean(iDBCROrd)

                                If oldVersion Then
                                    ' On the old path the single amount is placed on the debit or
                                    ' credit side by that flag, and the other side keeps its
                                    ' default.
                                    If bIsCrRow Then
                                        .SummDbCurr = rd.GetDecimal(iCurSumm1Ord)
                                        .SummDbNCC = rd.GetDecimal(iSumm1Ord)
                                    Else
                                        .SummCrCurr = rd.GetDecimal(iCurSumm1Ord)
                                        .SummCrNCC = rd.GetDecimal(iSumm1Ord)
                                    End If
                                Else
                                    .SummDbCurr = rd.GetDecimal(iCurSumm1Ord)
                                    .SummDbNCC = rd.GetDecimal(iSumm1Ord)
                                    .SummCrCurr = rd.GetDecimal(iCurSumm2Ord)
                                    .SummCrNCC = rd.GetDecimal(iSumm2Ord)
                                End If

                                ' Each debit or credit field takes the own-side or the
                                ' corresponding-side column depending on the flag, so one entry
                                ' layout fills both sides.
                                .AccountCodeDb = rd.GetString(If(bIsCrRow, iOldAccOrd, iAccCorOrd))
                                .CurrCodeDb = rd.GetString(If(bIsCrRow, iCurrDbOrd, iCurrCrOrd))
                                .PartDbID = rd.GetInt32(If(bIsCrRow, iPartIDOrd, iPartIDCorOrd))
                                .PartCodeDb = rd.GetString(If(bIsCrRow, iPartOrd, iPartCorOrd))
                                .PartCaptionDb = rd.GetString(If(bIsCrRow, iPartCaptOrd, iPartCaptCorOrd))

                                .AccountCodeCr = rd.GetString(If(bIsCrRow, iAccCorOrd, iOldAccOrd))
                                .CurrCodeCr = rd.GetString(If(bIsCrRow, iCurrCrOrd, iCurrDbOrd))
                                .PartCrID = rd.GetInt32(If(bIsCrRow, iPartIDCorOrd, iPartIDOrd))
                                .PartCodeCr = rd.GetString(If(bIsCrRow, iPartCorOrd, iPartOrd))
                                .PartCaptionCr = rd.GetString(If(bIsCrRow, iPartCaptCorOrd, iPartCaptOrd))

                                .OpDate = rd.GetDateTime(iDateOrd)
                                .DocNum = rd.GetString(iDocNumOrd)
                                .Base = rd.GetGuid(iBaseOrd)
                                .Trans = rd.GetInt16(iTransOrd)
                                .Op = rd.GetString(iOpOrd)
                                .Comment = rd.GetString(iCommentOrd)
                                ' The corresponding-account fields always come from the
                                ' corresponding columns, whatever the direction of the entry.
                                .AccountCodeCorr = rd.GetString(iAccCorOrd)
                                .AccountCaptionCorr = rd.GetString(iAccCaptionCorOrd)
                                .AccountPathCorr = rd.GetString(iAccPathCorOrd)
                                .PartIDCorr = rd.GetInt32(iPartIDCorOrd)
                                .PartCodeCorr = rd.GetString(iPartCorOrd)
                                .PartCaptionCorr = rd.GetString(iPartCaptCorOrd)

                                .AnalyticCorr = rd.GetString(iAnalyticCorOrd)
                                .AnalyticCaptionCorr = rd.GetString(iAnalyticCaptCorOrd)

                                ' Per-side analytic details are filled only when the caller asked
                                ' to show that level; the ordinals used here were looked up under
                                ' a condition that includes showAnalytic1.
                                If (showAnalytic1) Then
                                    .Analytic1CodeDb = rd.GetString(If(bIsCrRow, iAnalytic1CodeOrd, iAnalytic1CodeCorOrd))
                                    .Analytic1CaptionDb = rd.GetString(If(bIsCrRow, iAnalytic1CaptOrd, iAnalytic1CaptCorOrd))
                                    .Analytic1CodeCr = rd.GetString(If(bIsCrRow, iAnalytic1CodeCorOrd, iAnalytic1CodeOrd))
                                    .Analytic1CaptionCr = rd.GetString(If(bIsCrRow, iAnalytic1CaptCorOrd, iAnalytic1CaptOrd))
                                End If

                                If (showAnalytic2) Then
                                    .Analytic2CodeDb = rd.GetString(If(bIsCrRow, iAnalytic2CodeOrd, iAnalytic2CodeCorOrd))
                                    .Analytic2CaptionDb = rd.GetString(If(bIsCrRow, iAnalytic2CaptOrd, iAnalytic2CaptCorOrd))
                                    .Analytic2CodeCr = rd.GetString(If(bIsCrRow, iAnalytic2CodeCorOrd, iAnalytic2CodeOrd))
                                    .Analytic2CaptionCr = rd.GetString(If(bIsCrRow, iAnalytic2CaptCorOrd, iAnalytic2CaptOrd))
                                End If

                            End With

                            With myReturnTAcc
                                ' Turnovers add up only the rows that passed the currency check,
                                ' so the totals match the listed rows.
                                .TurnOverDbCurr += newTAcc.SummDbCurr
                                .TurnOverCrCurr += newTAcc.SummCrCurr
                                .TurnOverDbNCC += newTAcc.SummDbNCC
                                .TurnOverCrNCC += newTAcc.SummCrNCC

                                .TAccountRows.Add(newTAcc)
                            End With

                        End If
                    Loop

                End Using
            End With
        End Using

        ' остаток на конец
        With myReturnTAcc
            ' Closing balance is the opening balance plus debit turnover minus credit turnover;
            ' for example, an opening of 1000 with debits of 300 and credits of 200 gives 1100,
            ' which SplitRem then divides into debit and credit fields.
            dbcurrRem += .TurnOverDbCurr - .TurnOverCrCurr

            SplitRem(dbcurrRem, .EndRemDbCurr, .EndRemCrCurr, .AccType)

            dbRem += .TurnOverDbNCC - .TurnOverCrNCC
            SplitRem(dbRem, .EndRemDbNCC, .EndRemCrNCC, .AccType)

        End With

        Return myReturnTAcc
    End Function

    ''' <summary>
    ''' Reads the initial and current balances for one exact key. The Init outputs are reset to
    ''' zero, while NCCRem and CurrRem keep the caller's values when no row matches; bHasRows tells
    ''' the two cases apart.
    ''' </summary>
    Public Sub GetInitRem(ByVal SyntheticAcc As String, intPartID As Integer, ByVal Analytic1Code As String, ByVal Analytic2Code As String, ByVal CurrCode As String, ByRef InitNCCRem As Decimal, ByRef InitCurrRem As Decimal, Optional ByRef NCCRem As Decimal = Nothing, Optional ByRef CurrRem As Decimal = Nothing, Optional ByRef bHasRows As Boolean = False)
        Using rc As New SqlClient.SqlCommand
            rc.Connection = myBOS.Connection
            rc.CommandTimeout = myBOS.ReportQueryTimeout

            ' All five key columns are compared by equality, so an empty analytic code only
            ' matches rows stored with that exact value.
            rc.CommandText = " Select fREM, fCURREM, fINITREM, fINITCURREM FROM ACCREST " _
                & " WHERE fACC = @Acc And fPARTID = @PartID  " _
                & " And fANALYTIC1 = @Analytic1 And fANALYTIC2 = @Analytic2 And fCUR = @CurrCode "

            With rc
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1Code
                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2Code
                ' The currency parameter is a fixed-length three-character value.
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
            End With
            ' Zeroing the Init outputs first means a missing key reads as a zero initial balance.
            InitNCCRem = 0
            InitCurrRem = 0

            Using rd As SqlClient.SqlDataReader = rc.ExecuteReader()
                With rd
                    bHasRows = .HasRows
                    ' Only the first matching row is read; any further rows with the same key are
                    ' ignored.
                    If .Read Then
                        InitNCCRem = .GetDecimal(.GetOrdinal("fINITREM"))
                        InitCurrRem = .GetDecimal(.GetOrdinal("fINITCURREM"))
                        NCCRem = .GetDecimal(.GetOrdinal("fREM"))
                        CurrRem = .GetDecimal(.GetOrdinal("fCURREM"))
                    End If
                End With
            End Using
        End Using
    End Sub

End Class
