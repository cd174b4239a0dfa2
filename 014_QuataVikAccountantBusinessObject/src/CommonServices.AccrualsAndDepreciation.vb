' Provides the data-access helpers for payroll entries, employees' default accrual orders and
' fixed-asset depreciation, each running its own SqlCommand on the shared myBOS.Connection. The
' payroll helpers read WENTRIES and WORDERS and return totals or codes through return values and
' ByRef outputs. For depreciation, CalcDepreciation loads the asset's last state through
' GetFAInvNumLastState when none is supplied and calls CalcDepreciationInner once per method.
' CalcDepreciationInner asks ExistNonZeroAMTRow, using the method codes "1" and "2", where the
' period starts. ValidateDeleteDocByInvNumID relies on GetFALastAMTDocument, which throws
' ASException when the asset has no amortization document.
Imports System.Data
Imports System.Data.SqlClient
Imports QuataVik.Core
Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase


    ''' <summary>
    ''' Sums one employee's payroll entries for the month of CalcDate into three totals in a single
    ''' query: Fees, Holds and InHand. The three subqueries in the CTE share the date and employee
    ''' filters and differ only in their fee/hold code and type tests.
    ''' </summary>
    Public Sub GetEmplFeesHoldsInHand(ByVal EmplID As Integer, ByRef Fees As Decimal, ByRef Holds As Decimal, ByRef InHand As Decimal, _
                                      Optional ByVal Payed As Boolean = True, Optional ByVal CalcDate As Date? = Nothing)
        ' Only the year and month of the fallback WGCalcDate or the given date are used below.
        If CalcDate Is Nothing Then
            CalcDate = WGCalcDate
        End If
        ' The space-separated code lists are turned into SQL clauses on fFEEHOLD by
        ' CreateListCondition. FHAdditional contains every FHSalary code plus more, so salary
        ' codes pass the first-character exemption in both Fees and Holds.
        Dim FHSalary As String = "971 973 904 905"
        Dim FHAdditional As String = FHSalary + " 941 942 943 944 945 920 921 922 924 946 947 948"
        Dim FHMobilGr As String = "902 911"
        Using CmdSalary As New SqlCommand
            With CmdSalary
                .Connection = myBOS.Connection
                .CommandText = _
                    " WITH CALC AS " & vbNewLine & _
                    " (" & vbNewLine & _
                    "    SELECT "
                ' In Fees, a code must either not start with "9" or satisfy the FHAdditional
                ' clause. Its type must differ from @FHType, combined with the "-" FHSalary
                ' clause, and fFHCALCDUE must not be 1. In Holds, SQL's AND binds tighter than OR,
                ' so the bracket reads ((prefix test AND type test) OR FHMobilGr clause). An entry
                ' matching the FHMobilGr clause counts toward Holds whatever its type. ISNULL
                ' turns an empty sum into 0, so GetDecimal never meets NULL.
                .CommandText &= _
                        "    (SELECT ISNULL(SUM(fSUMMR),0) " & vbNewLine & _
                        "     FROM WENTRIES AS W " & vbNewLine & _
                        "       INNER JOIN WFEESHOLDS AS WF " & vbNewLine & _
                        "               ON (W.fFEEHOLD = WF.fCODE) " & vbNewLine & _
                        "     WHERE fDATE = @CalcDate AND fEMPLID = @EmplID " & vbNewLine & _
                        "            AND " & vbNewLine & _
                        "            ( " & vbNewLine & _
                        "                (LEFT(fFEEHOLD, 1) <> @FH900 OR " + ("+" & FHAdditional).CreateListCondition("fFEEHOLD", " ", False) + " ) " & vbNewLine & _
                        "                AND (WF.fTYPE <> @FHType " + ("-" & FHSalary).CreateListCondition("fFEEHOLD", " ", True) + " AND fFHCALCDUE <> 1) " & vbNewLine & _
                        "            ) " & vbNewLine & _
                        "    ) AS Fees, " & vbNewLine & _
                        "    (SELECT ISNULL(SUM(fSUMMR),0) " & vbNewLine & _
                        "     FROM WENTRIES AS W " & vbNewLine & _
                        "       INNER JOIN WFEESHOLDS AS WF " & vbNewLine & _
                        "               ON (W.fFEEHOLD = WF.fCODE) " & vbNewLine & _
                        "     WHERE fDATE = @CalcDate AND fEMPLID = @EmplID " & vbNewLine & _
                        "            AND " & vbNewLine & _
                        "            ( " & vbNewLine & _
                        "                (LEFT(fFEEHOLD, 1) <> @FH900 OR " + ("+" & FHAdditional).CreateListCondition("fFEEHOLD", " ", False) + " ) " & vbNewLine & _
                        "                AND (WF.fTYPE = @FHType " + ("+" & FHSalary).CreateListCondition("fFEEHOLD", " ", True) + " ) " & vbNewLine & _
                        "                OR  " + ("+" & FHMobilGr).CreateListCondition("fFEEHOLD", " ", False) & vbNewLine & _
                        "            ) " & vbNewLine & _
                        "    ) AS Holds, " & vbNewLine & _
                        "    (SELECT ISNULL(SUM(fSUMMR),0) " & vbNewLine & _
                        "     FROM WENTRIES " & vbNewLine & _
                        "     WHERE fDATE = @CalcDate AND fEMPLID = @EmplID AND fFEEHOLD = @FH951_971 " & vbNewLine & _
                        "    ) AS InHand " & vbNewLine & _
                        ") " & vbNewLine & _
                        " SELECT * FROM CALC "
                ' fDATE must equal the first day of the calculation month exactly. A date on the
                ' 17th and one on the 2nd of the same month both query day 1 and give the same
                ' totals.
                .Parameters.Add("@CalcDate", SqlDbType.SmallDateTime).Value = DateSerial(Year(CalcDate.Value), Month(CalcDate.Value), 1)
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                ' The fee type value is converted with CStr and sent as a one-character parameter
                ' compared with WF.fTYPE.
                .Parameters.Add("@FHType", SqlDbType.Char, 1).Value = CStr(FeeHoldType.sFees)
                ' Compared against LEFT(fFEEHOLD, 1), so this is the first-character test used by
                ' both Fees and Holds.
                .Parameters.Add("@FH900", SqlDbType.NChar, 1).Value = "9"
                ' Payed picks the single code InHand sums: "971" when True, which is the default,
                ' and "951" otherwise.
                .Parameters.Add("@FH951_971", SqlDbType.NChar, 3).Value = (If(Payed, "971", "951")).ToString
                Using R As SqlDataReader = .ExecuteReader
                    With R
                        ' The CTE's SELECT has no FROM, so the query yields exactly one row and
                        ' all three ByRef outputs get assigned.
                        If .Read Then
                            Fees = .GetDecimal(.GetOrdinal("Fees"))
                            Holds = .GetDecimal(.GetOrdinal("Holds"))
                            InHand = .GetDecimal(.GetOrdinal("InHand"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub


    Public Function ExistsSyntEntriesByISN(ByVal ISN As Guid) As Boolean
        Using DCmd As New SqlCommand
            With DCmd
                .Connection = myBOS.Connection
                .CommandText = _
                    " SELECT D1.fISN " & _
                    " FROM DOCUMENTS AS D1     " & _
                    "    INNER JOIN WENTRIES AS W     " & _
                    "            ON (D1.fISN = W.fOPISN) " & _
                    "   LEFT OUTER JOIN DOCUMENTS AS D2 " & _
                    "                ON (D2.fISN = W.fBASE) " & _
                    " WHERE D1.fISN = @ISN AND D2.fDOCTYPE = " & DocumentType.WG_SyntEntriesDoc & _
                    "    AND D2.fDOCSTATE = " & DocumentState.Saved & " AND W.fFEEHOLD <> '948' "
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                Using DR As SqlDataReader = .ExecuteReader()
                    ' Only whether a row exists matters, so no row is read.
                    Return DR.HasRows
                End Using
            End With
        End Using
    End Function


    ''' <summary>
    ''' Returns fACC of a WENTRIES row for operation BaseISN and the employee, and sets PartID from
    ''' the same row. The query has no ORDER BY, so with several matches the server decides which
    ''' row comes first. When nothing matches, the result is "" and PartID is -1.
    ''' </summary>
    Public Function GetWEntriesAccAndPartIDForPayments(ByVal BaseISN As Guid, ByVal EmplID As Integer, ByRef PartID As Integer) As String
        Using DCmd As New SqlCommand
            With DCmd
                .Connection = myBOS.Connection
                .CommandText = " SELECT fACC, fPARTID " & _
                               " FROM WENTRIES " & _
                               " WHERE fOPISN = @Base AND fEMPLID = @EmplID "
                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = BaseISN
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                Using DR As SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            PartID = .GetInt32(.GetOrdinal("fPARTID"))
                            Return .GetString(.GetOrdinal("fACC"))
                        End If
                    End With
                End Using
            End With
            ' Reached only when the reader had no row, because the found case returns from inside
            ' the reader block.
            PartID = -1
            Return ""
        End Using
    End Function

    ''' <summary>
    ''' Returns the fee/hold code of the employee's newest default order dated on or before
    ''' OrderDate. Given default orders dated before and after OrderDate, only the latest of the
    ''' earlier ones is chosen, through TOP(1) with fDATE descending.
    ''' </summary>
    Public Function GetDefaultAccrualCodeForEmployeeByDate(ByVal EmplID As Integer, ByVal OrderDate As Date) As String
        Using Cmd As New SqlCommand
            With Cmd
                .Connection = myBOS.Connection
                .CommandText = _
                    " SELECT  TOP(1) fFEEHOLD " & _
                    " FROM WORDERS " & _
                    " WHERE fEMPLID = @EmplID AND fDEFAULT = 1 AND fDATE <= @Date " & _
                    " ORDER BY fDATE DESC "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = OrderDate
                Dim r As Object = .ExecuteScalar
                ' ExecuteScalar gives Nothing when no row matches, and that becomes "".
                If r IsNot Nothing Then
                    Return CStr(r)
                Else
                    Return ""
                End If
            End With
        End Using
    End Function

    ''' <summary>
    ''' Same lookup as the dated version but with no date bound, so the newest default order is
    ''' returned regardless of its date.
    ''' </summary>
    Public Function GetDefaultAccrualCodeForEmployee(ByVal EmplID As Integer) As String
        Using Cmd As New SqlCommand
            With Cmd
                .Connection = myBOS.Connection
                .CommandText = _
                    " SELECT  TOP(1) fFEEHOLD " & _
                    " FROM WORDERS " & _
                    " WHERE fEMPLID = @EmplID AND fDEFAULT = 1 " & _
                    " ORDER BY fDATE DESC "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                Dim r As Object = .ExecuteScalar
                If r IsNot Nothing Then
                    Return CStr(r)
                Else
                    Return ""
                End If
            End With
        End Using
    End Function

    ''' <summary>
    ''' True if the employee has any default order row at all. Unlike the two getters above, it
    ''' picks no particular row and ignores dates.
    ''' </summary>
    Public Function ExistsDefaultAccrualForEmployee(ByVal EmplID As Integer) As Boolean
        Using Cmd As New SqlCommand
            With Cmd
                .Connection = myBOS.Connection
                .CommandText = "SELECT fFEEHOLD " & _
                    "FROM WORDERS WHERE fEMPLID = @EmplID AND fDEFAULT = 1 "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                Using r As SqlDataReader = .ExecuteReader()
                    Return r.HasRows
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Delegates the update to stored procedure asp_UpdateDefaultFeeForEmployee, so what is written
    ''' is decided on the server. When OrderDate is omitted, the literal default in the signature is
    ''' sent. FeeHoldCode goes as NChar(3), like the three-character codes used in the queries
    ''' above.
    ''' </summary>
    Public Sub UpdateDefaultAccrualForEmployee(ByVal EmplID As Integer, ByVal FeeHoldCode As String, _
                                 Optional ByVal OrderDate As Date = #1/1/2001#)
        Using Cmd As New SqlCommand()
            With Cmd
                .Connection = myBOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_UpdateDefaultFeeForEmployee"
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = OrderDate
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns fSUMMA of the employee's default order. Tabel receives the order's fee/hold fTABCODE
    ''' only when a WTABELS row with that code and fHOURS other than 1 exists; otherwise it receives
    ''' "". Only the first row is read. With no default order the result is 0 and Tabel keeps
    ''' whatever the caller passed.
    ''' </summary>
    Public Function GetDefaultAccrualSumAndTabelByEmplID(ByVal EmplID As Integer, ByRef Tabel As String) As Decimal
        Using Cmd As New SqlCommand()
            With Cmd
                .Connection = myBOS.Connection
                ' T.fHOURS <> 1 sits in the outer join's ON clause, so a failed match gives a NULL
                ' fHOURS and the CASE yields '' instead of dropping the order row.
                .CommandText = "SELECT O.fSUMMA, (CASE WHEN T.fHOURS IS NULL THEN '' ELSE FH.fTABCODE END) AS fTABCODE " & _
                               "FROM WORDERS AS O INNER JOIN WFEESHOLDS AS FH " & _
                               "    ON O.fFEEHOLD = FH.fCODE LEFT OUTER JOIN WTABELS AS T " & _
                               "    ON (FH.fTABCODE = T.fCODE AND T.fHOURS <> 1) " & _
                               "WHERE O.fEMPLID = @EmplID AND O.fDEFAULT = 1 "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                Using r As SqlDataReader = .ExecuteReader()
                    With r
                        If .Read Then
                            Tabel = .GetString(.GetOrdinal("fTABCODE"))
                            Return .GetDecimal(.GetOrdinal("fSUMMA"))
                        End If
                    End With
                    ' Reached only when the reader returned no row.
                    Return 0
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Computes the financial and tax depreciation of one inventory number up to dCalcDate and
    ''' returns them through the two ByRef sums. Each method uses its own last calculation date,
    ''' remains and remaining life, but both share AMTLastDate as the start of the amortization
    ''' period.
    ''' </summary>
    Public Sub CalcDepreciation(ByVal dCalcDate As Date, ByVal intInvNumID As Integer, ByVal FAInvNumLastState As FAInvNumState, _
                                ByRef FinAMTDepSum As Decimal, ByRef TaxAMTDepSum As Decimal)

        ' The outputs start at 0, which is what a method that is not depreciated or has zero
        ' remaining life yields.
        FinAMTDepSum = 0
        TaxAMTDepSum = 0

        Dim dDateFinCalcLast As Date            'дата пос расчета
        Dim dDateTaxCalcLast As Date            'дата пос расчета
        Dim dDateAMTLast As Date                'дата последней аможтизации
        Dim mFinIsDepreciate As Boolean         'Амортизируется ли
        Dim mTaxIsDepreciate As Boolean         'Амортизируется ли
        Dim mFinBalRem As Decimal               'Фин-я остаточная  стоимость
        Dim mTaxBalRem As Decimal               'Нал-я остаточная стоимость
        Dim mFinLiqRem As Decimal               'Фин-я ликвидационная стоимость
        Dim mTaxLiqRem As Decimal               'Нал-я ликвидационнная стоимость
        Dim mFinDepRem As Decimal               'Фин-я сумма начисленной амортизации  на дату
        Dim mTaxDepRem As Decimal               'Нал-я сумма начисленной амортизации  на дату
        Dim mFinUslLifeRem As Short             'Фин-я остаточный срок службы
        Dim mTaxUslLifeRem As Short             'Нал-я остаточный срок службы
        Dim mFinFullDepRem As Decimal           'Фин-я разность  фин-я ост.ст-сть - ликвид.ст-сть - нач.сумма фин. амортизации 
        Dim mTaxFullDepRem As Decimal           'Нал-я разность  нал-я ост.ст-сть - ликвид.ст-сть - нач.сумма нал. амортизации 

        ' Loading the state throws ASException when FAREST has no row, so the calculation never
        ' runs on a Nothing state.
        If FAInvNumLastState Is Nothing Then
            FAInvNumLastState = GetFAInvNumLastState(intInvNumID)
        End If
        With FAInvNumLastState
            dDateAMTLast = .AMTLastDate
            dDateFinCalcLast = .FinCalcLastDate
            mFinIsDepreciate = .FinIsDepreciate
            mFinBalRem = .FinBalRem
            mFinLiqRem = .FinLiqRem
            mFinDepRem = .FinDepRem
            mFinUslLifeRem = .FinUslLifeRem
            mFinFullDepRem = .FinFullDepRem
            dDateTaxCalcLast = .TaxCalcLastDate
            mTaxIsDepreciate = .TaxIsDepreciate
            mTaxBalRem = .TaxBalRem
            mTaxLiqRem = .TaxLiqRem
            mTaxDepRem = .TaxDepRem
            mTaxUslLifeRem = .TaxUslLifeRem
            mTaxFullDepRem = .TaxFullDepRem
        End With

        ' Method code "1" makes ExistNonZeroAMTRow check the fFINDEPSUM column; code "2" below
        ' checks fTAXDEPSUM.
        FinAMTDepSum = CalcDepreciationInner(dCalcDate, dDateFinCalcLast, dDateAMTLast, intInvNumID, mFinIsDepreciate, mFinBalRem, mFinLiqRem, mFinDepRem, _
                                     mFinUslLifeRem, mFinFullDepRem, "1").RoundAs(2)

        TaxAMTDepSum = CalcDepreciationInner(dCalcDate, dDateTaxCalcLast, dDateAMTLast, intInvNumID, mTaxIsDepreciate, mTaxBalRem, mTaxLiqRem, mTaxDepRem, _
                                     mTaxUslLifeRem, mTaxFullDepRem, "2").RoundAs(2)

    End Sub

    ''' <summary>
    ''' Computes straight-line depreciation for one method. It returns 0 when the remaining life is
    ''' zero or the asset is not depreciated. It returns everything still owed once the remaining
    ''' life has run out. Otherwise it returns the monthly amount times the prorated number of
    ''' months, capped so the total never passes the balance minus liquidation value.
    ''' </summary>
    Private Function CalcDepreciationInner(ByVal dCalcDate As Date, ByVal dDateCalcLast As Date, ByVal dDateAMTLast As Date, ByVal intInvNumID As Integer, _
                                      ByVal mIsDepreciate As Boolean, ByVal mBalRem As Decimal, ByVal mLiqRem As Decimal, ByVal mDepRem As Decimal, _
                                      ByVal mUslLife As Short, ByVal mFullDepRem As Decimal, ByVal calcMethod As String) As Decimal

        CalcDepreciationInner = 0
        ' Besides giving 0, this guard keeps the monthly amount below from dividing by zero.
        If mUslLife = 0 Then
            Exit Function
        End If

        If mIsDepreciate Then
            Dim mDate As Date               'дата окончания в расчете на основе остаточного срока службы
            Dim dStartAMT As Date           'дата начальная периоды  с  полным месяцем (для амортизации в расчет)
            Dim dFinishAMT As Date          'дата конечная периоды  с  полным месяцем (для амортизации в расчет)
            Dim mAMTMonth As Decimal        'месячная сумма амортизации
            Dim mAMTSum As Decimal          'начисленная сумма амортизации на расчетную дату
            Dim DayDepMonth As Integer      'Количество дней начальный период углеового месяца (для амортизации в расчет)
            Dim FullMonthCount As Short     'Количество целы месяцев  (для амортизации в расчет)
            Dim DayDepMonthEnd As Integer   'Количество дней конечный период углеового месяца (для амортизации в расчет)

            Dim mFullDepRemTotal As Decimal 'потолочная сумма - общая сумма для начисления амортизации 

            ' The remaining life is counted in months from the last calculation date. With a life
            ' of 12, a calculation date on or after that date plus 12 months takes the write-off
            ' branch.
            mDate = DateAdd("m", mUslLife, dDateCalcLast)
            mFullDepRemTotal = mFullDepRem

            If mDate <= dCalcDate Then
                'мЕСЯЦЫ не покрывают все начисления (или стоман мес"ц с датой рассчета - как и требовали)
                CalcDepreciationInner = mBalRem - mLiqRem - mFullDepRemTotal
                Exit Function
            End If

            ' When this method already has a nonzero operational amortization row, counting starts
            ' the day after the last amortization so that day is not charged twice. Otherwise the
            ' last amortization date itself is included.
            dStartAMT = DateAdd("d", If(ExistNonZeroAMTRow(intInvNumID, calcMethod), 1, 0), dDateAMTLast)
            dFinishAMT = dCalcDate
            ' For example, BalRem 1200, DepRem 0, LiqRem 0 and life 12 give 100 per month.
            mAMTMonth = (mBalRem - mDepRem - mLiqRem) / mUslLife
            GetPeriodDivision(dStartAMT, dFinishAMT, DayDepMonth, FullMonthCount, DayDepMonthEnd)
            ' Partial first and last months are prorated by the days in their own month. At 100
            ' per month, if GetPeriodDivision reports 15 days, 2 full months and 10 days, and
            ' DayCountInMonth gives 30 and 31, the result is 100 × (15/30 + 2 + 10/31) ≈ 282.26.
            mAMTSum = mAMTMonth * (DayDepMonth / DayCountInMonth(dStartAMT) + FullMonthCount + DayDepMonthEnd / DayCountInMonth(dFinishAMT))

            ' The cap returns only the remaining gap when this period would overshoot. With BalRem
            ' 1200, LiqRem 0, FullDepRem 1100 and a computed 282.26, the result is 100. When
            ' FullDepRem already exceeds BalRem − LiqRem, the cap is skipped and the computed
            ' amount is returned.
            If mAMTSum + mFullDepRemTotal > (mBalRem - mLiqRem) AndAlso mFullDepRemTotal <= mBalRem - mLiqRem Then
                CalcDepreciationInner = mBalRem - mLiqRem - mFullDepRemTotal
            Else
                CalcDepreciationInner = mAMTSum
            End If
        End If

    End Function

    ''' <summary>
    ''' Tells whether FAAMTLIST holds an operational amortization row (fISOPAMT = 1) for the
    ''' inventory number with a nonzero value in the method's column. The method codes map as "1" to
    ''' fFINDEPSUM, "2" to fTAXDEPSUM and "3" to fDEFINCDEPSUM.
    ''' </summary>
    Private Function ExistNonZeroAMTRow(ByVal InvNumID As Integer, ByVal calcType As String) As Boolean
        Dim fld As String = ""
        Select Case calcType
            Case "1"
                fld = "fFINDEPSUM"
            Case "2"
                fld = "fTAXDEPSUM"
            Case "3"
                fld = "fDEFINCDEPSUM"
        End Select
        Using cmdFAAMT As New SqlCommand()
            With cmdFAAMT
                .Connection = myBOS.Connection
                ' Column names cannot be passed as SQL parameters, so the name chosen above is
                ' concatenated into the text. IF EXISTS makes the scalar 1 or 0.
                .CommandText = " IF EXISTS(SELECT * FROM FAAMTLIST " & _
                               " WHERE fINVNUMID = @InvNumID   " & _
                               " AND NOT " & fld & " = 0   " & _
                               " AND fISOPAMT = 1) " & _
                               " SELECT 1 ELSE SELECT 0 "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                ExistNonZeroAMTRow = CShort(.ExecuteScalar()) > 0
            End With
        End Using
    End Function

    ''' <summary>
    ''' Reads the asset's current state from FAREST, joined with FAINVNUM for its code and caption,
    ''' and copies each column into a new FAInvNumState. When no FAREST row exists, it throws
    ''' ASException explaining whether the inventory number is a draft, deleted or missing, so it
    ''' never returns Nothing.
    ''' </summary>
    Public Function GetFAInvNumLastState(ByVal InvNumID As Integer) As FAInvNumState
        Dim mFAInvNumState As FAInvNumState = Nothing
        Using cmdFAREST As New SqlCommand()
            With cmdFAREST
                .Connection = myBOS.Connection
                ' Uses the report timeout rather than the command default.
                .CommandTimeout = myBOS.ReportQueryTimeout
                'получение последних состояний из carvest
                .CommandText = " SELECT   fMOVELASTDATE " & _
                               ", fSTATE, fDEPART, fEMPLIDRESP " & _
                               ", fBALACC, fDEPACC, fEXPACC " & _
                               ", fDEFINCBALACC, fDEFINCDEPACC, fDEFINCEXPACC " & _
                               ", fFINCALCLASTDATE " & _
                               ", fFINISDEPRECIATE, fFINLIQREM, fFINUSEFULLIFE, fFINBALREM, fFINDEPREM " & _
                               ", fTAXCALCLASTDATE " & _
                               ", fTAXISDEPRECIATE, fTAXLIQREM, fTAXUSEFULLIFE, fTAXBALREM, fTAXDEPREM " & _
                               ", fDEFINCCALCLASTDATE " & _
                               ", fDEFINCISDEPRECIATE, fDEFINCUSEFULLIFE, fDEFINCBALREM, fDEFINCDEPREM " & _
                               ", fAMTLASTDATE " & _
                               ", fFINFULLDEPREM " & _
                               ", fTAXFULLDEPREM " & _
                               ", fDEFINCFULLDEPREM " & _
                               ", FAINVNUM.fINVNUMCODE, FAINVNUM.fCAPTION AS fINVNUMCAPTION " & _
                               " FROM FAREST  " & _
                               "  INNER JOIN FAINVNUM      " & _
                               "      ON (FAINVNUM.fINVNUMID = FAREST.fINVNUMID) " & _
                               " WHERE FAREST.fINVNUMID = @InvNumID "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Using DR As SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            ' Created only when a row exists, so Nothing below means no FAREST
                            ' row.
                            mFAInvNumState = New FAInvNumState
                            mFAInvNumState.InvNumID = InvNumID
                            mFAInvNumState.InvNumCode = .GetString(.GetOrdinal("fINVNUMCODE"))
                            mFAInvNumState.InvNumCaption = .GetString(.GetOrdinal("fINVNUMCAPTION"))
                            mFAInvNumState.MoveLastDate = .GetDateTime(.GetOrdinal("fMOVELASTDATE"))
                            mFAInvNumState.State = .GetString(.GetOrdinal("fSTATE"))
                            mFAInvNumState.Department = .GetString(.GetOrdinal("fDEPART"))
                            mFAInvNumState.EmplIDResp = .GetInt32(.GetOrdinal("fEMPLIDRESP"))
                            mFAInvNumState.BalSyntAccount = .GetString(.GetOrdinal("fBALACC"))
                            mFAInvNumState.DepSyntAccount = .GetString(.GetOrdinal("fDEPACC"))
                            mFAInvNumState.ExpSyntAccount = .GetString(.GetOrdinal("fEXPACC"))
                            mFAInvNumState.DefIncBalSyntAccount = .GetString(.GetOrdinal("fDEFINCBALACC"))
                            mFAInvNumState.DefIncDepSyntAccount = .GetString(.GetOrdinal("fDEFINCDEPACC"))
                            mFAInvNumState.DefIncExpSyntAccount = .GetString(.GetOrdinal("fDEFINCEXPACC"))

                            mFAInvNumState.DefIncCalcLastDate = .GetDateTime(.GetOrdinal("fDEFINCCALCLASTDATE"))
                            mFAInvNumState.DefIncIsDepreciate = .GetBoolean(.GetOrdinal("fDEFINCISDEPRECIATE"))
                            mFAInvNumState.DefIncBalRem = .GetDecimal(.GetOrdinal("fDEFINCBALREM"))
                            mFAInvNumState.DefIncUslLifeRem = .GetInt16(.GetOrdinal("fDEFINCUSEFULLIFE"))
                            mFAInvNumState.DefIncDepRem = .GetDecimal(.GetOrdinal("fDEFINCDEPREM"))

                            mFAInvNumState.FinCalcLastDate = .GetDateTime(.GetOrdinal("fFINCALCLASTDATE"))
                            mFAInvNumState.FinIsDepreciate = .GetBoolean(.GetOrdinal("fFINISDEPRECIATE"))
                            mFAInvNumState.FinBalRem = .GetDecimal(.GetOrdinal("fFINBALREM"))
                            mFAInvNumState.FinUslLifeRem = .GetInt16(.GetOrdinal("fFINUSEFULLIFE"))
                            mFAInvNumState.FinDepRem = .GetDecimal(.GetOrdinal("fFINDEPREM"))
                            mFAInvNumState.FinLiqRem = .GetDecimal(.GetOrdinal("fFINLIQREM"))

                            mFAInvNumState.TaxCalcLastDate = .GetDateTime(.GetOrdinal("fTAXCALCLASTDATE"))
                            mFAInvNumState.TaxIsDepreciate = .GetBoolean(.GetOrdinal("fTAXISDEPRECIATE"))
                            mFAInvNumState.TaxBalRem = .GetDecimal(.GetOrdinal("fTAXBALREM"))
                            mFAInvNumState.TaxUslLifeRem = .GetInt16(.GetOrdinal("fTAXUSEFULLIFE"))
                            mFAInvNumState.TaxDepRem = .GetDecimal(.GetOrdinal("fTAXDEPREM"))
                            mFAInvNumState.TaxLiqRem = .GetDecimal(.GetOrdinal("fTAXLIQREM"))

                            mFAInvNumState.AMTLastDate = .GetDateTime(.GetOrdinal("fAMTLASTDATE"))
                            mFAInvNumState.FinFullDepRem = .GetDecimal(.GetOrdinal("fFINFULLDEPREM"))
                            mFAInvNumState.TaxFullDepRem = .GetDecimal(.GetOrdinal("fTAXFULLDEPREM"))
                            mFAInvNumState.DefIncFullDepRem = .GetDecimal(.GetOrdinal("fDEFINCFULLDEPREM"))
                        End If
                    End With
                End Using

                If mFAInvNumState Is Nothing Then
                    Try
                        Dim Inv As InvNum = Nothing
                        ' Besides the code used in the message, this fills Inv, whose flags choose
                        ' which message is thrown.
                        Dim InvNumCode As String = GetInvNumCodeFromInvNumID(myBOS, InvNumID, Inv)
                        If Inv.IsDraft Then
                            Throw New ASException(InvNumCode & " - " & QuataVik.Core.Resources.BaseDocIsDraft)
                        ElseIf Inv.IsDeleted Then
                            Throw New ASException(InvNumCode & " - " & QuataVik.Core.Resources.DocIsDeleted)
                        Else
                            Throw New ASException(String.Format(Resources.Resources.FAInvNumNotExist, InvNumCode))
                        End If
                    Catch ex As Exception
                        ' Every exception from this block, including the three ASExceptions thrown
                        ' above, is re-raised as a new ASException carrying only the message text.
                        ' Callers therefore always see ASException.
                        Throw New ASException(ex.Message)
                    End Try

                End If
                ' Always a filled state here, because the missing case threw above.
                Return mFAInvNumState
            End With
        End Using
    End Function

    ''' <summary>
    ''' Refuses to delete DeletedDoc when another amortization document for the asset comes after
    ''' it. Because GetFALastAMTDocument throws when the asset has no amortization document, this
    ''' also throws in that case.
    ''' </summary>
    Public Sub ValidateDeleteDocByInvNumID(ByVal InvNumID As Integer, ByVal InvNumCode As String, ByVal DeletedDoc As Document)
        Dim DocISN As Guid
        Dim DocDate As Date
        Dim DocOrderNum As Integer

        '***
        '*** получение ИСН последнего по дате амортизационного документа по основному средству
        '***
        GetFALastAMTDocument(InvNumID, InvNumCode, DocISN, DocDate, DocOrderNum)
        ' If the document being deleted is itself the latest one, nothing blocks the deletion.
        If DocISN <> DeletedDoc.ISN Then
            ' Later means a later date, or the same date with a higher order number. If both share
            ' a date and the latest has order 5 while the deleted one has 3, the exception reports
            ' the latest document's date.
            If DocDate > DeletedDoc.DocDate OrElse _
                (DocDate = DeletedDoc.DocDate AndAlso DocOrderNum > DeletedDoc.DocOrderNum) Then
                Throw New ASException(String.Format(Resources.Resources.FAOpDateOpLastDate, InvNumCode.Trim, DocDate.FormatDDMMYY))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the ISN, date and order number of the newest FAOPERATIONS document that has an
    ''' FAAMTLIST row for the asset, ordered by date then order number, both descending. The outputs
    ''' are optional ByRef so callers can ignore them. It throws ASException when no such document
    ''' exists.
    ''' </summary>
    Public Sub GetFALastAMTDocument(ByVal InvNumID As Integer, ByVal InvNumCode As String, Optional ByRef DocISN As Guid = Nothing, _
                               Optional ByRef DocDate As Date = Nothing, Optional ByRef DocOrderNum As Integer = Nothing)
        ' Guid.Empty marks "not found" and is tested after the query.
        DocISN = Guid.Empty
        Using CMD As New SqlClient.SqlCommand
            With CMD
                .Connection = myBOS.Connection
                .CommandText = " SELECT TOP(1)   OPER.fISN, OPER.fDATE, OPER.fORDERNUM " & _
                               " FROM FAAMTLIST AS AMT   " & _
                               " INNER JOIN FAOPERATIONS AS OPER           " & _
                               " ON (OPER.fOPID = AMT.fOPID) " & _
                               " WHERE AMT.fINVNUMID = @InvNumID " & _
                               " ORDER BY OPER.fDATE DESC, OPER.fORDERNUM DESC "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Using DR As SqlDataReader = .ExecuteReader()
                    If DR.Read() Then
                        DocISN = DR.GetGuid(DR.GetOrdinal("fISN"))
                        DocDate = DR.GetDateTime(DR.GetOrdinal("fDATE"))
                        DocOrderNum = DR.GetInt32(DR.GetOrdinal("fORDERNUM"))
                    End If
                End Using
            End With
        End Using

        If DocISN = Guid.Empty Then
            ' Without a code to show, the message falls back to the numeric inventory ID.
            If String.IsNullOrWhiteSpace(InvNumCode) Then
                Throw New ASException(String.Format(Resources.Resources.FAInvNumIDNotExist, InvNumID.ToString))
            Else
                Throw New ASException(String.Format(Resources.Resources.FAInvNumNotExist, InvNumCode.Trim))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills a new FAMoveRow with the six account fields of the asset's latest movement document,
    ''' plus that document's incoming department, responsible employee and date. It throws
    ''' ASException when the asset has no movement.
    ''' </summary>
    Public Sub GetFALastMoveDocument(ByVal InvNumID As Integer, ByRef FAMoveRow As FAMOV_Movement.FAMoveSpecificationRow, ByRef DepartmentIn As String, _
                                     ByRef EmplIDRespIn As Integer, ByRef DocDate As Date)
        ' Guid.Empty marks "not found"; the ByRef outputs are assigned only when a row is read.
        Dim DocISN As Guid = Guid.Empty
        Using CMD As New SqlClient.SqlCommand
            With CMD
                .Connection = myBOS.Connection
                .CommandText = " SELECT TOP(1)   OPER.fISN, OPER.fDATE, OPER.fDEPARTIN, OPER.fEMPLIDRESPIN " & _
                               ", MOV.fBALACC, MOV.fDEPACC, MOV.fEXPACC " & _
                               ", MOV.fDEFINCBALACC, MOV.fDEFINCDEPACC, MOV.fDEFINCEXPACC " & _
                               " FROM FAMOVELIST AS MOV   " & _
                               " INNER JOIN FAOPERATIONS AS OPER           " & _
                               " ON (OPER.fOPID = MOV.fOPID) " & _
                               " WHERE MOV.fINVNUMID = @InvNumID " & _
                               " ORDER BY OPER.fDATE DESC, OPER.fORDERNUM DESC "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Using DR As SqlDataReader = .ExecuteReader()
                    If DR.Read Then
                        ' The caller's FAMoveRow reference is replaced by a new row; any instance
                        ' passed in is left unchanged.
                        FAMoveRow = New FAMOV_Movement.FAMoveSpecificationRow
                        With FAMoveRow
                            .InvNumID = InvNumID
                            .BalSyntAccount = DR.GetString(DR.GetOrdinal("fBALACC"))
                            .DepSyntAccount = DR.GetString(DR.GetOrdinal("fDEPACC"))
                            .ExpSyntAccount = DR.GetString(DR.GetOrdinal("fEXPACC"))
                            .DefIncBalSyntAccount = DR.GetString(DR.GetOrdinal("fDEFINCBALACC"))
                            .DefIncDepSyntAccount = DR.GetString(DR.GetOrdinal("fDEFINCDEPACC"))
                            .DefIncExpSyntAccount = DR.GetString(DR.GetOrdinal("fDEFINCEXPACC"))
                        End With
                        DepartmentIn = DR.GetString(DR.GetOrdinal("fDEPARTIN"))
                        EmplIDRespIn = DR.GetInt32(DR.GetOrdinal("fEMPLIDRESPIN"))
                        DocISN = DR.GetGuid(DR.GetOrdinal("fISN"))
                        DocDate = DR.GetDateTime(DR.GetOrdinal("fDATE"))
                    End If
                End Using
            End With
        End Using

        If DocISN = Guid.Empty Then
            Throw New ASException(String.Format(Resources.Resources.FAInvNumIDNotExist, InvNumID.ToString))
        End If
    End Sub

    ''' <summary>
    ''' The three wrappers differ only in the method code passed on: "1" here, "2" for tax and "3"
    ''' for deferred income. ExistNonZeroAMTRow maps these same codes to its columns. The outputs
    ''' are forwarded unchanged.
    ''' </summary>
    Public Sub GetFAFinLastCalcDocument(ByVal InvNumID As Integer, ByRef FinIsDepreciate As Boolean, _
                                              ByRef DocISN As Guid, Optional ByRef DocDate As Date = Nothing, Optional ByVal IsIncludeAMT As Boolean = False)
        GetFALastCalcDocumentByCalculationMethod(InvNumID, "1", IsIncludeAMT, _
                                       FinIsDepreciate, DocISN, DocDate)
    End Sub
    ''' <summary>
    ''' Tax variant, method code "2".
    ''' </summary>
    Public Sub GetFATaxLastCalcDocument(ByVal InvNumID As Integer, ByRef TaxIsDepreciate As Boolean, _
                                        ByRef DocISN As Guid, Optional ByRef DocDate As Date = Nothing, Optional ByVal IsIncludeAMT As Boolean = False)
        GetFALastCalcDocumentByCalculationMethod(InvNumID, "2", IsIncludeAMT, _
                                                 TaxIsDepreciate, DocISN, DocDate)
    End Sub
    ''' <summary>
    ''' Method code "3", the one ExistNonZeroAMTRow maps to fDEFINCDEPSUM.
    ''' </summary>
    Public Sub GetFADefIncLastCalcDocument(ByVal InvNumID As Integer, ByRef DefIncIsDepreciate As Boolean, _
                                            ByRef DocISN As Guid, Optional ByRef DocDate As Date = Nothing, Optional ByVal IsIncludeAMT As Boolean = False)
        GetFALastCalcDocumentByCalculationMethod(InvNumID, "3", IsIncludeAMT, _
                                                 DefIncIsDepreciate, DocISN, DocDate)
    End Sub

End Class
