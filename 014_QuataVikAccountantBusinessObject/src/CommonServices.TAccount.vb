' Builds a T-account report for a synthetic account, or for a partner, over a date range. It reads
' account and partner details from the cache and works out the opening balance as of the day
' before the start date. It then fetches entries, either through stored procedures or through an
' inline CTE query built to match the chosen options. Each row is turned into a TAccountRow with
' debit and credit sides, and the turnovers are summed. The closing balance is the opening balance
' plus debit turnover minus credit turnover. The order matters: account details (AccLeaf,
' AccountCode, AccPath, AccType) must be loaded before balances and SQL are built, because both
' branch on them.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core

Partial Public Class CommonServices
    Inherits CommonServicesBase

    ''' <summary> ”достоверение по синтетическому счету в разрезе партнеров/объектов </summary>
    ''' <param name="dBeginDate">Ќачальна¤ дата диапазона</param>
    ''' <param name="dEndDate">  онечна¤ дата диапазона</param>
    ''' <param name="syntheticAcc"> од синтетического счета</param>
    ''' <param name="intPartID"> од партнера для выборки (≈сли равен нулю значит выборка не по партнеру, а по синтетике)</param>
    ''' <returns>TAccountData ”достоверение по синтетическому счету в разрезе партнеров</returns>
    Public Function GetTAccountData(dBeginDate As Date, dEndDate As Date, syntheticAcc As String, intPartID As Integer, currCode As String, showAnalytic1 As Boolean, showAnalytic2 As Boolean, groupByCorrObject As Boolean, showMonthlyTurn As Boolean, oldVersion As Boolean, Optional orderByOrderNum As Boolean = False) As TAccountData

        ' CurrRem and NCCRem hold signed running balances in transaction and national currency.
        ' RemDb and RemCr receive each SplitRem result. EndRemDbCurr and EndRemDbNCC are
        ' per-account scratch values that are reused inside the summing loops.
        Dim NCCRem As Decimal
        Dim RemDb As Decimal
        Dim CurrRem As Decimal
        Dim RemCr As Decimal
        Dim EndRemDbNCC As Decimal
        Dim EndRemDbCurr As Decimal

        ' A nonzero partner ID switches to partner mode. Zero means the report covers only the
        ' synthetic account.
        Dim isPart As Boolean = intPartID <> 0
        Dim oTable As New TAccountData
        ' The list is created up front so rows can be added as they are read, and callers get an
        ' empty list when no entries match.
        oTable.TAccountRows = New List(Of TAccountRow)

        If (isPart) Then 'объект по какому то партнеру
            ' If the partner is not found, PartCode and PartCaption stay unset, but PartID is
            ' still stored and the report continues.
            Dim oPart As PartnersCacheRow = myBOS.Cache.Partners().GetPartnerByID(intPartID, True)
            With oTable

                .PartID = intPartID
                If oPart IsNot Nothing Then
                    .PartCode = oPart.PartCode
                    .PartCaption = oPart.Caption
                End If
                ' Partner mode starts with AccType "3". If an account code is also given, the
                ' block below replaces it with that account's own type; otherwise "3" is what
                ' SplitRem receives.
                .AccType = "3"

            End With
        End If

        ' Account details are loaded in account mode, and in partner mode only when an account
        ' code was supplied. An unknown code raises ASException, so the caller never gets a
        ' half-filled report.
        If Not isPart OrElse Not String.IsNullOrWhiteSpace(syntheticAcc) Then
            Dim oAccountsCacheRow As AccountsCacheRow = myBOS.Cache.Accounts().GetAccountByCode(syntheticAcc.Trim(), True)
            If oAccountsCacheRow Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.AccNotExist, syntheticAcc.Trim()))
            End If
            With oTable
                .AccountCode = oAccountsCacheRow.Acc
                .AccCaption = oAccountsCacheRow.Caption
                ' AccLeaf decides later whether balances and entries come from this one account or
                ' from every leaf account under AccPath.
                .AccLeaf = oAccountsCacheRow.Leaf
                .AccIdent = oAccountsCacheRow.Ident
                .AccType = oAccountsCacheRow.Type
                .AccPath = oAccountsCacheRow.Path
            End With
        End If


        ' Balances start at zero. The branches below either write them directly through GetRem* or
        ' add into them.
        NCCRem = 0
        RemDb = 0
        CurrRem = 0
        RemCr = 0
        EndRemDbNCC = 0
        EndRemDbCurr = 0

        ' The currency is trimmed so it matches the trimmed fCUR comparison in the read loop. A
        ' blank currency means no currency filter is applied to the rows.
        currCode = currCode.Trim()

        ' The three balance sources are a single leaf account, all leaves under a non-leaf
        ' account, or every account/currency pair the partner holds when no account was given.
        If Not isPart OrElse Not String.IsNullOrWhiteSpace(syntheticAcc) Then
            If oTable.AccLeaf Then
                If (isPart) Then
                    ' Remainders are taken as of the day before dBeginDate. Entries dated on the
                    ' start day therefore count as turnover and not as opening balance, so opening
                    ' plus turnover gives the closing figure.
                    GetRemByPartner(oTable.AccountCode, oTable.PartID, currCode, dBeginDate.AddDays(-1), CurrRem, NCCRem)
                Else
                    GetRemByAccount(oTable.AccountCode, currCode, dBeginDate.AddDays(-1), CurrRem, NCCRem)
                End If
            Else
                ' For a non-leaf account, the cache returns the leaf accounts under its code for
                ' the currency. Each leaf's remainder is fetched and added, because remainders are
                ' kept per leaf.
                Dim oAccountsCacheTable As ReadOnlyCollection(Of AccountsCacheRow) = myBOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, oTable.AccountCode, currCode, False, True)

                For Each oAccountsCacheRow As AccountsCacheRow In oAccountsCacheTable
                    If isPart Then
                        GetRemByPartner(oAccountsCacheRow.Acc, oTable.PartID, currCode, dBeginDate.AddDays(-1), EndRemDbCurr, EndRemDbNCC)
                    Else
                        GetRemByAccount(oAccountsCacheRow.Acc, currCode, dBeginDate.AddDays(-1), EndRemDbCurr, EndRemDbNCC)
                    End If

                    ' The per-leaf values are added to the running totals. For example, leaves
                    ' with -100 and 250 give an opening CurrRem of 150.
                    CurrRem += EndRemDbCurr
                    NCCRem += EndRemDbNCC
                Next
            End If
        Else
            ' Partner mode without an account sums over every account/currency pair listed for the
            ' partner. Each pair's own CurrCode is passed to GetRemByPartner, not the trimmed
            ' currCode.
            Dim partnerRemainsRows = GetPartnerRemainsRows(oTable.PartID, currCode)
            For Each partnerRemainsRow As ListOfSelectedSyntheticAccAndPartnerAndCurrCode In partnerRemainsRows
                GetRemByPartner(partnerRemainsRow.AccCode, oTable.PartID, partnerRemainsRow.CurrCode, dBeginDate.AddDays(-1), EndRemDbCurr, EndRemDbNCC)

                CurrRem += EndRemDbCurr
                NCCRem += EndRemDbNCC
            Next
        End If


        With oTable

            ' SplitRem turns a signed balance into its debit and credit parts according to
            ' AccType. RemDb and RemCr are shared by both currencies, so each pair is copied out
            ' before the next call overwrites them.
            SplitRem(CurrRem, RemDb, RemCr, .AccType)
            .StartRemDbCurr = RemDb
            .StartRemCrCurr = RemCr


            SplitRem(NCCRem, RemDb, RemCr, .AccType)
            .StartRemDbNCC = RemDb
            .StartRemCrNCC = RemCr
        End With

        ' The Using block disposes the command. The connection comes from myBOS and is not
        ' disposed here.
        Using Command As New SqlCommand

            With Command


                .Connection = myBOS.Connection()

                ' The report-specific timeout applies because range queries over many entries can
                ' run long.
                .CommandTimeout = myBOS.ReportQueryTimeout


                ' The old path calls a stored procedure that returns a single fSUMM/fCURSUMM per
                ' entry. The new path builds SQL that returns amounts already split into debit and
                ' credit columns. The reader branches on the same flag.
                If oldVersion Then
                    .CommandType = CommandType.StoredProcedure

                    If isPart Then
                        ' One of four procedures is chosen from the two analytic flags, and the
                        ' partner and non-partner families mirror each other.
                        If Not showAnalytic1 AndAlso Not showAnalytic2 Then
                            .CommandText = "asp_getTAccByPartner"
                        ElseIf showAnalytic1 AndAlso Not showAnalytic2 Then
                            .CommandText = "asp_getTAccByPartnerAndAnalytic1"
                        ElseIf Not showAnalytic1 AndAlso showAnalytic2 Then
                            .CommandText = "asp_getTAccByPartnerAndAnalytic2"
                        Else
                            .CommandText = "asp_getTAccByPartnerAndAnalytics"
                        End If

                        .Parameters.Add("@PartID", SqlDbType.Int).Value = oTable.PartID

                    Else
                        If Not showAnalytic1 AndAlso Not showAnalytic2 Then
                            .CommandText = "asp_getTAcc"
                        ElseIf showAnalytic1 AndAlso Not showAnalytic2 Then
                            .CommandText = "asp_getTAccByAnalytic1"
                        ElseIf Not showAnalytic1 AndAlso showAnalytic2 Then
                            .CommandText = "asp_getTAccByAnalytic2"
                        Else
                            .CommandText = "asp_getTAccByAnalytics"
                        End If
                    End If

                    ' @Leaf tells the procedure whether @Acc is an exact account code or a path
                    ' pattern.
                    .Parameters.Add("@Leaf", SqlDbType.Bit).Value = oTable.AccLeaf
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate

                    ' In partner mode with no account, @Acc is sent empty. All three branches send
                    ' @Acc, so the procedures always receive the parameter.
                    If isPart AndAlso String.IsNullOrWhiteSpace(oTable.AccountCode) Then
                        .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = ""
                    Else
                        If oTable.AccLeaf Then
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = oTable.AccountCode
                        Else
                            ' For a non-leaf account, the pattern is the account's path followed
                            ' by "!%". Under LIKE, this matches every path that continues past the
                            ' account's own path after that character.
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = oTable.AccPath & "!%"
                        End If
                    End If

                Else

                    ' TEMP_ENTRIES selects the filtered entries. Using fDBCR = 1 it splits each
                    ' amount into separate debit and credit columns, and adds captions for the
                    ' correspondent account and both partners. IsNull turns missing partner
                    ' captions into empty strings so the GetString calls in the read loop do not
                    ' hit NULL.
                    .CommandText = " WITH TEMP_ENTRIES AS ( " & _
                                   "      SELECT E.fACC, E.fACCCOR, E.fPARTID, E.fPARTIDCOR, E.fCUR, E.fCURCOR " & _
                                   "      , (CASE WHEN E.fDBCR = 1 THEN E.fSUMM ELSE 0 END) AS fSUMMADB " & _
                                   "      , (CASE WHEN E.fDBCR = 1 THEN 0 ELSE E.fSUMM END) AS fSUMMACR " & _
                                   "      , (CASE WHEN E.fDBCR = 1 THEN E.fCURSUMM ELSE 0 END) AS fCURSUMMADB " & _
                                   "      , (CASE WHEN E.fDBCR = 1 THEN 0 ELSE E.fCURSUMM END) AS fCURSUMMACR " & _
                                   "      , E.fDBCR, E.fTRANS, E.fDATE, E.fBASE, E.fCOMMENT, E.fOP, E.fDOCNUM " & _
                                   "      , COACOR.fCAPTION AS fCAPTION, COACOR.fPATH AS fPATH " & _
                                   "      , IsNull(PART.fPARTCODE   , '') AS fPARTCODE " & _
                                   "      , IsNull(PART.fCAPTION    , '') AS fPARTCAPTION " & _
                                   "      , IsNull(PARTCOR.fPARTCODE, '') AS fPARTCORCODE " & _
                                   "      , IsNull(PARTCOR.fCAPTION , '') AS fPARTCORCAPTION "

                    ' The analytic columns are added only when requested. The GetOrdinal calls
                    ' further down use the same flags, so the two places must stay in step or
                    ' GetOrdinal will throw.
                    If showAnalytic1 Then
                        .CommandText += _
                        ", E.fANALYTIC1 as fANALYTIC1CODE" & _
                        ", IsNull(ANALYTIC1.fCAPTION, '') AS fANALYTIC1CAPTION " & _
                        ", E.fANALYTIC1COR AS fANALYTIC1CORCODE" & _
                        ", IsNull(ANALYTIC1COR.fCAPTION, '') AS fANALYTIC1CORCAPTION "
                    End If

                    If showAnalytic2 Then
                        .CommandText += _
                        ", E.fANALYTIC2 AS fANALYTIC2CODE" & _
                        ", IsNull(ANALYTIC2.fCAPTION, '') AS fANALYTIC2CAPTION " & _
                        ", E.fANALYTIC2COR AS fANALYTIC2CORCODE" & _
                        ", IsNull(ANALYTIC2COR.fCAPTION, '') AS fANALYTIC2CORCAPTION "
                    End If

                    ' fORDERNUM comes from DOCUMENTS, which is joined with an INNER JOIN below.
                    ' When this option is on, entries without a matching document are dropped from
                    ' the report.
                    If orderByOrderNum Then
                        .CommandText += _
                        ", D.fORDERNUM AS fORDERNUM "
                    End If

                    ' fROWNUM numbers the filtered rows by date, base and transaction. The
                    ' grouping step keeps MIN(fROWNUM) so that exactly one detail row can be
                    ' joined back for each group.
                    .CommandText += _
                                   "    , CONVERT(int, ROW_NUMBER() OVER(ORDER BY E.fDATE, E.fBASE, E.fTRANS)) AS fROWNUM " & _
                                   "     FROM ENTRIES AS E " & _
                                   "          INNER JOIN CHARTOFACC AS COACOR " & _
                                   "                  ON (E.fACCCOR = COACOR.fACC) "

                    ' The COA join exists only to filter on COA.fPATH. Its condition matches the
                    ' path filter below, so the alias is present whenever it is referenced.
                    If Not oTable.AccLeaf Then
                        If Not isPart OrElse Not String.IsNullOrWhiteSpace(oTable.AccountCode) Then
                            .CommandText += _
                            "      INNER JOIN CHARTOFACC AS COA " & _
                            "              ON (E.fACC = COA.fACC) "
                        End If
                    End If

                    .CommandText += _
                                    "     LEFT OUTER JOIN PARTNERS AS PART " & _
                                    "                  ON (E.fPARTID = PART.fPARTID) " & _
                                    "     LEFT OUTER JOIN PARTNERS AS PARTCOR " & _
                                    "                  ON (E.fPARTIDCOR = PARTCOR.fPARTID) "

                    If showAnalytic1 Then
                        .CommandText += _
                        " LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1 " & _
                        "              ON (E.fANALYTIC1 = ANALYTIC1.fCODE) " & _
                        " LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1COR " & _
                        "              ON (E.fANALYTIC1COR = ANALYTIC1COR.fCODE) "
                    End If

                    If showAnalytic2 Then
                        .CommandText += _
                        " LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2 " & _
                        "              ON (E.fANALYTIC2 = ANALYTIC2.fCODE) " & _
                        " LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2COR " & _
                        "              ON (E.fANALYTIC2COR = ANALYTIC2COR.fCODE) "
                    End If

                    If orderByOrderNum Then
                        .CommandText += _
                        " INNER JOIN DOCUMENTS AS D " & _
                        "              ON (E.fBASE = D.fISN) "
                    End If

                    ' BETWEEN includes both ends, so entries on dEndDate are part of the turnover.
                    .CommandText += _
                                   "     WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd "

                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate

                    ' Each parameter is added next to the SQL fragment that references it, so the
                    ' text and the parameter list stay matched.
                    If isPart Then
                        .CommandText += _
                                   " AND E.fPARTID = @PartID "
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = oTable.PartID
                    End If

                    ' A leaf account filters by exact code. Otherwise the path pattern is used,
                    ' matching what was sent to the stored procedure in the old path.
                    If Not isPart OrElse Not String.IsNullOrWhiteSpace(oTable.AccountCode) Then
                        If oTable.AccLeaf Then
                            .CommandText += _
                                           " AND E.fACC = @Acc "
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = oTable.AccountCode
                        Else
                            .CommandText += _
                                " AND COA.fPATH like @Acc "
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = oTable.AccPath & "!%"
                        End If
                    End If

                    ' TEMP_ENTRIES_COMPACT collapses the detail rows into groups whose sums become
                    ' the report amounts.
                    .CommandText += _
                                   " ) " & _
                                   ", TEMP_ENTRIES_COMPACT AS ( "

                    ' Without grouping, there is one row per document base and transaction. For
                    ' example, two lines of one transaction with debits of 100 and 50 become a
                    ' single row with fSUMMADB 150.
                    If Not groupByCorrObject Then
                        .CommandText += _
                            " SELECT fBASE, fTRANS, MIN(fROWNUM) AS fROWNUM " & _
                            ", SUM(fSUMMADB) AS fSUMMADB, SUM(fSUMMACR) AS fSUMMACR " & _
                            ", SUM(fCURSUMMADB) AS fCURSUMMADB, SUM(fCURSUMMACR) AS fCURSUMMACR " & _
                            " FROM TEMP_ENTRIES " & _
                            " GROUP BY fBASE, fTRANS "
                    Else
                        ' Monthly turnover groups by correspondent account and calendar month.
                        ' Ungrouped correspondent mode gives one total per correspondent account
                        ' over the whole range.
                        If showMonthlyTurn Then
                            .CommandText += _
                            " SELECT fACCCOR, YEAR(fDATE) AS fDATE_YEAR, MONTH(fDATE) AS fDATE_MONTH, MIN(fROWNUM) AS fROWNUM " & _
                            ", SUM(fSUMMADB) AS fSUMMADB, SUM(fSUMMACR) AS fSUMMACR " & _
                            ", SUM(fCURSUMMADB) AS fCURSUMMADB, SUM(fCURSUMMACR) AS fCURSUMMACR " & _
                            " FROM TEMP_ENTRIES " & _
                            " GROUP BY fACCCOR, YEAR(fDATE), MONTH(fDATE) " & _
                            " "

                        Else
                            .CommandText += _
                            " SELECT fACCCOR, MIN(fROWNUM) AS fROWNUM " & _
                            ", SUM(fSUMMADB) AS fSUMMADB, SUM(fSUMMACR) AS fSUMMACR " & _
                            ", SUM(fCURSUMMADB) AS fCURSUMMADB, SUM(fCURSUMMACR) AS fCURSUMMACR " & _
                            " FROM TEMP_ENTRIES " & _
                            " GROUP BY fACCCOR "
                        End If

                    End If

                    ' This text is appended to whichever GROUP BY clause was just built, so when a
                    ' currency is given each currency forms its own group. That lets the read loop
                    ' later drop other currencies without mixing their sums.
                    If Not String.IsNullOrWhiteSpace(currCode) Then
                        .CommandText += _
                            ", fCUR"
                    End If


                    ' The final SELECT takes descriptive columns from the representative detail
                    ' row E and the summed amounts from CE. The aliases must match the names read
                    ' by GetOrdinal below.
                    .CommandText += _
                                   " ) " & _
                                   " SELECT E.fACC, E.fACCCOR, E.fPARTID, E.fPARTIDCOR, E.fCUR, E.fCURCOR " & _
                                   ", CE.fSUMMADB, CE.fSUMMACR, CE.fCURSUMMADB, CE.fCURSUMMACR " & _
                                   ", E.fDBCR, E.fTRANS, E.fDATE, E.fBASE, E.fCOMMENT, E.fOP, E.fDOCNUM " & _
                                   ", E.fCAPTION, E.fPATH" & _
                                   ", E.fPARTCODE, E.fPARTCAPTION, E.fPARTCORCODE, E.fPARTCORCAPTION "

                    If showAnalytic1 Then
                        .CommandText += _
                        ", E.fANALYTIC1CODE, E.fANALYTIC1CAPTION, E.fANALYTIC1CORCODE, E.fANALYTIC1CORCAPTION "
                    End If

                    If showAnalytic2 Then
                        .CommandText += _
                        ", E.fANALYTIC2CODE, E.fANALYTIC2CAPTION, E.fANALYTIC2CORCODE, E.fANALYTIC2CORCAPTION "
                    End If

                    ' The order number goes into ORDER BY only in ungrouped mode. In the grouped
                    ' modes the column is selected but not used for sorting.
                    Dim sOrderNum As String = String.Empty

                    If orderByOrderNum Then
                        .CommandText += _
                        ", E.fORDERNUM "
                        sOrderNum = ", E.fORDERNUM "
                    End If

                    .CommandText += _
                                   " FROM TEMP_ENTRIES_COMPACT AS CE " & _
                                   " INNER JOIN TEMP_ENTRIES AS E "

                    ' Row numbers are unique, so joining on MIN(fROWNUM) picks exactly one detail
                    ' row for each base/transaction group. Its date, comment and document number
                    ' then label the summed row.
                    If Not groupByCorrObject Then
                        .CommandText += _
                                "     ON (E.fBASE = CE.fBASE AND E.fTRANS = CE.fTRANS AND E.fROWNUM = CE.fROWNUM) " & _
                                " ORDER BY E.fDATE" & sOrderNum & ", E.fBASE, E.fTRANS "
                    Else
                        ' Monthly rows are joined back on year and month as well as the
                        ' correspondent account, and sorted chronologically and then by
                        ' correspondent account.
                        If showMonthlyTurn Then
                            .CommandText += _
                                "     ON (E.fACCCOR = CE.fACCCOR AND YEAR(E.fDATE) = CE.fDATE_YEAR AND MONTH(E.fDATE) = CE.fDATE_MONTH AND E.fROWNUM = CE.fROWNUM) " & _
                                " ORDER BY CE.fDATE_YEAR, CE.fDATE_MONTH, E.fACCCOR "

                        Else
                            .CommandText += _
                                "     ON (E.fACCCOR = CE.fACCCOR AND E.fROWNUM = CE.fROWNUM) " & _
                                " ORDER BY E.fACCCOR "
                        End If
                    End If

                End If

                Using reader As SqlDataReader = .ExecuteReader()

                    Dim indDate As Integer
                    Dim indDocNum As Integer
                    Dim indBase As Integer
                    Dim indTrans As Integer
                    Dim indDbCr As Integer
                    Dim indOp As Integer
                    Dim indComment As Integer
                    Dim indAcc As Integer
                    Dim indAccCor As Integer
                    Dim indCaption As Integer
                    Dim indPath As Integer
                    Dim indCur As Integer
                    Dim indCurCor As Integer
                    Dim indPartID As Integer
                    Dim indPartCorID As Integer
                    Dim indPartCode As Integer
                    Dim indPartCorCode As Integer
                    Dim indPartCaption As Integer
                    Dim indPartCorCaption As Integer

                    Dim indSumm As Integer
                    Dim indCurSumm As Integer
                    Dim indSummaDb As Integer
                    Dim indSummaCr As Integer
                    Dim indCurSummaDb As Integer
                    Dim indCurSummaCr As Integer

                    Dim indAn1 As Integer
                    Dim indAn1Caption As Integer
                    Dim indAn1Cor As Integer
                    Dim indAn1CorCaption As Integer

                    Dim indAn2 As Integer
                    Dim indAn2Caption As Integer
                    Dim indAn2Cor As Integer
                    Dim indAn2CorCaption As Integer

                    With reader
                        ' Ordinals are looked up once by name and not per row. Both SQL paths must
                        ' return every one of these columns.
                        indDate = .GetOrdinal("fDATE")
                        indDocNum = .GetOrdinal("fDOCNUM")
                        indBase = .GetOrdinal("fBASE")
                        indTrans = .GetOrdinal("fTRANS")
                        indDbCr = .GetOrdinal("fDBCR")
                        indOp = .GetOrdinal("fOP")
                        indComment = .GetOrdinal("fCOMMENT")
                        indAcc = .GetOrdinal("fACC")
                        indAccCor = .GetOrdinal("fACCCOR")
                        indCaption = .GetOrdinal("fCAPTION")
                        indPath = .GetOrdinal("fPATH")
                        indCur = .GetOrdinal("fCUR")
                        indCurCor = .GetOrdinal("fCURCOR")
                        indPartID = .GetOrdinal("fPARTID")
                        indPartCorID = .GetOrdinal("fPARTIDCOR")
                        indPartCode = .GetOrdinal("fPARTCODE")
                        indPartCorCode = .GetOrdinal("fPARTCORCODE")
                        indPartCaption = .GetOrdinal("fPARTCAPTION")
                        indPartCorCaption = .GetOrdinal("fPARTCORCAPTION")

                        ' The old procedures return a single amount per entry, while the inline
                        ' query returns debit and credit amounts separately. Only the columns for
                        ' the active path are looked up.
                        If oldVersion Then
                            indSumm = .GetOrdinal("fSUMM")
                            indCurSumm = .GetOrdinal("fCURSUMM")
                        Else
                            indSummaDb = .GetOrdinal("fSUMMADB")
                            indSummaCr = .GetOrdinal("fSUMMACR")
                            indCurSummaDb = .GetOrdinal("fCURSUMMADB")
                            indCurSummaCr = .GetOrdinal("fCURSUMMACR")
                        End If

                        If showAnalytic1 Then
                            indAn1 = .GetOrdinal("fANALYTIC1CODE")
                            indAn1Caption = .GetOrdinal("fANALYTIC1CAPTION")
                            indAn1Cor = .GetOrdinal("fANALYTIC1CORCODE")
                            indAn1CorCaption = .GetOrdinal("fANALYTIC1CORCAPTION")
                        End If

                        If showAnalytic2 Then
                            indAn2 = .GetOrdinal("fANALYTIC2CODE")
                            indAn2Caption = .GetOrdinal("fANALYTIC2CAPTION")
                            indAn2Cor = .GetOrdinal("fANALYTIC2CORCODE")
                            indAn2CorCaption = .GetOrdinal("fANALYTIC2CORCAPTION")
                        End If
                    End With


                    Dim oTableRow As TAccountRow
                    Dim isDeb As Boolean


                    While (reader.Read())

                        ' The currency filter is applied here in the client. Rows in other
                        ' currencies are skipped before they reach the list or the turnover
                        ' totals. The comparison is exact and case-sensitive after trimming.
                        If Not String.IsNullOrWhiteSpace(currCode) Then
                            If reader.GetString(indCur).Trim() <> currCode Then
                                Continue While
                            End If
                        End If


                        ' Every row carries the report-level account, currency and partner, so
                        ' consumers can use a row without referring back to the header.
                        oTableRow = New TAccountRow
                        With oTableRow
                            .AccountCode = oTable.AccountCode
                            .CurrCode = currCode
                            .PartCode = oTable.PartCode
                            .PartID = oTable.PartID

                            ' fDBCR true means the entry's own account is on the debit side, and
                            ' that drives all the side swaps below.
                            isDeb = reader.GetBoolean(indDbCr)

                            ' In the old path, the single amount goes to the debit or the credit
                            ' side according to the flag, and the other side keeps its default of
                            ' zero.
                            If oldVersion Then
                                If isDeb Then
                                    .SummDbCurr = reader.GetDecimal(indCurSumm)
                                    .SummDbNCC = reader.GetDecimal(indSumm)
                                Else
                                    .SummCrCurr = reader.GetDecimal(indCurSumm)
                                    .SummCrNCC = reader.GetDecimal(indSumm)
                                End If
                            Else
                                .SummDbCurr = reader.GetDecimal(indCurSummaDb)
                                .SummDbNCC = reader.GetDecimal(indSummaDb)
                                .SummCrCurr = reader.GetDecimal(indCurSummaCr)
                                .SummCrNCC = reader.GetDecimal(indSummaCr)
                            End If

                            ' The debit and credit fields take the own and correspondent columns
                            ' in swapped order depending on isDeb. For example, an entry on
                            ' account A with correspondent B and fDBCR = 0 gives AccountCodeDb = B
                            ' and AccountCodeCr = A.
                            .AccountCodeDb = reader.GetString(If(isDeb, indAcc, indAccCor))
                            .CurrCodeDb = reader.GetString(If(isDeb, indCur, indCurCor))
                            .PartDbID = reader.GetInt32(If(isDeb, indPartID, indPartCorID))
                            .PartCodeDb = reader.GetString(If(isDeb, indPartCode, indPartCorCode))
                            .PartCaptionDb = reader.GetString(If(isDeb, indPartCaption, indPartCorCaption))

                            .AccountCodeCr = reader.GetString(If(isDeb, indAccCor, indAcc))
                            .CurrCodeCr = reader.GetString(If(isDeb, indCurCor, indCur))
                            .PartCrID = reader.GetInt32(If(isDeb, indPartCorID, indPartID))
                            .PartCodeCr = reader.GetString(If(isDeb, indPartCorCode, indPartCode))
                            .PartCaptionCr = reader.GetString(If(isDeb, indPartCorCaption, indPartCaption))

                            ' These typed getters require the columns to be datetime,
                            ' uniqueidentifier and smallint respectively, or the read throws.
                            .OpDate = reader.GetDateTime(indDate)
                            .DocNum = reader.GetString(indDocNum)
                            .Base = reader.GetGuid(indBase)
                            .Trans = reader.GetInt16(indTrans)
                            .Op = reader.GetString(indOp)
                            .Comment = reader.GetString(indComment)
                            ' The Corr fields always come from the correspondent columns,
                            ' whichever side the entry is on.
                            .AccountCodeCorr = reader.GetString(indAccCor)
                            .AccountCaptionCorr = reader.GetString(indCaption)
                            .AccountPathCorr = reader.GetString(indPath)
                            .PartIDCorr = reader.GetInt32(indPartCorID)
                            .PartCodeCorr = reader.GetString(indPartCorCode)
                            .PartCaptionCorr = reader.GetString(indPartCorCaption)

                            'если из отчета убрана аналитика

                            If showAnalytic1 Then
                                ' The analytic fields are read only when their columns were
                                ' selected; otherwise they keep their defaults.
                                .Analytic1CodeDb = reader.GetString(If(isDeb, indAn1, indAn1Cor))
                                .Analytic1CaptionDb = reader.GetString(If(isDeb, indAn1Caption, indAn1CorCaption))
                                .Analytic1CodeCr = reader.GetString(If(isDeb, indAn1Cor, indAn1))
                                .Analytic1CaptionCr = reader.GetString(If(isDeb, indAn1CorCaption, indAn1Caption))
                            End If

                            If showAnalytic2 Then
                                .Analytic2CodeDb = reader.GetString(If(isDeb, indAn2, indAn2Cor))
                                .Analytic2CaptionDb = reader.GetString(If(isDeb, indAn2Caption, indAn2CorCaption))
                                .Analytic2CodeCr = reader.GetString(If(isDeb, indAn2Cor, indAn2))
                                .Analytic2CaptionCr = reader.GetString(If(isDeb, indAn2CorCaption, indAn2Caption))
                            End If

                        End With

                        ' Turnovers are summed only over rows that passed the currency filter, so
                        ' they match the rows in TAccountRows.
                        With oTable
                            .TurnOverDbCurr += oTableRow.SummDbCurr
                            .TurnOverCrCurr += oTableRow.SummCrCurr

                            .TurnOverDbNCC += oTableRow.SummDbNCC
                            .TurnOverCrNCC += oTableRow.SummCrNCC

                            .TAccountRows.Add(oTableRow)

                        End With

                    End While

                End Using


            End With

        End Using

        With oTable


            ' The closing balance is the opening balance plus debit turnover minus credit
            ' turnover. For example, an opening of 150 with debit 40 and credit 90 gives 100,
            ' which SplitRem then places on the debit or credit side according to AccType.
            CurrRem = CurrRem + (.TurnOverDbCurr - .TurnOverCrCurr)
            SplitRem(CurrRem, RemDb, RemCr, .AccType)
            .EndRemDbCurr = RemDb
            .EndRemCrCurr = RemCr


            ' The national-currency closing balance is worked out the same way, reusing RemDb and
            ' RemCr after the currency pair has been copied out.
            NCCRem = NCCRem + (.TurnOverDbNCC - .TurnOverCrNCC)
            SplitRem(NCCRem, RemDb, RemCr, .AccType)
            .EndRemDbNCC = RemDb
            .EndRemCrNCC = RemCr
        End With

        Return oTable

    End Function

End Class
