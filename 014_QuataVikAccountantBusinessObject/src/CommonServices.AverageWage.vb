' Computes an employee's average wage from monthly pay entries, both as a general average and as a
' social-benefit average, and builds per-employee calculation sheets from one date's entries. Both
' averaging methods step back one month at a time from the calculation date. Months on or before
' the initial-data month are read from WGINITAVG through GetInitData or GetBenefitSumm; later
' months are summed from WENTRIES through FindFullMonth or FindSocBenFullMonth. Those helpers
' return per-month sums and a Cause code through ByRef arguments and add into running totals owned
' by the caller, which are divided only after the loop. CalcNewSocBenefitAvg caps a benefit
' average against multiples of the minimum wage from myBOS.Params, and every query runs on
' myBOS.Connection, which must already be open for ExecuteReader to succeed.
Imports System.Data.SqlClient
Imports System.Text
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Common

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase

    ''' <summary>
    ''' Returns the average wage, also written to AvgWage, and refills AvgWagesList with one row per
    ''' month, newest first. DividedMonth counts the months whose fee sum is included. The result is
    ''' the fee total divided by DividedMonth, plus one twelfth of the bonus total, rounded to 2
    ''' places.
    ''' </summary>
    Public Function CalculateAverageWage(ByVal EmplID As Integer, ByVal dAvgCalcDate As Date, ByVal MonthQty As Integer, ByVal InitDate As Date, _
        ByRef AvgWage As Decimal, ByRef DividedMonth As Short, ByRef AvgWagesList As List(Of WG_VacationCalc.WGAvgWagesSpecificationRow)) As Decimal
        Dim EndDate As Date
        Dim StartDate As Date
        ' Starts at the first of the calculation month. The loop subtracts a month before using
        ' it, so i = 1 is the previous month.
        Dim DateAvg As Date = DateSerial(dAvgCalcDate.Year, dAvgCalcDate.Month, 1)
        ' Cutting InitDate to the first of its month makes the comparison below month-level.
        ' InitDate is ByVal, so the caller's value is not changed.
        InitDate = DateSerial(InitDate.Year, InitDate.Month, 1)
        Dim IsFullMonth As Boolean
        DividedMonth = 0
        Dim MonthSumm As Decimal = 0
        Dim TotalSumm As Decimal = 0
        Dim TotalBonusSumm As Decimal = 0
        Dim BonusSumm As Decimal = 0
        Dim Cause As Short
        Dim AvgWagesRow As WG_VacationCalc.WGAvgWagesSpecificationRow

        AvgWagesList = New List(Of WG_VacationCalc.WGAvgWagesSpecificationRow)

        For i As Integer = 1 To MonthQty
            AvgWagesRow = New WG_VacationCalc.WGAvgWagesSpecificationRow
            With AvgWagesRow
                DateAvg = DateAdd(DateInterval.Month, -1, DateAvg)
                .AvgYearMonth = DateAvg.ToString("yyyy/MM")
                ' Months up to and including the initial-data month use stored initial data
                ' instead of pay entries. The stored bonus always adds to the bonus total, while
                ' the fee sum counts only when its stored include flag is set.
                If DateAvg <= InitDate Then
                    If GetInitData(EmplID, .AvgYearMonth, .AvgSumm, .AvgInclude, .AvgBonusSumm) Then
                        .AvgCommentCode = 5
                        .AvgComment = Resources.Resources.WgInitialDataInput
                        TotalBonusSumm += .AvgBonusSumm
                        If (.AvgInclude) Then
                            TotalSumm += .AvgSumm
                            DividedMonth += 1
                        End If
                    Else
                        ' Code 3 marks a month with no data, the same code FindFullMonth leaves
                        ' when it finds no entries.
                        .AvgCommentCode = 3
                        .AvgComment = Resources.Resources.WgNoInform
                    End If
                Else
                    ' These are reset every month because FindFullMonth adds into them rather than
                    ' assigning them.
                    MonthSumm = 0
                    BonusSumm = 0
                    Cause = -1
                    ' DateSerial rolls month numbers of zero or below back into the previous year,
                    ' so a January calculation month with i = 1 gives December of the year before.
                    ' EndDate is the day before the first of the next month, which is the month's
                    ' last day.
                    StartDate = DateSerial(Year(dAvgCalcDate), Month(dAvgCalcDate) - i, 1)
                    EndDate = DateAdd("d", -1, DateSerial(Year(dAvgCalcDate), Month(dAvgCalcDate) - i + 1, 1))
                    ' FindFullMonth also adds directly into TotalSumm and TotalBonusSumm. A result
                    ' above zero adds this month to the divisor.
                    If (FindFullMonth(StartDate, EndDate, EmplID, MonthSumm, BonusSumm, TotalSumm, TotalBonusSumm, Cause) > 0) Then
                        IsFullMonth = True
                        DividedMonth += 1
                    Else
                        IsFullMonth = False
                    End If
                    .AvgSumm = MonthSumm
                    .AvgInclude = IsFullMonth
                    .AvgBonusSumm = BonusSumm
                    .AvgCommentCode = Cause
                    ' FindFullMonth always overwrites the -1 set above, so only 0 to 3 come back
                    ' here. Any other value would leave AvgComment unset.
                    Select Case Cause
                        Case 0
                            .AvgComment = ""
                        Case 1
                            .AvgComment = Resources.Resources.NotValidAbsenc
                        Case 2
                            .AvgComment = Resources.Resources.NotFullMonth
                        Case 3
                            .AvgComment = Resources.Resources.WgNoInform
                        Case Else
                    End Select
                End If
            End With
            AvgWagesList.Add(AvgWagesRow)
        Next

        If (DividedMonth <> 0) Then
            ' Example: 10 included months totalling 5000, with bonuses of 1200, give 500 + 100 =
            ' 600. With no included month, only the bonus share remains.
            TotalSumm = (TotalSumm / DividedMonth) + (TotalBonusSumm / 12)
            TotalSumm = TotalSumm.RoundAs(2)
        Else
            TotalSumm = (TotalBonusSumm / 12).RoundAs(2)
        End If
        ' IIf returns Object. The comparison clamps a negative average to 0 before the value is
        ' converted back to Decimal.
        AvgWage = IIf(TotalSumm > 0, TotalSumm, 0)
        Return AvgWage
    End Function

    ''' Returns 1 if we have full month for calculation otherwise 0.
    ''' <param name="sDate">Start Date </param> 
    ''' <param name="eDate">End Date</param> 
    ''' <param name="EmplID">Employee ID</param> 
    ''' <param name="cFeesSumm">Fees Summary</param>
    Private Function FindFullMonth(ByVal sDate As Date, ByVal eDate As Date, ByVal EmplID As Integer, ByRef cFeesSumm As Decimal, ByRef cBonusSumm As Decimal, _
                           ByRef cTotalFeesSumm As Decimal, ByRef cTotalBonusSumm As Decimal, ByRef Cause As Short) As Long
        ' Adds the month's entries into the per-month ByRef sums and the caller's running totals,
        ' and reports through Cause how the month was judged. Cause 3 means no entries, 1 means an
        ' UnpaidLeave flag without a FullMonth flag, 2 means a FullMonth flag, and 0 means neither
        ' flag. An amount of type 1 is added and type 2 is subtracted. fFHAVERAGEWAGES 1 sends it
        ' to fees and 2 to bonuses; any other value is ignored.
        Dim FullMonthRes As Long = 0
        Dim UnpaidLeave As Boolean = False
        Dim FullMonth As Boolean = False
        ' This snapshot of the fee total lets a month with a FullMonth flag be rolled back after
        ' the loop.
        Dim tmpTotalSumm As Decimal = cTotalFeesSumm
        Dim FeeHoldCodeIDX, FeeHoldTypeIDX, AvgTypeIDX, FeeHoldSummIDX As Integer
        ' Cause stays 3 only when the reader returns no rows, because every row sets it to -1.
        Cause = 3

        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            ' StringExtension.CreateListCondition builds a condition on fFEEHOLD from the listed
            ' codes and appends it to the WHERE clause. The flags are judged only after the loop
            ' and the sums are additive, so the sort order does not change the outcome.
            cmd.CommandText = " SELECT fFEEHOLD, fFHTYPE, fSUMMR, fFHAVERAGEWAGES " & _
            " FROM WENTRIES " & _
            " WHERE fEMPLID = @EmplID And fDATE BETWEEN @DateStart And @DateEnd " & _
            StringExtension.CreateListCondition("- 904 905 911 906 989 951 971 973", "fFEEHOLD", " ", True)
            cmd.CommandText &= " ORDER BY fFEEHOLD DESC"
            cmd.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            cmd.Parameters.Add("@DateStart", SqlDbType.SmallDateTime).Value = sDate
            cmd.Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = eDate

            Using sdr As SqlDataReader = cmd.ExecuteReader
                With sdr
                    ' Ordinals are looked up once from the result schema, before the first Read.
                    FeeHoldCodeIDX = .GetOrdinal("fFEEHOLD")
                    FeeHoldTypeIDX = .GetOrdinal("fFHTYPE")
                    AvgTypeIDX = .GetOrdinal("fFHAVERAGEWAGES")
                    FeeHoldSummIDX = .GetOrdinal("fSUMMR")
                    Do While .Read
                        Cause = -1
                        ' A row that sets a flag adds nothing to the sums. A 941 row with a zero
                        ' amount fails the flag test and is then skipped by the non-zero check
                        ' below.
                        If .GetString(FeeHoldCodeIDX).Trim = "991" Then
                            UnpaidLeave = True
                        ElseIf SysFeeIsBenefitForFullMonth(.GetString(FeeHoldCodeIDX).Trim) OrElse _
                            .GetString(FeeHoldCodeIDX).Trim = "990" OrElse _
                            (.GetString(FeeHoldCodeIDX).Trim = "941" AndAlso .GetDecimal(FeeHoldSummIDX) <> 0) OrElse _
                            .GetString(FeeHoldCodeIDX).Trim = "943" Then
                            FullMonth = True
                        ' Only non-zero amounts reach the fee and bonus routing.
                        ElseIf .GetDecimal(FeeHoldSummIDX) <> 0 Then
                            If .GetString(FeeHoldTypeIDX) = "1" Then
                                If .GetString(AvgTypeIDX) = "1" Then
                                    cTotalFeesSumm += .GetDecimal(FeeHoldSummIDX)
                                    cFeesSumm += .GetDecimal(FeeHoldSummIDX)
                                ElseIf .GetString(AvgTypeIDX) = "2" Then
                                    cTotalBonusSumm += .GetDecimal(FeeHoldSummIDX)
                                    cBonusSumm += .GetDecimal(FeeHoldSummIDX)
                                End If
                            ElseIf .GetString(FeeHoldTypeIDX) = "2" Then
                                If .GetString(AvgTypeIDX) = "1" Then
                                    cTotalFeesSumm -= .GetDecimal(FeeHoldSummIDX)
                                    cFeesSumm -= .GetDecimal(FeeHoldSummIDX)
                                ElseIf .GetString(AvgTypeIDX) = "2" Then
                                    cTotalBonusSumm -= .GetDecimal(FeeHoldSummIDX)
                                    cBonusSumm -= .GetDecimal(FeeHoldSummIDX)
                                End If
                            End If
                        End If
                    Loop
                End With
            End Using
        End Using

        ' A FullMonth flag excludes the month: the fee total goes back to its snapshot and the
        ' month's fee sum to 0. Bonus amounts added in this call stay in both cBonusSumm and
        ' cTotalBonusSumm. An UnpaidLeave flag alone still returns 1, so that month is counted.
        If Cause <> 3 Then
            If UnpaidLeave AndAlso Not FullMonth Then
                FullMonthRes = 1
                Cause = 1
            ElseIf FullMonth Then
                FullMonthRes = 0
                cTotalFeesSumm = tmpTotalSumm
                cFeesSumm = 0
                Cause = 2
            Else
                FullMonthRes = 1
                Cause = 0
            End If
        End If
        Return FullMonthRes
    End Function

    ''' <summary>
    ''' Returns the social-benefit average, also written to AvgWage: the sum of all monthly amounts
    ''' divided by MonthQty, rounded to 2 places and clamped at 0. Unlike CalculateAverageWage,
    ''' there is no separate bonus share and the divisor is always MonthQty, including months
    ''' without data. Example: 6 months totalling 3000 give 500.
    ''' </summary>
    Public Function CalculateSocBenAverageWage(ByVal EmplID As Integer, ByVal AvgCalcDate As Date, ByVal MonthQty As Integer, ByVal InitDate As Date, _
         ByRef AvgWage As Decimal, ByRef AvgWagesList As List(Of WG_VacationCalc.WGAvgWagesSpecificationRow)) As Decimal

        Dim EndDate As Date
        Dim StartDate As Date
        Dim DateAvg As Date = DateSerial(AvgCalcDate.Year, AvgCalcDate.Month, 1)
        InitDate = DateSerial(InitDate.Year, InitDate.Month, 1)
        Dim MonthSumm As Decimal = 0
        Dim TotalSumm As Decimal = 0
        Dim SocBenefitSumm As Decimal = 0
        Dim Cause As Short
        Dim AvgWagesRow As WG_VacationCalc.WGAvgWagesSpecificationRow

        AvgWagesList = New List(Of WG_VacationCalc.WGAvgWagesSpecificationRow)

        For i As Integer = 1 To MonthQty
            AvgWagesRow = New WG_VacationCalc.WGAvgWagesSpecificationRow
            With AvgWagesRow
                DateAvg = DateAdd(DateInterval.Month, -1, DateAvg)
                .AvgYearMonth = DateAvg.ToString("yyyy/MM")
                ' Initial-data months take only the stored benefit sum. A miss gets code 4, the
                ' same code FindSocBenFullMonth leaves when it finds no entries.
                If DateAvg <= InitDate Then
                    If GetBenefitSumm(EmplID, .AvgYearMonth, .AvgSumm) Then
                        .AvgCommentCode = 5
                        .AvgComment = Resources.Resources.WgInitialDataInput
                        TotalSumm += .AvgSumm
                    Else
                        .AvgCommentCode = 4
                        .AvgComment = Resources.Resources.WgNoInform
                    End If
                Else
                    MonthSumm = 0
                    SocBenefitSumm = 0
                    Cause = -1
                    StartDate = DateSerial(AvgCalcDate.Year, AvgCalcDate.Month - i, 1)
                    EndDate = DateAdd("d", -1, DateSerial(AvgCalcDate.Year, AvgCalcDate.Month - i + 1, 1))
                    ' FindSocBenFullMonth adds both fee and benefit amounts into TotalSumm itself.
                    ' The row shows their combined sum.
                    FindSocBenFullMonth(StartDate, EndDate, EmplID, MonthSumm, SocBenefitSumm, TotalSumm, Cause)
                    .AvgSumm = MonthSumm + SocBenefitSumm
                    .AvgCommentCode = Cause
                    ' Causes 0, 1 and 3 leave the comment empty. Only 2 (a benefit entry was seen)
                    ' and 4 (no entries) get text.
                    Select Case Cause
                        Case 0, 1, 3
                            .AvgComment = ""
                        Case 2
                            .AvgComment = Resources.Resources.IncludeBenefits
                        Case 4
                            .AvgComment = Resources.Resources.WgNoInform
                        Case Else
                    End Select
                End If
                ' Every month is marked included, whatever its Cause.
                .AvgInclude = True
            End With
            AvgWagesList.Add(AvgWagesRow)
        Next

        ' With MonthQty of 0 or below, the loop never runs and TotalSumm is 0, so this guard only
        ' prevents division by zero.
        If (MonthQty <> 0) Then
            TotalSumm = (TotalSumm / MonthQty)
            TotalSumm = TotalSumm.RoundAs(2)
        End If

        AvgWage = IIf(TotalSumm > 0, TotalSumm, 0)

        Return AvgWage
    End Function

    ''' <summary>
    ''' Caps AvgWage only when CalcDate is on or after the WgNewBenefitAvgCaclDate parameter;
    ''' earlier dates return it unchanged. Code 946 is capped at 15 times the minimum wage. Other
    ''' codes are capped at 10 times, after first taking 80% when bPercent is set. Example with a
    ''' minimum wage of 1000: 12000 with bPercent gives 9600, 20000 gives 16000 capped to 10000, and
    ''' code 946 with 20000 gives 15000.
    ''' </summary>
    Public Function CalcNewSocBenefitAvg(ByVal CalcDate As Date, ByVal BenefitCode As String, ByVal AvgWage As Decimal, ByVal bPercent As Boolean) As Decimal
        Dim newAvg As Decimal

        Dim parMinimumWage As Decimal = myBOS.Params.MinimumWage
        Dim parWgNewBenefitAvgCaclDate As Date = myBOS.Params.WgNewBenefitAvgCaclDate.Value
        newAvg = AvgWage

        If CalcDate >= parWgNewBenefitAvgCaclDate Then
            If (BenefitCode = "946") Then
                If (AvgWage > parMinimumWage * 15) Then
                    newAvg = (parMinimumWage * 15).RoundAs(2)
                End If
            Else
                If bPercent Then
                    If (CDbl(AvgWage) * 0.8 > parMinimumWage * 10) Then
                        newAvg = (parMinimumWage * 10).RoundAs(2)
                    Else
                        ' The 80% share is computed in Double and converted back to Decimal before
                        ' rounding to 2 places.
                        newAvg = CDec(CDbl(AvgWage) * 0.8).RoundAs(2)
                    End If
                Else
                    If (AvgWage > parMinimumWage * 10) Then
                        newAvg = (parMinimumWage * 10).RoundAs(2)
                    Else
                        ' Values at or below the cap are returned as given, without rounding.
                        newAvg = AvgWage
                    End If
                End If
            End If
        End If
        Return newAvg
    End Function

    ''' <summary>
    ''' Collects one month's income for the social-benefit average into cFeesSumm, cSocBenefitSumm
    ''' and the caller's cTotalFeesSumm, and sets Cause. Cause 4 means no entries, 1 means only an
    ''' UnpaidLeave flag, 2 means any benefit entry, 3 means a qualifying 943 or 941 entry, and 0
    ''' means none of these. Nothing is rolled back here, so every amount found stays in the total.
    ''' </summary>
    Private Sub FindSocBenFullMonth(ByVal sDate As Date, ByVal eDate As Date, ByVal EmplID As Integer, ByRef cFeesSumm As Decimal, ByRef cSocBenefitSumm As Decimal, _
                          ByRef cTotalFeesSumm As Decimal, ByRef Cause As Short)

        Dim UnpaidLeave As Boolean = False
        Dim IsBenefit As Boolean = False
        Dim FullMonth As Boolean = False
        UnpaidLeave = False
        IsBenefit = False
        FullMonth = False
        Dim FeeHoldCodeIDX As Integer
        Dim FeeHoldTypeIDX As Integer
        Dim FeeHoldIncomeTaxIDX As Integer
        Dim FeeHoldIncomeTaxDebtIDX As Integer
        Dim FeeHoldSummIDX As Integer
        ' Cause stays 4 only when no row is read, because every row sets it to -1.
        Cause = 4

        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            ' Rows with fFHINCOMETYPE '2' are left out. The code list passed to
            ' CreateListCondition differs from FindFullMonth's by 942.
            cmd.CommandText = "SELECT fFEEHOLD, fFHTYPE, fSUMMR, fEMPLINCOMETAX, fFHINCOMETAX " & _
            " FROM WENTRIES " & _
            " WHERE fEMPLID = @EmplID   And fFHINCOMETYPE <> '2' " & _
            "  AND fDATE BETWEEN @DateStart AND @DateEnd " & _
            StringExtension.CreateListCondition("- 904 905 911 906 989 942 951 971 973", "fFEEHOLD", " ", True)
            cmd.CommandText &= " ORDER BY fFEEHOLD DESC "
            cmd.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            cmd.Parameters.Add("@DateStart", SqlDbType.SmallDateTime).Value = sDate
            cmd.Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = eDate

            Using sdr As SqlDataReader = cmd.ExecuteReader
                With sdr
                    FeeHoldCodeIDX = .GetOrdinal("fFEEHOLD")
                    FeeHoldTypeIDX = .GetOrdinal("fFHTYPE")
                    FeeHoldIncomeTaxIDX = .GetOrdinal("fEMPLINCOMETAX")
                    FeeHoldIncomeTaxDebtIDX = .GetOrdinal("fFHINCOMETAX")
                    FeeHoldSummIDX = .GetOrdinal("fSUMMR")
                    Do While .Read
                        Cause = -1
                        If .GetString(FeeHoldCodeIDX).Trim = "991" Then
                            UnpaidLeave = True
                        ElseIf SysFeeIsBenefitForFullMonth(.GetString(FeeHoldCodeIDX).Trim) Then
                            IsBenefit = True
                            cTotalFeesSumm += .GetDecimal(FeeHoldSummIDX)
                            cSocBenefitSumm += .GetDecimal(FeeHoldSummIDX)
                        ' A 943 entry counts only with a non-zero amount and fEMPLINCOMETAX set. A
                        ' 941 entry also needs fFHINCOMETAX set.
                        ElseIf .GetString(FeeHoldCodeIDX).Trim = "943" Then ''' Decision Point
                            If .GetBoolean(FeeHoldIncomeTaxIDX) AndAlso .GetDecimal(FeeHoldSummIDX) <> 0 Then
                                FullMonth = True
                                cTotalFeesSumm += .GetDecimal(FeeHoldSummIDX)
                                cFeesSumm += .GetDecimal(FeeHoldSummIDX)
                            End If
                        ElseIf .GetString(FeeHoldCodeIDX).Trim = "941" Then
                            If .GetBoolean(FeeHoldIncomeTaxDebtIDX) AndAlso .GetBoolean(FeeHoldIncomeTaxIDX) AndAlso .GetDecimal(FeeHoldSummIDX) <> 0 Then
                                FullMonth = True
                                cTotalFeesSumm += .GetDecimal(FeeHoldSummIDX)
                                cFeesSumm += .GetDecimal(FeeHoldSummIDX)
                            End If
                        End If
                        ' This check runs for every row, separately from the branches above. Any
                        ' non-zero amount of type 1, or with code 945, is added to the fees when
                        ' both tax flags are true.
                        If .GetDecimal(FeeHoldSummIDX) <> 0 Then
                            If .GetString(FeeHoldTypeIDX) = "1" OrElse .GetString(FeeHoldCodeIDX).Trim = "945" Then
                                If .GetBoolean(FeeHoldIncomeTaxDebtIDX) AndAlso .GetBoolean(FeeHoldIncomeTaxIDX) Then
                                    cTotalFeesSumm += .GetDecimal(FeeHoldSummIDX)
                                    cFeesSumm += .GetDecimal(FeeHoldSummIDX)
                                End If
                            End If
                        End If
                    Loop
                End With
            End Using
        End Using

        ' An UnpaidLeave flag decides the Cause only when there is neither a benefit entry nor a
        ' FullMonth flag. A benefit entry outranks FullMonth.
        If Cause <> 4 Then
            If UnpaidLeave AndAlso Not IsBenefit AndAlso Not FullMonth Then
                Cause = 1
            ElseIf IsBenefit Then
                Cause = 2
            ElseIf FullMonth Then
                Cause = 3
            Else
                Cause = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the stored initial-average row for one employee and one "yyyy/MM" month, matched
    ''' through the DOCUMENTS join on fEMPLIDRESPIN. Only the first row read is used; with no ORDER
    ''' BY, which of several matches comes first is not fixed. On a miss, all outputs are zeroed and
    ''' False is returned, so callers can tell missing data from a stored zero.
    ''' </summary>
    Private Function GetInitData(ByVal EmplID As Integer, ByVal YearMonth As String, ByRef Summ As Decimal, ByRef Include As Boolean, ByRef BonusSumm As Decimal) As Boolean
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandText = " SELECT L.fSUMM, L.fINCLUDE, L.fBONUSSUMM " & _
            " FROM WGINITAVG AS L " & _
            "   INNER JOIN DOCUMENTS AS D " & _
            "           ON (L.fISN = D.fISN)" & _
            " WHERE D.fEMPLIDRESPIN = @EmplID AND L.fYEARMONTH = @YearMonth "
            With cmd
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                ' Size 7 fits the "yyyy/MM" strings the callers build.
                .Parameters.Add("@YearMonth", SqlDbType.NVarChar, 7).Value = YearMonth
                Using sdr As SqlDataReader = .ExecuteReader()
                    With sdr
                        If .Read() Then
                            Summ = .GetDecimal(.GetOrdinal("fSUMM"))
                            Include = .GetBoolean(.GetOrdinal("fINCLUDE"))
                            BonusSumm = .GetDecimal(.GetOrdinal("fBONUSSUMM"))
                            Return True
                        Else
                            Summ = 0
                            Include = False
                            BonusSumm = 0
                            Return False
                        End If
                    End With
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Uses the same lookup as GetInitData but returns only fBENEFITSUMM. A miss sets it to 0 and
    ''' returns False.
    ''' </summary>
    Private Function GetBenefitSumm(ByVal EmplID As Integer, ByVal YearMonth As String, ByRef BenefitSumm As Decimal) As Boolean
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandText = " SELECT L.fBENEFITSUMM " & _
            " FROM WGINITAVG AS L " & _
            "   INNER JOIN DOCUMENTS AS D " & _
            "           ON (L.fISN = D.fISN)" & _
            " WHERE D.fEMPLIDRESPIN = @EmplID AND L.fYEARMONTH = @YearMonth "
            With cmd
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@YearMonth", SqlDbType.NVarChar, 7).Value = YearMonth
                Using sdr As SqlDataReader = .ExecuteReader()
                    With sdr
                        If .Read() Then
                            BenefitSumm = .GetDecimal(.GetOrdinal("fBENEFITSUMM"))
                            Return True
                        Else
                            BenefitSumm = 0
                            Return False
                        End If
                    End With
                End Using
            End With
        End Using

    End Function

    ''' <summary>
    ''' Appends to ListOfCalcSheets one CalculationSheet per employee, holding one row per WENTRIES
    ''' entry dated calcDate. An EmployeeID of -1 and a blank Department mean no filter on that
    ''' field. Rows must arrive grouped by employee code, because a sheet is closed whenever the
    ''' code changes; the ORDER BY is what keeps one sheet per employee.
    ''' </summary>
    Public Sub GetCalcSheetRows(ByVal ListOfCalcSheets As List(Of Reports.CalculationSheet), _
                                ByVal calcDate As Date, Optional ByVal EmployeeID As Integer = -1, Optional ByVal Department As String = "")
        ' This first instance is replaced on the first row, since sCursEmplCode starts empty.
        Dim cCalculationSheet As New Reports.CalculationSheet
        Dim cCalculationSheetRow As Reports.CalculationSheetRow
        Dim sDepartment As String = ""
        Dim sCursEmplCode As String = ""
        Dim sFeeHoldCode As String
        Using cmd As New SqlCommand
            Dim EmplCodeIDX, EmplCaptionIDX, EmplDepartmentIDX, FeeHoldTypeIDX,
            FeeHoldCodeIDX, FeeHoldDateFactIDX, FeeHoldHoursIDX, FeeHoldDaysIDX, FeeHoldCalcDueIDX,
            FeeHoldSummRIDX, FeeHoldSummIDX, FeeHoldIncomeTaxSummIDX, FeeHoldMandPensIDX, FeeHoldStampFeeIDX, FeeHoldPaidbyIDX, FeeHoldCaptionIDX As Integer
            With cmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = " SELECT E.fEMPLCODE AS fEMPLCODE , E.fCAPTION AS fCAPTION, W.fDEPARTMENT AS fDEPARTMENT, W.fPAIDBY as fPAIDBY , " & _
                "W.fFHTYPE AS fFHTYPE, W.fFEEHOLD AS fFEEHOLD, W.fINCTAXSUMM AS fINCTAXSUMM , W.fFACTDATE AS fFACTDATE, W.fHOURS AS fHOURS, W.fDAYS AS fDAYS , W.fFHCALCDUE AS WFHCALCDUE, W.fSUMMR AS fSUMMR, W.fSUMM AS fSUMM, W.fSUMMMANDPENS  as fSUMMMANDPENS, W.fSUMMSTAMPFEE as fSUMMSTAMPFEE, WF.fCAPTION AS WFfCAPTION " & _
                " FROM WENTRIES AS W " & _
                       " INNER JOIN EMPLOYEES AS E " & _
                               " ON (W.fEMPLID = E.fEMPLID) " & _
                       " LEFT OUTER JOIN WFEESHOLDS AS WF " & _
                               " ON (W.fFEEHOLD = WF.fCODE)" & _
                " WHERE W.fDATE = @Date "
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = calcDate
                If EmployeeID <> -1 Then
                    .CommandText &= " AND W.fEMPLID = @EmplID "
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                End If
                If Not String.IsNullOrWhiteSpace(Department) Then
                    .CommandText &= " AND W.fDEPARTMENT = @Department "
                    ' When filtering by department, it is also placed first in the sort order.
                    sDepartment = " W.fDEPARTMENT, "
                    .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
                End If
                .CommandText &= " ORDER BY " & sDepartment & " E.fEMPLCODE, W.fDATE , W.fFHTYPE, W.fFEEHOLD"
            End With
            Using sdr As SqlDataReader = cmd.ExecuteReader()
                With sdr
                    EmplCodeIDX = .GetOrdinal("fEMPLCODE")
                    EmplCaptionIDX = .GetOrdinal("fCAPTION")
                    EmplDepartmentIDX = .GetOrdinal("fDEPARTMENT")
                    FeeHoldTypeIDX = .GetOrdinal("fFHTYPE")
                    FeeHoldCodeIDX = .GetOrdinal("fFEEHOLD")
                    FeeHoldDateFactIDX = .GetOrdinal("fFACTDATE")
                    FeeHoldHoursIDX = .GetOrdinal("fHOURS")
                    FeeHoldDaysIDX = .GetOrdinal("fDAYS")
                    FeeHoldCalcDueIDX = .GetOrdinal("WFHCALCDUE")
                    FeeHoldSummRIDX = .GetOrdinal("fSUMMR")
                    FeeHoldSummIDX = .GetOrdinal("fSUMM")
                    FeeHoldIncomeTaxSummIDX = .GetOrdinal("fINCTAXSUMM")
                    FeeHoldMandPensIDX = .GetOrdinal("fSUMMMANDPENS")
                    FeeHoldStampFeeIDX = .GetOrdinal("fSUMMSTAMPFEE")
                    FeeHoldPaidbyIDX = .GetOrdinal("fPAIDBY")
                    FeeHoldCaptionIDX = .GetOrdinal("WFfCAPTION")
                    ' With no rows, nothing is added to the list.
                    If Not .HasRows Then
                        Exit Sub
                    Else
                        Do While .Read
                            sFeeHoldCode = .GetString(FeeHoldCodeIDX)
                            ' The left join leaves the caption null for a fee code missing from
                            ' WFEESHOLDS. ASException then stops the report, and sheets already
                            ' completed stay in the caller's list.
                            If .IsDBNull(FeeHoldCaptionIDX) Then
                                Throw New ASException(String.Format(Resources.Resources.WgNoSuchFeeHoldCode, sFeeHoldCode))
                            End If
                            ' The employee code has changed, so the finished sheet goes into the
                            ' list before the next one starts.
                            If sCursEmplCode <> .GetString(EmplCodeIDX) AndAlso Not String.IsNullOrWhiteSpace(sCursEmplCode) Then
                                ListOfCalcSheets.Add(cCalculationSheet)
                            End If
                            If sCursEmplCode <> .GetString(EmplCodeIDX) OrElse String.IsNullOrWhiteSpace(sCursEmplCode) Then
                                cCalculationSheet = New Reports.CalculationSheet
                                cCalculationSheet.EmployeeCode = .GetString(EmplCodeIDX)
                                cCalculationSheet.EmployeeName = .GetString(EmplCaptionIDX)
                                cCalculationSheet.Department = .GetString(EmplDepartmentIDX)
                            End If
                            cCalculationSheetRow = New Reports.CalculationSheetRow
                            cCalculationSheetRow.FeeHoldCode = sFeeHoldCode
                            ' Code 971 with fPAIDBY "2" gets the PrePayment caption instead of its
                            ' WFEESHOLDS caption.
                            If sFeeHoldCode = "971" AndAlso .GetString(FeeHoldPaidbyIDX) = "2" Then
                                cCalculationSheetRow.FeeHoldCaption = Resources.Resources.PrePayment
                            Else
                                cCalculationSheetRow.FeeHoldCaption = .GetString(FeeHoldCaptionIDX)
                            End If
                            cCalculationSheetRow.Days = .GetDecimal(FeeHoldDaysIDX)
                            cCalculationSheetRow.Hours = .GetDecimal(FeeHoldHoursIDX)
                            cCalculationSheetRow.Summa = .GetDecimal(FeeHoldSummIDX)
                            cCalculationSheetRow.SummaR = .GetDecimal(FeeHoldSummRIDX)
                            cCalculationSheetRow.IncomeTaxSumm = .GetDecimal(FeeHoldIncomeTaxSummIDX)
                            cCalculationSheetRow.SummMandPens = .GetDecimal(FeeHoldMandPensIDX)
                            cCalculationSheetRow.SummStampFee = .GetDecimal(FeeHoldStampFeeIDX)

                            ' Type "1" maps to fees and "9" to system entries; any other value
                            ' maps to holds.
                            If .GetString(FeeHoldTypeIDX) = "1" Then
                                cCalculationSheetRow.FeeHoldType = CommonConst.FeeHoldType.sFees
                            ElseIf .GetString(FeeHoldTypeIDX) = "9" Then
                                cCalculationSheetRow.FeeHoldType = CommonConst.FeeHoldType.sSystemFeesHolds
                            Else
                                cCalculationSheetRow.FeeHoldType = CommonConst.FeeHoldType.sHolds
                            End If
                            cCalculationSheetRow.CalcDue = .GetBoolean(FeeHoldCalcDueIDX)
                            cCalculationSheetRow.FactDate = .GetDateTime(FeeHoldDateFactIDX)
                            cCalculationSheet.CalculationSheetRows.Add(cCalculationSheetRow)
                            sCursEmplCode = .GetString(EmplCodeIDX)
                        Loop
                        ' The last employee's sheet is never closed inside the loop, so it is
                        ' added here.
                        ListOfCalcSheets.Add(cCalculationSheet)
                    End If
                End With
            End Using
        End Using
    End Sub
End Class
