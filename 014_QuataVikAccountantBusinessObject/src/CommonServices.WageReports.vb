Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Engines.WGEngine
Imports System.Threading

Partial Public Class CommonServices
    Inherits CommonServicesBase

#Region "WGReports Methods"

    ''' <summary>
    ''' Accumulates payroll entries dated between BeginDate and EndDate into the WTotalRep passed
    ''' in, one report row per fee or hold code plus the report-wide totals. It never clears
    ''' WTotalRep, so rows and totals already present are added to rather than replaced. EmployeeID
    ''' -1 and a blank Department each mean no filter on that column.
    ''' </summary>
    Public Sub GetWTotalReportSumms(ByVal WTotalRep As WTotalReport, ByVal BeginDate As Date, ByVal EndDate As Date, Optional ByVal EmployeeID As Integer = -1, Optional ByVal Department As String = "")
        Dim aWTotalRow As New WTotalReportRow
        Dim aPrevWTotalRow As New WTotalReportRow
        Dim sPrevFeeHoldCode As String
        ' Holds the entry's fSUMMMANDPENS value, which feeds the derived "901" row that sits under
        ' code "900".
        Dim curPrevFeeHoldSumm As Decimal = 0
        Using aComm As New SqlClient.SqlCommand
            aComm.Connection = myBOS.Connection
            aComm.CommandTimeout = myBOS.ReportQueryTimeout
            ' The LEFT OUTER JOIN keeps entries whose code has no WFEESHOLDS row, so that the loop
            ' can report them by name instead of dropping them silently.
            aComm.CommandText = " SELECT   W.fFHTYPE AS fFHTYPE" _
                & ", W.fFEEHOLD AS fFEEHOLD" _
                & ", W.fINCTAXSUMM AS fINCTAXSUMM" _
                & " , W.fFHCALCDUE AS WFHCALCDUE" _
                & ", W.fSUMMR AS fSUMMR" _
                & ", W.fSUMM AS fSUMM" _
                & ", W.fPAIDBY AS fPAIDBY" _
                & " , W.fFHINCOMETAX" _
                & ", W.fEMPLINCOMETAX" _
                & ", WF.fCAPTION AS WFfCAPTION" _
                & ", W.fSUMMMANDPENS" _
                & ", W.fSUMMSTAMPFEE " _
                & " FROM WENTRIES AS W   " _
                & " LEFT OUTER JOIN WFEESHOLDS AS WF" _
                & "                 ON (W.fFEEHOLD = WF.fCODE) " _
                & " WHERE W.fDATE BETWEEN @BeginDate AND @EndDate   " _
                & " AND W.fFEEHOLD <> @Code991 AND W.fFEEHOLD <> @Code990 "
            ' Codes "990" and "991" are excluded from the whole report, totals included.
            aComm.Parameters.Add("@Code991", SqlDbType.NChar, 3).Value = "991"
            aComm.Parameters.Add("@Code990", SqlDbType.NChar, 3).Value = "990"
            aComm.Parameters.Add("@BeginDate", SqlDbType.SmallDateTime).Value = BeginDate
            aComm.Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
            ' Each optional filter adds both its condition and its parameter, so the text and the
            ' parameter list always match.
            If EmployeeID <> -1 Then
                aComm.CommandText &= " AND W.fEMPLID = @EmplID "
                aComm.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
            End If
            If Not String.IsNullOrWhiteSpace(Department) Then
                aComm.CommandText &= " AND W.fDEPARTMENT = @Department "
                aComm.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
            End If
            ' ORDER BY is appended last because the optional filters extend the WHERE clause
            ' before it.
            aComm.CommandText &= " ORDER BY W.fFHTYPE, W.fFEEHOLD "

            Using aReader As SqlClient.SqlDataReader = aComm.ExecuteReader
                ' Ordinals are resolved once before the loop rather than once per row.
                Dim FeeHoldTypeOrd As Integer = aReader.GetOrdinal("fFHTYPE")
                Dim FeeHoldCodeOrd As Integer = aReader.GetOrdinal("fFEEHOLD")
                Dim WgHasAstOrd As Integer = aReader.GetOrdinal("WFHCALCDUE")
                Dim IncomeTaxOrd As Integer = aReader.GetOrdinal("fFHINCOMETAX")
                Dim EmayerIncomeTaxOrd As Integer = aReader.GetOrdinal("fEMPLINCOMETAX")
                Dim SummaROrd As Integer = aReader.GetOrdinal("fSUMMR")
                Dim SummOrd As Integer = aReader.GetOrdinal("fSUMM")
                Dim FeeHoldCaptionOrd As Integer = aReader.GetOrdinal("WFfCAPTION")
                Dim SummaIncTaxOrd As Integer = aReader.GetOrdinal("fINCTAXSUMM")
                Dim SummaAndPensOrd As Integer = aReader.GetOrdinal("fSUMMMANDPENS")
                Dim SummaStampFeeOrd As Integer = aReader.GetOrdinal("fSUMMSTAMPFEE")
                Dim PaidByOrd As Integer = aReader.GetOrdinal("fPAIDBY")
                If aReader.HasRows Then
                    While aReader.Read
                        ' The code read here can gain a payer suffix below, and only that final
                        ' form is used to match report rows.
                        sPrevFeeHoldCode = aReader.GetString(FeeHoldCodeOrd)
                        curPrevFeeHoldSumm = aReader.GetDecimal(SummaAndPensOrd)
                        ' A missing caption means the join found no WFEESHOLDS row, so the code is
                        ' unknown and the report stops with an error.
                        If aReader.IsDBNull(FeeHoldCaptionOrd) Then Throw New ASException(String.Format(Resources.Resources.WgNoSuchFeeHoldCode, sPrevFeeHoldCode))
                        ' Both indexes stay -1 until a matching row, or the "901" row, is found or
                        ' created.
                        Dim IndexOfWgRow As Integer = -1
                        Dim IndexOfPrevWgRow As Integer = -1
                        ' These four codes are split by payer. For example, "920" paid by "2"
                        ' becomes row "920S" and paid by "1" becomes "920E", and each keeps its
                        ' own totals.
                        If sPrevFeeHoldCode.Inlist("920", "921", "922", "924") Then
                            If aReader.GetString(PaidByOrd) = "2" Then
                                sPrevFeeHoldCode &= "S"
                            ElseIf aReader.GetString(PaidByOrd) = "1" Then
                                sPrevFeeHoldCode &= "E"
                            End If
                        End If
                        ' The report rows are searched linearly by code, so each code appears in
                        ' the list at most once.
                        For i As Integer = 0 To WTotalRep.WTotalReportRows.Count - 1
                            If WTotalRep.WTotalReportRows(i).FeeHoldCode = sPrevFeeHoldCode Then
                                IndexOfWgRow = i
                                Exit For
                            End If
                        Next
                        ' The "901" row is looked up only for a "900" entry that carries a nonzero
                        ' mandatory-pension amount.
                        If sPrevFeeHoldCode = "900" AndAlso curPrevFeeHoldSumm <> 0 Then
                            For i As Integer = 0 To WTotalRep.WTotalReportRows.Count - 1
                                If WTotalRep.WTotalReportRows(i).FeeHoldCode = "901" Then
                                    IndexOfPrevWgRow = i
                                    Exit For
                                End If
                            Next
                        End If
                        ' The first entry for a code creates its row, and that row's type decides
                        ' which totals the later entries reach.
                        If IndexOfWgRow = -1 Then
                            aWTotalRow = New WTotalReportRow
                            aWTotalRow.FeeHoldCode = sPrevFeeHoldCode
                            aWTotalRow.FeeHoldCaption = aReader.GetString(FeeHoldCaptionOrd)
                            ' The "901" row is prepared here, already holding this entry's pension
                            ' amount, but it is added only after the "900" row so that it follows
                            ' it in the list.
                            If sPrevFeeHoldCode = "900" AndAlso curPrevFeeHoldSumm <> 0 Then
                                aPrevWTotalRow = New WTotalReportRow
                                aPrevWTotalRow.FeeHoldCode = "901"
                                aPrevWTotalRow.FeeHoldCaption = Resources.Resources.IncludTaxableSumm
                                aPrevWTotalRow.FeeHoldType = "3"
                                aPrevWTotalRow.Summa = curPrevFeeHoldSumm
                            End If
                            ' These codes are forced to type "3" whatever type the database gives
                            ' them.
                            If aWTotalRow.FeeHoldCode.Inlist("902", "900", "903", "904", "911", "906", "907", "989", "987", "905") Then
                                aWTotalRow.FeeHoldType = "3"
                            ElseIf aWTotalRow.FeeHoldCode.Inlist("941", "942", "943", "944", "945") OrElse SysFeeIsBenefit(Mid(aWTotalRow.FeeHoldCode, 1, 3)) Then
                                If aReader.GetString(PaidByOrd) = "2" Then
                                    aWTotalRow.FeeHoldCaption &= "  ( " & Resources.Resources.StateBudget & " )"
                                ElseIf aReader.GetString(PaidByOrd) = "1" Then
                                    aWTotalRow.FeeHoldCaption &= "  ( " & Resources.Resources.Employer & " )"
                                End If
                                aWTotalRow.FeeHoldType = "1"
                            Else
                                aWTotalRow.FeeHoldType = aReader.GetString(FeeHoldTypeOrd)
                            End If
                            WTotalRep.WTotalReportRows.Add(aWTotalRow)
                            IndexOfWgRow = WTotalRep.WTotalReportRows.Count - 1
                            ' The amount is reset to 0 because the new "901" row already holds it,
                            ' and the addition below would otherwise count it twice.
                            If aWTotalRow.FeeHoldCode = "900" AndAlso curPrevFeeHoldSumm <> 0 Then
                                WTotalRep.WTotalReportRows.Add(aPrevWTotalRow)
                                IndexOfPrevWgRow = WTotalRep.WTotalReportRows.Count - 1
                                curPrevFeeHoldSumm = 0
                            End If
                        Else
                            ' A "900" row that exists without a "901" row gets one here. The index
                            ' stays -1, so the amount is not added a second time below.
                            If sPrevFeeHoldCode = "900" AndAlso IndexOfPrevWgRow = -1 AndAlso curPrevFeeHoldSumm <> 0 Then
                                aPrevWTotalRow = New WTotalReportRow
                                aPrevWTotalRow.FeeHoldCode = "901"
                                aPrevWTotalRow.FeeHoldCaption = Resources.Resources.IncludTaxableSumm
                                aPrevWTotalRow.FeeHoldType = "3"
                                aPrevWTotalRow.Summa = curPrevFeeHoldSumm
                                curPrevFeeHoldSumm = 0
                                WTotalRep.WTotalReportRows.Add(aPrevWTotalRow)
                            End If
                        End If
                        ' For an existing "901" row this adds the current entry's pension amount.
                        ' After either creation path the amount is 0 by now.
                        If IndexOfPrevWgRow <> -1 Then
                            WTotalRep.WTotalReportRows(IndexOfPrevWgRow).Summa += curPrevFeeHoldSumm
                        End If
                        Dim aWgRow As WTotalReportRow = WTotalRep.WTotalReportRows(IndexOfWgRow)
                        ' Every entry adds fSUMMR to its own row, whatever its type.
                        aWgRow.Summa += aReader.GetDecimal(SummaROrd)
                        ' A type "1" fee flagged in WFEESHOLDS.fCALCDUE only marks the row and the
                        ' report with an asterisk and stays out of FeesSumm. Other fees are added
                        ' to FeesSumm.
                        If aWgRow.FeeHoldType = "1" Then
                            If aReader.GetBoolean(WgHasAstOrd) Then
                                aWgRow.IsWithAsterisk = True
                                WTotalRep.HasAsterisk = True
                            Else : WTotalRep.FeesSumm += aReader.GetDecimal(SummaROrd)
                            End If
                        ElseIf aWgRow.FeeHoldType = "2" OrElse aWgRow.FeeHoldType = "3" Then
                            ' Holds total every type "2" or "3" row except "900", "989" and "987".
                            ' The "901" row never passes through here, because it is reached only
                            ' through the separate index.
                            If aWgRow.FeeHoldCode <> "900" AndAlso aWgRow.FeeHoldCode <> "989" _
                                AndAlso aWgRow.FeeHoldCode <> "987" Then
                                WTotalRep.HoldsSumm += aReader.GetDecimal(SummaROrd)
                            End If
                        End If
                        ' Code "951" feeds the net total, and codes "971" and "973" feed the paid
                        ' total, of which the part paid by "2" is also counted as prepaid.
                        If aWgRow.FeeHoldCode = "951" Then WTotalRep.NetSumm += aReader.GetDecimal(SummaROrd)
                        If aWgRow.FeeHoldCode = "971" OrElse aWgRow.FeeHoldCode = "973" Then
                            WTotalRep.PayedSumm += aReader.GetDecimal(SummaROrd)
                            If aReader.GetString(PaidByOrd) = "2" Then WTotalRep.PrePayedSumm += aReader.GetDecimal(SummaROrd)
                        End If

                        ' This test uses the type read from the database, not the row type forced
                        ' above. A code that is type "1" in WFEESHOLDS therefore counts here even
                        ' when its row was set to "3".
                        If aReader.GetString(FeeHoldTypeOrd) = "1" OrElse aWgRow.FeeHoldCode = "941" _
                           OrElse aWgRow.FeeHoldCode = "945" OrElse aWgRow.FeeHoldCode = "943" OrElse SysFeeIsBenefit(aWgRow.FeeHoldCode.Substring(0, 3)) Then
                            ' An amount enters the income tax bases only when both income-tax
                            ' flags are set and the code is not "948".
                            If aReader.GetBoolean(EmayerIncomeTaxOrd) AndAlso aReader.GetBoolean(IncomeTaxOrd) _
                                AndAlso aWgRow.FeeHoldCode <> "948" Then
                                WTotalRep.RepWg911Base += aReader.GetDecimal(SummaROrd)
                                WTotalRep.WgAllIncTxBase += aReader.GetDecimal(SummaROrd)
                            End If
                            ' Code "943" adds its income tax, pension and stamp fee amounts to its
                            ' own totals and raises the overall income tax totals.
                            If aWgRow.FeeHoldCode = "943" Then
                                WTotalRep.RepWg911For943 += aReader.GetDecimal(SummaIncTaxOrd)
                                WTotalRep.RepWg903For943 += aReader.GetDecimal(SummaAndPensOrd)
                                WTotalRep.RepWg906For943 += aReader.GetDecimal(SummaStampFeeOrd)
                                WTotalRep.RepWg943 += aReader.GetDecimal(SummaROrd)
                                WTotalRep.RepWg911 += aReader.GetDecimal(SummaIncTaxOrd)
                                WTotalRep.WgAllIncTx += aReader.GetDecimal(SummaIncTaxOrd)
                            End If
                        ElseIf aWgRow.FeeHoldCode = "942" Then
                            WTotalRep.RepWg911For942 += aReader.GetDecimal(SummaIncTaxOrd)
                            WTotalRep.RepWg903For942 += aReader.GetDecimal(SummaAndPensOrd)
                            WTotalRep.RepWg906For942 += aReader.GetDecimal(SummaStampFeeOrd)
                            WTotalRep.RepWg942 += aReader.GetDecimal(SummaROrd)
                            WTotalRep.RepWg911 -= aReader.GetDecimal(SummaIncTaxOrd)
                            WTotalRep.WgAllIncTx -= aReader.GetDecimal(SummaIncTaxOrd)
                        End If
                    End While
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only for the three-character codes listed here. Callers in this file pass the
    ''' first three characters, so payer-suffixed codes are covered.
    ''' </summary>
    Public Function SysFeeIsBenefit(ByVal sSysFeeCode As String) As Boolean
        Return sSysFeeCode.Inlist("920", "921", "922", "946", "947", "948", "924")
    End Function

    ''' <summary>
    ''' Returns the same set of codes as SysFeeIsBenefit, minus "947".
    ''' </summary>
    Public Function SysFeeIsBenefitForFullMonth(ByVal sSysFeeCode As String) As Boolean
        Return SysFeeIsBenefit(sSysFeeCode) AndAlso sSysFeeCode <> "947"
    End Function

    ''' <summary>
    ''' Lists the net pay entries (code "951") dated on WGCalcDate. EmployeeID -1 means all
    ''' employees, and a department code is applied only when no employee is given.
    ''' </summary>
    Public Function GetPaymentsList(ByVal EmployeeID As Integer, Optional ByVal DepartmentCode As String = "") As List(Of WGEntriesRow)
        Dim ErrList As New List(Of WGEntriesRow)
        Dim aWgEntriesRow As WGEntriesRow
        Using sqlComm As New SqlClient.SqlCommand
            sqlComm.Connection = myBOS.Connection
            ' The join on EMPLOYEES supplies the employee code used for sorting. That column is
            ' not copied into the result.
            sqlComm.CommandText = " SELECT W.fEMPLID, W.fDEPARTMENT, W.fSUMMR" _
                                & ", E.fEMPLCODE " _
                                & " FROM WENTRIES AS W  " _
                                & "  INNER JOIN EMPLOYEES AS E " _
                                & "          ON (W.fEMPLID = E.fEMPLID)" _
                                & " WHERE W.fDATE = @Date AND W.fFEEHOLD = @FeeHold "
            sqlComm.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = WGCalcDate
            sqlComm.Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = "951"
            ' ElseIf gives the employee filter precedence, so a department code passed with an
            ' employee ID is ignored.
            If EmployeeID <> -1 Then
                sqlComm.CommandText &= " AND W.fEMPLID = @EmployeeID "
                sqlComm.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = EmployeeID
            ElseIf Not String.IsNullOrWhiteSpace(DepartmentCode) Then
                sqlComm.CommandText &= " AND W.fDEPARTMENT = @Department "
                sqlComm.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = DepartmentCode
            End If
            sqlComm.CommandText &= " ORDER BY E.fEMPLCODE"
            Using sqlReader As SqlClient.SqlDataReader = sqlComm.ExecuteReader
                Dim EmplIDOrd As Integer = sqlReader.GetOrdinal("fEMPLID")
                Dim DepartmentOrd As Integer = sqlReader.GetOrdinal("fDEPARTMENT")
                Dim SummaROrd As Integer = sqlReader.GetOrdinal("fSUMMR")
                ' Each result row becomes a new WGEntriesRow carrying only the employee ID,
                ' department and fSUMMR.
                While sqlReader.Read()
                    aWgEntriesRow = New WGEntriesRow()
                    aWgEntriesRow.EmplID = sqlReader.GetInt32(EmplIDOrd)
                    aWgEntriesRow.Department = sqlReader.GetString(DepartmentOrd)
                    aWgEntriesRow.SummaR = sqlReader.GetDecimal(SummaROrd)
                    ErrList.Add(aWgEntriesRow)
                End While
            End Using
        End Using
        Return ErrList
    End Function

    ''' <summary>
    ''' Returns the employee's net pay amount (code "951") on WGCalcDate.
    ''' </summary>
    Public Function GetNetSalary(ByVal EmployeeID As Integer) As Decimal
        Dim Summa As Decimal
        Using sqlComm As New SqlClient.SqlCommand
            sqlComm.Connection = myBOS.Connection
            sqlComm.CommandText = " SELECT fSUMMR " _
                                & " FROM WENTRIES " _
                                & " WHERE fDATE = @Date AND fFEEHOLD = '951'" _
                                & "   AND fEMPLID = @EmployeeID "
            With sqlComm
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = WGCalcDate
                .Parameters.Add("@EmployeeID", SqlDbType.Int).Value = EmployeeID
                ' When no row matches, ExecuteScalar returns Nothing and CDec turns it into 0.
                ' When several rows match, the first row's value is returned.
                Summa = CDec(.ExecuteScalar)
            End With
        End Using
        Return Summa
    End Function

    ''' <summary>
    ''' Lists posted transactions in the period in which the partner appears on either side, in the
    ''' given currency, for the given accounts. Each transaction is read as one debit line paired
    ''' with its credit line.
    ''' </summary>
    Public Function GetEntriesList(ByVal PeriodStart As Date, ByVal PeriodEnd As Date, ByVal Accounts As String, ByVal PartID As Integer, ByVal CurCode As String) As List(Of TransactionsJournalShortRow)
        Dim fBaseOrd, fDateOrd, fDocNumOrd, fAccDbOrd, fAccCrOrd, fCurSummOrd, fCommentOrd As Integer
        Dim aTransactionsJournalShortRow As TransactionsJournalShortRow
        Dim ErrList As New List(Of TransactionsJournalShortRow)
        Using sqlcomm As New SqlClient.SqlCommand()
            With sqlcomm
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' The self-join pairs the debit line (fDBCR = 1) with the credit line (fDBCR = 0)
                ' of the same base and transaction. DISTINCT removes repeated pairs that the join
                ' can produce.
                .CommandText = " SELECT  Distinct " _
                    & "   ENTRDb.fACC AS fACCDB, ENTRDb.fACCCOR AS fACCCR  " _
                    & ", ENTRDb.fPARTID AS fPARTDBID, ENTRDb.fPARTIDCOR AS fPARTCRID" _
                    & " , ENTRDb.fCUR AS fCURRCODEDB, ENTRDb.fCURCOR AS fCURRCODECR " _
                    & ", ENTRDb.fDATE, ENTRDb.fTRANS  " _
                    & ", ENTRDb.fBASE, ENTRDb.fCOMMENT  " _
                    & ", ENTRDb.fDOCNUM, ENTRDb.fDBCR, ENTRDb.fSUMM  " _
                    & ", CASE ENTRDb.fCUR WHEN @NCC" _
                    & "                   THEN ENTRCr.fCURSUMM " _
                    & "                   ELSE ENTRDb.fCURSUMM   END AS fCURSUMM   " _
                    & " FROM ENTRIES AS ENTRDb                  " _
                    & " INNER JOIN ENTRIES AS ENTRCr " _
                    & "            ON (ENTRDb.fBASE = ENTRCr.fBASE AND ENTRDb.fTRANS = ENTRCr.fTRANS" _
                    & "               AND ENTRCr.fDBCR = 0 AND ENTRDb.fDBCR = 1)  " _
                    & " WHERE ENTRDb.fDATE between @StartDate AND @EndDate " _
                    & " AND " _
                    & " ( " _
                    & " ( ENTRDb.fPARTID = @PartnerID " _
                    & " AND ENTRDb.fCUR = @CurCode " _
                    & Core.StringExtension.CreateListCondition("+ " & Accounts, "ENTRDb.fACC", " ", True) _
                    & "  ) OR  " _
                    & " ( ENTRDb.fPARTIDCOR = @PartnerID " _
                    & " AND ENTRDb.fCURCOR = @CurCode " _
                    & Core.StringExtension.CreateListCondition("+ " & Accounts, "ENTRDb.fACCCOR", " ", True) _
                    & "  ) " _
                    & " ) " _
                    & " ORDER BY ENTRDb.fDATE, ENTRDb.fBASE, ENTRDb.fTRANS "
                ' The national currency code is passed as a parameter for the CASE expression
                ' above, not compared as text.
                .Parameters.Add("@NCC", SqlDbType.Char, 3).Value = myBOS.NCC
                .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = PeriodStart
                .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = PeriodEnd
                .Parameters.Add("@PartnerID", SqlDbType.Int).Value = PartID
                .Parameters.Add("@CurCode", SqlDbType.Char, 3).Value = CurCode
            End With
            Using sqlReader = sqlcomm.ExecuteReader
                fBaseOrd = sqlReader.GetOrdinal("fBASE")
                fDateOrd = sqlReader.GetOrdinal("fDATE")
                fDocNumOrd = sqlReader.GetOrdinal("fDOCNUM")
                fAccDbOrd = sqlReader.GetOrdinal("fACCDB")
                fAccCrOrd = sqlReader.GetOrdinal("fACCCR")
                fCurSummOrd = sqlReader.GetOrdinal("fCURSUMM")
                fCommentOrd = sqlReader.GetOrdinal("fCOMMENT")
                ' Only the base, date, document number, both accounts, currency amount and comment
                ' are copied into each row, although the query returns more columns.
                While sqlReader.Read
                    aTransactionsJournalShortRow = New TransactionsJournalShortRow()
                    aTransactionsJournalShortRow.Base = sqlReader.GetGuid(fBaseOrd)
                    aTransactionsJournalShortRow.Date = sqlReader.GetDateTime(fDateOrd)
                    aTransactionsJournalShortRow.DocNum = sqlReader.GetString(fDocNumOrd)
                    aTransactionsJournalShortRow.AccountCodeDb = sqlReader.GetString(fAccDbOrd)
                    aTransactionsJournalShortRow.AccountCodeCr = sqlReader.GetString(fAccCrOrd)
                    aTransactionsJournalShortRow.CurrSumm = sqlReader.GetDecimal(fCurSummOrd)
                    aTransactionsJournalShortRow.Comment = sqlReader.GetString(fCommentOrd)
                    ErrList.Add(aTransactionsJournalShortRow)
                End While
            End Using
        End Using
        Return ErrList
    End Function

    ''' <summary>
    ''' Reports whether any ENTRIES row has the given base.
    ''' </summary>
    Public Function CheckEntriesByISN(ByVal mISN As Guid) As Boolean
        Dim IsExists As Boolean
        Using comm As New SqlClient.SqlCommand
            comm.Connection = myBOS.Connection
            ' IF EXISTS makes the server return a single 1 or 0, so ExecuteScalar always has a
            ' value to convert.
            comm.CommandText = " IF EXISTS(SELECT * FROM ENTRIES " _
                & " WHERE fBASE = @Base )" _
                & " SELECT 1 ELSE SELECT 0 "
            With comm
                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = mISN
                IsExists = CShort(.ExecuteScalar) > 0
            End With
        End Using
        Return IsExists
    End Function

    ''' <summary>
    ''' Builds a month and year caption from resource strings. The month and year parts are also
    ''' returned through sMonth and sYear.
    ''' </summary>
    Public Function GetStringMonthYear(ByVal dDate As Date,
                                      Optional ByVal DoubleTab As Boolean = True,
                                      Optional ByRef sMonth As String = "", Optional ByRef sYear As String = "") As String
        Dim sSumm As String = ""
        ' Subtracting 1 from Month maps January to December onto cases 0 to 11, and every date
        ' falls in one of them.
        Select Case Month(dDate) - 1
            Case 0 : sSumm = Core.Resources.January
            Case 1 : sSumm = Core.Resources.February
            Case 2 : sSumm = Core.Resources.March
            Case 3 : sSumm = Core.Resources.April
            Case 4 : sSumm = Core.Resources.May
            Case 5 : sSumm = Core.Resources.June
            Case 6 : sSumm = Core.Resources.July
            Case 7 : sSumm = Core.Resources.August
            Case 8 : sSumm = Core.Resources.September
            Case 9 : sSumm = Core.Resources.October
            Case 10 : sSumm = Core.Resources.November
            Case 11 : sSumm = Core.Resources.December
        End Select
        ' The month name keeps its capital letter only when the UI culture name is empty, which is
        ' the invariant culture. Any named culture gets it in lower case.
        If String.IsNullOrWhiteSpace(Thread.CurrentThread.CurrentUICulture.Name) Then
            sMonth = sSumm
        Else
            sMonth = sSumm.ToLower()
        End If
        ' The year is the four-digit year followed by a short-year suffix from the resources.
        sYear = dDate.ToString("yyyy") & Core.Resources.DtocShortYear
        ' The result is the month name, one tab, a second tab when DoubleTab is True, then the
        ' year.
        Return sMonth & vbTab & If(DoubleTab, vbTab, String.Empty) & sYear
    End Function

    ''' <summary>
    ''' Formats the average-wage calculation as two text lines. It prints the values it is given and
    ''' does not recompute them.
    ''' </summary>
    Public Function CreateFormula(ByVal TotalSumm As Decimal, ByVal TotalBonusSumm As Decimal,
        ByVal MonthCount As Short, ByVal AvgWage As Decimal, ByVal AvgDaily As Decimal,
        ByVal AvgCoeff As Decimal, ByVal DocType As DocumentType, ByVal BenefitCode As String, Optional ByVal DoubelTab As Boolean = True) As String
        Dim sRes As String
        Dim MinimumWage As Decimal = myBOS.Params.MinimumWage
        ' For example, AvgWage 10000, TotalSumm 120000 and MonthCount 12 give a first line reading
        ' "10,000.00 = 120,000.00 / 12" after its label. AvgDaily 465.12 and AvgCoeff 21.5 give
        ' "465.12 = 10,000.00 / 21.50" on the second line. The N2 format follows the current
        ' culture.
        sRes = Resources.Resources.MonthAvg & vbTab & AvgWage.ToString("N2") _
                & " = " & TotalSumm.ToString("N2") _
                & " / " & MonthCount _
                & vbCrLf & Resources.Resources.DayAvg _
                & vbTab & If(DoubelTab, vbTab, String.Empty) & AvgDaily.ToString("N2") _
                & " = " & AvgWage.ToString("N2") & " / " & AvgCoeff.ToString("N2")
        Return sRes
    End Function

    ''' <summary>
    ''' Returns the account code of a fee or hold code, or an empty string when the code is not in
    ''' WFEESHOLDS.
    ''' </summary>
    Public Function GetFeeHoldAccCode(ByVal FeeHoldCode As String) As String
        Using sqlComm As New SqlClient.SqlCommand
            sqlComm.Connection = myBOS.Connection
            sqlComm.CommandText = "SELECT fACCCODE FROM WFEESHOLDS WHERE fCODE = @Code "
            sqlComm.Parameters.Add("@Code", SqlDbType.NChar, 3).Value = FeeHoldCode
            Using sqlReader As SqlClient.SqlDataReader = sqlComm.ExecuteReader
                If sqlReader.Read Then
                    Return sqlReader.GetString(sqlReader.GetOrdinal("fACCCODE"))
                Else : Return ""
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Maps fee or hold codes to their captions for the given type. A caption gets a trailing "*"
    ''' when the code's fCALCDUE flag is set, the same flag that produces the asterisk in the total
    ''' report.
    ''' </summary>
    Public Function GetFeesHoldsForWChess(ByVal FeeHoldType As String) As Dictionary(Of String, String)
        Dim RetDic As New Dictionary(Of String, String)
        Dim fCode As String
        Using sqlComm As New SqlClient.SqlCommand()
            With sqlComm
                .Connection = myBOS.Connection
                .CommandText = " SELECT fCODE, fCAPTION, fCALCDUE FROM WFEESHOLDS WHERE fTYPE = @Type "
                .Parameters.Add("@Type", SqlDbType.Char, 1).Value = FeeHoldType
                ' Type "1" also takes type "9" codes, combined with a condition that
                ' CreateListCondition builds from the listed codes. Type "2" adds codes from its
                ' own list through an OR. Other types get only their own rows.
                If FeeHoldType = "1" Then
                    .CommandText &= " OR fTYPE = @SysFees  " _
                                  & StringExtension.CreateListCondition("- 900 903 904 905 911 906 989 951 971", _
                                                        "fCODE", " ", True)
                    .Parameters.Add("@SysFees", SqlDbType.Char, 1).Value = "9"
                ElseIf FeeHoldType = "2" Then
                    .CommandText &= " OR " _
                                  & StringExtension.CreateListCondition("+ 900 903 904 905 911 906 989 971", _
                                                        "fCODE", " ", False)
                End If
                ' ORDER BY keeps the result in code order.
                .CommandText &= " ORDER BY fCODE "
            End With
            Using sqlReader As SqlClient.SqlDataReader = sqlComm.ExecuteReader
                While sqlReader.Read()
                    fCode = sqlReader.GetString(sqlReader.GetOrdinal("fCODE"))
                    ' Dictionary.Add throws if the query returns the same code twice.
                    RetDic.Add(fCode, sqlReader.GetString(sqlReader.GetOrdinal("fCAPTION")))
                    If sqlReader.GetBoolean(sqlReader.GetOrdinal("fCALCDUE")) Then
                        RetDic(fCode) &= "*"
                    End If
                End While
                Return RetDic
            End Using
        End Using
    End Function

#End Region

End Class
