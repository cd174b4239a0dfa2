' Guards run before payroll and vacation calculations. Each check queries WENTRIES for one
' employee over the shared myBOS.Connection, then filters a list, returns a flag, or throws
' ASException with a localized message that names the employee code. The string-code overloads
' resolve the code to an ID and delegate to the ID versions, using WGCalcDate as the date where
' the ID version takes one. CheckCalcSalarySingle reconciles accrued sums against the 951 row and
' may rerun a calculation through WGEngine; the two list methods filter employees for the month
' held in WGCalcDate. None of the methods opens the connection, so it has to be open before any of
' them is called.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst
Imports QuataVik.Core

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase

    ''' <summary>
    ''' Функция проверяет наличие проводок в системном дне для Группы сотрудников
    ''' </summary>
    ''' <param name="EntryDate">Дата, по которой проверяются Проводки</param>
    ''' <param name="EmplIDs">Список Сотрудников</param>
    ''' <param name="bRaiseErrorForOneEmployee">Если True, Следует выдавать соответствующее сообщение об ошибке в случае, если у одного из списка сотрудников на дату есть проводки</param>
    ''' <returns>Список Сотрудников, для которых нет проводок на дату</returns>
    Public Function CheckEntriesMultiple(ByVal EntryDate As Date, ByVal EmplIDs As List(Of Integer), ByVal bRaiseErrorForOneEmployee As Boolean) As List(Of Integer)

        ' myEmplList collects the employees whose result was "NOEntry". bEntryWG is set if at
        ' least one employee came back as "Entry".
        Dim myEmplList As New List(Of Integer)
        Dim bEntryWG As Boolean = False
        Dim cmdCheckEntries As SqlCommand
        ' The command is built once with @Date fixed, and only @EmplID is rewritten per employee.
        ' The Using block disposes the command after the last employee.
        Using cmdCheckEntriesMultiple As SqlCommand = GetCheckEntriesMultipleSQLCommand(EntryDate)
            cmdCheckEntries = cmdCheckEntriesMultiple
            For Each EmplID As Integer In EmplIDs
                cmdCheckEntries.Parameters("@EmplID").Value = EmplID
                ' Each reader is closed by its Using block before the next ExecuteReader. Without
                ' that, the next execution on the same connection fails while a reader is still
                ' open.
                Using rdrCheckEntries As SqlDataReader = cmdCheckEntries.ExecuteReader
                    ' The batch selects exactly one RESULT row on every branch. If no row came
                    ' back, the employee would be neither kept nor flagged.
                    If rdrCheckEntries.Read Then
                        ' "NOEntry" means one of two things: there is no WENTRIES row for this
                        ' employee and date outside fee codes 971 and 951, or there is such a row
                        ' but its fBASE has no match in ENTRIES. Only a match in ENTRIES gives
                        ' "Entry".
                        If rdrCheckEntries.GetString(rdrCheckEntries.GetOrdinal("RESULT")) = "NOEntry" Then
                            myEmplList.Add(EmplID)
                        Else
                            bEntryWG = True
                        End If
                    End If
                End Using
            Next
        End Using

        ' Если не выбран ни один сотрудник или если установлен флаг bRaiseErrorForOneEmployee, и есть хотя бы один сотрудник, у которого уже есть проводки - выдать ASException
        If myEmplList.Count = 0 OrElse (bRaiseErrorForOneEmployee AndAlso bEntryWG) Then
            ' Example with three IDs where two return "NOEntry" and one returns "Entry": the two
            ' IDs are returned when the flag is False, and the call throws when it is True. If all
            ' three return "Entry", or the input list is empty, the result is empty and the call
            ' throws whatever the flag.
            Throw New ASException(Resources.Resources.SelectedRowsHasWgEntries)
        End If

        Return myEmplList

    End Function

    ''' <summary>
    ''' This overload uses WGCalcDate and defaults the flag to False. It therefore throws only when
    ''' no employee passes.
    ''' </summary>
    Public Function CheckEntriesMultiple(ByVal EmplIDs As List(Of Integer), Optional ByVal bRaiseErrorForOneEmployee As Boolean = False) As List(Of Integer)
        Return CheckEntriesMultiple(WGCalcDate, EmplIDs, bRaiseErrorForOneEmployee)
    End Function

    Private Function GetCheckEntriesMultipleSQLCommand(ByVal EntryDate As Date) As SqlCommand

        Dim cmdCheckEntriesMultiple As New SqlCommand
        cmdCheckEntriesMultiple.Connection = myBOS.Connection
        ' The inner subquery picks one fBASE with TOP(1) and no ORDER BY, so only that single
        ' fBASE is looked up in ENTRIES. Fee codes 971 and 951 are excluded in both places, so
        ' rows with only those codes always give "NOEntry".
        cmdCheckEntriesMultiple.CommandText = " IF EXISTS(SELECT TOP(1) fBASE " & vbCrLf & _
                                              "            FROM WENTRIES " & vbCrLf & _
                                              "            WHERE fEMPLID = @EmplID AND fDATE = @Date AND fFEEHOLD NOT IN(@FH971, @FH951)) " & vbCrLf & _
                                              "    BEGIN       " & vbCrLf & _
                                              "        IF NOT EXISTS(SELECT TOP(1) fBASE " & vbCrLf & _
                                              "                      FROM ENTRIES " & vbCrLf & _
                                              "                      WHERE fBASE = (SELECT TOP(1) fBASE " & vbCrLf & _
                                              "                                  FROM WENTRIES " & vbCrLf & _
                                              "                                  WHERE fEMPLID = @EmplID AND fDATE = @Date AND fFEEHOLD NOT IN(@FH971, @FH951) " & vbCrLf & _
                                              "                                 )" & vbCrLf & _
                                              "                 ) " & vbCrLf & _
                                              "            BEGIN " & vbCrLf & _
                                              "                SELECT 'NOEntry' AS RESULT " & vbCrLf & _
                                              "            END " & vbCrLf & _
                                              "        ELSE " & vbCrLf & _
                                              "            BEGIN " & vbCrLf & _
                                              "                SELECT 'Entry' AS RESULT " & vbCrLf & _
                                              "            END " & vbCrLf & _
                                              "    END       " & vbCrLf & _
                                              " ELSE " & vbCrLf & _
                                              "    BEGIN " & vbCrLf & _
                                              "        SELECT 'NOEntry' AS RESULT " & vbCrLf & _
                                              "    END "

        ' SmallDateTime keeps minutes only and covers years 1900 to 2079. fDATE must equal this
        ' value exactly.
        cmdCheckEntriesMultiple.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EntryDate
        cmdCheckEntriesMultiple.Parameters.Add("@EmplID", SqlDbType.Int)
        ' The fee codes are three-character NChar values, matching how fFEEHOLD is compared in the
        ' SQL.
        cmdCheckEntriesMultiple.Parameters.Add("@FH971", SqlDbType.NChar, 3).Value = "971"
        cmdCheckEntriesMultiple.Parameters.Add("@FH951", SqlDbType.NChar, 3).Value = "951"

        Return cmdCheckEntriesMultiple

    End Function

    ''' <summary>
    ''' Проверяет наличие проводки 942 в системном месяце.
    ''' </summary>
    ''' <param name="EmplID">Код сотрудника</param>
    ''' <param name="CalcType">Вид расчета: 1 - Отпуск, 2 - Компенсация отпуска, 3 - Расчет выплаты</param>
    Public Function CheckVacation942Code(ByVal EmplID As Integer, ByVal CalcType As CheckVacationTypes) As Boolean

        ' Resolves the employee only to get EmployeeCode for the error messages. The SQL itself
        ' filters by the numeric ID.
        Dim CurrentEmployee As EmployeesCacheRow = myBOS.Cache.Employees.GetEmployeeByID(EmplID, True)

        If CurrentEmployee Is Nothing Then
            Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, EmplID))
        End If

        Dim sEmplCode As String = CurrentEmployee.EmployeeCode

        ' Looks for any fee-code-942 row dated exactly WGCalcDate. There is no month arithmetic
        ' here, unlike the 943 and 948 checks.
        Using cmdInvoicing As New SqlCommand
            cmdInvoicing.Connection = myBOS.Connection
            cmdInvoicing.CommandText = " SELECT TOP(1) fEMPLID " & vbCrLf & _
                                       " FROM WENTRIES " & vbCrLf & _
                                       " WHERE fEMPLID = @EmplID AND fDATE = @Date AND fFEEHOLD = @FeeHold "

            With cmdInvoicing
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = WGCalcDate
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = "942"

                Using rdrInvoicing As SqlDataReader = .ExecuteReader
                    If rdrInvoicing.Read Then
                        ' When a row exists, Vacation, VacCompensation and BenefitCalc each throw
                        ' with their own message. Any other CalcType value, InitData for example,
                        ' returns True instead.
                        Select Case CalcType
                            Case CheckVacationTypes.Vacation
                                Throw New ASException(String.Format(Resources.Resources.Vacation942ExistCurrMonth, sEmplCode))
                            Case CheckVacationTypes.VacCompensation
                                Throw New ASException(String.Format(Resources.Resources.VacComp942ExistCurrMonth, sEmplCode))
                            Case CheckVacationTypes.BenefitCalc
                                Throw New ASException(String.Format(Resources.Resources.BenCalc942ExistCurrMonth, sEmplCode))
                            Case Else
                                Return True
                        End Select
                    End If
                    ' Reached only when the reader found no row, so False means there is no 942
                    ' entry on WGCalcDate.
                    Return False
                End Using
            End With
        End Using

    End Function

    ''' <summary>
    ''' Проверяет наличие проводки 942 в системном месяце.
    ''' </summary>
    ''' <param name="EmplCode">Код сотрудника</param>
    ''' <param name="CalcType">Вид расчета: 1 - Отпуск, 2 - Компенсация отпуска, 3 - Расчет выплаты</param>
    Public Function CheckVacation942Code(ByVal EmplCode As String, ByVal CalcType As CheckVacationTypes) As Boolean

        ' Resolves the code to an ID and reuses the ID version, so both overloads raise the same
        ' exceptions.
        Return CheckVacation942Code(GetEmployeeIDFromEmployeeCode(myBOS, EmplCode, Nothing), CalcType)

    End Function

    ''' <summary>
    ''' Проверяет наличие проводки 943 за месяц, идущий за системным 
    ''' </summary>
    ''' <param name="EmplID">Код сотрудника</param>
    ''' <param name="CalcDate">Дата расчета, для которой проверяется наличие Отпускных</param>
    ''' <param name="CalcType">Вид расчета: 1 - Отпуск, 2 - Компенсация отпуска, 3 - Расчет выплаты, 4 - Начальные данные</param>
    ''' <param name="CheckMonthsForward">Количество месяцев, на которые выполняется проверка предварительного расчета отпускных</param>
    Public Function CheckVacation943Code(ByVal EmplID As Integer, ByVal CalcDate As Date, ByVal CalcType As CheckVacationTypes _
                                            , Optional ByVal CheckMonthsForward As CheckMonthsForward = CheckMonthsForward.One) As Boolean

        Dim CurrentEmployee As EmployeesCacheRow = myBOS.Cache.Employees.GetEmployeeByID(EmplID, True)

        If CurrentEmployee Is Nothing Then
            Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, EmplID))
        End If

        Dim sEmplCode As String = CurrentEmployee.EmployeeCode

        ' myPrevMonthDate is reused for each month offset. @Date is set last, from the one-month
        ' offset.
        Dim myPrevMonthDate As Date

        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            ' The WHERE clause is built in pieces. The "((" opened here is closed at the append
            ' below, after any optional OR branches. Each branch pairs an exact fDATE with the
            ' month number of fVACDATE. MONTH ignores the year, so an fVACDATE in the same month
            ' of any year matches.
            cmd.CommandText = " SELECT fBASE, fFEEHOLD,fVACDATE  " & vbCrLf & _
                              " FROM WENTRIES " & vbCrLf & _
                              " WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold " & vbCrLf & _
                              "   AND ((fDATE = @Date AND MONTH(fVACDATE) = @Month) "

            'проверяем наличие проводок с документом предварительного расчета отпускных на 2 или 3 месяца
            If CheckMonthsForward = CheckMonthsForward.Two OrElse CheckMonthsForward = CheckMonthsForward.Three Then

                ' Two adds the offset of two months. Example: with CalcDate in January, One checks
                ' fDATE equal to CalcDate plus one month with fVACDATE in month 2, and Two also
                ' checks plus two months with month 3.
                cmd.CommandText += "  OR (fDATE = @Date2 AND MONTH(fVACDATE) = @Month2) "

                ' DateAdd clamps to the end of the target month. Example: 31 January plus one
                ' month gives 28 or 29 February, so @Date only matches if fDATE holds that clamped
                ' day.
                myPrevMonthDate = DateAdd(DateInterval.Month, 2, CalcDate)

                cmd.Parameters.Add("@Date2", SqlDbType.SmallDateTime).Value = myPrevMonthDate
                cmd.Parameters.Add("@Month2", SqlDbType.Int).Value = Month(myPrevMonthDate)

                ' Three is reached only inside the Two-or-Three branch, so it checks offsets one,
                ' two and three. With CalcDate in January, Three adds month 4 at plus three
                ' months.
                If CheckMonthsForward = CheckMonthsForward.Three Then

                    cmd.CommandText += "  OR (fDATE = @Date3 AND MONTH(fVACDATE) = @Month3) "

                    myPrevMonthDate = DateAdd(DateInterval.Month, 3, CalcDate)

                    cmd.Parameters.Add("@Date3", SqlDbType.SmallDateTime).Value = myPrevMonthDate
                    cmd.Parameters.Add("@Month3", SqlDbType.Int).Value = Month(myPrevMonthDate)

                End If

            End If

            ' Closes the outer parenthesis. This append must come after the optional OR branches,
            ' or the SQL would be malformed.
            cmd.CommandText += "      ) " & vbCrLf
            ' Parameters are added here after the optional ones. SqlClient binds by name, so the
            ' order of Add calls does not matter.
            myPrevMonthDate = DateAdd(DateInterval.Month, 1, CalcDate)
            cmd.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = myPrevMonthDate
            cmd.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            cmd.Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = "943"
            cmd.Parameters.Add("@Month", SqlDbType.Int).Value = Month(myPrevMonthDate)

            Using rdr As SqlDataReader = cmd.ExecuteReader
                If rdr.Read Then
                    ' Unlike the 942 and 947 checks, InitData also throws here. Only values
                    ' outside the four listed cases return True when a row is found.
                    Select Case CalcType
                        Case CheckVacationTypes.Vacation
                            Throw New ASException(String.Format(Resources.Resources.Vacation943ExistCurrMonth, sEmplCode))
                        Case CheckVacationTypes.VacCompensation
                            Throw New ASException(String.Format(Resources.Resources.VacComp943ExistCurrMonth, sEmplCode))
                        Case CheckVacationTypes.BenefitCalc
                            Throw New ASException(String.Format(Resources.Resources.BenCalc943ExistCurrMonth, sEmplCode))
                        Case CheckVacationTypes.InitData
                            Throw New ASException(String.Format(Resources.Resources.InitData943ExistCurrMonth, sEmplCode))
                        Case Else
                            Return True
                    End Select
                End If
                Return False
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Проверяет наличие проводки 943 в системном месяце
    ''' </summary>
    ''' <param name="EmplCode">Код сотрудника</param>
    ''' <param name="CalcType">Вид расчета: 1 - Отпуск, 2 - Компенсация отпуска, 3 - Расчет выплаты</param>
    Public Function CheckVacation943Code(ByVal EmplCode As String, ByVal CalcType As CheckVacationTypes) As Boolean

        ' Uses WGCalcDate and the default of one month forward.
        Return CheckVacation943Code(GetEmployeeIDFromEmployeeCode(myBOS, EmplCode, Nothing), WGCalcDate, CalcType)

    End Function

    ''' <summary>
    ''' Проверяет наличие проводки 947 в системном месяце.
    ''' </summary>
    ''' <param name="EmplID">Код сотрудника</param>
    ''' <param name="CalcType">Вид расчета: 1 - Отпуск, 2 - Компенсация отпуска, 3 - Расчет выплаты</param>
    Public Function CheckVacation947Code(ByVal EmplID As Integer, ByVal CalcType As CheckVacationTypes) As Boolean

        ' The 947 check mirrors the 942 check. It needs an exact fDATE equal to WGCalcDate with
        ' fee code 947, and throws for Vacation, VacCompensation and BenefitCalc.
        Dim CurrentEmployee As EmployeesCacheRow = myBOS.Cache.Employees.GetEmployeeByID(EmplID, True)

        If CurrentEmployee Is Nothing Then
            Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, EmplID))
        End If

        Dim sEmplCode As String = CurrentEmployee.EmployeeCode

        Using cmdInvoicing As New SqlCommand
            cmdInvoicing.Connection = myBOS.Connection
            cmdInvoicing.CommandText = " SELECT TOP(1) fEMPLID " & vbCrLf & _
                                       " FROM WENTRIES " & vbCrLf & _
                                       " WHERE fEMPLID = @EmplID AND fDATE = @Date AND fFEEHOLD = @FeeHold "

            With cmdInvoicing
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = WGCalcDate
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = "947"

                Using rdrInvoicing As SqlDataReader = .ExecuteReader
                    If rdrInvoicing.Read Then
                        Select Case CalcType
                            Case CheckVacationTypes.Vacation
                                Throw New ASException(String.Format(Resources.Resources.Vacation947ExistCurrMonth, sEmplCode))
                            Case CheckVacationTypes.VacCompensation
                                Throw New ASException(String.Format(Resources.Resources.VacComp947ExistCurrMonth, sEmplCode))
                            Case CheckVacationTypes.BenefitCalc
                                Throw New ASException(String.Format(Resources.Resources.BenCalc947ExistCurrMonth, sEmplCode))
                            Case Else
                                ' A row exists, but CalcType is not one of the three that throw.
                                Return True
                        End Select
                    End If
                    Return False
                End Using
            End With
        End Using

    End Function

    ''' <summary>
    ''' Проверяет наличие проводки 947 в системном месяце.
    ''' </summary>
    ''' <param name="EmplCode">Код сотрудника</param>
    ''' <param name="CalcType">Вид расчета: 1 - Отпуск, 2 - Компенсация отпуска, 3 - Расчет выплаты</param>
    Public Function CheckVacation947Code(ByVal EmplCode As String, ByVal CalcType As CheckVacationTypes) As Boolean

        ' Delegates to the ID version, so the same exceptions apply.
        Return CheckVacation947Code(GetEmployeeIDFromEmployeeCode(myBOS, EmplCode, Nothing), CalcType)

    End Function

    ''' <summary>
    ''' Проверяет наличие проводки 948 в системном месяце.
    ''' </summary>
    ''' <param name="EmplID">Код сотрудника</param>
    ''' <param name="CalcDate">Дата расчета, для которой проверяется наличие Отпускных</param>
    ''' <param name="CalcType">Вид расчета: 1 - Отпуск, 2 - Компенсация отпуска, 3 - Расчет выплаты, 4 - Начальные данные</param>
    Public Function CheckVacation948Code(ByVal EmplID As Integer, ByVal CalcDate As Date, ByVal CalcType As CheckVacationTypes) As Boolean

        ' The 948 check works like the 943 check with one month forward. fDATE must equal CalcDate
        ' plus one month, and fVACDATE must fall in that month's number in any year.
        Dim CurrentEmployee As EmployeesCacheRow = myBOS.Cache.Employees.GetEmployeeByID(EmplID, True)

        If CurrentEmployee Is Nothing Then
            Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, EmplID))
        End If

        Dim sEmplCode As String = CurrentEmployee.EmployeeCode

        Dim myPrevMonthDate As Date

        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandText = " SELECT TOP(1) fEMPLID " & vbCrLf & _
                              " FROM WENTRIES " & vbCrLf & _
                              " WHERE fEMPLID = @EmplID AND fDATE = @Date AND fFEEHOLD = @FeeHold " & vbCrLf & _
                              " AND MONTH(fVACDATE) = @Month "
            ' Example: CalcDate in May gives @Date one month later and @Month 6.
            myPrevMonthDate = DateAdd(DateInterval.Month, 1, CalcDate)
            cmd.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = myPrevMonthDate
            cmd.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            cmd.Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = "948"
            cmd.Parameters.Add("@Month", SqlDbType.Int).Value = Month(myPrevMonthDate)

            Using rdr As SqlDataReader = cmd.ExecuteReader
                If rdr.Read Then
                    Select Case CalcType
                        Case CheckVacationTypes.Vacation
                            Throw New ASException(String.Format(Resources.Resources.Vacation948ExistCurrMonth, sEmplCode))
                        Case CheckVacationTypes.VacCompensation
                            Throw New ASException(String.Format(Resources.Resources.VacComp948ExistCurrMonth, sEmplCode))
                        Case CheckVacationTypes.BenefitCalc
                            Throw New ASException(String.Format(Resources.Resources.BenCalc948ExistCurrMonth, sEmplCode))
                        ' InitData throws here too, as in the 943 check.
                        Case CheckVacationTypes.InitData
                            Throw New ASException(String.Format(Resources.Resources.InitData948ExistCurrMonth, sEmplCode))
                        Case Else
                            Return True
                    End Select
                End If
                Return False
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Проверяет наличие проводки 948 в системном месяце.
    ''' </summary>
    ''' <param name="EmplCode">Код сотрудника</param>
    ''' <param name="CalcType">Вид расчета: 1 - Отпуск, 2 - Компенсация отпуска, 3 - Расчет выплаты</param>
    Public Function CheckVacation948Code(ByVal EmplCode As String, ByVal CalcType As CheckVacationTypes) As Boolean

        ' Uses WGCalcDate as the base date.
        Return CheckVacation948Code(GetEmployeeIDFromEmployeeCode(myBOS, EmplCode, Nothing), WGCalcDate, CalcType)

    End Function

    ''' <summary>
    ''' Проверяет, выполнен ли расчет зарплаты сотруднику за указанный месяц
    ''' </summary>
    ''' <param name="EmplID">Код сотрудника</param>
    ''' <param name="CalcDate">Дата расчета</param>
    ''' <param name="ThrowException">Если было задано значение true, то в случае ошибки выводит сообщение о проблеме</param>
    ''' <remarks>Существование расчета предполагает: наличие проводок с документами, включающими в себя "Оклад", "Дополнительную заработную плату", 
    ''' "Отпуск за текущий год (наработка)", "Больничные", "Командировочные", "Бонус" (кроме бонусов, точечно созданных бухгалтером);
    ''' сумма по этим документам должна совпадать с суммой по документу, включающему в себя вычеты с основной зарплаты и выплату</remarks>
    Public Function CheckCalcSalarySingle(ByVal EmplID As Integer, ByVal CalcDate As Date, Optional ByVal ThrowException As Boolean = True) As Boolean

        Dim fFHType_Ordinal As Integer
        Dim fFeeHold_Ordinal As Integer
        Dim fSumma_Ordinal As Integer
        Dim fFHCalcDue_Ordinal As Integer

        ' bFHCalcDue is set when any accrual-class row has fFHCALCDUE true. Such rows are kept out
        ' of AccrBaseSum and trigger the recalculation branch instead.
        Dim bFHCalcDue As Boolean = False

        Dim AccrBaseSum As Decimal = 0
        Dim DeductionWithoutVacComp As Decimal = 0
        ' Value951 is overwritten by each 951 row, so if several exist the last one read counts.
        Dim Value951 As Decimal = 0

        Dim sFHType As String = ""
        Dim sFeeHold As String = ""

        Dim dSumma As Decimal = 0
        Dim EmplRow As EmployeesCacheRow = myBOS.Cache.Employees.GetEmployeeByID(EmplID, True)

        If EmplRow Is Nothing Then
            Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, EmplID))
        End If

        Dim sEmplCode As String = EmplRow.EmployeeCode
        ' The date is reduced to the first of its month, so any day in the month selects the same
        ' fDATE. Only rows stamped on the first are read.
        CalcDate = DateSerial(Year(CalcDate), Month(CalcDate), 1)

        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandText = " SELECT fFHTYPE, fFEEHOLD, fSUMMR, fFHCALCDUE " & vbCrLf & _
                                 " FROM WENTRIES " & vbCrLf & _
                                 " WHERE fEMPLID = @EmplID AND fDATE = @Date "
            With cmd
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CalcDate
            End With

            Using rdr As SqlDataReader = cmd.ExecuteReader
                ' HasRows is checked before any Read. No rows at all means the salary is treated
                ' as not calculated: the call either throws or returns False.
                If rdr.HasRows = False Then
                    If ThrowException Then
                        Throw New ASException(String.Format("{0} {1} ", String.Format(Resources.Resources.EmployeeNoCalcSalary, sEmplCode), Resources.Resources.WgNoInform.ToLower))
                    Else
                        Return False
                    End If
                End If

                ' Column ordinals are looked up once, outside the loop, and reused for each row.
                fFHType_Ordinal = rdr.GetOrdinal("fFHTYPE")
                fFeeHold_Ordinal = rdr.GetOrdinal("fFEEHOLD")
                fSumma_Ordinal = rdr.GetOrdinal("fSUMMR")
                fFHCalcDue_Ordinal = rdr.GetOrdinal("fFHCALCDUE")

                While rdr.Read
                    sFHType = rdr.GetString(fFHType_Ordinal).Trim
                    sFeeHold = rdr.GetString(fFeeHold_Ordinal).Trim
                    dSumma = rdr.GetDecimal(fSumma_Ordinal)

                    ' Branches are tested in order and the first match wins. A row of type "1" or
                    ' one of the listed accrual codes counts as accrual even if a later branch
                    ' would also fit. A type "2" row is a deduction only if it missed the earlier
                    ' branches. A 951 row reaches its branch only if it is neither type "1" nor
                    ' type "2".
                    If sFHType = CStr(1) OrElse sFeeHold.Inlist("941", "942", "943", "944", "945") OrElse SysFeeIsBenefit(sFeeHold) Then
                        If rdr.GetBoolean(fFHCalcDue_Ordinal) Then
                            bFHCalcDue = True
                        Else
                            AccrBaseSum += dSumma
                        End If
                    ElseIf sFeeHold.Inlist("902", "903", "904", "905", "911", "906", "907", "971") Then
                        DeductionWithoutVacComp += dSumma
                    ElseIf sFHType = CStr(2) Then
                        DeductionWithoutVacComp += dSumma
                    ElseIf sFeeHold = "951" Then
                        Value951 = dSumma
                    End If
                End While
            End Using

            ' Если общая сумма по документам, включающим в себя "Оклад", "Дополнительную заработную плату", 
            ' "Отпуск за текущий год (наработка)", "Больничные", "Командировочные", "Бонус" 
            ' (за вычетом суммы всех вычетов с зарплаты, кроме "Отпусков за прошлый год" и без учета ув. отступления)
            ' не совпадает с суммой к выплате - расчет зарплаты не выполнен
            If AccrBaseSum - DeductionWithoutVacComp <> Value951 Then
                ' Example: accruals of 1000 and deductions of 130 pass only if the 951 row holds
                ' 870. A 951 value of 860 fails here.
                If ThrowException Then
                    Throw New ASException(String.Format(Resources.Resources.EmployeeNoCalcSalary, sEmplCode) & Resources.Resources.EmployeeNoCalcSalaryCont)
                Else
                    Return False
                End If
            ElseIf bFHCalcDue Then
                ' Если выполняется расчет зарплаты, то в отчете о выданной зарплате (WVZSum), 
                ' который формируется с помощью этой функции, фигурирует сумма по всем документам, 
                ' кроме тех, которые имеют опцию "Начислены к выплате" в заработной плате
                Dim WGEngine As New WGEngine(myBOS)
                ' Runs only when the sums reconcile and at least one row was flagged CalcDue. The
                ' engine recalculates this employee, and its 951 result is then compared with the
                ' stored one.
                WGEngine.CalcSalaryForOneEmployee(EmplID, False, False)

                ' Если после расчета есть хоть один документ с включенной опцией CalcDue, расчет считается невыполненным
                Dim lstSumma = From Row In WGEngine.WGEntriesRowsList
                               Where Row.FeeHold = "951"
                               Select Row.Summa

                ' A nonzero Count is treated as True. lstSumma(0) is the first 951 sum the engine
                ' produced.
                If lstSumma.Count Then
                    If Value951 <> lstSumma(0) Then
                        If ThrowException Then
                            Throw New ASException(String.Format(Resources.Resources.EmployeeNoCalcSalary, sEmplCode) & Resources.Resources.EmployeeNoCalcSalaryCont)
                        Else
                            Return False
                        End If
                    End If
                ElseIf Value951 <> 0 Then
                    If ThrowException Then
                        Throw New ASException(String.Format(Resources.Resources.EmployeeNoCalcSalary, sEmplCode) & Resources.Resources.EmployeeNoCalcSalaryCont)
                    Else
                        Return False
                    End If
                End If
            End If
        End Using

        ' Reached when the sums reconcile and, if a recalculation ran, its 951 result agrees with
        ' the stored value.
        Return True

    End Function

    ''' <summary>
    ''' Проверяет и возвращает сотрудников, для которых выполнен расчет зарплаты в выбранном системном месяце
    ''' </summary>
    ''' <param name="EmplList">Список сотрудников</param>
    ''' <param name="Errors">Список ошибок, в которых указаны коды сотрудников, для которых НЕ выполнен расчет зарплаты и не выданы.</param>
    ''' <returns>Список сотрудников в виде WG_SyntEntries.SyntEntriesSpecificationRow</returns>
    Public Function CheckCalcSalaryMultiple(ByVal EmplList As List(Of WG_SyntEntries.SyntEntriesSpecificationRow), ByVal Errors As List(Of String)) As List(Of WG_SyntEntries.SyntEntriesSpecificationRow)

        Dim NewEmplList As New List(Of WG_SyntEntries.SyntEntriesSpecificationRow)

        ' CheckCalcSalarySingle is called with ThrowException left True, so every failure arrives
        ' as an exception. Input order is kept in the result.
        For Each EmplRow As WG_SyntEntries.SyntEntriesSpecificationRow In EmplList
            Try
                CheckCalcSalarySingle(EmplRow.EmplID, WGCalcDate)
                NewEmplList.Add(EmplRow)
            Catch ex As Exception
                ' Any exception is caught, including the not-found check and database errors, and
                ' its message is appended to the caller's Errors list. Errors must not be Nothing.
                Errors.Add(ex.Message)
            End Try
        Next

        Return NewEmplList

    End Function

    ''' <summary>
    ''' Проверяет и возвращает сотрудников с вьюхи WG_ConstFeeHold, попадающих в системный месяц/год по принятию/увольнению 
    ''' </summary>
    ''' <param name="EmplList">Список сотрудников</param>
    ''' <returns>Список сотрудников в виде WG_ConstFeeHold.WGConstFeeHoldSpecificationRow</returns>
    Public Function CheckDateOnDateOff(ByVal EmplList As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)) As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        ' WGCalcDate is read once and compared against every employee.
        Dim WGCalcDateValue As Date = WGCalcDate
        Dim dOnDate As Date
        Dim dOffDate As Date
        Dim BlnUse As Boolean
        Dim EmplCacheRow As EmployeesCacheRow
        Dim NewEmplList As New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        For Each EmplRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In EmplList
            BlnUse = True
            EmplCacheRow = myBOS.Cache.Employees.GetEmployeeByID(EmplRow.EmplID, True)

            If EmplCacheRow Is Nothing Then
                ' A missing employee aborts the whole filter. This differs from
                ' CheckCalcSalaryMultiple, which records the error and moves on.
                Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, EmplRow.EmplID))
            End If

            If EmplCacheRow.DateOn.HasValue Then
                dOnDate = EmplCacheRow.DateOn.Value
                ' The start date is floored to the first of its month, so the employee is kept
                ' from that month on. Example: a start in mid-April gives the first of April, so a
                ' WGCalcDate in March excludes the employee and one in April keeps them.
                dOnDate = DateSerial(Year(dOnDate), Month(dOnDate), 1)
                If WGCalcDateValue < dOnDate Then
                    BlnUse = False
                End If
            End If

            If BlnUse Then
                If EmplCacheRow.DateOff.HasValue Then
                    dOffDate = EmplCacheRow.DateOff.Value
                    ' The end date is moved to the first of the following month; DateSerial rolls
                    ' month 13 over to January of the next year. Example: an end in June gives the
                    ' first of July, so June is kept and July or later is excluded.
                    dOffDate = DateSerial(Year(dOffDate), Month(dOffDate) + 1, 1)
                    If WGCalcDateValue >= dOffDate Then
                        BlnUse = False
                    End If
                End If
            End If

            ' Employees with neither date set always stay in the list.
            If BlnUse Then
                NewEmplList.Add(EmplRow)
            End If
        Next

        Return NewEmplList

    End Function
End Class
