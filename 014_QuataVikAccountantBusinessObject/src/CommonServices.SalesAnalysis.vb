' Extends the shared services class with sales reporting queries, print preparation of document
' entries, two-way string encryption, checks on where an analytic code is referenced, remainder
' lookups by analytic code, and a transactional write of company data. The reporting methods build
' T-SQL text from the chosen period or item type, bind the date range as parameters, run the query
' on myBOS.Connection and map each reader row into a result object. Every sales sum flips the sign
' of rows whose fDBCR is 0, so those rows reduce the totals. Encrypt and Decrypt derive their key
' and IV in the same way, so only text produced by one can be read back by the other.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports QuataVik.Accountant.BusinessObjects.CashesDataProvider
Imports QuataVik.Accountant.BusinessObjects.CommonServicesDataProvider
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories.CommonServicesDataProviders
Imports QuataVik.Accountant.BusinessObjects.DocumentsDataProvider
Imports QuataVik.Accountant.BusinessObjects.MainDirsDataProvider
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.Progress
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.CommonServicesBase

Partial Public Class CommonServices
    Inherits CommonServicesBase

    ''' <summary>
    ''' Հաշվում է վաճառքների վերլուծական օրացուցային հաշվետվության տողեր՝ բաժանելով ըստ «Օր»-երի, ամիսների կամ տարիների
    ''' </summary>
    Public Function CreateRSForSalesAnalysisGroupByDay(ByVal StartDate As Date, ByVal EndDate As Date, ByVal PeriodMode As String, ByVal SumMode As SalesSumType) As List(Of SalesAnalysis1)
        Dim strQuery As String = ""
        Dim SelectFields As String = ""
        Dim GroupByFields As String = ""

        Dim SalesAnalysis As List(Of SalesAnalysis1) = New List(Of SalesAnalysis1)

        ' Only "D", "M" and "Y" are handled. Any other value leaves both strings empty, so the
        ' generated SELECT and GROUP BY are not valid SQL and the command fails at the server.
        Select Case PeriodMode
            Case "D"
                SelectFields = " fDATE "
                ' The ORDER BY is carried inside the GROUP BY fragment because the query appends
                ' this string last. The rows therefore come back in calendar order.
                GroupByFields = " fDATE order by fDATE "
            Case "M"
                SelectFields = " Month(fDATE)  as fMONTH, Year(fDATE) as fYEAR "
                ' Grouping on the month and year together keeps, for example, March of one year
                ' apart from March of the next. The ordering sorts by year first and then by
                ' month.
                GroupByFields = " Month(fDATE), Year(fDATE) order by Year(fDATE), Month(fDATE) "
            Case "Y"
                SelectFields = " Year(fDATE) as fYEAR "
                GroupByFields = " Year(fDATE) order by Year(fDATE) "
        End Select

        Dim AnalyticJoin As String = ""

        ' The inner join keeps only sales rows whose fITEMTYPE matches the chosen kind: 1 for
        ' materials, 2 for services and 3 for the FAINVNUM items. It also drops rows that have no
        ' matching directory record.
        If SumMode = SalesSumType.SumNA Then
            AnalyticJoin = AnalyticJoin + "  INNER JOIN MATERIALS AS M WITH(nolock) ON (S.fITEMID = M.fMTID  AND  S.fITEMTYPE = '" & CStr(1) + "') "
        ElseIf SumMode = SalesSumType.SumSrv Then
            AnalyticJoin = AnalyticJoin + "   INNER JOIN SERVICES AS SERV WITH(nolock) ON (S.fITEMID = SERV.fSERVID  AND  S.fITEMTYPE = '" & CStr(2) + "') "
        Else '.. SumInv
            AnalyticJoin = AnalyticJoin + "    INNER JOIN FAINVNUM AS F WITH(nolock)  ON (S.fITEMID = F.fINVNUMID  AND  S.fITEMTYPE = '" & CStr(3) + "') "
        End If

        Dim cmd = New SqlCommand

        cmd.Connection = myBOS.Connection
        ' Uses the report timeout rather than the default, because the aggregate runs over the
        ' whole date range.
        cmd.CommandTimeout = myBOS.ReportQueryTimeout


        ' Each SUM multiplies by -1 when fDBCR is 0 and by 1 otherwise. For example, a row with
        ' fQTY 5 and fDBCR 0 adds -5, and one with fDBCR 1 adds 5.
        strQuery = " Select " & SelectFields & ", SUM(S.fQTY * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fQTY , SUM(S.fCOSTSUMM * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fCOSTSUMM , SUM(S.fSUMM * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fSUMM " +
                    " FROM SALES AS S WITH(nolock) " & AnalyticJoin +
                   " WHERE S.fDATE BETWEEN @StartDate AND @EndDate " +
                   " GROUP BY " & GroupByFields


        cmd.CommandText = strQuery

        ' Both dates are sent as smalldatetime, so the server rounds them to the minute and they
        ' must fall inside that type's range.
        cmd.Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
        cmd.Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate

        Using dr As SqlDataReader = cmd.ExecuteReader()
            With dr
                Do While .Read()
                    Dim SDate = ""
                    Select Case PeriodMode
                        Case "D"
                            SDate = CDate(dr("fDATE")).FormatDDMMYY()
                        Case "M"
                            ' The reader looks up fMonth and fYear by name even though the query
                            ' aliases them as fMONTH and fYEAR. This works because SqlDataReader
                            ' falls back to a case-insensitive name match.
                            SDate = CInt(dr("fMonth")).MonthName(False, False) + " " + CStr(dr("fYear"))
                        Case "Y"
                            SDate = CStr(dr("fYear"))
                    End Select

                    Dim SRow As New SalesAnalysis1
                    With SRow
                        .strDate = SDate
                        ' fSUMM is the sale amount and fCOSTSUMM the cost. A NULL aggregate would
                        ' make CDec throw, but grouped rows always contain at least one sale.
                        .SaleSumm = CDec(dr("fSUMM"))
                        .Summ = CDec(dr("fCOSTSUMM"))
                        ' Profit is derived on the client. For example, SaleSumm 1200 and cost 900
                        ' give Profit 300.
                        .Profit = .SaleSumm - .Summ
                    End With

                    SalesAnalysis.Add(SRow)
                Loop
            End With
        End Using

        Return SalesAnalysis
    End Function

#Region "Reports "

    ''' <summary>
    ''' Returns the top TopsCount items by net quantity, income, profit or profit percent over the
    ''' date range, optionally limited to one material group and its subgroups. Each row's Summ
    ''' holds the value for the chosen measure.
    ''' </summary>
    Public Function CreateBestSellersList(ByVal StartDate As Date, ByVal EndDate As Date, ByVal CompareMode As BestSellersCompareMode, ByVal TopsCount As Integer, _
                                          ByVal SumMode As SalesSumType, Optional ByVal ItemGroup As String = "") As List(Of BestSalesRow)

        Dim strQuery As String = ""
        Dim SelectFields As String
        Dim OrderFields As String = ""
        Dim GroupByFields As String = ""

        Dim BestSalesList As List(Of BestSalesRow) = New List(Of BestSalesRow)

        ' A zero or negative count falls back to 5, so the TOP clause always gets a positive
        ' number.
        If TopsCount <= 0 Then
            TopsCount = 5
        End If

        Dim AnalyticJoin As String

        ' The ORDER BY repeats the signed aggregates rather than using their aliases, so the
        ' ranking uses the same fDBCR sign rule as the returned sums.
        Select Case CompareMode
            Case BestSellersCompareMode.Qty
                OrderFields = " order by SUM(S.fQTY * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) desc"
            Case BestSellersCompareMode.Income
                OrderFields = " order by SUM(S.fSUMM * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) desc"
            Case BestSellersCompareMode.Profit
                OrderFields = " order by SUM((S.fSUMM - S.fCOSTSUMM) * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) desc"
            Case BestSellersCompareMode.ProfitPercent
                OrderFields = " order by SUM((S.fSUMM - S.fCOSTSUMM) * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) / case SUM(S.fCOSTSUMM * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) when 0 then 1 else SUM(S.fCOSTSUMM * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) * 100 end desc"
        End Select

        AnalyticJoin = ""

        If SumMode = SalesSumType.SumNA Then
            AnalyticJoin = AnalyticJoin + "  INNER JOIN MATERIALS AS M WITH(nolock) ON (S.fITEMID = M.fMTID  AND S.fITEMTYPE = '" & CStr(1) + "') "
            SelectFields = " M.fMTCODE as ITEMCODE, M.fCAPTION as ITEMCAPTION "
            GroupByFields = " M.fMTCODE, M.fCAPTION "

            ' The group join is added only for materials and only when a group code is given. For
            ' services and the FAINVNUM items, ItemGroup is ignored.
            If Not String.IsNullOrWhiteSpace(ItemGroup) Then
                ' A group matches when it is the requested code itself or its fPATH begins with
                ' that group's path followed by "!". Materials in nested subgroups are therefore
                ' included as well.
                AnalyticJoin += "   INNER JOIN MATERGRP AS GR WITH(nolock)        ON (GR.fCODE = M.fGROUP AND (GR.fCODE = @MTGroup OR GR.fPATH LIKE @Path)) "
            End If

        ElseIf SumMode = SalesSumType.SumSrv Then
            AnalyticJoin = AnalyticJoin + "  INNER JOIN SERVICES AS SERV WITH(nolock) ON (S.fITEMID = SERV.fSERVID  AND S.fITEMTYPE = '" & CStr(2) + "') "
            SelectFields = " SERV.fSERVCODE AS ITEMCODE, SERV.fCAPTION AS ITEMCAPTION "
            GroupByFields = " SERV.fSERVCODE, SERV.fCAPTION "
        Else '.. SumInv
            AnalyticJoin = AnalyticJoin + "    INNER JOIN FAINVNUM AS F WITH(nolock)  ON (S.fITEMID = F.fINVNUMID  AND S.fITEMTYPE = '" & CStr(3) + "') "
            SelectFields = " F.fINVNUMCODE AS ITEMCODE, F.fCAPTION  AS ITEMCAPTION "
            GroupByFields = " F.fINVNUMCODE , F.fCAPTION  "
        End If


        Dim cmd = New SqlCommand

        cmd.Connection = myBOS.Connection
        cmd.CommandTimeout = myBOS.ReportQueryTimeout

        ' The query groups by S.fITEMID as well as by code and caption, so two items that share a
        ' code and caption still come back as separate rows.
        strQuery = " Select top " & CStr(TopsCount) & " fITEMID, " & SelectFields & ", SUM(S.fQTY * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fQTY , SUM(S.fCOSTSUMM * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fCOSTSUMM " +
                   ", SUM(S.fSUMM * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fSUMM" +
                   " FROM SALES AS S WITH(nolock) " & AnalyticJoin +
                   " WHERE S.fDATE BETWEEN @StartDate AND @EndDate " +
                   " Group by S.fITEMID, " & GroupByFields + If(CompareMode = BestSellersCompareMode.ProfitPercent, " HAVING SUM(S.fCOSTSUMM * (CASE S.fDBCR WHEN 0 then -1 ELSE 1 END)) <> 0 ", "") + OrderFields

        cmd.CommandText = strQuery

        ' The condition here matches the one that added the MATERGRP join. This keeps @MTGroup and
        ' @Path bound exactly when the SQL refers to them.
        If SumMode = SalesSumType.SumNA AndAlso Not String.IsNullOrWhiteSpace(ItemGroup) Then
            ' The group is looked up in the cache. An unknown code stops the report with an
            ' ASException before any query is run.
            Dim MTGRow As MTGroupRow = myBOS.Cache.MTGroup.GetMTGroupByCode(ItemGroup, True)

            If MTGRow Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, ItemGroup.Trim))
            Else
                cmd.Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = ItemGroup
                ' The trimmed stored path plus "!%" forms the LIKE pattern. For example, a path of
                ' "A!B" gives "A!B!%", which matches "A!B!C" but not "A!B" itself; the exact-code
                ' condition covers that case.
                cmd.Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = MTGRow.Path.Trim() & "!%"
            End If
        End If


        cmd.Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
        cmd.Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate

        Using dr As SqlDataReader = cmd.ExecuteReader()
            With dr
                Do While .Read()

                    Dim By_ItemRow As New BestSalesRow

                    With By_ItemRow
                        .strCode = CStr(dr("ITEMCODE"))
                        .Caption = CStr(dr("ITEMCAPTION"))

                        ' Summ holds only the measure used for ranking. For Profit, income 500 and
                        ' cost 350 give 150.
                        Select Case CompareMode
                            Case BestSellersCompareMode.Qty
                                .Summ = CDec(dr("fQTY"))
                            Case BestSellersCompareMode.Income
                                .Summ = CDec(dr("fSUMM"))
                            Case BestSellersCompareMode.Profit
                                .Summ = CDec(dr("fSUMM")) - CDec(dr("fCOSTSUMM"))
                            Case BestSellersCompareMode.ProfitPercent
                                If CDec(dr("fCOSTSUMM")) = 0 Then
                                    .Summ = 999999
                                Else
                                    ' The percentage is measured against cost. For example, sale
                                    ' 150 and cost 100 give (150 - 100) / 100 * 100 = 50.
                                    .Summ = ((CDec(dr("fSUMM")) - CDec(dr("fCOSTSUMM"))) / CDec(dr("fCOSTSUMM"))) * 100
                                End If
                        End Select
                    End With

                    BestSalesList.Add(By_ItemRow)

                Loop
            End With
        End Using

        Return BestSalesList
    End Function

    ''' <summary>
    ''' Տպելու համար պատրաստում/վերադարձնում է գործարքի մուտքագրումները
    ''' </summary>
    Public Function GetEntriesListForPrint(ByVal Doc As Document) As BindingList(Of OrderEntries)

        Dim TmpEntries As BindingList(Of OrderEntries) = New BindingList(Of OrderEntries)

        Dim pc As PartnersCacheRow
        ' The running number starts at 1 and goes up once per entry, so the first printed line is
        ' 1. It is a Short, which limits how many entries can be numbered.
        Dim Trans As Short = 1

        For Each row As EntriesEngine.EntriesRow In Doc.GetStoredEntriesList
            Dim tmpEntriesRow As OrderEntries = New OrderEntries

            With tmpEntriesRow
                .Trans = Trans
                .SyntAccountCodeDb = row.SyntAccountCodeDb
                .SyntAccountCodeCr = row.SyntAccountCodeCr

                ' A partner ID of -1 means that no ID is set. In that case the partner is found by
                ' code instead, and if neither ID nor code gives a cached partner, the debit
                ' partner fields are left as they were.
                If Not row.PartDbID = -1 Then
                    pc = myBOS.Cache.Partners.GetPartnerByID(row.PartDbID, True)
                    If Not pc Is Nothing Then
                        .PartDb.Code = pc.PartCode
                        .PartDb.Caption = pc.Caption
                    End If
                ElseIf Not String.IsNullOrWhiteSpace(row.PartCodeDb) Then
                    pc = myBOS.Cache.Partners.GetPartnerByCode(row.PartCodeDb, True)
                    If Not pc Is Nothing Then
                        .PartDb.Code = pc.PartCode
                        .PartDb.Caption = pc.Caption
                    End If
                End If

                ' The credit side uses the same rule as the debit side: ID first, then a non-blank
                ' code.
                If Not row.PartCrID = -1 Then
                    pc = myBOS.Cache.Partners.GetPartnerByID(row.PartCrID, True)
                    If Not pc Is Nothing Then
                        .PartCr.Code = pc.PartCode
                        .PartCr.Caption = pc.Caption
                    End If
                ElseIf Not String.IsNullOrWhiteSpace(row.PartCodeCr) Then
                    pc = myBOS.Cache.Partners.GetPartnerByCode(row.PartCodeCr, True)
                    If Not pc Is Nothing Then
                        .PartCr.Code = pc.PartCode
                        .PartCr.Caption = pc.Caption
                    End If
                End If

                .CurrCodeDb = row.CurrCodeDb
                .CurrCodeCr = row.CurrCodeCr
                .SumCUR = row.SummCurr
                ' SumAMD takes the entry's SummNCC amount and SumCUR its currency amount.
                .SumAMD = row.SummNCC
                .Comment = row.Comment
            End With

            TmpEntries.Add(tmpEntriesRow)

            Trans += 1

        Next row

        Return TmpEntries

    End Function

#End Region


    ''' <summary>
    ''' Սեղմում է մուտքագրումների տողերի ցուցակը
    ''' </summary>
    Public Sub CompactEntries(ByRef Value As List(Of EntriesEngine.EntriesRow))
        ' The list is passed ByRef so that modDocs.CompactEntries can replace the caller's list as
        ' well as change it.
        modDocs.CompactEntries(Value)
    End Sub

    ''' <summary>
    ''' Encrypts the UTF-16 bytes of clearText with AES and returns the ciphertext as Base64. Any
    ''' failure is rethrown as an ASException that keeps only the message.
    ''' </summary>
    Public Function Encrypt(ByVal clearText As String) As String
        Try
            Dim clearBytes As Byte() = Encoding.Unicode.GetBytes(clearText)
            Using encryptor As Aes = Aes.Create()
                ' The key and IV come from PBKDF2 over a fixed password and salt, so every call
                ' derives the same pair and Decrypt can reverse the result.
                Dim pdb As New Rfc2898DeriveBytes("ENCRYPTION_PASSWORD_PLACEHOLDER", Encoding.UTF8.GetBytes("ENCRYPTION_SALT_PLACEHOLDER"))
                encryptor.Key = pdb.GetBytes(32)
                ' The key is read first and the IV second from the same derive-bytes stream.
                ' Swapping or reordering these reads in only one of the two methods would stop
                ' Decrypt from reading what Encrypt produced.
                encryptor.IV = pdb.GetBytes(16)
                Using ms As New MemoryStream()
                    Using cs As New CryptoStream(ms, encryptor.CreateEncryptor(), CryptoStreamMode.Write)
                        cs.Write(clearBytes, 0, clearBytes.Length)
                        ' Closing the crypto stream flushes the final padded block into ms.
                        ' ms.ToArray is read only after this point so the output is complete.
                        cs.Close()
                    End Using
                    clearText = Convert.ToBase64String(ms.ToArray())
                End Using
            End Using
            Return clearText
        Catch ex As Exception
            Throw New ASException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses Encrypt by decoding Base64, decrypting with the same derived key and IV, and
    ''' reading the bytes as UTF-16. Malformed Base64 or the wrong padding surfaces as an
    ''' ASException.
    ''' </summary>
    Public Function Decrypt(ByVal cipherText As String) As String
        Try
            Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
            Using encryptor As Aes = Aes.Create()
                Dim pdb As New Rfc2898DeriveBytes("ENCRYPTION_PASSWORD_PLACEHOLDER", Encoding.UTF8.GetBytes("ENCRYPTION_SALT_PLACEHOLDER"))
                encryptor.Key = pdb.GetBytes(32)
                encryptor.IV = pdb.GetBytes(16)
                Using ms As New MemoryStream()
                    Using cs As New CryptoStream(ms, encryptor.CreateDecryptor(), CryptoStreamMode.Write)
                        cs.Write(cipherBytes, 0, cipherBytes.Length)
                        ' Closing the stream completes decryption and removes the padding before
                        ' the plaintext bytes are read from ms.
                        cs.Close()
                    End Using
                    cipherText = Encoding.Unicode.GetString(ms.ToArray())
                End Using
            End Using
            Return cipherText
        Catch ex As Exception
            Throw New ASException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks for use in this order, returning True at the first hit: child analytic groups, posted
    ''' entries, draft entries on either side, then balance rows with a nonzero remainder. An
    ''' AnalyticNum of 1 selects set 1; any other value selects set 2.
    ''' </summary>
    Public Function GetAnalyticCodeUsage(ByVal AnalyticCode As String, ByVal AnalyticNum As Short) As Boolean
        ' One command and one @Analytic parameter are reused for all four checks; only CommandText
        ' changes between them.
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout

                ' The table name is chosen in code rather than bound, because SQL parameters
                ' cannot stand for table names.
                .CommandText = " IF EXISTS(SELECT * FROM "
                If AnalyticNum = 1 Then
                    .CommandText &= " ANALYTICGROUPS1 "
                Else
                    .CommandText &= " ANALYTICGROUPS2 "
                End If
                .CommandText &= " WHERE fPARENT = @Analytic )  SELECT 1 ELSE SELECT 0 "

                .Parameters.Add("@Analytic", SqlDbType.NVarChar, 12).Value = AnalyticCode

                ' The IF EXISTS batch always returns a single 1 or 0, so the scalar cast to Short
                ' does not see NULL.
                If CShort(.ExecuteScalar()) > 0 Then
                    Return True
                End If

                .CommandText = " IF EXISTS(SELECT * FROM ENTRIES "
                If AnalyticNum = 1 Then
                    .CommandText &= " WHERE fANALYTIC1 = @Analytic ) "
                Else
                    .CommandText &= " WHERE fANALYTIC2 = @Analytic ) "
                End If
                .CommandText &= " SELECT 1 ELSE SELECT 0 "

                If CShort(.ExecuteScalar()) > 0 Then
                    Return True
                End If

                .CommandText = " IF EXISTS(SELECT * FROM DRAFTENTRIES "
                If AnalyticNum = 1 Then
                    .CommandText &= " WHERE fANALYTIC1DB = @Analytic Or fANALYTIC1CR = @Analytic ) "
                Else
                    .CommandText &= " WHERE fANALYTIC2DB = @Analytic Or fANALYTIC2CR = @Analytic ) "
                End If
                .CommandText &= " SELECT 1 ELSE SELECT 0 "

                If CShort(.ExecuteScalar()) > 0 Then
                    Return True
                End If

                ' This last check reads the actual remainder values rather than testing for
                ' existence, because balance rows whose four remainders are all zero do not count
                ' as use.
                .CommandText = " SELECT fREM, fCURREM, fINITREM, fINITCURREM FROM ACCREST "
                If AnalyticNum = 1 Then
                    .CommandText &= " WHERE fANALYTIC1 = @Analytic "
                Else
                    .CommandText &= " WHERE fANALYTIC2 = @Analytic "
                End If

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        Dim ordRem As Integer = .GetOrdinal("fREM")
                        Dim ordCurRem As Integer = .GetOrdinal("fCURREM")
                        Dim ordInitRem As Integer = .GetOrdinal("fINITREM")
                        Dim ordInitCurRem As Integer = .GetOrdinal("fINITCURREM")

                        ' Having no rows gives the same result as the loop finding no nonzero
                        ' remainder. GetDecimal requires all four columns to be non-NULL decimals.
                        If Not .HasRows Then
                            Return False
                        End If

                        Do While .Read()
                            If .GetDecimal(ordRem) <> 0 OrElse .GetDecimal(ordCurRem) <> 0 OrElse .GetDecimal(ordInitRem) <> 0 OrElse .GetDecimal(ordInitCurRem) <> 0 Then
                                Return True
                            End If
                        Loop
                    End With
                End Using
            End With
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Returns the distinct account and currency pairs in ACCREST for the given first analytic
    ''' code. A blank CurrCode returns all currencies; otherwise only pairs whose trimmed currency
    ''' equals CurrCode are kept.
    ''' </summary>
    Public Function GetAnalytic1RemainsRows(ByVal Analytic1Code As String, ByVal CurrCode As String) As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        Dim Result As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = New List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        Dim Row As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
        Dim ordAcc, ordCur As Integer

        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            ' No CommandTimeout is set here, so the connection's default applies.
            cmd.CommandText = " SELECT DISTINCT fACC, fCUR  FROM ACCREST  WHERE fANALYTIC1 = @Analytic1 "

            With cmd
                .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1Code

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        ordAcc = .GetOrdinal("fACC")
                        ordCur = .GetOrdinal("fCUR")

                        Do While .Read()
                            ' The currency filter runs on the client after DISTINCT. Only the
                            ' stored value is trimmed, so CurrCode must be passed without padding
                            ' to match.
                            If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(ordCur).Trim() = CurrCode Then
                                Row = New ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
                                Row.AccCode = .GetString(ordAcc)
                                ' AccCode and CurrCode are stored as read, including any padding
                                ' from the database column.
                                Row.CurrCode = .GetString(ordCur)
                                Result.Add(Row)
                            End If
                        Loop
                    End With
                End Using
            End With
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Works the same way as GetAnalytic1RemainsRows, but filters ACCREST on the second analytic
    ''' code.
    ''' </summary>
    Public Function GetAnalytic2RemainsRows(ByVal Analytic2Code As String, ByVal CurrCode As String) As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        Dim Result As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = New List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        Dim Row As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
        Dim ordAcc, ordCur As Integer

        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandText = " SELECT DISTINCT fACC, fCUR  FROM ACCREST  WHERE fANALYTIC2 = @Analytic2 "

            With cmd
                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2Code

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        ordAcc = .GetOrdinal("fACC")
                        ordCur = .GetOrdinal("fCUR")

                        Do While .Read()
                            ' As in the first-analytic version, a blank CurrCode keeps every row
                            ' and any other value must equal the trimmed stored currency.
                            If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(ordCur).Trim() = CurrCode Then
                                Row = New ListOfSelectedSyntheticAccAndAnalyticAndCurrCode
                                Row.AccCode = .GetString(ordAcc)
                                Row.CurrCode = .GetString(ordCur)
                                Result.Add(Row)
                            End If
                        Loop
                    End With
                End Using
            End With
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Stores company and cash desk data through the cashes data provider inside a single
    ''' transaction, so a failed write leaves nothing committed.
    ''' </summary>
    Public Sub SetCompanyData(ByVal cashDesk As String, ByVal taxCode As String, ByVal companyName As String, ByVal companyAddress As String, ByVal ecrCrn As String)
        Try
            myBOS.BeginTrans()
            myBOS.Data.GetCashesDataProvider("").AddCompanyData(cashDesk, taxCode, companyName, companyAddress, ecrCrn)
            BOS.CommitTrans()
        Catch ex As Exception
            ' Rollback runs only while a transaction is still open. The bare Throw then rethrows
            ' the original exception with its stack trace.
            If BOS.ActiveTrans Then
                BOS.RollBackTrans()
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Holds a partner's remainders on one date: debit and credit amounts, each in currency and in
    ''' NCC. All four amounts start at zero.
    ''' </summary>
    Public Class PartnerRemByDate

        Public RemDbCurr As Decimal = 0
        Public RemDbNCC As Decimal = 0

        Public RemCrCurr As Decimal = 0
        Public RemCrNCC As Decimal = 0

        Public RemDate As Date

    End Class

    Partial Public Class MTExpDocSpecListRow
        ''' <summary>
        ''' The constructor is parameterless and empty. The numeric and Guid fields keep their type
        ''' defaults and SyntAcc starts as Nothing.
        ''' </summary>
        Public Sub New()

        End Sub

        Private _PartyBase As Guid
        ''' <summary>
        ''' Partybase
        ''' </summary>
        Public Property PartyBase() As Guid
            Get
                Return _PartyBase
            End Get
            Set(ByVal value As Guid)
                _PartyBase = value
            End Set
        End Property

        Private _PartyRow As Integer
        ''' <summary>
        ''' Partyrow
        ''' </summary>
        Public Property PartyRow() As Integer
            Get
                Return _PartyRow
            End Get
            Set(ByVal value As Integer)
                _PartyRow = value
            End Set
        End Property

        Private _Qty As Decimal
        ''' <summary>
        ''' Քանակ
        ''' </summary>
        Public Property Qty() As Decimal
            Get
                Return _Qty
            End Get
            Set(ByVal value As Decimal)
                _Qty = value
            End Set
        End Property

        Private _CostSumm As Decimal
        ''' <summary>
        ''' Ինքնարժեքի գումարը
        ''' </summary>
        Public Property CostSumm() As Decimal
            Get
                Return _CostSumm
            End Get
            Set(ByVal value As Decimal)
                _CostSumm = value
            End Set
        End Property

        Private _CostVATSumm As Decimal
        ''' <summary>
        ''' Ինքնարժեքը՝ ներառյալ ԱՀՎ-ն
        ''' </summary>
        Public Property CostVATSumm() As Decimal
            Get
                Return _CostVATSumm
            End Get
            Set(ByVal value As Decimal)
                _CostVATSumm = value
            End Set
        End Property

        Private _SyntAcc As String
        ''' <summary>
        ''' Սինթետիկ հաշիվ
        ''' </summary>
        Public Property SyntAcc() As String
            Get
                Return _SyntAcc
            End Get
            Set(ByVal value As String)
                _SyntAcc = value
            End Set
        End Property

        Private _PartID As Integer
        ''' <summary>
        ''' Partner Acc
        ''' </summary>
        Public Property PartID() As Integer
            Get
                Return _PartID
            End Get
            Set(ByVal value As Integer)
                _PartID = value
            End Set
        End Property

        Private _RowID As Integer
    End Class
End Class
