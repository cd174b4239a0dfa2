' Builds SQL Server commands for partner reports and runs small lookups on partner, service,
' material and bank-account data through the connection from myBOS.Connection(). The two report
' builders first look up the partner, account and partner-group codes in the myBOS cache. If any
' supplied code is not found, they return a command whose query yields no rows. Otherwise they
' append filters and add each SqlParameter only once, and later SQL fragments reuse those names.
' Both return the command unexecuted, with the #Lock# markers still in its text. The lookup
' methods create, run and dispose their own commands.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.DirectoriesInner

Partial Public Class CommonServices
    Inherits CommonServicesBase

    ''' <summary>
    ''' Builds a partner turnover report with one row per partner, account and currency. The closing
    ''' balance at dateEnd is the current ACCREST balance minus the signed movements posted after
    ''' dateEnd. Period debit and credit come from the entries between dateBegin and dateEnd.
    ''' </summary>
    Friend Function CreateRSForPartTurnOver(dateBegin As DateTime, dateEnd As DateTime, syntheticAcc As String,
                                partnerCode As String, currCode As String, partnerGroup As String,
                                reportCurrType As String, syntAccBalanceType As String,
                                showNullRows As Boolean) As SqlClient.SqlCommand
        Dim cmd As SqlClient.SqlCommand = myBOS.Connection().CreateCommand()
        With cmd
            .CommandTimeout = myBOS.ReportQueryTimeout
            ' TOP (0) gives an empty result with the same twelve column names as the full report.
            ' Callers that bind by column still get a usable result set when a lookup fails.
            Dim query As String = " SELECT TOP (0) -1 AS fPARTID, '' AS fPARTCODE, '' AS fPARTCAPTION," +
                " '' AS fACC               , '' AS fCUR, 0 AS fOFFBALANCE, '' AS fACCTYPE" +
                ", 0 AS fTURNDB               , 0 AS fTURNDBCUR, 0 AS fTURNCR, 0 AS fTURNCRCUR, 0 AS fREM, 0 AS fCURREM "
            ' -1 means no single partner. Later branches test partId against -1, so a found
            ' partner also makes the partner group filter be ignored.
            Dim partId As Integer = -1
            If Not String.IsNullOrWhiteSpace(partnerCode) Then
                Dim partner As PartnersCacheRow = myBOS.Cache.Partners().GetPartnerByCode(partnerCode, False)
                If partner Is Nothing Then
                    .CommandText = query
                    Return cmd
                Else
                    partId = partner.PartID
                End If
            End If
            Dim synthAcc As AccountsCacheRow = Nothing
            ' An account code that is given but not found in the cache gives the empty result
            ' instead of an unfiltered report.
            If Not String.IsNullOrWhiteSpace(syntheticAcc) Then
                synthAcc = myBOS.Cache.Accounts().GetAccountByCode(syntheticAcc, True)
                If synthAcc Is Nothing Then
                    .CommandText = query
                    Return cmd
                End If
            End If
            Dim partGroupRow As PartnerGroupRow = Nothing
            ' The group lookup runs only when no partner was chosen, so partGroupRow stays Nothing
            ' whenever partId is set.
            If partId = -1 AndAlso Not String.IsNullOrWhiteSpace(partnerGroup) Then
                partGroupRow = myBOS.Cache.PartnerGroup().GetPartnerGroupByCode(partnerGroup)
                If partGroupRow Is Nothing Then
                    .CommandText = query
                    Return cmd
                End If
            End If
            Dim sql As New System.Text.StringBuilder(2000)
            sql.AppendLine("WITH TURN AS (")
            sql.Append("      SELECT E.fPARTID, E.fACC")
            ' When reportCurrType is "1", every CTE puts the same @ReportCurr value in fCUR and
            ' leaves currency out of GROUP BY. All currencies collapse into one row per partner
            ' and account, and the later joins on fCUR still match.
            sql.AppendLine(If(reportCurrType = "1", ", @ReportCurr AS fCUR", ", E.fCUR"))
            ' fDBCR 0 is summed negative and any other value positive. For example, entries of 100
            ' with fDBCR 1 and 30 with fDBCR 0 net to 70.
            sql.AppendLine("       , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS fSUMM")
            sql.AppendLine("       , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS fCURSUMM")
            sql.AppendLine("  FROM CHARTOFACC AS COA WITH(#Lock#)")
            sql.AppendLine("  INNER JOIN ENTRIES AS E WITH(#Lock#)")
            sql.AppendLine("          ON (COA.fIDENT = 1 AND E.fACC = COA.fACC)")
            ' TURN holds only movements dated after @DateEnd. These are the amounts that must be
            ' taken off the current balance to get the balance at the end of the period.
            sql.AppendLine("  WHERE E.fDATE > @DateEnd")
            If partId <> -1 Then
                sql.AppendLine("    AND E.fPARTID = @PartId")
                ' @PartId, @Account, @AccPath and @CurrCode are added here only, in the TURN
                ' block. TURN_PERIOD and REST repeat the names in their SQL text without adding
                ' them again, so moving or removing this block would leave those references
                ' undeclared.
                .Parameters.Add("@PartId", SqlDbType.Int).Value = partId
            End If
            If synthAcc IsNot Nothing Then
                ' A leaf account is matched exactly. A parent account matches every account whose
                ' path starts with its own path plus "!". For example, path "10!20" gives the
                ' pattern "10!20!%".
                If synthAcc.Leaf Then
                    sql.AppendLine("AND E.fACC = @Account")
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = syntheticAcc
                Else
                    sql.AppendLine("AND COA.fPATH LIKE @AccPath")
                    .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = synthAcc.Path.Trim() + "!%"
                End If
            End If
            If Not String.IsNullOrWhiteSpace(currCode) Then
                sql.AppendLine("    AND E.fCUR = @CurrCode")
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = currCode
            End If
            sql.Append("       GROUP BY E.fPARTID, E.fACC")
            sql.AppendLine(If(reportCurrType = "1", "", ", E.fCUR"))
            sql.AppendLine("), TURN_PERIOD AS (")
            sql.Append("      SELECT E.fPARTID, E.fACC, E.fDBCR")
            sql.AppendLine(If(reportCurrType = "1", ", @ReportCurr AS fCUR", ", E.fCUR"))
            sql.AppendLine("       , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS fSUMM")
            sql.AppendLine("       , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS fCURSUMM")
            sql.AppendLine("  FROM CHARTOFACC AS COA WITH(#Lock#)")
            sql.AppendLine("  INNER JOIN ENTRIES AS E WITH(#Lock#)")
            sql.AppendLine("          ON (COA.fIDENT = 1 AND E.fACC = COA.fACC)")
            ' BETWEEN includes both ends, so entries dated exactly dateBegin or dateEnd count as
            ' period turnover and not as later movement.
            sql.AppendLine("  WHERE E.fDATE BETWEEN @DateBegin AND @DateEnd")
            If partId <> -1 Then sql.AppendLine("    AND E.fPARTID = @PartId")
            If Not String.IsNullOrWhiteSpace(currCode) Then sql.AppendLine("    AND E.fCUR = @CurrCode")
            ' Grouping also by fDBCR splits each key into a debit row (1) and a credit row (0).
            ' The final SELECT joins these separately as DB and CR.
            sql.Append("       GROUP BY E.fPARTID, E.fACC, fDBCR")
            sql.AppendLine(If(reportCurrType = "1", "", ", E.fCUR"))
            sql.AppendLine("), REST AS (")
            sql.Append("      SELECT R.fPARTID, R.fACC")
            sql.AppendLine(If(reportCurrType = "1", ", @ReportCurr AS fCUR", ", R.fCUR"))
            sql.AppendLine("       , PART.fPARTCODE, PART.fCAPTION AS fPARTCAPTION")
            sql.AppendLine("       , COA.fOFFBALANCE, COA.fTYPE AS fACCTYPE")
            sql.AppendLine("       , Sum(fREM) AS fREM")
            sql.AppendLine("       , Sum(fCURREM) AS fCURREM")
            ' REST starts from the stored balances in ACCREST. The PARTNERS inner join drops
            ' balances whose partner id has no partner row.
            sql.AppendLine("  FROM ACCREST AS R WITH(#Lock#)")
            sql.AppendLine("  INNER JOIN CHARTOFACC AS COA WITH(#Lock#)")
            sql.AppendLine("          ON (COA.fIDENT = 1 AND R.fACC = COA.fACC)")
            sql.AppendLine("  INNER JOIN PARTNERS AS PART WITH(#Lock#)")
            sql.AppendLine("          ON R.fPARTID = PART.fPARTID")
            ' Each branch writes its own WHERE, so the AND conditions appended below always follow
            ' a WHERE. The PARTTYPE join must be written before that WHERE, which is why it sits
            ' inside the group branch.
            If partId <> -1 Then
                sql.AppendLine("WHERE R.fPARTID = @PartId")
            ElseIf partGroupRow IsNot Nothing Then
                sql.AppendLine("INNER JOIN PARTTYPE AS GR WITH(#Lock#)")
                sql.AppendLine("       ON PART.fTYPE = GR.fCODE")
                ' A group matches itself by code and all of its descendants by path prefix. The
                ' parameter on the next lines is the group path with "!%" appended, as with
                ' accounts.
                sql.AppendLine("WHERE R.fPARTID <> -1 AND (GR.fCODE = @PartGroup OR GR.fPATH LIKE @Path)")
                .Parameters.Add("@PartGroup", SqlDbType.NChar, 5).Value = partnerGroup
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = partGroupRow.Path.Trim() + "!%"
            Else
                sql.AppendLine("WHERE R.fPARTID <> -1")
            End If
            If Not String.IsNullOrWhiteSpace(currCode) Then sql.AppendLine("    AND R.fCUR = @CurrCode")
            ' "1" keeps only rows with fOFFBALANCE 0 and "2" only rows with fOFFBALANCE 1. Any
            ' other value adds no filter.
            Select Case syntAccBalanceType
                Case "1"
                    sql.AppendLine("AND COA.fOFFBALANCE = 0")
                Case "2"
                    sql.AppendLine("AND COA.fOFFBALANCE = 1")
            End Select
            If synthAcc IsNot Nothing Then
                If synthAcc.Leaf Then
                    sql.AppendLine("AND R.fACC = @Account")
                Else
                    sql.AppendLine("AND COA.fPATH LIKE @AccPath")
                End If
            End If
            sql.Append("       GROUP BY R.fPARTID, R.fACC")
            sql.AppendLine(If(reportCurrType = "1", "", ", R.fCUR"))
            sql.AppendLine("         , PART.fPARTCODE, PART.fCAPTION")
            sql.AppendLine("         , COA.fOFFBALANCE, COA.fTYPE")
            sql.AppendLine(")")
            sql.AppendLine("SELECT REST.fPARTID, REST.fPARTCODE, REST.fPARTCAPTION")
            sql.AppendLine("     , REST.fACC, REST.fCUR, REST.fOFFBALANCE, REST.fACCTYPE")
            sql.AppendLine("     , Abs(IsNull(DB.fSUMM, 0)) AS fTURNDB, Abs(IsNull(DB.fCURSUMM, 0)) AS fTURNDBCUR")
            sql.AppendLine("     , Abs(IsNull(CR.fSUMM, 0)) AS fTURNCR, Abs(IsNull(CR.fCURSUMM, 0)) AS fTURNCRCUR")
            ' Example: a current balance of 500 with net later movement of 120 gives a closing
            ' balance of 380 at dateEnd.
            sql.AppendLine("     , REST.fREM - IsNull(TURN.fSUMM, 0) AS fREM")
            sql.AppendLine("     , REST.fCURREM - IsNull(TURN.fCURSUMM, 0) AS fCURREM")
            sql.AppendLine("FROM REST")
            ' Left joins keep every balance row even when it had no later or period entries.
            ' IsNull then turns the missing sums into 0.
            sql.AppendLine("LEFT OUTER JOIN TURN")
            sql.AppendLine("             ON (REST.fPARTID = TURN.fPARTID AND REST.fACC = TURN.fACC AND REST.fCUR = TURN.fCUR)")
            ' CR takes the fDBCR 0 rows, whose sums are negative, and DB the fDBCR 1 rows. Abs in
            ' the SELECT reports both as positive amounts.
            sql.AppendLine("LEFT OUTER JOIN TURN_PERIOD AS CR")
            sql.AppendLine("             ON (CR.fDBCR = 0 AND REST.fPARTID = CR.fPARTID AND REST.fACC = CR.fACC AND REST.fCUR = CR.fCUR)")
            sql.AppendLine("LEFT OUTER JOIN TURN_PERIOD AS DB")
            sql.AppendLine("             ON (DB.fDBCR = 1 AND REST.fPARTID = DB.fPARTID AND REST.fACC = DB.fACC AND REST.fCUR = DB.fCUR)")
            ' When null rows are hidden, a row stays if it has debit or credit turnover, or a
            ' nonzero closing balance, or a nonzero opening balance.
            If showNullRows = False Then
                sql.AppendLine("WHERE IsNull(DB.fSUMM, 0) <> 0 OR IsNull(CR.fSUMM, 0) <> 0 OR REST.fREM - IsNull(TURN.fSUMM, 0) <> 0")
                ' This line's expression is the opening balance: closing balance minus debit plus
                ' credit. For example, closing 380 with debit 200 and credit 150 gives 380 - 200 +
                ' 150 = 330.
                sql.AppendLine("  OR REST.fREM - IsNull(TURN.fSUMM, 0) - Abs(IsNull(DB.fSUMM, 0)) + Abs(IsNull(CR.fSUMM, 0)) <> 0")
            End If
            sql.AppendLine("ORDER BY fPARTCODE, fACC, fCUR")
            ' @ReportCurr is declared only when the SQL text refers to it. A Nothing currCode
            ' becomes an empty string, so the parameter always has a value.
            If reportCurrType = "1" Then .Parameters.Add("@ReportCurr", SqlDbType.NVarChar, 50).Value = If(currCode, String.Empty)
            ' SmallDateTime parameters keep minute precision and a limited date range, so dates
            ' are rounded or rejected on the server accordingly.
            .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dateBegin
            .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dateEnd
            .CommandText = sql.ToString()
        End With
        Return cmd
    End Function

    ''' <summary>
    ''' Lists the distinct partner, account and currency combinations that have stored balances in
    ''' ACCREST, filtered the same way as the turnover report. It does not read entries or compute
    ''' amounts.
    ''' </summary>
    Friend Function CreateRSForPartRemAndTurnOver(syntheticAcc As String, partnerCode As String, currCode As String,
                                                  partnerGroup As String, reportCurrType As String,
                                                  syntAccBalanceType As String,
                                                  showExpByDate As Boolean) As SqlClient.SqlCommand
        Dim cmd As New SqlClient.SqlCommand()
        With cmd
            .Connection = myBOS.Connection()
            .CommandTimeout = myBOS.ReportQueryTimeout
            ' This empty fallback has only the seven key columns, matching the columns the full
            ' query returns.
            Dim query As String = " SELECT TOP (0) -1 AS fPARTID, '' AS fPARTCODE, '' AS fPARTCAPTION," +
                " '' AS fACC               , '' AS fCUR, 0 AS fOFFBALANCE, '' AS fACCTYPE "
            Dim partId As Integer = -1
            If Not String.IsNullOrWhiteSpace(partnerCode) Then
                Dim partner As PartnersCacheRow = myBOS.Cache.Partners().GetPartnerByCode(partnerCode, False)
                If partner Is Nothing Then
                    .CommandText = query
                    Return cmd
                Else
                    partId = partner.PartID
                End If
            End If
            Dim synthAccRow As AccountsCacheRow = Nothing
            If Not String.IsNullOrWhiteSpace(syntheticAcc) Then
                synthAccRow = myBOS.Cache.Accounts().GetAccountByCode(syntheticAcc, True)
                If synthAccRow Is Nothing Then
                    .CommandText = query
                    Return cmd
                End If
            End If
            Dim partGroupRow As PartnerGroupRow = Nothing

            If partId = -1 AndAlso Not String.IsNullOrWhiteSpace(partnerGroup) Then
                partGroupRow = myBOS.Cache.PartnerGroup().GetPartnerGroupByCode(partnerGroup)
                If partGroupRow Is Nothing Then
                    .CommandText = query
                    Return cmd
                End If
            End If
            ' The currency column is @ReportCurr only when reportCurrType is "1" and showExpByDate
            ' is False. This must stay in step with the parameter added below and the GROUP BY at
            ' the end.
            .CommandText =
            " SELECT   DISTINCT ACCREST.fACC AS fACC, ACCREST.fPARTID AS fPARTID , PART.fPARTCODE AS fPARTCODE ," +
                " PART.fCAPTION AS fPARTCAPTION , COA.fOFFBALANCE, COA.fTYPE AS fACCTYPE , " _
                + If(reportCurrType = "1" AndAlso Not showExpByDate, " @ReportCurr AS fCUR ", " ACCREST.fCUR ") +
                " FROM ACCREST WITH(#Lock#) " +
                "   INNER JOIN CHARTOFACC AS COA WITH(#Lock#) " +
                "           ON (ACCREST.fACC = COA.fACC) " +
                "   INNER JOIN PARTNERS AS PART WITH(#Lock#) " +
                "           ON (ACCREST.fPARTID = PART.fPARTID) "
            If reportCurrType = "1" AndAlso Not showExpByDate Then
                .Parameters.Add("@ReportCurr", SqlDbType.NVarChar, 50).Value = If(currCode, String.Empty)
            End If
            ' This tests the partnerGroup string rather than partGroupRow. The two agree here
            ' because an unknown group already returned early above.
            If partId = -1 AndAlso Not String.IsNullOrWhiteSpace(partnerGroup) Then
                .CommandText &= "   INNER JOIN PARTTYPE AS GR WITH(#Lock#) " +
                "           ON (GR.fCODE = PART.fTYPE) "
            End If
            ' Rows with fPARTID -1 are always excluded, and this WHERE lets every later filter
            ' begin with AND.
            .CommandText &= " WHERE ACCREST.fPARTID <> -1 "

            If synthAccRow IsNot Nothing Then
                If synthAccRow.Leaf Then
                    .CommandText &= " AND ACCREST.fACC = @Account "
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = syntheticAcc
                Else
                    .CommandText &= " AND COA.fPATH LIKE @AccPath "
                    .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = synthAccRow.Path.Trim() + "!%"
                End If
            End If
            ' A chosen partner takes priority over the partner group. The group columns are
            ' referenced only when the PARTTYPE join was added above.
            If partId <> -1 Then
                .CommandText &= " AND ACCREST.fPARTID = @PartID "
                .Parameters.Add("@PartID", SqlDbType.Int).Value = partId
            ElseIf partGroupRow IsNot Nothing Then
                .CommandText &= " AND (GR.fCODE = @PartGroup OR GR.fPATH LIKE @Path) "
                .Parameters.Add("@PartGroup", SqlDbType.NChar, 5).Value = partnerGroup
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = partGroupRow.Path.Trim() + "!%"
            End If
            If Not String.IsNullOrWhiteSpace(currCode) Then
                .CommandText &= " AND ACCREST.fCUR = @CurrCode "
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = currCode
            End If

            Select Case syntAccBalanceType
                Case "1" : .CommandText &= " AND COA.fOFFBALANCE = 0 "
                Case "2" : .CommandText &= " AND COA.fOFFBALANCE = 1 "
            End Select
            ' With showExpByDate, rows stay ungrouped per currency and are sorted by currency as
            ' well. Otherwise GROUP BY collapses currencies when reportCurrType is "1", since the
            ' currency then comes from the @ReportCurr constant.
            If showExpByDate Then
                .CommandText &= " ORDER BY PART.fPARTCODE, ACCREST.fACC, ACCREST.fCUR "
            Else
                .CommandText &= " GROUP BY ACCREST.fPARTID, ACCREST.fACC " _
                   + " , PART.fPARTCODE, PART.fCAPTION, PART.fTYPE " _
                   + If(reportCurrType = "1", "", ", ACCREST.fCUR ") _
                   + ", fOFFBALANCE, COA.fTYPE " _
                   + " ORDER BY PART.fPARTCODE, ACCREST.fACC "
            End If
        End With
        Return cmd
    End Function

    ''' <summary>
    ''' Counts the bank-account rows with a non-null fACCOUNT for one partner. An unknown partner id
    ''' gives 0.
    ''' </summary>
    Public Function CountPartnerAccountsInBank(intPartID As Integer) As Int16
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandText = " SELECT Count(fACCOUNT) FROM PARTACCOUNTSINBANK " _
                + " WHERE fPARTID = @PartID"
            cmd.Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
            ' COUNT returns int, and the narrowing conversion to Short throws OverflowException if
            ' the count exceeds 32767.
            Return CType(cmd.ExecuteScalar(), Short)
        End Using
    End Function

    ''' <summary>
    ''' IF EXISTS makes the batch return exactly 1 or 0, so ExecuteScalar never yields Nothing and
    ''' the Short conversion always succeeds.
    ''' </summary>
    Public Function PartnerExists(PartCode As String) As Boolean
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandText = " IF EXISTS(SELECT * FROM PARTNERS " _
                + " WHERE fPARTCODE = @PartCode ) " _
                + " SELECT 1 ELSE SELECT 0 "
            cmd.Parameters.Add("@PartCode", SqlDbType.NVarChar, 12).Value = PartCode
            Return CType(cmd.ExecuteScalar(), Short) > 0
        End Using
    End Function

    ''' <summary>
    ''' Same 1-or-0 pattern as PartnerExists, applied to service codes up to 20 characters.
    ''' </summary>
    Public Function ServiceExists(ServCode As String) As Boolean
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandText = " IF EXISTS(SELECT * FROM SERVICES " _
                + " WHERE fSERVCODE = @ServCode ) " _
                + " SELECT 1 ELSE SELECT 0 "
            cmd.Parameters.Add("@ServCode", SqlDbType.NVarChar, 20).Value = ServCode
            Return CType(cmd.ExecuteScalar(), Short) > 0
        End Using
    End Function

    ''' <summary>
    ''' Checks a bar code against every cached service and then every cached material. It throws
    ''' ASException, carrying the field name, at the first item that uses the code and is not the
    ''' item being edited. A blank bar code is not checked.
    ''' </summary>
    Public Sub BarCodeExists(barCode As String, itemId As Integer, isMaterial As Boolean, field As String)
        If Not String.IsNullOrWhiteSpace(barCode) Then
            For Each service As ServicesCacheRow In myBOS.Cache.Services().GetList()
                If service.BarCode = barCode Then
                    ' itemId is compared with services only when the item is not a material,
                    ' because service and material ids are separate. Exit Sub ends the whole
                    ' check, so the material list is not scanned after this match.
                    If Not isMaterial AndAlso (service.ServID = itemId) Then
                        ' nakleyka shtrix-a ne izmenilas
                        Exit Sub
                    End If
                    Throw New ASException(String.Format(Resources.Resources.ValidBarCodeUniqueService,
                                                         barCode, service.ServCode), field)
                End If
            Next service
            ' Materials are read from the cache list returned for two empty-string arguments.
            For Each material As MaterialsCacheRow In myBOS.Cache.Materials().GetList("", "")
                If material.BarCode = barCode Then
                    ' The same self-match rule applies in reverse: a material edit may keep its
                    ' own bar code but not one used by a service or another material.
                    If isMaterial AndAlso (material.MTID = itemId) Then
                        ' nakleyka shtrix-a ne izmenilas
                        Exit Sub
                    End If
                    Throw New ASException(String.Format(Resources.Resources.ValidBarCodeUniqueMaterial,
                                                         barCode, material.MTCode), field)
                End If
            Next material
        End If
    End Sub

    ''' <summary>
    ''' Returns the code of a partner owning the given bank account, or Nothing when no row matches.
    ''' </summary>
    Public Function GetPartnerCodeBySettlementAccount(SettlementAccount As String) As String
        Dim PartnerCode As String = Nothing
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandText =
                " SELECT P.fPARTCODE " +
                " FROM PARTACCOUNTSINBANK AS A " +
                "   INNER JOIN PARTNERS AS P " +
                "           ON (A.fPARTID = P.fPARTID) " +
                " WHERE fACCOUNT = @ACCOUNT "
            With cmd
                .Parameters.Add("@ACCOUNT", SqlDbType.NVarChar, 22).Value = SettlementAccount
                Using dr As SqlClient.SqlDataReader = .ExecuteReader()
                    ' Only the first row is read. With no ORDER BY, if several partners share the
                    ' account, which one is returned is not fixed.
                    If dr.HasRows Then
                        dr.Read()
                        PartnerCode = dr.GetString(0)
                    End If
                End Using
            End With
        End Using
        Return PartnerCode
    End Function

    ''' <summary>
    '''     partneri-k-syxta TaxCode-k taryec xaz
    ''' </summary>
    ''' <param name="TaxCode">Grancvac vorosheli HVHH-n</param>
    ''' <returns>Contragenty voricheux taryec xaz</returns>
    Public Function GetPartnerByTaxCode(TaxCode As String) As PartnersCacheRow
        ' PartCode stays empty when the tax code is blank or unmatched. The cache lookup below is
        ' then skipped and the function returns Nothing.
        Dim PartCode As String = ""

        Dim ResultPartner As PartnersCacheRow = Nothing
        If Not String.IsNullOrWhiteSpace(TaxCode) Then
            Using cmd As New SqlClient.SqlCommand()
                cmd.Connection = myBOS.Connection()
                ' The database supplies only the partner code. The full row comes from the cache,
                ' so the result reflects cached data.
                cmd.CommandText =
                    " SELECT TOP(1) fPARTCODE FROM PARTNERS " _
                    + " WHERE fTAXCODE = @TaxCode "
                With cmd
                    .Parameters.Add("@TaxCode", SqlDbType.NVarChar, 20).Value = TaxCode
                    Using dr As SqlClient.SqlDataReader = .ExecuteReader()
                        With dr
                            If .Read() Then
                                PartCode = .GetString(.GetOrdinal("fPARTCODE"))
                            End If
                        End With
                    End Using
                End With
            End Using
        End If

        If Not String.IsNullOrWhiteSpace(PartCode) Then
            ResultPartner = myBOS.Cache.Partners().GetPartnerByCode(PartCode, True)
        End If
        Return ResultPartner
    End Function

    ''' <summary>
    ''' Returns every partner with the given tax code as code and caption pairs. A blank tax code or
    ''' no match gives an empty list, never Nothing.
    ''' </summary>
    Public Function GetPartnersListByTaxCode(TaxCode As String) As List(Of Core.DirectoriesInner.CodeCaptionPairsRow)
        Dim cpRow As Core.DirectoriesInner.CodeCaptionPairsRow = Nothing
        Dim result As New List(Of Core.DirectoriesInner.CodeCaptionPairsRow)()
        If Not String.IsNullOrWhiteSpace(TaxCode) Then
            Using cmd As New SqlClient.SqlCommand()
                cmd.Connection = myBOS.Connection()
                cmd.CommandText =
                    " SELECT fPARTCODE, fCAPTION FROM PARTNERS " _
                    + " WHERE fTAXCODE = @TaxCode "
                With cmd
                    .Parameters.Add("@TaxCode", SqlDbType.NVarChar, 20).Value = TaxCode
                    Using dr As SqlClient.SqlDataReader = .ExecuteReader
                        Do While dr.Read()
                            ' A new row object is created on each pass, so list entries do not
                            ' share one instance even though cpRow is declared outside the loop.
                            cpRow = New Core.DirectoriesInner.CodeCaptionPairsRow()
                            cpRow.Code = dr.GetString(dr.GetOrdinal("fPARTCODE"))
                            cpRow.Caption = dr.GetString(dr.GetOrdinal("fCAPTION"))
                            result.Add(cpRow)
                        Loop
                    End Using
                End With
            End Using
        End If
        Return result
    End Function

    ''' <summary>
    '''     StexcumA, arajin hanjumy u gtnumy taryecoy
    ''' </summary>
    ''' <returns>True - ej klini False- ce</returns>
    Public Function ExistPartnerByTaxCodeAndSettlAcc(TaxCode As String, SettlAcc As String) As Boolean
        ' Returns True only when both values are non-blank and one partner has that tax code and
        ' also owns that bank account. Blank input returns False without a query.
        Dim PartCode As String = ""
        If Not String.IsNullOrWhiteSpace(TaxCode) AndAlso Not String.IsNullOrWhiteSpace(SettlAcc) Then
            Using cmd As New SqlClient.SqlCommand()
                cmd.Connection = myBOS.Connection()
                cmd.CommandText =
                    " SELECT P.fPARTCODE " +
                    " FROM PARTACCOUNTSINBANK AS A " +
                    "   INNER JOIN PARTNERS AS P " +
                    "           ON (A.fPARTID = P.fPARTID) " +
                    " WHERE fTAXCODE = @TaxCode AND fACCOUNT = @ACCOUNT "
                With cmd
                    .Parameters.Add("@ACCOUNT", SqlDbType.NVarChar, 22).Value = SettlAcc
                    .Parameters.Add("@TaxCode", SqlDbType.NVarChar, 20).Value = TaxCode
                    Using dr As SqlClient.SqlDataReader = .ExecuteReader()
                        With dr
                            If .Read() Then
                                PartCode = .GetString(.GetOrdinal("fPARTCODE"))
                            End If
                        End With
                    End Using
                End With
            End Using
        End If
        Return Not String.IsNullOrWhiteSpace(PartCode)
    End Function

    ''' <summary>
    '''     verevum stugum a tucven ardyoq hamruy kra gluxov taryecy berac partneri mej, ete kara linel nra kody qcelu hamar
    ''' </summary>
    ''' <param name="PartCode"> Berac taryec </param>
    ''' <param name="TaxCode"> Grancvac hvhh </param>
    ''' <param name="OtherPartCode"> Nra kody vore HVHH-i het gluxov </param>
    ''' <returns> True - ej klini False- ce </returns>
    Public Function TaxCodeExists(PartCode As String, TaxCode As String, ByRef OtherPartCode As String) As Boolean
        ' Looks for a different partner, one whose code is not PartCode, with the same tax code.
        ' This lets a partner being edited keep its own tax code.
        Dim Found As Boolean = False
        If Not String.IsNullOrWhiteSpace(TaxCode) Then
            Using cmd As New SqlClient.SqlCommand()
                cmd.Connection = myBOS.Connection()
                cmd.CommandText =
                    " SELECT TOP(1) fPARTCODE FROM PARTNERS " _
                    + " WHERE fTAXCODE = @TaxCode AND fPARTCODE <> @PartCode "
                With cmd
                    .Parameters.Add("@PartCode", SqlDbType.NVarChar, 12).Value = PartCode
                    .Parameters.Add("@TaxCode", SqlDbType.NVarChar, 20).Value = TaxCode
                    Using dr As SqlClient.SqlDataReader = .ExecuteReader()
                        With dr
                            If .Read() Then
                                ' OtherPartCode is written only when a match is found. Otherwise
                                ' the caller's value is left unchanged.
                                OtherPartCode = .GetString(.GetOrdinal("fPARTCODE"))
                                Found = True
                            Else
                                Found = False
                            End If
                        End With
                    End Using
                End With
            End Using
        End If
        Return Found
    End Function

    ''' <param name="TaxCode">Grancvac vorosheli HVHH-n</param>
    ''' <returns>True - ej klini False- ce</returns>
    Public Function TaxCodeExists(TaxCode As String) As Boolean
        ' Unlike the overload above, this matches any partner with the tax code, including the one
        ' being edited. A blank tax code returns False without a query.
        Dim Found As Boolean = False
        If Not String.IsNullOrWhiteSpace(TaxCode) Then
            Using cmd As New SqlClient.SqlCommand()
                cmd.Connection = myBOS.Connection()
                cmd.CommandText =
                    " SELECT TOP(1) fTAXCODE FROM PARTNERS " _
                    + " WHERE fTAXCODE = @TaxCode "
                cmd.Parameters.Add("@TaxCode", SqlDbType.NVarChar, 20).Value = TaxCode
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    ' HasRows is enough because only existence matters. TOP(1) keeps the result to
                    ' at most one row.
                    Found = dr.HasRows
                End Using
            End Using
        End If
        Return Found
    End Function


    ''' <summary>
    ''' Returns the code of a partner with the given passport value, or String.Empty when the
    ''' passport is blank or unmatched.
    ''' </summary>
    Public Function GetPartnerByPassport(Passport As String) As String
        If Not String.IsNullOrWhiteSpace(Passport) Then
            Using cmd As New SqlClient.SqlCommand()
                cmd.Connection = myBOS.Connection()
                cmd.CommandText = " SELECT TOP(1) fPARTCODE FROM PARTNERS" +
                                  " WHERE fPASSPORT = @Passport "
                With cmd
                    .Parameters.Add("@Passport", SqlDbType.NVarChar, 32).Value = Passport
                    Using dr As SqlClient.SqlDataReader = .ExecuteReader()
                        With dr
                            If .Read() Then
                                ' Returning inside the Using blocks still disposes the reader and
                                ' the command.
                                Return .GetString(.GetOrdinal("fPARTCODE"))
                            End If
                        End With
                    End Using
                End With
            End Using
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns date of last rem-date for primary entry in journal
    ''' </summary>
    Public Function GetLastEntriesDate(SyntheticAcc As String, intPartID As Integer,
                                       Optional CurrCode As String = "",
                                       Optional BaseISN As Guid = Nothing,
                                       Optional OpCode As String = "") As DateTime
        ' Both date methods pass the same arguments to GetLastOrFirstEntriesDateByPartner and
        ' differ only in the final flag: True here, False in GetFirstEntriesDate.
        Return GetLastOrFirstEntriesDateByPartner(SyntheticAcc, intPartID, CurrCode, BaseISN, OpCode, True)
    End Function

    Public Function GetFirstEntriesDate(SyntheticAcc As String, intPartID As Integer,
                                       Optional CurrCode As String = "",
                                       Optional BaseISN As Guid = Nothing,
                                       Optional OpCode As String = "") As DateTime

        ' Same call as GetLastEntriesDate but with the flag set to False.
        Return GetLastOrFirstEntriesDateByPartner(SyntheticAcc, intPartID, CurrCode, BaseISN, OpCode, False)
    End Function
End Class
