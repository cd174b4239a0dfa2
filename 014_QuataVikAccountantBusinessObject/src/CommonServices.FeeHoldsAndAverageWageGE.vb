' Reads payroll reference data from SQL Server over the shared connection on myBOS and computes
' employee average wages from posted entries. Fee/hold properties, WTABELS month values and year,
' and per-employee fee/hold order amounts are each fetched with one parameterized query and mapped
' into result objects. The two average-wage calculations walk backwards month by month from a
' calculation date. For each month they call a private helper that scans WENTRIES for the employee
' and accumulates sums through ByRef arguments. The public calculations fill a per-month
' specification list and return the average, rounded and floored at zero.
#Region " Imports "
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Engines.WGEngine
Imports QuataVik.Core
Imports QuataVik.Core.GE

Imports WG_VacationCalc
Imports WG_VacationCalc.WGAvgWagesSpecificationRow

#End Region

Partial Public Class CommonServices

    Inherits CommonServicesBase

#Region " Fees, FeeHolds "
#Region " WorkFeeHolds"
    ''' <summary>
    ''' Returns the WFEESHOLDS row for one code, mapped into a WFeesHoldsRow. The result is never
    ''' Nothing: when no row matches, a new unfilled row comes back with Code not set, so callers
    ''' must check its fields to detect a missing code. A NULL in any mapped column makes the
    ''' matching typed getter throw.
    ''' </summary>
    Public Function GetFeeHoldProperties(FeeHold As String, Optional ValidateNonSystemCode As Boolean = False) As Directories.WFeesHoldsRow
        ' When requested, validation runs before the query is built or the connection is used.
        If ValidateNonSystemCode Then ValidateNonSystemWFeesHoldCode(FeeHold)

        Dim objrResult = New Directories.WFeesHoldsRow
        Dim lngColumn_Caption As Integer
        Dim lngColumn_Type As Integer
        Dim lngColumn_TabCode As Integer
        Dim lngColumn_Coeff As Integer
        Dim lngColumn_VarRs As Integer
        Dim lngColumn_IncomeTax As Integer
        Dim lngColumn_CalcDue As Integer
        Dim lngColumn_IncomeTypeCode As Integer
        Dim lngColumn_AccCode As Integer
        Dim lngColumn_TS As Integer
        Dim lngColumn_EmployeeSocial As Integer
        Dim lngColumn_EmployerSocial As Integer
        Using oSqlDataCommad As New SqlClient.SqlCommand
            With oSqlDataCommad
                .Connection = Me.myBOS.Connection
                .CommandText = "SELECT fCAPTION, fTYPE, fTABCODE, fCOEFF, fVARRS, fINCOMETAX, fCALCDUE " _
                            & ", fINCOMETYPE, fACCCODE, fTS "
                With oSqlDataCommad
                    .CommandText &= ", fEMPLOYEESOCIAL, fEMPLOYERSOCIAL "
                End With
                With oSqlDataCommad
                    .CommandText &= ", fACCCODE, " _
                                & " fTS " _
                                & " FROM WFEESHOLDS " _
                                & " WHERE fCODE = @FeeHold"
                End With

                ' The code is sent as a 3-character NChar parameter. SqlClient truncates longer
                ' strings to the declared size.
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHold
                Using oDataReader As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDataReader
                        ' Ordinals are resolved once, before Read, so each field is fetched by
                        ' index. GetOrdinal throws if a name is absent from the result schema,
                        ' even when no row matches.
                        lngColumn_Caption = .GetOrdinal("fCAPTION")
                        lngColumn_Type = .GetOrdinal("fTYPE")
                        lngColumn_TabCode = .GetOrdinal("fTABCODE")
                        lngColumn_Coeff = .GetOrdinal("fCOEFF")
                        lngColumn_VarRs = .GetOrdinal("fVARRS")
                        lngColumn_IncomeTax = .GetOrdinal("fINCOMETAX")
                        lngColumn_EmployeeSocial = .GetOrdinal("fEMPLOYEESOCIAL")
                        lngColumn_EmployerSocial = .GetOrdinal("fEMPLOYERSOCIAL")
                        lngColumn_CalcDue = .GetOrdinal("fCALCDUE")
                        lngColumn_IncomeTypeCode = .GetOrdinal("fINCOMETYPE")
                        lngColumn_AccCode = .GetOrdinal("fACCCODE")
                        lngColumn_TS = .GetOrdinal("fTS")
                        ' Only the first row returned is mapped; any further rows are ignored.
                        If .Read Then
                            objrResult.Code = FeeHold
                            objrResult.Caption = .GetString(lngColumn_Caption)
                            objrResult.FeeHoldType = .GetString(lngColumn_Type)
                            objrResult.TabCode = .GetString(lngColumn_TabCode)
                            objrResult.Coeff = .GetDecimal(lngColumn_Coeff)
                            objrResult.VarRs = .GetBoolean(lngColumn_VarRs)
                            objrResult.IncomeTax = .GetBoolean(lngColumn_IncomeTax)
                            objrResult.IncomeTypeCode = .GetString(lngColumn_IncomeTypeCode)
                            objrResult.CalcDue = .GetBoolean(lngColumn_CalcDue)
                            objrResult.EmployeeSocial = .GetBoolean(lngColumn_EmployeeSocial)
                            objrResult.EmployerSocial = .GetBoolean(lngColumn_EmployerSocial)
                            objrResult.AccCode = .GetString(lngColumn_AccCode)
                            ' Copies the first 8 bytes of fTS into objrResult.TS in place. If TS
                            ' is Nothing, SqlDataReader.GetBytes only reports the length and
                            ' copies nothing.
                            oDataReader.GetBytes(lngColumn_TS, 0L, objrResult.TS, 0, 8)
                        End If
                    End With
                End Using
            End With
        End Using
        Return objrResult
    End Function

    ''' <summary>
    ''' Looks up a WTABELS row by its 2-character code, returns the Int16 in the column for the
    ''' month given in sMonth, and passes fHOURS back through Hours. Hours is reset to 0 first, so a
    ''' missing code leaves it at 0 rather than at the caller's previous value. The return is 0 both
    ''' for a missing code and for an unrecognised month.
    ''' </summary>
    Public Function GetTabelInformation(sMonth As String, TabCode As String, ByRef Hours As Decimal) As Short
        Dim iResult As Short
        Dim lngColumn_Hours As Integer
        Dim lngColumn_Month01 As Integer
        Dim lngColumn_Month02 As Integer
        Dim lngColumn_Month03 As Integer
        Dim lngColumn_Month04 As Integer
        Dim lngColumn_Month05 As Integer
        Dim lngColumn_Month06 As Integer
        Dim lngColumn_Month07 As Integer
        Dim lngColumn_Month08 As Integer
        Dim lngColumn_Month09 As Integer
        Dim lngColumn_Month10 As Integer
        Dim lngColumn_Month11 As Integer
        Dim lngColumn_Month12 As Integer
        Hours = 0
        Using oSqlDataCommad As New SqlClient.SqlCommand
            With oSqlDataCommad
                .Connection = Me.myBOS.Connection
                .CommandText = "SELECT * FROM WTABELS WHERE fCODE = @TabCode"
                .Parameters.Add("@TabCode", SqlDbType.NChar, 2).Value = TabCode
                Using oDataReader As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDataReader
                        lngColumn_Hours = .GetOrdinal("fHOURS")
                        lngColumn_Month01 = .GetOrdinal("fMONTH01")
                        lngColumn_Month02 = .GetOrdinal("fMONTH02")
                        lngColumn_Month03 = .GetOrdinal("fMONTH03")
                        lngColumn_Month04 = .GetOrdinal("fMONTH04")
                        lngColumn_Month05 = .GetOrdinal("fMONTH05")
                        lngColumn_Month06 = .GetOrdinal("fMONTH06")
                        lngColumn_Month07 = .GetOrdinal("fMONTH07")
                        lngColumn_Month08 = .GetOrdinal("fMONTH08")
                        lngColumn_Month09 = .GetOrdinal("fMONTH09")
                        lngColumn_Month10 = .GetOrdinal("fMONTH10")
                        lngColumn_Month11 = .GetOrdinal("fMONTH11")
                        lngColumn_Month12 = .GetOrdinal("fMONTH12")
                        If .Read Then
                            Hours = .GetDecimal(lngColumn_Hours)
                            ' Month text is matched literally, so "3" and "03" both pick fMONTH03.
                            ' Values such as "13", " 3" or an empty string fall to Case Else and
                            ' return 0, even though Hours has already been filled from the row.
                            Select Case sMonth
                                Case "01", "1"
                                    iResult = .GetInt16(lngColumn_Month01)
                                Case "02", "2"
                                    iResult = .GetInt16(lngColumn_Month02)
                                Case "03", "3"
                                    iResult = .GetInt16(lngColumn_Month03)
                                Case "04", "4"
                                    iResult = .GetInt16(lngColumn_Month04)
                                Case "05", "5"
                                    iResult = .GetInt16(lngColumn_Month05)
                                Case "06", "6"
                                    iResult = .GetInt16(lngColumn_Month06)
                                Case "07", "7"
                                    iResult = .GetInt16(lngColumn_Month07)
                                Case "08", "8"
                                    iResult = .GetInt16(lngColumn_Month08)
                                Case "09", "9"
                                    iResult = .GetInt16(lngColumn_Month09)
                                Case "10"
                                    iResult = .GetInt16(lngColumn_Month10)
                                Case "11"
                                    iResult = .GetInt16(lngColumn_Month11)
                                Case "12"
                                    iResult = .GetInt16(lngColumn_Month12)
                                Case Else
                                    iResult = 0
                            End Select
                        Else
                            iResult = 0
                        End If
                    End With
                End Using
            End With
        End Using
        Return iResult
    End Function

    ''' <summary> 
    ''' Տաբելի տարին 
    ''' </summary>
    ''' <param name="TabCode"> Տաբելի կոդը </param>
    ''' <returns> Տաբելի տարին </returns>
    Public Function GetTabelYear(TabCode As String) As Short
        ' Returns fYEAR from the first WTABELS row with this code, or 0 when none exists, so a 0
        ' result means the code was not found.
        Using oSqlDataCommad As New SqlClient.SqlCommand
            With oSqlDataCommad
                .Connection = Me.myBOS.Connection
                .CommandText = "SELECT fYEAR FROM WTABELS WHERE fCODE = @TabCode"
                .Parameters.Add("@TabCode", SqlDbType.NChar, 2).Value = TabCode
                Using oDataReader As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDataReader
                        If .Read Then
                            Return .GetInt16(.GetOrdinal("fYEAR"))
                        Else
                            Return 0
                        End If
                    End With
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Builds one WGEntriesRow per result row of WORDERS for the fee/hold, joined to the employee
    ''' and to the fee/hold's own flags and ordered by employee code. bUseHRSystem selects the
    ''' query. The HR form resolves the order and the department as of mDate from history. The other
    ''' form uses the employee's current department and ignores mDate.
    ''' </summary>
    Public Function GetEmplFeeHoldSumm(
                                       FeeHold As String,
                                       DepCode As String,
                                       bUseHRSystem As Boolean,
                                       mDate As Date) As List(Of WGEntriesRow)
        Dim objrResult As New List(Of WGEntriesRow)
        Dim objrEmployee As WGEntriesRow
        Dim lngColumn_EmplID As Integer
        Dim lngColumn_EmplCode As Integer
        Dim lngColumn_EmplName As Integer
        Dim lngColumn_DepCode As Integer
        Dim lngColumn_FHVarrs As Integer
        Dim lngColumn_FHIncomeTax As Integer
        Dim lngColumn_FHCalcDue As Integer
        Dim lngColumn_FHTradeUnionDues As Integer
        Dim lngColumn_FHMandatoryPension As Integer
        Dim lngColumn_FHReducedIncome As Integer
        Dim lngColumn_EmplRezidence As Integer
        Dim lngColumn_EmplIncomeTax As Integer
        Dim lngColumn_EmplTradeUnionPerc As Integer
        Dim lngColumn_TabCode As Integer
        Dim lngColumn_Coeff As Integer
        Dim lngColumn_Summa As Integer
        Dim lngColumn_Acc As Integer
        Using oSqlDataCommad As New SqlClient.SqlCommand
            With oSqlDataCommad
                .Connection = Me.myBOS.Connection
                If bUseHRSystem Then
                    ' Both CTEs take per-employee maxima up to @Date. BYDATEORDERS finds the
                    ' latest order date for this fee/hold, and BYDATEDEP finds the latest
                    ' department-history date. Joining back on those dates keeps only the order
                    ' row and department row in effect on mDate. For example, orders dated in
                    ' months 1 and 4 with mDate in month 3 keep only the month-1 row. DISTINCT
                    ' then drops identical result rows.
                    .CommandText = "WITH BYDATEORDERS (fEMPLID, ORDERDATE) " _
                                   & " AS " _
                                   & " (SELECT fEMPLID, max(fDATE) AS ORDERDATE " _
                                   & "   FROM WORDERS " _
                                   & "  WHERE fFEEHOLD = @FeeHold And fDATE <= @Date " _
                                   & "  GROUP BY fEMPLID), " _
                                   & " BYDATEDEP (fEMPLID, DEPDATE) " _
                                   & " AS " _
                                   & " (SELECT fEMPLID, max(fORDERDATE) AS DEPDATE " _
                                   & "   FROM WEMPLDEPHI " _
                                   & "  WHERE fORDERDATE <= @Date " _
                                   & "  GROUP BY fEMPLID) " _
                                   & " SELECT DISTINCT E.fEMPLID, E.fEMPLCODE, E.fCAPTION, DH.fDEPARTMENT, O.fSUMMA " _
                                   & ", E.fRESIDENT, E.fINCOMETAX, E.fREDUCEPENSION" _
                                   & ", E.fSALARYACC, E.fTRADEUNIONPERC " _
                                   & ", E.fSALARYACC, E.fTRADEUNIONPERC " _
                                   & ", F.fTABCODE, F.fCOEFF, F.fVARRS, F.fINCOMETAX AS fFHINCOMETAX, F.fCALCDUE " _
                                   & ", F.fTRADEUNIONDUES, F.fMANDATORYPENSION, F.fREDUCEDINCOME " _
                                   & " FROM WORDERS AS O " _
                                   & "   INNER JOIN BYDATEORDERS " _
                                   & "            ON O.fEMPLID = BYDATEORDERS.fEMPLID And fDATE = BYDATEORDERS.ORDERDATE " _
                                   & "   INNER JOIN WEMPLDEPHI AS DH " _
                                   & "            ON DH.fEMPLID = O.fEMPLID " _
                                   & "   INNER JOIN BYDATEDEP " _
                                   & "            ON DH.fEMPLID = BYDATEDEP.fEMPLID And DH.fORDERDATE = BYDATEDEP.DEPDATE " _
                                   & "   INNER JOIN EMPLOYEES AS E " _
                                   & "           ON (O.fEMPLID = E.fEMPLID) " _
                                   & "   INNER JOIN WFEESHOLDS AS F " _
                                   & "           ON (O.fFEEHOLD = F.fCODE) " _
                                   & " WHERE O.fFEEHOLD = @FeeHold "
                Else
                    ' Without HR history, every WORDERS row for the fee/hold is returned with no
                    ' date filter. An employee with several such orders therefore appears once per
                    ' order, and the department comes straight from EMPLOYEES.
                    .CommandText = "SELECT E.fEMPLID, E.fEMPLCODE, E.fCAPTION, E.fDEPARTMENT, O.fSUMMA " _
                                   & ", E.fRESIDENT, E.fINCOMETAX, E.fREDUCEPENSION" _
                                   & ", E.fSALARYACC, E.fTRADEUNIONPERC " _
                                   & ", E.fSALARYACC, E.fTRADEUNIONPERC " _
                                   & ", F.fTABCODE, F.fCOEFF, F.fVARRS, F.fINCOMETAX AS fFHINCOMETAX, F.fCALCDUE " _
                                   & ", F.fTRADEUNIONDUES, F.fMANDATORYPENSION, F.fREDUCEDINCOME " _
                                   & " FROM WORDERS AS O " _
                                   & "   INNER JOIN EMPLOYEES AS E " _
                                   & "           ON (O.fEMPLID = E.fEMPLID) " _
                                   & "   INNER JOIN WFEESHOLDS AS F " _
                                   & "           ON (O.fFEEHOLD = F.fCODE) " _
                                   & " WHERE O.fFEEHOLD = @FeeHold "
                End If
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHold
                ' A blank or whitespace-only DepCode means all departments. When a filter is
                ' added, fDEPARTMENT must carry the alias of the chosen query: DH in the HR form
                ' and E otherwise.
                If Not String.IsNullOrWhiteSpace(DepCode) Then
                    If bUseHRSystem Then
                        .CommandText &= " And DH.fDEPARTMENT = @DepCode "
                    Else
                        .CommandText &= " And E.fDEPARTMENT = @DepCode "
                    End If
                    .Parameters.Add("@DepCode", SqlDbType.NChar, 3).Value = DepCode
                End If
                ' @Date is added only in HR mode because only that query text references it.
                If bUseHRSystem Then
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mDate
                End If
                ' ORDER BY is appended last, after the optional department condition, because
                ' further WHERE conditions cannot follow it.
                .CommandText &= " ORDER BY E.fEMPLCODE "

                Using oDataReader As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDataReader
                        lngColumn_EmplID = .GetOrdinal("fEMPLID")
                        lngColumn_EmplCode = .GetOrdinal("fEMPLCODE")
                        lngColumn_EmplName = .GetOrdinal("fCAPTION")
                        lngColumn_DepCode = .GetOrdinal("fDEPARTMENT")
                        lngColumn_FHVarrs = .GetOrdinal("fVARRS")
                        ' Both queries alias the fee/hold's income-tax flag as fFHINCOMETAX, which
                        ' leaves the plain fINCOMETAX name to the employee's own column read
                        ' below.
                        lngColumn_FHIncomeTax = .GetOrdinal("fFHINCOMETAX")
                        lngColumn_FHCalcDue = .GetOrdinal("fCALCDUE")
                        lngColumn_FHTradeUnionDues = .GetOrdinal("fTRADEUNIONDUES")
                        lngColumn_FHMandatoryPension = .GetOrdinal("fMANDATORYPENSION")
                        lngColumn_FHReducedIncome = .GetOrdinal("fREDUCEDINCOME")
                        lngColumn_EmplRezidence = .GetOrdinal("fRESIDENT")
                        lngColumn_EmplIncomeTax = .GetOrdinal("fINCOMETAX")
                        lngColumn_EmplTradeUnionPerc = .GetOrdinal("fTRADEUNIONPERC")
                        lngColumn_TabCode = .GetOrdinal("fTABCODE")
                        lngColumn_Coeff = .GetOrdinal("fCOEFF")
                        lngColumn_Summa = .GetOrdinal("fSUMMA")
                        lngColumn_Acc = .GetOrdinal("fSALARYACC")
                        ' Each row becomes a new WGEntriesRow added to the list. With no rows the
                        ' list is empty, never Nothing.
                        Do While .Read
                            objrEmployee = New WGEntriesRow
                            objrEmployee.EmplID = .GetInt32(lngColumn_EmplID)
                            objrEmployee.EmplCode = .GetString(lngColumn_EmplCode)
                            objrEmployee.EmplName = .GetString(lngColumn_EmplName)
                            objrEmployee.Department = .GetString(lngColumn_DepCode)
                            objrEmployee.FHVarrs = .GetBoolean(lngColumn_FHVarrs)
                            objrEmployee.FHIncomeTax = .GetBoolean(lngColumn_FHIncomeTax)
                            objrEmployee.FHCalcDue = .GetBoolean(lngColumn_FHCalcDue)
                            objrEmployee.FHReducedIncome = .GetBoolean(lngColumn_FHReducedIncome)
                            objrEmployee.EmplRezidence = .GetBoolean(lngColumn_EmplRezidence)
                            objrEmployee.EmplIncomeTax = .GetBoolean(lngColumn_EmplIncomeTax)
                            objrEmployee.EmplTradeUnionPerc = .GetDecimal(lngColumn_EmplTradeUnionPerc)
                            objrEmployee.TabCode = .GetString(lngColumn_TabCode)
                            objrEmployee.Coeff = .GetDecimal(lngColumn_Coeff)
                            objrEmployee.Summa = .GetDecimal(lngColumn_Summa)
                            objrEmployee.Acc = .GetString(lngColumn_Acc)
                            objrResult.Add(objrEmployee)
                        Loop
                    End With
                End Using
            End With
        End Using
        Return objrResult
    End Function

#End Region
#End Region

#Region " Social % Calculation"
    ''' <summary>
    ''' This function calculates Average Wage of defined Employee within defined Month quantity.
    ''' </summary>
    ''' <returns>Return Average Wage of employee</returns>
    Public Function CalculateAverageWageGE(
                EmplID As Integer, dAvgCalcDate As Date, MonthQty As Integer,
                ByRef AvgWage As Decimal, ByRef DividedMonth As Short, ByRef AvgWagesList As List(Of WG_VacationCalc.WGAvgWagesSpecificationRow)) _
                                As Decimal
        ' Walks back MonthQty calendar months, starting with the month before dAvgCalcDate, and
        ' asks FindFullMonthGE for each month's sum. Only months in which FindFullMonthGE reads
        ' entries count toward the divisor, which is returned through DividedMonth. Every month,
        ' counted or not, is added to AvgWagesList. The average is the running total divided by
        ' the counted months, rounded with RoundAs to 2 places and floored at zero.
        Dim dStart As Date
        Dim dEnd As Date
        Dim cAvgWageSumm As Decimal

        Dim cAvgSumm As Decimal
        Dim AvgSummInclude As Boolean
        Dim TotalSumm As Decimal
        Dim CurrentMonthSumm As Decimal
        Dim iAvgDividedMonth As Short
        Dim objrWGAvgWagesSpecification As WG_VacationCalc.WGAvgWagesSpecificationRow
        ' mAvgWageDate starts at the first day of the calculation month and is stepped back one
        ' month before each use. The first label is therefore the previous month, matching dStart.
        Dim mAvgWageDate As Date = DateSerial(dAvgCalcDate.Year, dAvgCalcDate.Month, 1)

        iAvgDividedMonth = 0
        TotalSumm = 0
        cAvgWageSumm = 0
        CurrentMonthSumm = 0

        AvgWagesList = New List(Of WG_VacationCalc.WGAvgWagesSpecificationRow)
        For i As Integer = 1 To MonthQty
            objrWGAvgWagesSpecification = New WG_VacationCalc.WGAvgWagesSpecificationRow
            With objrWGAvgWagesSpecification
                mAvgWageDate = DateAdd(DateInterval.Month, -1, mAvgWageDate)
                ' The "/" in this custom format is the .NET date-separator placeholder, so the
                ' label's separator follows the current culture.
                .AvgYearMonth = mAvgWageDate.ToString("yyyy/MM")
                ' cAvgSumm is reset each month because FindFullMonthGE adds to it. TotalSumm is
                ' not reset, so it accumulates across all months.
                cAvgSumm = 0
                Dim cause As Short = -1
                ' DateSerial carries month numbers of zero or below into earlier years. With a
                ' calculation date in February and i = 3, Month - i is -1, which gives November 1
                ' of the previous year. dEnd becomes the day before December 1, which is November
                ' 30.
                dStart = DateSerial(Year(dAvgCalcDate), Month(dAvgCalcDate) - i, 1)
                dEnd = DateSerial(Year(dAvgCalcDate), Month(dAvgCalcDate) - i + 1, 1)
                dEnd = DateAdd("d", -1, dEnd)
                ' A month counts when FindFullMonthGE reads at least one entry for it, even if
                ' every amount is zero. cause then holds the outcome of the last row read: 0 if
                ' its amount is non-zero, -1 if it is zero. cause stays 1 when no row was read.
                If FindFullMonthGE(dStart, dEnd, EmplID, cAvgSumm, TotalSumm, cause) > 0 Then
                    AvgSummInclude = True
                    iAvgDividedMonth += 1
                Else
                    AvgSummInclude = False
                End If
                .AvgSumm = cAvgSumm
                .AvgInclude = AvgSummInclude
                .AvgCommentCode = cause
                ' A cause of -1 matches no case, so AvgComment is left unset for months whose last
                ' entry had a zero amount.
                Select Case cause
                    Case 0
                        .AvgComment = ""
                    Case 1
                        .AvgComment = Resources.Resources.WgNoInform
                End Select
            End With

            AvgWagesList.Add(objrWGAvgWagesSpecification)
        Next

        ' A Short used as a condition is true when non-zero, so this branch guards the division.
        ' For example, three counted months totalling 1500.00 give 500.00. CurrentMonthSumm stays
        ' 0 throughout this method, so its term adds nothing.
        If iAvgDividedMonth Then
            cAvgWageSumm = TotalSumm / iAvgDividedMonth + CurrentMonthSumm / 12
            cAvgWageSumm = RoundAs(cAvgWageSumm, 2)
        Else
            cAvgWageSumm = CurrentMonthSumm / 12
            cAvgWageSumm = RoundAs(cAvgWageSumm, 2)
        End If

        ' Type "2" rows are subtracted, which can push the total below zero, so a negative average
        ' is returned as 0. IIf yields an Object, which is converted back to Decimal on
        ' assignment.
        AvgWage = IIf(cAvgWageSumm > 0, cAvgWageSumm, 0)
        DividedMonth = iAvgDividedMonth
        CalculateAverageWageGE = AvgWage

    End Function

    ''' <summary>
    ''' Sums one employee's WENTRIES amounts between sDate and eDate into both ByRef accumulators;
    ''' it adds to them and never resets them. Type "1" rows are added and type "2" rows are
    ''' subtracted, each only when fFHAVERAGEWAGES is "1". For example, a flagged type-1 row of 800
    ''' and a flagged type-2 row of 100 add 700 to each accumulator.
    ''' </summary>
    Private Function FindFullMonthGE(
                                     sDate As Date, eDate As Date, EmplID As Integer,
                                     ByRef cFeesSumm As Decimal,
                                     ByRef cTotalFeesSumm As Decimal,
                                     ByRef Cause As Short) As Long
        Dim iResult As Long = 0
        ' Cause starts at 1 and is overwritten for each row read, so a Cause of 1 on return means
        ' the range had no rows.
        Cause = 1
        Using oSqlDataCommad As New SqlClient.SqlCommand
            With oSqlDataCommad
                Dim lngColumn_FeeHold As Integer
                Dim lngColumn_Type As Integer
                Dim lngColumn_AvgWage As Integer
                Dim lngColumn_Summa As Integer
                .Connection = Me.myBOS.Connection
                ' BETWEEN is inclusive at both ends, and eDate arrives at midnight of the last
                ' day. If fDATE carries a time of day, entries later on that day fall outside the
                ' range.
                .CommandText = " SELECT fFEEHOLD, fFHTYPE, fSUMMR, fFHAVERAGEWAGES " _
                               & " FROM WENTRIES " _
                               & " WHERE fEMPLID = @EmplID And fDATE BETWEEN @DateStart And @DateEnd " _
                               & StringExtension.CreateListCondition("- 904 905 911 951 971 973", "fFEEHOLD", " ", True)
                ' The sort order does not change the sums. It does decide which row is read last,
                ' and so the final Cause value.
                .CommandText &= " ORDER BY fFEEHOLD DESC"
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@DateStart", SqlDbType.SmallDateTime).Value = sDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = eDate
                Using oDataReader As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDataReader
                        lngColumn_FeeHold = .GetOrdinal("fFEEHOLD")
                        lngColumn_Type = .GetOrdinal("fFHTYPE")
                        lngColumn_AvgWage = .GetOrdinal("fFHAVERAGEWAGES")
                        lngColumn_Summa = .GetOrdinal("fSUMMR")

                        Do While .Read
                            Cause = -1
                            ' Zero-amount rows still mark the month as having data, with Cause -1,
                            ' but they add nothing.
                            If .GetDecimal(lngColumn_Summa) <> 0 Then
                                Cause = 0
                                If .GetString(lngColumn_Type) = "1" Then
                                    If .GetString(lngColumn_AvgWage) = "1" Then
                                        cTotalFeesSumm += .GetDecimal(lngColumn_Summa)
                                        cFeesSumm += .GetDecimal(lngColumn_Summa)
                                    End If
                                ElseIf .GetString(lngColumn_Type) = "2" AndAlso .GetString(lngColumn_AvgWage) = "1" Then
                                    cTotalFeesSumm -= .GetDecimal(lngColumn_Summa)
                                    cFeesSumm -= .GetDecimal(lngColumn_Summa)
                                End If
                            End If
                        Loop
                    End With
                End Using
            End With
        End Using

        ' Any row read moves Cause off 1, so the result is 1 exactly when the range has entries.
        If Cause <> 1 Then iResult = 1
        Return iResult
    End Function

    ''' <summary>
    ''' This function calculates Average Wage of defined Employee within defined Month quantity.
    ''' </summary>
    ''' <returns>Return Average Wage of employee</returns>
    Public Function CalculateSocBenAverageWageGE(
                    EmplID As Integer, AvgCalcDate As Date, MonthQty As Integer,
                    ByRef AvgWage As Decimal, ByRef AvgWagesList As List(Of WG_VacationCalc.WGAvgWagesSpecificationRow)) _
                                As Decimal

        ' Walks back MonthQty months like CalculateAverageWageGE but uses FindSocBenFullMonthGE,
        ' which also gathers benefit amounts. Every month is marked included, and the divisor is
        ' always MonthQty rather than the count of months with data, so a month without entries
        ' lowers the average. The Decimal cFeesSumm starts at 0 and receives the helper's running
        ' total across all months.
        Dim dStart As Date
        Dim dEnd As Date
        Dim cAvgWageSumm As Decimal = 0
        Dim cAvgSumm As Decimal
        Dim objrWGAvgWagesSpecification As WG_VacationCalc.WGAvgWagesSpecificationRow
        Dim mAvgWageDate As Date = DateSerial(AvgCalcDate.Year, AvgCalcDate.Month, 1)
        Dim cSocBenSumm As Decimal
        Dim cFeesSumm As Decimal

        AvgWagesList = New List(Of WG_VacationCalc.WGAvgWagesSpecificationRow)

        For i As Integer = 1 To MonthQty
            objrWGAvgWagesSpecification = New WG_VacationCalc.WGAvgWagesSpecificationRow
            With objrWGAvgWagesSpecification
                mAvgWageDate = DateAdd(DateInterval.Month, -1, mAvgWageDate)
                .AvgYearMonth = mAvgWageDate.ToString("yyyy/MM")
                ' The per-month sums are reset here. cFeesSumm is not reset, because it carries
                ' the multi-month total.
                cAvgSumm = 0
                cSocBenSumm = 0
                Dim cause As Short = -1
                dStart = DateSerial(AvgCalcDate.Year, AvgCalcDate.Month - i, 1)
                dEnd = DateSerial(AvgCalcDate.Year, AvgCalcDate.Month - i + 1, 1)
                dEnd = DateAdd("d", -1, dEnd)
                ' Argument order matters. cAvgSumm receives the month's wage part, cSocBenSumm the
                ' benefit part, and cFeesSumm the cumulative total that the helper adds to.
                FindSocBenFullMonthGE(dStart, dEnd, EmplID, cAvgSumm, cSocBenSumm, cFeesSumm, cause)
                ' The month figure shown is wage plus benefits, the same amounts the helper added
                ' to the running total for that month.
                .AvgSumm = cAvgSumm + cSocBenSumm
                .AvgCommentCode = cause
                ' After the helper, cause is 0 to 4. A 2 marks a month containing benefits and a 4
                ' a month with no entries. A 0, 1 or 3 shows no comment.
                Select Case cause
                    Case 0, 1, 3
                        .AvgComment = ""
                    Case 2
                        .AvgComment = Resources.Resources.IncludeBenefits
                    Case 4
                        .AvgComment = Resources.Resources.WgNoInform
                End Select
                .AvgInclude = True
            End With

            AvgWagesList.Add(objrWGAvgWagesSpecification)
        Next

        ' A non-zero MonthQty guards the division. For example, 6 months with a cumulative 3000.00
        ' give 500.00. With MonthQty 0 the loop does not run and the average stays 0.
        If MonthQty Then
            cAvgWageSumm = cFeesSumm / MonthQty
            cAvgWageSumm = RoundAs(cAvgWageSumm, 2)
        End If

        AvgWage = IIf(cAvgWageSumm > 0, cAvgWageSumm, 0)
        CalculateSocBenAverageWageGE = AvgWage

    End Function

    ''' <summary>
    ''' Classifies and sums one employee's WENTRIES rows in a date range. Code 991 only flags days
    ''' off, and codes accepted by SysFeeIsBenefitForFullMonth go to the benefit sum. Codes 943 and
    ''' 941 go to the wage sum under their income-tax conditions. Each addition to a wage or benefit
    ''' sum is also made to cTotalFeesSumm. Cause is 4 when no row is read and is otherwise derived
    ''' from the flags after the loop.
    ''' </summary>
    Private Sub FindSocBenFullMonthGE(
                                      sDate As Date, eDate As Date, EmplID As Integer,
                                      ByRef cFeesSumm As Decimal, ByRef cSocBenefitSumm As Decimal,
                                      ByRef cTotalFeesSumm As Decimal, ByRef Cause As Short)
        Dim IsDaysOff As Boolean = False
        Dim IsBenefit As Boolean = False
        Dim IsWage As Boolean = False

        IsDaysOff = False
        IsBenefit = False
        IsWage = False

        Cause = 4
        Using oSqlDataCommad As New SqlClient.SqlCommand
            With oSqlDataCommad
                Dim lngColumn_FeeHold As Integer
                Dim lngColumn_Type As Integer
                Dim lngColumn_Emplincometax As Integer
                Dim lngColumn_Fhincometax As Integer
                Dim lngColumn_Summa As Integer

                .Connection = Me.myBOS.Connection
                ' Apart from the column list, this query differs from the one in FindFullMonthGE
                ' by also including 942 in the code list passed to CreateListCondition.
                .CommandText = "SELECT fFEEHOLD, fFHTYPE, fSUMMR, fEMPLINCOMETAX, fFHINCOMETAX" _
                               & " FROM WENTRIES" _
                               & " WHERE fEMPLID = @EmplID And fDATE BETWEEN @DateStart And @DateEnd " _
                               & StringExtension.CreateListCondition("- 904 905 911 942 951 971 973", "fFEEHOLD", " ", True)
                .CommandText &= " ORDER BY fFEEHOLD DESC "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@DateStart", SqlDbType.SmallDateTime).Value = sDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = eDate
                Using oDataReader As SqlClient.SqlDataReader = .ExecuteReader()

                    With oDataReader
                        lngColumn_FeeHold = .GetOrdinal("fFEEHOLD")
                        lngColumn_Type = .GetOrdinal("fFHTYPE")
                        lngColumn_Emplincometax = .GetOrdinal("fEMPLINCOMETAX")
                        lngColumn_Fhincometax = .GetOrdinal("fFHINCOMETAX")
                        lngColumn_Summa = .GetOrdinal("fSUMMR")

                        Do While .Read
                            Cause = -1
                            ' Codes are trimmed before comparison so that padding on fFEEHOLD does
                            ' not stop a match. The tests form a chain, so each row takes only the
                            ' first branch it meets, and 991 is checked before the benefit test.
                            If .GetString(lngColumn_FeeHold).Trim = "991" Then
                                IsDaysOff = True
                            ElseIf SysFeeIsBenefitForFullMonth(.GetString(lngColumn_FeeHold).Trim) Then
                                IsBenefit = True
                                cTotalFeesSumm += .GetDecimal(lngColumn_Summa)
                                cSocBenefitSumm += .GetDecimal(lngColumn_Summa)
                            ElseIf .GetString(lngColumn_FeeHold).Trim = "943" Then  ' Travel
                                If .GetBoolean(lngColumn_Emplincometax) AndAlso .GetDecimal(lngColumn_Summa) <> 0 Then
                                    IsWage = True
                                    cTotalFeesSumm += .GetDecimal(lngColumn_Summa)
                                    cFeesSumm += .GetDecimal(lngColumn_Summa)
                                End If
                            ElseIf .GetString(lngColumn_FeeHold).Trim = "941" Then ' Medical help as a job
                                If .GetBoolean(lngColumn_Fhincometax) AndAlso .GetBoolean(lngColumn_Emplincometax) _
                                    AndAlso .GetDecimal(lngColumn_Summa) <> 0 Then
                                    IsWage = True
                                    cTotalFeesSumm += .GetDecimal(lngColumn_Summa)
                                    cFeesSumm += .GetDecimal(lngColumn_Summa)
                                End If
                            End If
                            ' This test runs for every row, whatever branch was taken above. It
                            ' adds non-zero type "1" rows and code 945 rows when both the fee/hold
                            ' and employee income-tax flags are set, and it does not set IsWage.
                            If .GetDecimal(lngColumn_Summa) <> 0 Then
                                If (.GetString(lngColumn_Type) = "1" OrElse .GetString(lngColumn_FeeHold).Trim = "945") _
                                                                            AndAlso .GetBoolean(lngColumn_Fhincometax) _
                                                                            AndAlso .GetBoolean(lngColumn_Emplincometax) Then

                                    cTotalFeesSumm += .GetDecimal(lngColumn_Summa)
                                    cFeesSumm += .GetDecimal(lngColumn_Summa)
                                End If
                            End If
                        Loop
                    End With
                End Using
            End With
        End Using

        ' After at least one row has been read, the precedence is: days off alone gives 1, any
        ' benefit gives 2 even alongside wages, and 943/941 wages without benefits give 3.
        ' Anything else gives 0. For example, a month with a 991 row and a benefit row gives 2.
        If Cause <> 4 Then
            If IsDaysOff AndAlso Not IsBenefit AndAlso Not IsWage Then
                Cause = 1
            ElseIf IsBenefit Then
                Cause = 2
            ElseIf IsWage Then
                Cause = 3
            Else
                Cause = 0
            End If
        End If
    End Sub

#End Region
End Class
