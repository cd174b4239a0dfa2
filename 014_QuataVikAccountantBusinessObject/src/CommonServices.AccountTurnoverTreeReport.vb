' Builds, without executing, one SQL Server command that returns balances and debit and credit
' turnovers for a chart-of-accounts tree over a date range, optionally broken down by partner and
' by two analytic dimensions. Each breakdown is a family of four common table expressions. REM
' sums stored rests from ACCREST per key, and TURN_REM holds signed totals of ENTRIES dated after
' @DateEnd, which are subtracted from those rests. TURN_DB and TURN_CR hold debit and credit sums
' inside the period. The method builds string fragments for each family under the option flags,
' emits every CTE first, then one SELECT per family joined by UNION and tagged with an fROWTYPE
' from '1' to '4'. A single ORDER BY, grown alongside the fragments, closes the text.
Imports Quatavik.Core.GE
Imports QuataVik.Core
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports QuataVik.Accountant.CommonInterfaces
Imports QuataVik.Accountant.BusinessObjects.Settings
Imports QuataVik.Accountant.BusinessObjects.CommonCollections

Partial Public Class CommonServices
    Inherits CommonServicesBase


    ''' <summary>
    ''' Returns a configured but unexecuted SqlCommand; the caller runs it and disposes it. The
    ''' account-level part (fROWTYPE '1') is always present. ShowPartners, ShowAnalytic1 and
    ''' ShowAnalytic2 each add another CTE family and UNION part, with row types '2', '3' and '4'.
    ''' ShowLastLevel switches between a flat list ordered by account and a full tree ordered by
    ''' path descending. ShowNullRows only matters together with ShowLastLevel. SyntAccBalanceType
    ''' values other than "1" and "2" add no off-balance filter.
    ''' </summary>
    Friend Function NewCreateRSForAccRemAndTurnOverForTreeView(ByVal SyntheticAcc As String, ByVal SyntAccBalanceType As String,
                                                     ByVal DateBegin As DateTime, ByVal DateEnd As DateTime,
                                                     ByVal ReportCurr As String, ByVal ReportCurrType As String,
                                                     ByVal ShowLastLevel As Boolean, ByVal ShowPartners As Boolean,
                                                     ByVal ShowAnalytic1 As Boolean, ByVal ShowAnalytic2 As Boolean,
                                                     ByVal ShowNullRows As Boolean) As SqlClient.SqlCommand

        'Արժույթները ըստ տեսակի
        'ReportCurrType='1'	-- Հաշվապահական արժույթ
        'ReportCurrType='0'	-- ԲՀԳ

        'Արժեքների սյունակների նշանակումը
        '   fREM - Մնացորդ
        '   fCURREM - Մնացորդ օտար արժույթով
        '   fTURNDBSUMM - Դեպի դեբետ շրջանառություն
        '   fTURNDBCURSUMM - Դեպի դեբետ շրջանառություն օտար արժույթով
        '   fTURNCRSUMM - Դեպի կրեդիտ շրջանառություն
        '   fTURNCRCURSUMM - Դեպի կրեդիտ շրջանառություն օտար արժույթով


        '   SyntAccBalanceType='0'	--'Ներառյալ արտահաշվեկշռայինները'
        '   SyntAccBalanceType='1'	-- Միայն հաշվեկշռայինները
        '   SyntAccBalanceType='2'	-- Միայն արտահաշվեկշռայինները
        Dim SelectStringLevel4 As String
        'Elementary queries
        Dim ElementaryQueryPart1 As String
        ' Role of each fragment: ElementaryQueryPart1 is the select list of the REM CTE, and
        ' AccOnAlies2 is its GROUP BY list. ElementaryQueryPart2 is both the key select list and
        ' the GROUP BY list of the three turnover CTEs. SelectStringLevel4 is the outer SELECT of
        ' the UNION part, and the ConditionREM_TURN_* strings are the ON predicates joining REM to
        ' each turnover CTE. A key added to one of these must be added to all of them, or the
        ' GROUP BY or the joins stop matching.
        Dim ElementaryQueryPart2 As String
        Dim AdditionalJoins As String = ""
        Dim AccOnAlies2 As String
        Dim ConditionREM_TURN_REM As String
        Dim ConditionREM_TURN_DB As String
        Dim ConditionREM_TURN_CR As String

        ' The partner (_P), analytic-1 (_AN1) and analytic-2 (_AN2) fragment sets mirror the
        ' account-level roles. They start empty and are filled and used only inside the branch of
        ' their own flag.
        Dim ElementaryQueryPart1_Partners As String = ""
        Dim ElementaryQueryPart2_Partners As String = ""
        Dim SelectStringLevel4_Partners As String = ""
        Dim AdditionalJoins_Partners As String = ""
        Dim AccOnAlies2_Partners As String = ""
        Dim ConditionREM_TURN_REM_P As String = ""
        Dim ConditionREM_TURN_DB_P As String = ""
        Dim ConditionREM_TURN_CR_P As String = ""

        Dim SelectStringLevel4_Analytics1 As String = ""
        Dim ElementaryQueryPart1_Analytics1 As String = ""
        Dim ElementaryQueryPart2_Analytics1 As String = ""
        ' GROUP BY key list for the analytic-1 turnover CTEs. It is kept apart from
        ' ElementaryQueryPart2_Analytics1 because that select list can carry aliased constants
        ' such as "-1 AS fPARTID", which are not valid inside a GROUP BY clause.
        Dim TurnoverConditionDB_Analytics1 As String = ""
        Dim AdditionalJoins_Analytics1 As String = ""
        Dim AccOnAlies2_Analytics1 As String = ""
        Dim ConditionREM_TURN_REM_AN1 As String = ""
        Dim ConditionREM_TURN_DB_AN1 As String = ""
        Dim ConditionREM_TURN_CR_AN1 As String = ""

        Dim SelectStringLevel4_Analytics2 As String = ""
        Dim ElementaryQueryPart1_Analytics2 As String = ""
        Dim ElementaryQueryPart2_Analytics2 As String = ""
        Dim TurnoverConditionDB_Analytics2 As String = ""
        Dim AdditionalJoins_Analytics2 As String = ""
        Dim AccOnAlies2_Analytics2 As String = ""
        Dim ConditionREM_TURN_REM_AN2 As String = ""
        Dim ConditionREM_TURN_DB_AN2 As String = ""
        Dim ConditionREM_TURN_CR_AN2 As String = ""

        ' Trailing ORDER BY clause, extended with one key for each dimension that gets enabled.
        ' Because it is appended last, it sorts the whole UNION result.
        Dim TurnoverConditions As String
        Dim GetTurnoverCmd As System.Data.SqlClient.SqlCommand
        GetTurnoverCmd = New System.Data.SqlClient.SqlCommand
        With GetTurnoverCmd
            ' Connection and timeout come from the business-object services instance. Report
            ' queries use their own timeout value, since the unions over ENTRIES can run long.
            .Connection = myBOS.Connection()
            .CommandTimeout = myBOS.ReportQueryTimeout

            ' Account code is the base key of every REM and turnover CTE. The join predicates
            ' below start from it, and the other keys are appended with AND.
            ElementaryQueryPart1 = "SELECT C.fACC "
            ElementaryQueryPart2 = "fACC "
            AccOnAlies2 = "C.fACC "
            SelectStringLevel4 = "SELECT REM.fACC "

            ConditionREM_TURN_REM = "REM.fACC = TURN_REM.fACC "
            ConditionREM_TURN_DB = "REM.fACC = TURN_DB.fACC "
            ConditionREM_TURN_CR = "REM.fACC = TURN_CR.fACC "

            ' In tree mode, rows come out by fPATH descending, so children precede their parent.
            ' For example, with paths "1", "1!10" and "1!10!100", the order is "1!10!100", "1!10",
            ' "1". In last-level mode, rows come out by account code ascending.
            If Not ShowLastLevel Then
                TurnoverConditions = "ORDER BY REM.fPATH DESC "
            Else
                TurnoverConditions = "ORDER BY REM.fACC "
            End If

            ' Currency-split mode turns on when a report currency is given, or when ReportCurrType
            ' is anything but "1". Every grouping and join then also keys on fCUR. With
            ' ReportCurrType "1" and a blank ReportCurr, fCUR is left out, and rests and turnovers
            ' are summed across all currencies of an account.
            If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then    'Հաշվետու առումներում տրված արժույթի առումով
                ElementaryQueryPart1 = ElementaryQueryPart1 & ", ISNULL(R.fCUR, '') AS fCUR "
                AccOnAlies2 = AccOnAlies2 & ", R.fCUR "
                ElementaryQueryPart2 = ElementaryQueryPart2 & ", fCUR"
                SelectStringLevel4 = SelectStringLevel4 & ", REM.fCUR "
                TurnoverConditions = TurnoverConditions & ", REM.fCUR "
                If Not ShowLastLevel Then
                    TurnoverConditions = TurnoverConditions & "DESC "
                End If
                ConditionREM_TURN_REM = ConditionREM_TURN_REM & " AND REM.fCUR = TURN_REM.fCUR "
                ConditionREM_TURN_DB = ConditionREM_TURN_DB & " AND REM.fCUR = TURN_DB.fCUR "
                ConditionREM_TURN_CR = ConditionREM_TURN_CR & " AND REM.fCUR = TURN_CR.fCUR "
            End If

            ' Aggregates the stored rests per key. ISNULL turns the NULL sums of chart accounts
            ' that have no ACCREST rows into 0, so those rows still subtract and compare as
            ' numbers further on. C.fANALYTIC1 and C.fANALYTIC2 become fBYAN1 and fBYAN2, freeing
            ' the names fANALYTIC1 and fANALYTIC2 for the breakdown values.
            ElementaryQueryPart1 = ElementaryQueryPart1 & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, " _
            & "C.fANALYTIC1 AS fBYAN1 , C.fANALYTIC2 AS fBYAN2, C.fOFFBALANCE, C.fPATH, C.fPARENT , ISNULL(SUM(R.fREM),0) AS fREM, " _
            & "ISNULL(SUM(R.fCURREM),0) AS fCURREM "

            ' Lists every non-aggregated column of the REM select so the GROUP BY is valid. It
            ' must stay in step with ElementaryQueryPart1.
            AccOnAlies2 = AccOnAlies2 & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, " _
            & "C.fANALYTIC1 , C.fANALYTIC2, C.fOFFBALANCE, C.fPATH, C.fPARENT "

            ' Outer select of the account-level part. Constant -1 and '' fill the partner and
            ' analytic columns. The column count and order set here (fACC, optional fCUR, fPARTID,
            ' fPARTCODE, fANALYTIC1, fANALYTIC2, fCAPTION, fROWTYPE, ...) must be matched by every
            ' UNION part below. For example, a stored rest of 1000 with a TURN_REM sum of 150
            ' reports fREM 850.
            SelectStringLevel4 = SelectStringLevel4 & ", -1 AS fPARTID, '' AS fPARTCODE, " _
            & "'' AS fANALYTIC1, '' AS fANALYTIC2 , REM.fCAPTION, '1' AS fROWTYPE, REM.fTYPE, REM.fLEAF, REM.fIDENT , " _
            & "REM.fBYAN1, REM.fBYAN2, REM.fOFFBALANCE, REM.fPATH, REM.fPARENT , " _
            & "(REM.fREM - ISNULL(TURN_REM.fSUMM, 0)) AS fREM , (REM.fCURREM - ISNULL(TURN_REM.fCURSUMM, 0)) AS fCURREM , " _
            & "ISNULL(TURN_DB.fSUMM, 0) As fTURNDBSUMM, ISNULL(TURN_DB.fCURSUMM, 0) AS fTURNDBCURSUMM , " _
            & "ISNULL(TURN_CR.fSUMM, 0) As fTURNCRSUMM, ISNULL(TURN_CR.fCURSUMM, 0) AS fTURNCRCURSUMM "

            'Ձևավորումը
            .CommandText = "WITH REM AS ( " & ElementaryQueryPart1 & " FROM CHARTOFACC AS C "

            ' Last-level mode keeps only accounts that have ACCREST rows. Tree mode uses an outer
            ' join, so every chart account, including parent nodes without rests, yields a REM row
            ' with zero sums.
            If ShowLastLevel Then
                .CommandText = .CommandText & "INNER JOIN ACCREST AS R "
            Else
                .CommandText = .CommandText & "LEFT OUTER JOIN ACCREST AS R "
            End If
            ' TURN_REM signs entries by fDBCR: 0 counts negative, any other value positive. For
            ' example, after @DateEnd a debit of 200 (fDBCR = 1) and a credit of 50 (fDBCR = 0)
            ' give fSUMM 150, which the outer select subtracts from REM.fREM. TURN_DB and TURN_CR
            ' sum fDBCR 1 and 0 entries within the period; BETWEEN includes both end dates.
            .CommandText = .CommandText & "     ON C.fACC = R.fACC " _
            & "GROUP BY " & AccOnAlies2 & " ), " _
            & "TURN_REM AS ( " _
            & "     SELECT " & ElementaryQueryPart2 _
            & "      , SUM(CASE fDBCR WHEN 0 Then -fSUMM ELSE fSUMM END) AS fSUMM " _
            & "     , SUM(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS fCURSUMM " _
            & "     FROM ENTRIES " _
            & "     WHERE fDATE > @DateEnd " _
            & "     GROUP BY " & ElementaryQueryPart2 & " ), " _
            & "TURN_DB AS ( " _
            & "     SELECT " & ElementaryQueryPart2 _
            & "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " _
            & "     FROM ENTRIES " _
            & "     WHERE fDBCR = 1 AND fDATE BETWEEN @DateBegin AND @DateEnd " _
            & "     GROUP BY " & ElementaryQueryPart2 & " ), " _
            & "TURN_CR AS ( " _
            & "     SELECT " & ElementaryQueryPart2 _
            & "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " _
            & "     FROM ENTRIES " _
            & "     WHERE fDBCR = 0 AND fDATE BETWEEN @DateBegin AND @DateEnd " _
            & "     GROUP BY " & ElementaryQueryPart2 & " ) "


            ' Partner breakdown: same four-CTE pattern keyed additionally by fPARTID, with
            ' fROWTYPE '2' rows captioned from PARTNERS.
            If ShowPartners Then


                ElementaryQueryPart1_Partners = "SELECT C.fACC "
                ElementaryQueryPart2_Partners = "fACC "
                AccOnAlies2_Partners = "C.fACC "

                SelectStringLevel4_Partners = "SELECT REM_P.fACC "
                ConditionREM_TURN_REM_P = "REM_P.fACC = TURN_REM_P.fACC "
                ConditionREM_TURN_DB_P = "REM_P.fACC = TURN_DB_P.fACC "
                ConditionREM_TURN_CR_P = "REM_P.fACC = TURN_CR_P.fACC "

                ' Uses the same currency-split test as the account level. Both parts therefore
                ' agree on whether the fCUR column exists, which the UNION needs.
                If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then    'Հաշվետու առումներում տրված արժույթի առումով
                    ElementaryQueryPart1_Partners = ElementaryQueryPart1_Partners & ", ISNULL(R.fCUR, '') AS fCUR "
                    AccOnAlies2_Partners = AccOnAlies2_Partners & ", R.fCUR "
                    ElementaryQueryPart2_Partners = ElementaryQueryPart2_Partners & ", fCUR"

                    SelectStringLevel4_Partners = SelectStringLevel4_Partners & ", REM_P.fCUR "

                    ConditionREM_TURN_REM_P = ConditionREM_TURN_REM_P & " AND REM_P.fCUR = TURN_REM_P.fCUR "
                    ConditionREM_TURN_DB_P = ConditionREM_TURN_DB_P & " AND REM_P.fCUR = TURN_DB_P.fCUR "
                    ConditionREM_TURN_CR_P = ConditionREM_TURN_CR_P & " AND REM_P.fCUR = TURN_CR_P.fCUR "
                End If

                ' ISNULL(R.fPARTID, -1) would map missing rest rows to -1. The REM_P WHERE clause
                ' below drops -1 anyway, so partner rows only come from real partner rests.
                ElementaryQueryPart1_Partners = ElementaryQueryPart1_Partners _
                & ", ISNULL(R.fPARTID, -1) AS fPARTID " _
                & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fANALYTIC1 AS fBYAN1 , C.fANALYTIC2 AS fBYAN2, C.fOFFBALANCE, C.fPATH, C.fPARENT " _
                & ", ISNULL(SUM(R.fREM),0) AS fREM, ISNULL(SUM(R.fCURREM),0) AS fCURREM "

                ' GROUP BY for REM_P. It adds R.fPARTID so rests are summed per account, currency
                ' and partner.
                AccOnAlies2_Partners = AccOnAlies2_Partners & ", R.fPARTID " _
                & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, C.fANALYTIC1 , C.fANALYTIC2, C.fOFFBALANCE, C.fPATH, C.fPARENT "

                ElementaryQueryPart2_Partners = ElementaryQueryPart2_Partners & ", fPARTID "


                ' Partner caption and code come from PARTNERS through a left join, so an fPARTID
                ' with no PARTNERS row still appears, with '' for both. Column positions match the
                ' account-level select.
                SelectStringLevel4_Partners = SelectStringLevel4_Partners _
                & ", REM_P.fPARTID, ISNULL(PART.fPARTCODE, '') AS fPARTCODE , '' AS fANALYTIC1, " _
                & "'' AS fANALYTIC2 , ISNULL(PART.fCAPTION, '') AS fCAPTION, " _
                & "'2' AS fROWTYPE , REM_P.fTYPE, REM_P.fLEAF, REM_P.fIDENT, REM_P.fBYAN1 , REM_P.fBYAN2, " _
                & "REM_P.fOFFBALANCE, REM_P.fPATH, REM_P.fPARENT , (REM_P.fREM - ISNULL(TURN_REM_P.fSUMM, 0)) " _
                & "AS fREM , (REM_P.fCURREM - ISNULL(TURN_REM_P.fCURSUMM, 0)) AS fCURREM , " _
                & "ISNULL(TURN_DB_P.fSUMM, 0) As fTURNDBSUMM, ISNULL(TURN_DB_P.fCURSUMM, 0) AS fTURNDBCURSUMM , " _
                & "ISNULL(TURN_CR_P.fSUMM, 0) As fTURNCRSUMM, ISNULL(TURN_CR_P.fCURSUMM, 0) AS fTURNCRCURSUMM "


                ' The bare name fPARTID resolves against the UNION output. Account-level rows
                ' carry -1 there, so within one account and currency the account row sorts at one
                ' end of its partner rows.
                TurnoverConditions = TurnoverConditions & ", fPARTID "
                If Not ShowLastLevel Then
                    TurnoverConditions = TurnoverConditions & "DESC "
                End If


                ' Turnovers must match on partner too; otherwise one partner's movements would be
                ' joined to every partner row of the account.
                ConditionREM_TURN_REM_P = ConditionREM_TURN_REM_P & " AND REM_P.fPARTID = TURN_REM_P.fPARTID "
                ConditionREM_TURN_DB_P = ConditionREM_TURN_DB_P & " AND REM_P.fPARTID = TURN_DB_P.fPARTID "
                ConditionREM_TURN_CR_P = ConditionREM_TURN_CR_P & " AND REM_P.fPARTID = TURN_CR_P.fPARTID "


                ' Attached only to the partner UNION part. REM_P is the alias it joins on.
                AdditionalJoins_Partners = AdditionalJoins_Partners _
                & "LEFT OUTER JOIN PARTNERS AS PART " _
                & "     ON REM_P.fPARTID = PART.fPARTID "

                ' The WHERE keeps accounts with fIDENT = 1 and rest rows whose fPARTID isn't -1.
                ' Because it tests R columns, chart rows without rests drop out despite the outer
                ' join. The turnover CTEs likewise skip entries with fPARTID -1.
                .CommandText = .CommandText & ", REM_P AS ( " & ElementaryQueryPart1_Partners _
                & " FROM CHARTOFACC AS C " _
                & "LEFT OUTER JOIN ACCREST AS R " _
                & "     ON C.fACC = R.fACC WHERE C.fIDENT = 1 AND R.fPARTID <> -1 " _
                & "GROUP BY " & AccOnAlies2_Partners & " ), " _
                & "TURN_REM_P AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Partners _
                & "      , SUM(CASE fDBCR WHEN 0 Then -fSUMM ELSE fSUMM END) AS fSUMM " _
                & "     , SUM(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fPARTID <> -1 AND fDATE > @DateEnd " _
                & "     GROUP BY " & ElementaryQueryPart2_Partners & " ), " _
                & "TURN_DB_P AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Partners _
                & "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fDBCR = 1 AND fPARTID <> -1 AND fDATE BETWEEN @DateBegin AND @DateEnd " _
                & "     GROUP BY " & ElementaryQueryPart2_Partners & " ), " _
                & "TURN_CR_P AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Partners _
                & "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fDBCR = 0 AND fPARTID <> -1 AND fDATE BETWEEN @DateBegin AND @DateEnd " _
                & "     GROUP BY " & ElementaryQueryPart2_Partners & " ) "

            End If

            ' Analytic-1 breakdown, with fROWTYPE '3' and captions from ANALYTICGROUPS1. It keys
            ' by account, optional currency, optional partner, and the fANALYTIC1 code.
            If ShowAnalytic1 Then
                ElementaryQueryPart1_Analytics1 = "SELECT C.fACC "
                ElementaryQueryPart2_Analytics1 = "fACC "
                TurnoverConditionDB_Analytics1 = "fACC "
                AccOnAlies2_Analytics1 = "C.fACC "

                SelectStringLevel4_Analytics1 = "SELECT REM_AN1.fACC "
                ConditionREM_TURN_REM_AN1 = "REM_AN1.fACC = TURN_REM_AN1.fACC "
                ConditionREM_TURN_DB_AN1 = "REM_AN1.fACC = TURN_DB_AN1.fACC "
                ConditionREM_TURN_CR_AN1 = "REM_AN1.fACC = TURN_CR_AN1.fACC "

                If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then    'Հաշվետու առումներում տրված արժույթի առումով
                    ElementaryQueryPart1_Analytics1 = ElementaryQueryPart1_Analytics1 & ", ISNULL(R.fCUR, '') AS fCUR "
                    AccOnAlies2_Analytics1 = AccOnAlies2_Analytics1 & ", R.fCUR "
                    ElementaryQueryPart2_Analytics1 = ElementaryQueryPart2_Analytics1 & ", fCUR "
                    TurnoverConditionDB_Analytics1 = TurnoverConditionDB_Analytics1 & " , fCUR "

                    SelectStringLevel4_Analytics1 = SelectStringLevel4_Analytics1 & ", REM_AN1.fCUR "

                    ConditionREM_TURN_REM_AN1 = ConditionREM_TURN_REM_AN1 & " AND REM_AN1.fCUR = TURN_REM_AN1.fCUR "
                    ConditionREM_TURN_DB_AN1 = ConditionREM_TURN_DB_AN1 & " AND REM_AN1.fCUR = TURN_DB_AN1.fCUR "
                    ConditionREM_TURN_CR_AN1 = ConditionREM_TURN_CR_AN1 & " AND REM_AN1.fCUR = TURN_CR_AN1.fCUR "
                End If

                ' With partners shown, analytic rows are split per partner as well, and joins
                ' compare fPARTID. Otherwise both sides carry a constant -1 and joins ignore it,
                ' so turnovers are summed across partners.
                If ShowPartners Then
                    ElementaryQueryPart1_Analytics1 = ElementaryQueryPart1_Analytics1 & ", ISNULL(R.fPARTID, -1) AS fPARTID "
                    AccOnAlies2_Analytics1 = AccOnAlies2_Analytics1 & ", R.fPARTID "
                    ElementaryQueryPart2_Analytics1 = ElementaryQueryPart2_Analytics1 & ", fPARTID "
                    TurnoverConditionDB_Analytics1 = TurnoverConditionDB_Analytics1 & ", fPARTID "

                    ConditionREM_TURN_REM_AN1 = ConditionREM_TURN_REM_AN1 & " AND REM_AN1.fPARTID = TURN_REM_AN1.fPARTID "
                    ConditionREM_TURN_DB_AN1 = ConditionREM_TURN_DB_AN1 & " AND REM_AN1.fPARTID = TURN_DB_AN1.fPARTID "
                    ConditionREM_TURN_CR_AN1 = ConditionREM_TURN_CR_AN1 & " AND REM_AN1.fPARTID = TURN_CR_AN1.fPARTID "
                Else
                    ' The constant is selected but not grouped. TurnoverConditionDB_Analytics1
                    ' gets nothing in this branch, which keeps the turnover GROUP BY valid.
                    ElementaryQueryPart1_Analytics1 = ElementaryQueryPart1_Analytics1 & ", -1 AS fPARTID "
                    ElementaryQueryPart2_Analytics1 = ElementaryQueryPart2_Analytics1 & ", -1 AS fPARTID "
                End If


                ' Analytic-1 code from the rest row; it is grouped as is, without ISNULL.
                ElementaryQueryPart1_Analytics1 = ElementaryQueryPart1_Analytics1 & ", R.fANALYTIC1 "
                AccOnAlies2_Analytics1 = AccOnAlies2_Analytics1 & ", R.fANALYTIC1 "

                ElementaryQueryPart2_Analytics1 = ElementaryQueryPart2_Analytics1 & ", fANALYTIC1 "
                TurnoverConditionDB_Analytics1 = TurnoverConditionDB_Analytics1 & ", fANALYTIC1 "

                ' fPARTID sits in the same column position as in the other parts. It is either the
                ' real partner or the -1 constant from the branch above.
                SelectStringLevel4_Analytics1 = SelectStringLevel4_Analytics1 _
                & ", REM_AN1.fPARTID "

                ' The partner code is looked up only when partner splitting is on. Otherwise ''
                ' keeps the column present for the UNION.
                If ShowPartners Then
                    SelectStringLevel4_Analytics1 = SelectStringLevel4_Analytics1 _
                    & ", ISNULL(PART.fPARTCODE, '') AS fPARTCODE "
                    AdditionalJoins_Analytics1 = AdditionalJoins_Analytics1 _
                    & "LEFT OUTER JOIN PARTNERS AS PART " _
                    & "     ON REM_AN1.fPARTID = PART.fPARTID "
                Else
                    SelectStringLevel4_Analytics1 = SelectStringLevel4_Analytics1 _
                    & ", '' AS fPARTCODE "
                End If

                ' The caption is the analytic group's caption, so the row is labelled by the
                ' analytic value rather than the account. fANALYTIC2 is '' at this level.
                SelectStringLevel4_Analytics1 = SelectStringLevel4_Analytics1 _
                & ", REM_AN1.fANALYTIC1 , " _
                & "'' AS fANALYTIC2 , ISNULL(AN1.fCAPTION, '') AS fCAPTION, " _
                & "'3' AS fROWTYPE , REM_AN1.fTYPE, REM_AN1.fLEAF, REM_AN1.fIDENT, REM_AN1.fBYAN1 , " _
                & "REM_AN1.fBYAN2, REM_AN1.fOFFBALANCE, REM_AN1.fPATH, REM_AN1.fPARENT , " _
                & "(REM_AN1.fREM - ISNULL(TURN_REM_AN1.fSUMM, 0)) AS fREM , (REM_AN1.fCURREM - ISNULL(TURN_REM_AN1.fCURSUMM, 0)) AS fCURREM , " _
                & "ISNULL(TURN_DB_AN1.fSUMM, 0) " _
                & "As fTURNDBSUMM, ISNULL(TURN_DB_AN1.fCURSUMM, 0) AS fTURNDBCURSUMM , " _
                & "ISNULL(TURN_CR_AN1.fSUMM, 0) As fTURNCRSUMM, ISNULL(TURN_CR_AN1.fCURSUMM, 0) AS fTURNCRCURSUMM "


                ' Same account attributes and summed rests as the account-level REM select,
                ' appended after the analytic keys.
                ElementaryQueryPart1_Analytics1 = ElementaryQueryPart1_Analytics1 _
                & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, " _
                & "C.fANALYTIC1 AS fBYAN1 , C.fANALYTIC2 AS fBYAN2, C.fOFFBALANCE, C.fPATH, C.fPARENT , ISNULL(SUM(R.fREM),0) AS fREM, " _
                & "ISNULL(SUM(R.fCURREM),0) AS fCURREM "


                ' Non-aggregated REM_AN1 columns, kept in step with the select list above.
                AccOnAlies2_Analytics1 = AccOnAlies2_Analytics1 _
                & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, " _
                & "C.fANALYTIC1 , C.fANALYTIC2, C.fOFFBALANCE, C.fPATH, C.fPARENT "

                ' Sorts analytic-1 rows by code within their account, currency and partner.
                ' fANALYTIC1 is '' on account and partner rows.
                TurnoverConditions = TurnoverConditions & ", fANALYTIC1 "
                If Not ShowLastLevel Then
                    TurnoverConditions = TurnoverConditions & "DESC "
                End If

                ConditionREM_TURN_REM_AN1 = ConditionREM_TURN_REM_AN1 & " AND REM_AN1.fANALYTIC1 = TURN_REM_AN1.fANALYTIC1 "
                ConditionREM_TURN_DB_AN1 = ConditionREM_TURN_DB_AN1 & " AND REM_AN1.fANALYTIC1 = TURN_DB_AN1.fANALYTIC1 "
                ConditionREM_TURN_CR_AN1 = ConditionREM_TURN_CR_AN1 & " AND REM_AN1.fANALYTIC1 = TURN_CR_AN1.fANALYTIC1 "
                ' A left join, so codes missing from ANALYTICGROUPS1 still appear with caption ''.
                AdditionalJoins_Analytics1 = AdditionalJoins_Analytics1 _
                & "LEFT OUTER JOIN ANALYTICGROUPS1 AS AN1 " _
                & "     ON REM_AN1.fANALYTIC1 = AN1.fCODE "

                ' Only accounts flagged C.fANALYTIC1 = 1 with rests carrying a non-empty
                ' analytic-1 code take part. Entries with an empty code are excluded from all
                ' three turnover CTEs. The GROUP BY uses the constant-free key list.
                .CommandText = .CommandText & ", REM_AN1 AS ( " & ElementaryQueryPart1_Analytics1 _
                & " FROM CHARTOFACC AS C " _
                & "LEFT OUTER JOIN ACCREST AS R " _
                & "     ON C.fACC = R.fACC WHERE C.fANALYTIC1 = 1 AND R.fANALYTIC1 <> '' " _
                & "GROUP BY " & AccOnAlies2_Analytics1 & " ), " _
                & "TURN_REM_AN1 AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Analytics1 _
                & "      , SUM(CASE fDBCR WHEN 0 Then -fSUMM ELSE fSUMM END) AS fSUMM " _
                & "     , SUM(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fANALYTIC1 <> '' AND fDATE > @DateEnd " _
                & "     GROUP BY " & TurnoverConditionDB_Analytics1 & " ), " _
                & "TURN_DB_AN1 AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Analytics1 _
                & "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fDBCR = 1 AND fANALYTIC1 <> '' AND fDATE BETWEEN @DateBegin AND @DateEnd " _
                & "     GROUP BY " & TurnoverConditionDB_Analytics1 & " ), " _
                & "TURN_CR_AN1 AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Analytics1 _
                & "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fDBCR = 0 AND fANALYTIC1 <> '' AND fDATE BETWEEN @DateBegin AND @DateEnd " _
                & "     GROUP BY " & TurnoverConditionDB_Analytics1 & " ) "
            End If


            ' Analytic-2 breakdown, with fROWTYPE '4'. It nests under partner and analytic-1 when
            ' those are shown, and it uses ANALYTICGROUPS2 for captions.
            If ShowAnalytic2 Then
                ElementaryQueryPart1_Analytics2 = "SELECT C.fACC "
                ElementaryQueryPart2_Analytics2 = "fACC "
                TurnoverConditionDB_Analytics2 = "fACC "
                AccOnAlies2_Analytics2 = "C.fACC "

                SelectStringLevel4_Analytics2 = "SELECT REM_AN2.fACC "
                ConditionREM_TURN_REM_AN2 = "REM_AN2.fACC = TURN_REM_AN2.fACC "
                ConditionREM_TURN_DB_AN2 = "REM_AN2.fACC = TURN_DB_AN2.fACC "
                ConditionREM_TURN_CR_AN2 = "REM_AN2.fACC = TURN_CR_AN2.fACC "

                If (Not String.IsNullOrWhiteSpace(ReportCurr)) OrElse ReportCurrType <> "1" Then    'Հաշվետու առումներում տրված արժույթի առումով
                    ElementaryQueryPart1_Analytics2 = ElementaryQueryPart1_Analytics2 & ", ISNULL(R.fCUR, '') AS fCUR "
                    AccOnAlies2_Analytics2 = AccOnAlies2_Analytics2 & ", R.fCUR "
                    ElementaryQueryPart2_Analytics2 = ElementaryQueryPart2_Analytics2 & ", fCUR "
                    TurnoverConditionDB_Analytics2 = TurnoverConditionDB_Analytics2 & " , fCUR "

                    SelectStringLevel4_Analytics2 = SelectStringLevel4_Analytics2 & ", REM_AN2.fCUR "

                    ConditionREM_TURN_REM_AN2 = ConditionREM_TURN_REM_AN2 & " AND REM_AN2.fCUR = TURN_REM_AN2.fCUR "
                    ConditionREM_TURN_DB_AN2 = ConditionREM_TURN_DB_AN2 & " AND REM_AN2.fCUR = TURN_DB_AN2.fCUR "
                    ConditionREM_TURN_CR_AN2 = ConditionREM_TURN_CR_AN2 & " AND REM_AN2.fCUR = TURN_CR_AN2.fCUR "
                End If

                ' Same partner handling as analytic-1: real keys and join conditions when partners
                ' are shown, else constant -1 on both sides and no fPARTID in the GROUP BY or
                ' joins.
                If ShowPartners Then
                    ElementaryQueryPart1_Analytics2 = ElementaryQueryPart1_Analytics2 & ", ISNULL(R.fPARTID, -1) AS fPARTID "
                    AccOnAlies2_Analytics2 = AccOnAlies2_Analytics2 & ", R.fPARTID "
                    ElementaryQueryPart2_Analytics2 = ElementaryQueryPart2_Analytics2 & ", fPARTID "
                    TurnoverConditionDB_Analytics2 = TurnoverConditionDB_Analytics2 & ", fPARTID "

                    ConditionREM_TURN_REM_AN2 = ConditionREM_TURN_REM_AN2 & " AND REM_AN2.fPARTID = TURN_REM_AN2.fPARTID "
                    ConditionREM_TURN_DB_AN2 = ConditionREM_TURN_DB_AN2 & " AND REM_AN2.fPARTID = TURN_DB_AN2.fPARTID "
                    ConditionREM_TURN_CR_AN2 = ConditionREM_TURN_CR_AN2 & " AND REM_AN2.fPARTID = TURN_CR_AN2.fPARTID "
                Else
                    ElementaryQueryPart1_Analytics2 = ElementaryQueryPart1_Analytics2 & ", -1 AS fPARTID "
                    ElementaryQueryPart2_Analytics2 = ElementaryQueryPart2_Analytics2 & ", -1 AS fPARTID "
                End If


                ' When analytic-1 is shown, analytic-2 rows are split by it too, so each '4' row
                ' belongs to a specific analytic-1 value. Otherwise '' fills the column and
                ' turnovers are summed across analytic-1 codes.
                If ShowAnalytic1 Then
                    ElementaryQueryPart1_Analytics2 = ElementaryQueryPart1_Analytics2 & ", ISNULL(R.fANALYTIC1, '') AS fANALYTIC1 "
                    AccOnAlies2_Analytics2 = AccOnAlies2_Analytics2 & ", R.fANALYTIC1 "
                    ElementaryQueryPart2_Analytics2 = ElementaryQueryPart2_Analytics2 & ", fANALYTIC1 "
                    TurnoverConditionDB_Analytics2 = TurnoverConditionDB_Analytics2 & ", fANALYTIC1 "

                    ConditionREM_TURN_REM_AN2 = ConditionREM_TURN_REM_AN2 & " AND REM_AN2.fANALYTIC1 = TURN_REM_AN2.fANALYTIC1 "
                    ConditionREM_TURN_DB_AN2 = ConditionREM_TURN_DB_AN2 & " AND REM_AN2.fANALYTIC1 = TURN_DB_AN2.fANALYTIC1 "
                    ConditionREM_TURN_CR_AN2 = ConditionREM_TURN_CR_AN2 & " AND REM_AN2.fANALYTIC1 = TURN_CR_AN2.fANALYTIC1 "
                Else
                    ElementaryQueryPart1_Analytics2 = ElementaryQueryPart1_Analytics2 & ", '' AS fANALYTIC1 "
                    ElementaryQueryPart2_Analytics2 = ElementaryQueryPart2_Analytics2 & ", '' AS fANALYTIC1 "
                End If

                ' Analytic-2 code is the innermost key of this family.
                ElementaryQueryPart1_Analytics2 = ElementaryQueryPart1_Analytics2 & ", R.fANALYTIC2 "
                AccOnAlies2_Analytics2 = AccOnAlies2_Analytics2 & ", R.fANALYTIC2 "
                ElementaryQueryPart2_Analytics2 = ElementaryQueryPart2_Analytics2 & ", fANALYTIC2 "
                TurnoverConditionDB_Analytics2 = TurnoverConditionDB_Analytics2 & ", fANALYTIC2 "

                ' Partner column, in the position shared by all UNION parts.
                SelectStringLevel4_Analytics2 = SelectStringLevel4_Analytics2 & ", REM_AN2.fPARTID "

                If ShowPartners Then
                    SelectStringLevel4_Analytics2 = SelectStringLevel4_Analytics2 _
                    & ", ISNULL(PART.fPARTCODE, '') AS fPARTCODE "
                    AdditionalJoins_Analytics2 = AdditionalJoins_Analytics2 _
                    & "LEFT OUTER JOIN PARTNERS AS PART " _
                    & "     ON REM_AN2.fPARTID = PART.fPARTID "
                Else
                    SelectStringLevel4_Analytics2 = SelectStringLevel4_Analytics2 & ", '' AS fPARTCODE "
                End If

                ' Unlike the analytic-1 part, this select passes REM_AN2.fANALYTIC1 through. The
                ' caption comes from the analytic-2 group.
                SelectStringLevel4_Analytics2 = SelectStringLevel4_Analytics2 & ", REM_AN2.fANALYTIC1 " _
                & ", REM_AN2.fANALYTIC2 , " _
                & "ISNULL(AN2.fCAPTION, '') AS fCAPTION, " _
                & "'4' AS fROWTYPE , REM_AN2.fTYPE, REM_AN2.fLEAF, REM_AN2.fIDENT, REM_AN2.fBYAN1 , " _
                & "REM_AN2.fBYAN2, REM_AN2.fOFFBALANCE, REM_AN2.fPATH, REM_AN2.fPARENT , " _
                & "(REM_AN2.fREM - ISNULL(TURN_REM_AN2.fSUMM, 0)) AS fREM , " _
                & "(REM_AN2.fCURREM - ISNULL(TURN_REM_AN2.fCURSUMM, 0)) AS fCURREM , " _
                & "ISNULL(TURN_DB_AN2.fSUMM, 0) " _
                & "As fTURNDBSUMM, ISNULL(TURN_DB_AN2.fCURSUMM, 0) AS fTURNDBCURSUMM , " _
                & "ISNULL(TURN_CR_AN2.fSUMM, 0) As fTURNCRSUMM, ISNULL(TURN_CR_AN2.fCURSUMM, 0) AS fTURNCRCURSUMM "

                ' Account attributes and summed rests for REM_AN2, in the same shape as the other
                ' REM selects.
                ElementaryQueryPart1_Analytics2 = ElementaryQueryPart1_Analytics2 _
                & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, " _
                & "C.fANALYTIC1 AS fBYAN1 , C.fANALYTIC2 AS fBYAN2, C.fOFFBALANCE, C.fPATH, C.fPARENT , ISNULL(SUM(R.fREM),0) AS fREM, " _
                & "ISNULL(SUM(R.fCURREM),0) AS fCURREM "


                ' Non-aggregated columns of REM_AN2, kept in step with its select list.
                AccOnAlies2_Analytics2 = AccOnAlies2_Analytics2 & ", C.fCAPTION, C.fTYPE, C.fLEAF, C.fIDENT, " _
                & "C.fANALYTIC1 , C.fANALYTIC2, C.fOFFBALANCE, C.fPATH, C.fPARENT "

                ' Innermost sort key, added after any fPARTID and fANALYTIC1 keys already in the
                ' clause.
                TurnoverConditions = TurnoverConditions & ", fANALYTIC2 "
                If Not ShowLastLevel Then
                    TurnoverConditions = TurnoverConditions & "DESC "
                End If

                ConditionREM_TURN_REM_AN2 = ConditionREM_TURN_REM_AN2 & " AND REM_AN2.fANALYTIC2 = TURN_REM_AN2.fANALYTIC2 "
                ConditionREM_TURN_DB_AN2 = ConditionREM_TURN_DB_AN2 & " AND REM_AN2.fANALYTIC2 = TURN_DB_AN2.fANALYTIC2 "
                ConditionREM_TURN_CR_AN2 = ConditionREM_TURN_CR_AN2 & " AND REM_AN2.fANALYTIC2 = TURN_CR_AN2.fANALYTIC2 "

                AdditionalJoins_Analytics2 = AdditionalJoins_Analytics2 _
                & "LEFT OUTER JOIN ANALYTICGROUPS2 AS AN2 " _
                & "     ON REM_AN2.fANALYTIC2 = AN2.fCODE "

                ' Only accounts with C.fANALYTIC2 = 1 and rests with a non-empty analytic-2 code
                ' qualify. Turnover CTEs skip entries with an empty fANALYTIC2.
                .CommandText = .CommandText & ", REM_AN2 AS ( " & ElementaryQueryPart1_Analytics2 _
                & " FROM CHARTOFACC AS C " _
                & "LEFT OUTER JOIN ACCREST AS R " _
                & "     ON C.fACC = R.fACC WHERE C.fANALYTIC2 = 1 AND R.fANALYTIC2 <> '' " _
                & "GROUP BY " & AccOnAlies2_Analytics2 & " ), " _
                & "TURN_REM_AN2 AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Analytics2 _
                & "      , SUM(CASE fDBCR WHEN 0 Then -fSUMM ELSE fSUMM END) AS fSUMM " _
                & "     , SUM(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fANALYTIC2 <> '' AND fDATE > @DateEnd " _
                & "     GROUP BY " & TurnoverConditionDB_Analytics2 & " ), " _
                & "TURN_DB_AN2 AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Analytics2 _
                & "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fDBCR = 1 AND fANALYTIC2 <> '' AND fDATE BETWEEN @DateBegin AND @DateEnd " _
                & "     GROUP BY " & TurnoverConditionDB_Analytics2 & " ), " _
                & "TURN_CR_AN2 AS ( " _
                & "     SELECT " & ElementaryQueryPart2_Analytics2 _
                & "      , SUM(fSUMM) AS fSUMM, SUM(fCURSUMM) AS fCURSUMM " _
                & "     FROM ENTRIES " _
                & "     WHERE fDBCR = 0 AND fANALYTIC2 <> '' AND fDATE BETWEEN @DateBegin AND @DateEnd " _
                & "     GROUP BY " & TurnoverConditionDB_Analytics2 & " ) "

            End If

            ' Starts the final statement after the CTE list. WHERE 1 = 1 lets every following
            ' filter be appended uniformly with a leading AND.
            .CommandText = .CommandText _
            & SelectStringLevel4 _
            & " FROM REM " _
            & "LEFT OUTER JOIN TURN_REM " _
            & "     ON (" & ConditionREM_TURN_REM & ") " _
            & "LEFT OUTER JOIN TURN_DB " _
            & "     ON (" & ConditionREM_TURN_DB & ") " _
            & "LEFT OUTER JOIN TURN_CR " _
            & "     ON (" & ConditionREM_TURN_CR & ") " _
            & AdditionalJoins _
            & " WHERE 1 = 1 "

            ' "1" keeps only balance-sheet accounts (fOFFBALANCE = 0) and "2" only off-balance
            ' ones. Any other value, including "0", adds no filter.
            Select Case SyntAccBalanceType
                Case "1"
                    .CommandText = .CommandText & " AND REM.fOFFBALANCE = 0 "
                Case "2"
                    .CommandText = .CommandText & " AND REM.fOFFBALANCE = 1 "
            End Select

            'Եթե հաշվի կոդը չի պարունակում լրացուցիչ նիշեր
            If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                ' The account filter applies only when the code is found in the accounts cache. An
                ' unknown code adds no filter, so the report then covers all accounts.
                Dim Account As Directories.AccountsCacheRow = myBOS.Cache.Accounts().GetAccountByCode(SyntheticAcc.Trim, True)
                If Account IsNot Nothing Then
                    ' For a leaf account, an exact code match is enough; its fPATH has no
                    ' descendants to match.
                    If Account.Leaf Then
                        .CommandText = .CommandText & " AND REM.fACC = @Account "
                        .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc.Trim
                    Else

                        ' Last-level mode keeps only leaf descendants of the selected account.
                        ' @Account is not added here, and the later UNION parts in this mode don't
                        ' reference it.
                        If ShowLastLevel Then
                            .CommandText = .CommandText _
                            & " AND (REM.fPATH LIKE @AccPath AND REM.fLEAF = 1) "
                        Else
                            ' The path pattern matches descendants only, so the OR adds the
                            ' selected account's own row to the tree.
                            .CommandText = .CommandText _
                            & " AND (REM.fPATH LIKE @AccPath OR REM.fACC = @Account) "
                            .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc.Trim
                        End If
                        ' The separator is appended before the wildcard. For a path "12!121", the
                        ' pattern "12!121!%" matches "12!121!1211" but not the sibling "12!1210".
                        ' The parameter is added once here and reused by every later UNION part.
                        .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = Account.Path.Trim() & "!%"

                    End If
                End If
            End If

            ' Rows with fCUR '' are kept so that, in tree mode, chart accounts without rests
            ' (currency mapped to '') still appear. @Cur is declared once and reused by the UNION
            ' parts below.
            If Not String.IsNullOrWhiteSpace(ReportCurr) Then 'Հաշվետու առումներում տրված արժույթի առումով
                .CommandText = .CommandText & " AND (REM.fCUR = @Cur or REM.fCUR = '') "
                .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = ReportCurr
            End If

            ' The zero-row filter applies only to account-level rows in last-level mode. In tree
            ' mode zero rows stay so parent nodes remain, and partner and analytic rows are never
            ' filtered this way.
            If Not ShowNullRows Then
                If ShowLastLevel Then
                    .CommandText = .CommandText & " AND (REM.fREM - ISNULL(TURN_REM.fSUMM, 0) <> 0 OR " _
                    & "      REM.fCURREM - ISNULL(TURN_REM.fCURSUMM, 0) <> 0 OR " _
                    & "      ISNULL(TURN_DB.fSUMM, 0) <> 0 OR ISNULL(TURN_DB.fCURSUMM, 0) <> 0 OR " _
                    & "      ISNULL(TURN_CR.fSUMM, 0) <> 0 OR ISNULL(TURN_CR.fCURSUMM, 0) <> 0) "
                End If
            End If

            'Ստանալը Ներառյալ գործընկերների կտրվածքը 
            If ShowPartners Then
                ' UNION, not UNION ALL, so identical rows across parts collapse. Column counts and
                ' order must match the account-level select. This part reads the @Account,
                ' @AccPath and @Cur parameters added in the account-level block, so that block
                ' must keep adding them first.
                .CommandText = .CommandText & "UNION " _
                & SelectStringLevel4_Partners _
                & " FROM REM_P " _
                & "LEFT OUTER JOIN TURN_REM_P " _
                & "     ON (" & ConditionREM_TURN_REM_P & ") " _
                & "LEFT OUTER JOIN TURN_DB_P " _
                & "     ON (" & ConditionREM_TURN_DB_P & ") " _
                & "LEFT OUTER JOIN TURN_CR_P " _
                & "     ON (" & ConditionREM_TURN_CR_P & ") " _
                & AdditionalJoins_Partners _
                & " WHERE 1 = 1 "

                ' Same balance-type rule as the account-level part, applied to REM_P.
                Select Case SyntAccBalanceType
                    Case "1"
                        .CommandText = .CommandText & " AND REM_P.fOFFBALANCE = 0 "
                    Case "2"
                        .CommandText = .CommandText & " AND REM_P.fOFFBALANCE = 1 "
                End Select

                'Եթե հաշվի կոդը չի պարունակում լրացուցիչ նիշեր
                If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                    ' Repeats the account lookup and filter shape of the account-level part, but
                    ' adds no parameters of its own.
                    Dim Account As Directories.AccountsCacheRow = myBOS.Cache.Accounts().GetAccountByCode(SyntheticAcc.Trim, True)
                    If Account IsNot Nothing Then
                        If Account.Leaf Then
                            .CommandText = .CommandText & " AND REM_P.fACC = @Account "
                        Else
                            If ShowLastLevel Then
                                .CommandText = .CommandText & " AND (REM_P.fPATH LIKE @AccPath AND REM_P.fLEAF = 1) "
                            Else
                                .CommandText = .CommandText & " AND (REM_P.fPATH LIKE @AccPath OR REM_P.fACC = @Account) "
                            End If
                        End If
                    End If
                End If

                ' Same currency filter, on partner rows.
                If Not String.IsNullOrWhiteSpace(ReportCurr) Then 'Հաշվետու առումներում տրված արժույթի առումով
                    .CommandText = .CommandText & " AND (REM_P.fCUR = @Cur or REM_P.fCUR = '') "
                End If
            End If

            'Ստանալը առանձին գործընկերների կամ անալիտիկների կտրվածքը
            If ShowAnalytic1 Then
                ' Analytic-1 UNION part, filtered the same way as the partner part and relying on
                ' the same earlier parameters.
                .CommandText = .CommandText & "UNION " _
                & SelectStringLevel4_Analytics1 _
                & " FROM REM_AN1 " _
                & "LEFT OUTER JOIN TURN_REM_AN1 " _
                & "     ON (" & ConditionREM_TURN_REM_AN1 & ") " _
                & "LEFT OUTER JOIN TURN_DB_AN1 " _
                & "     ON (" & ConditionREM_TURN_DB_AN1 & ") " _
                & "LEFT OUTER JOIN TURN_CR_AN1 " _
                & "     ON (" & ConditionREM_TURN_CR_AN1 & ") " _
                & AdditionalJoins_Analytics1 _
                & " WHERE 1 = 1 "

                ' Balance-type filter for analytic-1 rows.
                Select Case SyntAccBalanceType
                    Case "1"
                        .CommandText = .CommandText & " AND REM_AN1.fOFFBALANCE = 0 "
                    Case "2"
                        .CommandText = .CommandText & " AND REM_AN1.fOFFBALANCE = 1 "
                End Select

                'Եթե հաշվի կոդը չի պարունակում լրացուցիչ նիշեր
                If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                    ' Same subtree selection as the other parts, applied through REM_AN1 columns.
                    Dim Account As Directories.AccountsCacheRow = myBOS.Cache.Accounts().GetAccountByCode(SyntheticAcc.Trim, True)
                    If Account IsNot Nothing Then
                        If Account.Leaf Then
                            .CommandText = .CommandText & " AND REM_AN1.fACC = @Account "
                        Else
                            If ShowLastLevel Then
                                .CommandText = .CommandText & " AND (REM_AN1.fPATH LIKE @AccPath AND REM_AN1.fLEAF = 1) "
                            Else
                                .CommandText = .CommandText & " AND (REM_AN1.fPATH LIKE @AccPath OR REM_AN1.fACC = @Account) "
                            End If
                        End If
                    End If
                End If

                ' Currency filter for analytic-1 rows.
                If Not String.IsNullOrWhiteSpace(ReportCurr) Then 'Հաշվետու առումներում տրված արժույթի առումով
                    .CommandText = .CommandText & " AND (REM_AN1.fCUR = @Cur or REM_AN1.fCUR = '') "
                End If
            End If


            ' Analytic-2 UNION part, filtered like the others.
            If ShowAnalytic2 Then
                .CommandText = .CommandText & "UNION " _
                & SelectStringLevel4_Analytics2 _
                & " FROM REM_AN2 " _
                & "LEFT OUTER JOIN TURN_REM_AN2 " _
                & "     ON (" & ConditionREM_TURN_REM_AN2 & ") " _
                & "LEFT OUTER JOIN TURN_DB_AN2 " _
                & "     ON (" & ConditionREM_TURN_DB_AN2 & ") " _
                & "LEFT OUTER JOIN TURN_CR_AN2 " _
                & "     ON (" & ConditionREM_TURN_CR_AN2 & ") " _
                & AdditionalJoins_Analytics2 _
                & " WHERE 1 = 1 "

                ' Balance-type filter for analytic-2 rows.
                Select Case SyntAccBalanceType
                    Case "1"
                        .CommandText = .CommandText & " AND REM_AN2.fOFFBALANCE = 0 "
                    Case "2"
                        .CommandText = .CommandText & " AND REM_AN2.fOFFBALANCE = 1 "
                End Select

                'Եթե հաշվի կոդը չի պարունակում լրացուցիչ նիշեր
                If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                    ' Same subtree selection, through REM_AN2 columns.
                    Dim Account As Directories.AccountsCacheRow = myBOS.Cache.Accounts().GetAccountByCode(SyntheticAcc.Trim, True)
                    If Account IsNot Nothing Then
                        If Account.Leaf Then
                            .CommandText = .CommandText & " AND REM_AN2.fACC = @Account "
                        Else
                            If ShowLastLevel Then
                                .CommandText = .CommandText & " AND (REM_AN2.fPATH LIKE @AccPath AND REM_AN2.fLEAF = 1) "
                            Else
                                .CommandText = .CommandText & " AND (REM_AN2.fPATH LIKE @AccPath OR REM_AN2.fACC = @Account) "
                            End If
                        End If
                    End If
                End If
                ' Currency filter for analytic-2 rows.
                If Not String.IsNullOrWhiteSpace(ReportCurr) Then 'Հաշվետու առումներում տրված արժույթի առումով
                    .CommandText = .CommandText & " AND (REM_AN2.fCUR = @Cur or REM_AN2.fCUR = '') "
                End If
            End If

            ' Must come after every UNION part: an ORDER BY placed earlier would break the
            ' statement. Here it orders the full combined result.
            .CommandText = .CommandText & TurnoverConditions


            ' Shared by every turnover CTE. SmallDateTime holds minute precision and a limited
            ' range, so out-of-range dates fail when the command executes, not here.
            .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
            .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

        End With
        ' Returned unopened and unexecuted; the caller owns running and disposing it.
        Return GetTurnoverCmd
    End Function

End Class
