' Employee eligibility checks and history lookups for the payroll scripts. They filter
' specification rows against the employee cache or SQL history, and fetch department, position and
' order data from the WEMPLDEPHI and WEMPLPOSITIONHI history tables as of a given date. Every
' query runs on the shared myBOS.Connection, so that connection must already be open. No method
' here writes data. Lookups return blanks, defaults or Nothing when no history row exists, while
' the cache-based filters throw ASException for unknown employee IDs.
Imports QuataVik.Accountant.BusinessObjects.FilesDcl
Imports QuataVik.Accountant.BusinessObjects.DocumentsDcl
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports QuataVik.Core
Imports QuataVik.Core.CommonServicesBase
Imports QuataVik.Core.CommonServicesBase.Consts
Imports System.Collections.ObjectModel

Partial Public Class CommonServices
    Inherits CommonServicesBase

#Region "Members"

#End Region ' "Members"

#Region "Script Helpers"

    ''' <summary>
    ''' Keeps only the absence rows whose employee is employed in the month of WGCalcDate, comparing
    ''' at month granularity. DateOn is pulled back to the first day of its month, and DateOff is
    ''' pushed forward to the first day of the following month. An employee hired on day 15 of month
    ''' M therefore counts for all of month M. One who leaves on day 15 of month M is still kept for
    ''' a calculation date anywhere in month M, and is dropped from the 1st of M+1.
    ''' </summary>
    Public Function CheckDateOnDateOff(ByVal EmplList As List(Of WG_Absences.WGAbsencesSpecificationRow)) As List(Of WG_Absences.WGAbsencesSpecificationRow)
        ' Read once before the loop, so every row is judged against the same calculation date.
        Dim mCalcDate As Date = WGCalcDate
        Dim mDate As Date
        Dim mDateOff As Date
        Dim mIsOk As Boolean
        Dim myEmplDB As Directories.EmployeesCacheRow

        Dim ResultList As New List(Of WG_Absences.WGAbsencesSpecificationRow)

        For Each myRow As WG_Absences.WGAbsencesSpecificationRow In EmplList

            ' Each row starts as eligible; either boundary check below can clear the flag.
            mIsOk = True

            ' Перенесено из WG_Calc
            myEmplDB = myBOS.Cache.Employees.GetEmployeeByID(myRow.EmplID, True)

            ' An ID missing from the cache stops the whole filter with an exception, not just that
            ' row, so a caller gets either a complete result or none.
            If myEmplDB Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, myRow.EmplID))
            End If

            ' A null DateOn sets no lower bound, so the row passes this check.
            If myEmplDB.DateOn.HasValue Then
                mDate = myEmplDB.DateOn.Value
                ' With a calculation date on the 1st and a DateOn on the 20th of the same month,
                ' the row is kept, because only year and month are compared.
                mDate = DateSerial(Year(mDate), Month(mDate), 1)
                If mCalcDate < mDate Then mIsOk = False
            End If

            ' The DateOff check runs only when the DateOn check passed, so its result cannot
            ' restore a row already rejected.
            If mIsOk Then
                If myEmplDB.DateOff.HasValue Then
                    mDateOff = myEmplDB.DateOff.Value
                    ' In December, Month + 1 gives 13, which DateSerial rolls over to January 1 of
                    ' the next year. The upper bound is exclusive, so a calculation date equal to
                    ' that first day is already out.
                    mDateOff = DateSerial(Year(mDateOff), Month(mDateOff) + 1, 1)
                    If mCalcDate >= mDateOff Then mIsOk = False
                End If
            End If

            ' Rows keep their input order, and the same row objects are returned, not copies.
            If mIsOk Then
                ResultList.Add(myRow)
            End If

        Next

        Return ResultList
    End Function


    ''' <summary>
    ''' Drops constant fee/hold rows whose employee has a DateOff on or before DocDate. The
    ''' comparison uses the full DateTime, so a DateOff equal to DocDate already excludes the row.
    ''' Rows with no DateOff always pass.
    ''' </summary>
    Public Function CheckEmplIsNotOff(ByVal DocDate As DateTime, ByVal EmplList As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)) As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        Dim ResultList As New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        Dim myEmplDB As Directories.EmployeesCacheRow

        For Each myRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In EmplList

            myEmplDB = myBOS.Cache.Employees.GetEmployeeByID(myRow.EmplID, True)

            ' As in CheckDateOnDateOff, an unknown employee ID aborts the whole call with
            ' ASException.
            If myEmplDB Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, myRow.EmplID))
            End If

            ' The Continue For skips only the Add, so the row is dropped without ending the loop.
            If myEmplDB.DateOff.HasValue Then
                If myEmplDB.DateOff.Value <= DocDate Then
                    Continue For
                End If
            End If

            ResultList.Add(myRow)
        Next

        Return ResultList
    End Function

    ''' <summary>
    ''' Keeps the rows for which the SQL below finds nothing. It first locates the latest department
    ''' record of document type 90 on or before DocDate, then looks for type-92 position records
    ''' dated between that record's date and DocDate. A row is dropped as soon as at least one such
    ''' position record exists, and also when the employee has no qualifying department record in
    ''' the first place. Each row costs one database round trip.
    ''' </summary>
    Public Function CheckEmplIsWork(ByVal DocDate As DateTime, ByVal EmplList As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)) As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        Dim ResultList As New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' The CTE holds at most one row per call because of TOP(1) with ORDER BY ... DESC,
                ' so INORDERDATE is the single latest type-90 department order date for @EmplID.
                ' The INNER JOIN to DOCUMENTS on PH.fISN, together with the WHERE on PH columns,
                ' needs a matching position row for any result to come back.
                .CommandText = "WITH BYDATEDEP (fEMPLID, INORDERDATE) " & _
                        " AS " & _
                        " (SELECT TOP(1) H.fEMPLID, H.fORDERDATE AS INORDERDATE " & _
                        "  FROM WEMPLDEPHI AS H JOIN DOCUMENTS AS D ON H.fISN = D.fISN " & _
                        "  WHERE H.fEMPLID = @EmplID AND H.fORDERDATE <= @Date " & _
                        "  AND D.fDOCTYPE = " & CByte(90) & " " & _
                        "  ORDER BY H.fORDERDATE DESC) " & _
                        " SELECT BYDATEDEP.fEMPLID " & _
                        " FROM BYDATEDEP " & _
                        "   LEFT JOIN WEMPLPOSITIONHI AS PH " & _
                        "           ON PH.fEMPLID = BYDATEDEP.fEMPLID " & _
                        "   INNER JOIN DOCUMENTS AS D " & _
                        "           ON (PH.fISN = D.fISN) " & _
                        "  WHERE (PH.fORDERDATE >= BYDATEDEP.INORDERDATE AND PH.fORDERDATE <= @Date)" & _
                        "       And D.fDOCTYPE = " & CByte(92) & " "    ' Перевод


                ' The parameter is created without a value; the loop below assigns it for each row
                ' before executing.
                .Parameters.Add("@EmplID", SqlDbType.Int)
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            End With

            ' One command object serves every row: only @EmplID changes, while @Date stays fixed
            ' at DocDate. SmallDateTime stores minutes, so seconds in DocDate are rounded before
            ' the comparison.
            For Each myRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In EmplList

                ' This must be set before ExecuteReader, or the command would run with the
                ' previous row's employee.
                myCmd.Parameters.Item("@EmplID").Value = myRow.EmplID

                ' The reader has to be disposed before the next ExecuteReader on the same
                ' connection, which the Using block guarantees on every loop pass.
                Using dr As SqlDataReader = myCmd.ExecuteReader()
                    If Not dr.Read() Then
                        ResultList.Add(myRow)
                    End If
                End Using

            Next
        End Using

        Return ResultList
    End Function

    ''' <summary>
    ''' The same check as the overload above, with the same SQL, applied to absence specification
    ''' rows. Edits to the query should be made in both overloads so they stay in line.
    ''' </summary>
    Public Function CheckEmplIsWork(ByVal DocDate As DateTime, ByVal EmplList As List(Of WG_Absences.WGAbsencesSpecificationRow)) As List(Of WG_Absences.WGAbsencesSpecificationRow)

        Dim ResultList As New List(Of WG_Absences.WGAbsencesSpecificationRow)

        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' Same CTE logic as the other overload: latest type-90 department order on or
                ' before @Date, then type-92 position orders in the range from that date to @Date.
                .CommandText = "WITH BYDATEDEP (fEMPLID, INORDERDATE) " & _
                        " AS " & _
                        " (SELECT TOP(1) H.fEMPLID, H.fORDERDATE AS INORDERDATE " & _
                        "  FROM WEMPLDEPHI AS H JOIN DOCUMENTS AS D ON H.fISN = D.fISN " & _
                        "  WHERE H.fEMPLID = @EmplID And H.fORDERDATE <= @Date " & _
                        "  And D.fDOCTYPE = " & CByte(90) & " " & _
                        "  ORDER BY H.fORDERDATE DESC) " & _
                        " SELECT BYDATEDEP.fEMPLID " & _
                        " FROM BYDATEDEP " & _
                        "   LEFT JOIN WEMPLPOSITIONHI AS PH " & _
                        "           ON PH.fEMPLID = BYDATEDEP.fEMPLID  " & _
                        "   INNER JOIN DOCUMENTS AS D " & _
                        "           ON (PH.fISN = D.fISN) " & _
                        "  WHERE (PH.fORDERDATE >= BYDATEDEP.INORDERDATE AND PH.fORDERDATE <= @Date)" & _
                        "          AND D.fDOCTYPE = " & CByte(92) & " "          ' Перевод

                .Parameters.Add("@EmplID", SqlDbType.Int)
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            End With

            ' Rows are added in input order, so the result is an ordered subset of EmplList.
            For Each myRow As WG_Absences.WGAbsencesSpecificationRow In EmplList

                myCmd.Parameters.Item("@EmplID").Value = myRow.EmplID

                Using dr As SqlDataReader = myCmd.ExecuteReader()
                    If Not dr.Read() Then
                        ResultList.Add(myRow)
                    End If
                End Using

            Next
        End Using

        Return ResultList
    End Function

    ''' <summary>
    ''' Returns True when the employee has at least one department history row dated on or before
    ''' CheckDate, of any document type. TOP(1) without ORDER BY is enough here because only
    ''' existence matters, not which row comes back.
    ''' </summary>
    Public Function HasEmployeeInOrderByDate(ByVal EmplID As Int32, ByVal CheckDate As DateTime) As Boolean
        Using myCmd As New Data.SqlClient.SqlCommand
            myCmd.Connection = myBOS.Connection
            ' This query sets no CommandTimeout, so the default of the command applies, unlike the
            ' report queries in this file.
            myCmd.CommandText = _
                " SELECT TOP(1) fORDERDATE " & _
                "  FROM WEMPLDEPHI " & _
                " WHERE fEMPLID = @EmplID AND fORDERDATE <= @Date "

            With myCmd
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CheckDate
            End With

            Using dr As SqlDataReader = myCmd.ExecuteReader()
                If dr.Read() Then
                    Return True
                End If
            End Using

        End Using

        Return False
    End Function

    ''' <summary>
    ''' Throws ASException when the employee has WENTRIES rows, joined to ENTRIES on fBASE, dated on
    ''' the first day of either of the two months after WGCalcDate, excluding fee/hold codes "971"
    ''' and "951". If the calculation date falls in month M, the dates checked are the 1st of M+1
    ''' and the 1st of M+2. It returns nothing, so success means no exception was raised.
    ''' </summary>
    Public Sub Check943Entries(ByVal EmplID As Int32)
        ' DateSerial normalizes month 13 to January of the next year, so this works in December as
        ' well.
        Dim mSecondMonth As Date = DateSerial(Year(WGCalcDate), Month(WGCalcDate) + 1, 1)
        Using myCmd As New Data.SqlClient.SqlCommand
            myCmd.Connection = myBOS.Connection
            ' W.fDATE IN (...) is an exact match, so only entries stamped on those first days
            ' count, not any day inside those months.
            myCmd.CommandText = _
                " SELECT W.fEMPLID " & vbCrLf & _
                " FROM WENTRIES AS W " & _
                "   INNER JOIN ENTRIES AS E " & _
                "           ON (W.fBASE = E.fBASE) " & vbCrLf & _
                " WHERE W.fEMPLID = @EmplID And W.fDATE IN(@SecondMonth, @ThirdMonth) " & vbCrLf & _
                "   And W.fFEEHOLD Not IN(@FH971, @FH951) "

            With myCmd
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@SecondMonth", SqlDbType.SmallDateTime).Value = mSecondMonth
                ' Derived from mSecondMonth rather than WGCalcDate, so the two dates are always
                ' consecutive month starts.
                .Parameters.Add("@ThirdMonth", SqlDbType.SmallDateTime).Value = DateSerial(Year(mSecondMonth), Month(mSecondMonth) + 1, 1)
                .Parameters.Add("@FH971", SqlDbType.NChar, 3).Value = "971"
                .Parameters.Add("@FH951", SqlDbType.NChar, 3).Value = "951"
            End With

            Using dr As SqlDataReader = myCmd.ExecuteReader()
                ' HasRows is enough here: the exception fires on the first match without reading
                ' any rows.
                If dr.HasRows Then
                    Throw New ASException(Resources.Resources.ExistFH943Entries)
                End If
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' True when LoadWEntriesRows, called with the same employee, date range and OP, returns at
    ''' least one row. OP defaults to an empty string and is passed through unchanged.
    ''' </summary>
    Public Function ExistsWEntriesRows(ByVal EmplID As Int32, _
                                       ByVal DateBegin As DateTime, ByVal DateEnd As DateTime, _
                                       Optional ByVal OP As String = "") As Boolean

        Return LoadWEntriesRows(EmplID, DateBegin, DateEnd, OP).Count > 0
    End Function

    ''' <summary>
    ''' Checks for an EMPLOYEES row with the given employee code. The IF EXISTS form makes the
    ''' scalar always 1 or 0, so ExecuteScalar never returns Nothing here.
    ''' </summary>
    Public Function EmployeeExists(ByVal EmployeeCode As String) As Boolean
        Using myCmd As New SqlCommand
            myCmd.Connection = myBOS.Connection
            myCmd.CommandText = " IF EXISTS(SELECT * FROM EMPLOYEES " & _
                                " WHERE fEMPLCODE = @EmplCode ) " & _
                                " SELECT 1 ELSE SELECT 0 "
            ' A code longer than the 12-character parameter size is cut to 12 characters before it
            ' is compared.
            myCmd.Parameters.Add("@EmplCode", SqlDbType.NVarChar, 12).Value = EmployeeCode
            ' The integer 1 or 0 from the scalar is converted to Short, and any value above zero
            ' means the code exists.
            Return CShort(myCmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>Возвращает список ISN документов от какого числа перечисления были сделаны</summary>
    ''' <param name="EmployeeID">ID сотрудника</param>
    ''' <param name="DateB">Начало периода</param>
    ''' <param name="DateE">Конец периода</param>
    ''' <param name="FeeHoldCode">Код удержания</param>
    Public Function GetWGDocISNsForEmplID(ByVal EmployeeID As Int32, ByVal DateB As Date, ByVal DateE As Date, _
                                          Optional ByVal FeeHoldCode As String = "") As List(Of Guid)

        ' DISTINCT is applied to (fISN, fDATE) pairs. A document that matches several entry rows
        ' therefore appears only once, since each fISN has a single document date.
        Dim ListOfGuids As New List(Of Guid)
        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandText = _
                        " SELECT DISTINCT D.fISN AS fISN, D.fDATE " & _
                        " FROM WENTRIES AS W " & _
                        "   INNER JOIN DOCUMENTS D " & _
                        "           ON (W.fOPISN = D.fISN) " & _
                        " WHERE W.fEMPLID = @EmplID " & _
                        "   And W.fDATE BETWEEN @DateBegin And @DateEnd "

                ' The fee/hold filter is added only when a non-blank code is given. Otherwise
                ' entries of every code in the range count.
                If Not String.IsNullOrWhiteSpace(FeeHoldCode) Then
                    .CommandText &= _
                        " And fFEEHOLD = @FeeHold "
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                End If

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateE
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateB

                ' The SQL range applies to the entry dates, W.fDATE. The loop below also checks
                ' each document's own date, D.fDATE, against the same DateB to DateE range.
                Using dr As SqlDataReader = .ExecuteReader()
                    Dim Order As Integer = dr.GetOrdinal("fISN")
                    Dim OrderDATE As Integer = dr.GetOrdinal("fDATE")
                    Dim AccDate As Date

                    While dr.Read
                        AccDate = dr.GetDateTime(OrderDATE)
                        ' For fee/hold code "971", every matched document is returned whatever its
                        ' own date. For any other code, or for no code, a document dated outside
                        ' DateB to DateE is skipped even when its entries fall inside that range.
                        If FeeHoldCode = "971" Then
                            ListOfGuids.Add(dr.GetGuid(Order))
                        Else
                            ' Both ends are inclusive. The document date from the reader is
                            ' compared to the original DateB and DateE values, which are not
                            ' rounded to minutes the way the SmallDateTime parameters are.
                            If AccDate >= DateB AndAlso AccDate <= DateE Then
                                ListOfGuids.Add(dr.GetGuid(Order))
                            End If
                        End If
                    End While

                    ' Returning inside the Using blocks still disposes the reader and the command
                    ' on the way out.
                    Return ListOfGuids
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns the department code from the employee's latest WEMPLDEPHI row dated on or before
    ''' CurrentDate, with no filter on document type. The result is an empty string when no such row
    ''' exists.
    ''' </summary>
    Public Function GetEmplDepartmentByDate( _
                        ByVal CurrentDate As DateTime, _
                        ByVal EmplID As Int32) As String

        Dim Department As String = ""
        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' ORDER BY fORDERDATE DESC with TOP(1) selects the latest record. If two records
                ' share that date, which one wins is up to SQL Server.
                .CommandText = _
                            " SELECT TOP(1) fDEPARTMENT" & _
                            " FROM WEMPLDEPHI " & _
                            " WHERE fEMPLID = @EmplID " & _
                            "        And fORDERDATE <= @Date " & _
                            " ORDER BY fORDERDATE DESC"

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CurrentDate

                ' GetString would throw on a NULL fDEPARTMENT, so the code assumes the column is
                ' filled for existing rows.
                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If .Read Then
                            Department = .GetString(.GetOrdinal("fDEPARTMENT"))
                        End If
                    End With
                End Using
            End With
        End Using

        Return Department
    End Function

    ''' <summary>
    ''' Gives the department from the employee's most recent WEMPLDEPHI row, with no date limit,
    ''' through the ByRef parameter. Returns False, with Department set to "", when the employee has
    ''' no department history at all.
    ''' </summary>
    Public Function GetEmplLastDepartment(ByVal EmplID As Int32, _
                                            ByRef Department As String) As Boolean
        Dim Result As Boolean = False
        Department = ""

        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' Unlike GetEmplDepartmentByDate, there is no @Date bound here, so a record dated
                ' after today still counts as the latest.
                .CommandText = _
                            " SELECT TOP(1) fDEPARTMENT, fORDERDATE, fORDERNUM " & _
                            " FROM WEMPLDEPHI " & _
                            " WHERE fEMPLID = @EmplID " & _
                            "  ORDER BY fORDERDATE DESC"

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If .Read Then
                            Result = True
                            Department = .GetString(.GetOrdinal("fDEPARTMENT"))
                        End If
                    End With
                End Using
            End With
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Finds the employee's latest department record of document type 90, at any date, and returns
    ''' its order date and number through the ByRef parameters. Returns False when there is none. In
    ''' that case OrderNum is "" and OrderDate keeps the fixed default set below.
    ''' </summary>
    Public Function GetEmplLastDateOn(ByVal EmplID As Int32, _
                                      ByRef OrderDate As DateTime, ByRef OrderNum As String) As Boolean
        Dim Result As Boolean = False
        OrderNum = ""
        ' Callers that ignore the Boolean result will see this fixed default date, not
        ' Date.MinValue.
        OrderDate = New Date(2001, 1, 1)

        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' fDOCTYPE is not qualified with an alias. It resolves to DOCUMENTS because that
                ' is the only joined table with that column, so adding such a column to WEMPLDEPHI
                ' would make the query ambiguous.
                .CommandText = _
                            " SELECT TOP(1) DH.fORDERDATE, DH.fORDERNUM " & _
                            " FROM WEMPLDEPHI AS DH JOIN DOCUMENTS AS D ON " & _
                            " DH.fISN = D.fISN " & _
                            " WHERE DH.fEMPLID = @EmplID And fDOCTYPE = " & CByte(90) & _
                            " ORDER BY " & _
                            " DH.fORDERDATE DESC"

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If .Read Then
                            Result = True
                            OrderDate = .GetDateTime(.GetOrdinal("fORDERDATE"))
                            OrderNum = .GetString(.GetOrdinal("fORDERNUM"))
                        End If
                    End With
                End Using
            End With
        End Using

        Return Result
    End Function


    ''' <summary>
    ''' Outputs the position and order date from the employee's latest WEMPLPOSITIONHI row, with no
    ''' date bound. If there is no row, Position stays "" and OrderDate keeps the fixed default.
    ''' Being a Sub, it gives no success flag, so callers can only tell the cases apart by the blank
    ''' Position.
    ''' </summary>
    Public Sub GetEmplLastPosition(ByVal EmplID As Int32, _
                                   ByRef Position As String, ByRef OrderDate As DateTime)
        Position = ""
        ' Same default date as in GetEmplLastDateOn, so the two methods report "none" the same
        ' way.
        OrderDate = New Date(2001, 1, 1)

        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = _
                            " SELECT TOP(1) fPOSITION, fORDERDATE " & _
                            " FROM WEMPLPOSITIONHI " & _
                            " WHERE fEMPLID = @EmplID  " & _
                            " ORDER BY fORDERDATE DESC"

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If .Read Then
                            Position = .GetString(.GetOrdinal("fPOSITION"))
                            OrderDate = .GetDateTime(.GetOrdinal("fORDERDATE"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns the position from the latest WEMPLPOSITIONHI row dated on or before CurrentDate, and
    ''' passes that row's order date back through OrderDate. When no row exists, the result is ""
    ''' and OrderDate is Nothing. A row whose stored position is blank also gives "", but with a
    ''' non-null OrderDate.
    ''' </summary>
    Public Function GetEmplPositionByDate( _
                        ByVal CurrentDate As DateTime, _
                        ByVal EmplID As Int32, _
                        ByRef OrderDate As DateTime?) As String
        Dim Position As String = ""
        ' This is reset first so a value left over from the caller is never returned when the
        ' query finds nothing.
        OrderDate = Nothing

        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = _
                            " SELECT TOP(1) fPOSITION, fORDERDATE " & _
                            " FROM WEMPLPOSITIONHI " & _
                            " WHERE fEMPLID = @EmplID " & _
                            "        And fORDERDATE <= @Date " & _
                            " ORDER BY fORDERDATE DESC"

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CurrentDate

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If .Read Then
                            Position = .GetString(.GetOrdinal("fPOSITION"))
                            OrderDate = .GetDateTime(.GetOrdinal("fORDERDATE"))
                        End If
                    End With
                End Using
            End With
        End Using

        Return Position
    End Function

    ''' <summary>
    ''' Returns the order date of the latest type-90 department record on or before CurrentDate and
    ''' sets OrderNum from the same row. The result is Nothing, with OrderNum "", when no such
    ''' record exists. It is the date-bounded counterpart of GetEmplLastDateOn.
    ''' </summary>
    Public Function GetEmplLastDateOnByDate(ByVal CurrentDate As DateTime, ByVal EmplID As Int32, ByRef OrderNum As String) As DateTime?
        Dim OrderDate As DateTime?
        OrderDate = Nothing
        OrderNum = ""
        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' The @Date bound is inclusive, so a type-90 order dated exactly CurrentDate (to
                ' the minute) is found.
                .CommandText = _
                            " SELECT TOP(1) DH.fORDERDATE, DH.fORDERNUM  " & _
                            " FROM WEMPLDEPHI AS DH JOIN DOCUMENTS AS D ON " & _
                            " DH.fISN = D.fISN " & _
                            " WHERE DH.fEMPLID = @EmplID" & _
                            " AND DH.fORDERDATE <= @Date" & _
                            " AND fDOCTYPE = " & CByte(90) & _
                            " ORDER BY " & _
                            " DH.fORDERDATE DESC"

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CurrentDate

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If .Read Then
                            OrderDate = .GetDateTime(.GetOrdinal("fORDERDATE"))
                            OrderNum = .GetString(.GetOrdinal("fORDERNUM"))
                        End If
                    End With
                End Using
            End With

            Return OrderDate
        End Using
    End Function

    ''' <summary>
    ''' Returns the order date of the latest WEMPLPOSITIONHI row on or before CurrentDate whose
    ''' position is blank after trimming, and passes its order number through OrderNum. The result
    ''' is Nothing when no such row exists.
    ''' </summary>
    Public Function GetEmplLastDateOffByDate(ByVal CurrentDate As DateTime, ByVal EmplID As Int32, ByRef OrderNum As String) As DateTime?

        Dim OrderDate As DateTime?
        OrderDate = Nothing
        OrderNum = ""
        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' LTRIM(RTRIM(...)) = '' matches both empty and all-space positions. Other
                ' position rows, even later ones, are ignored, so this reports the last
                ' blank-position row and not the current state.
                .CommandText = _
                            " SELECT TOP(1) fORDERDATE, fORDERNUM " & _
                            "  FROM WEMPLPOSITIONHI " & _
                            "  WHERE fEMPLID = @EmplID AND fORDERDATE <= @Date" & _
                            " AND LTRIM(RTRIM(fPOSITION)) = '' " & _
                            " ORDER BY fORDERDATE DESC"

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CurrentDate

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If .Read Then
                            OrderDate = .GetDateTime(.GetOrdinal("fORDERDATE"))
                            OrderNum = .GetString(.GetOrdinal("fORDERNUM"))
                        End If
                    End With
                End Using
            End With

            Return OrderDate
        End Using
    End Function

    ''' <summary>
    ''' Lists the employees whose department as of mDate is DepCode, or all employees when DepCode
    ''' is blank. With bUseHRSystem set, the department comes from WEMPLDEPHI history. Otherwise the
    ''' cache list for DepCode is returned as is. Both branches return a read-only collection.
    ''' </summary>
    Public Function GetEmplListByDep(ByVal mDate As DateTime, _
                                    ByVal DepCode As String, _
                                    ByVal bUseHRSystem As Boolean) As ReadOnlyCollection(Of Directories.EmployeesCacheRow)
        Dim ResultList As New List(Of Directories.EmployeesCacheRow)

        ' In the history branch, IDs are gathered first and the reader is closed before the cache
        ' is queried, so the database reads and the cache lookups never overlap.
        If bUseHRSystem Then
            Dim ListOfID As New List(Of Int32)
            Dim EmpID As Integer

            Using myCmd As New Data.SqlClient.SqlCommand
                With myCmd
                    .Connection = myBOS.Connection
                    .CommandTimeout = myBOS.ReportQueryTimeout
                    ' The CTE takes each employee's latest order date on or before @Date, and the
                    ' join brings back the row or rows on that exact date. For example, an
                    ' employee moved to department A on day 1 and to department B on day 10 is
                    ' listed under B for any @Date from day 10 on, and under A between day 1 and
                    ' day 9.
                    .CommandText = _
                            " WITH BYDATEDEP (fEMPLID, DEPDATE) " & _
                            " AS " & _
                            " (SELECT fEMPLID, max(fORDERDATE) AS DEPDATE  " & _
                            "  FROM WEMPLDEPHI " & _
                            "  WHERE fORDERDATE <= @Date " & _
                            "  GROUP BY fEMPLID) " & _
                            " SELECT DISTINCT DH.fEMPLID " & _
                            " FROM WEMPLDEPHI AS DH " & _
                            "   JOIN BYDATEDEP " & _
                            "     ON (DH.fEMPLID = BYDATEDEP.fEMPLID And DH.fORDERDATE = BYDATEDEP.DEPDATE) "
                    ' The department filter is appended after the join, so it applies to the
                    ' current record and not to any earlier one. DISTINCT keeps one ID even when
                    ' several rows share the latest date.
                    If Not String.IsNullOrWhiteSpace(DepCode) Then
                        .CommandText &= " WHERE DH.fDEPARTMENT = @Dep "
                        .Parameters.Add("@Dep", SqlDbType.NChar, 3).Value = DepCode
                    End If
                    .CommandText &= " ORDER BY fEMPLID"

                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mDate

                    Using dr As SqlDataReader = .ExecuteReader()
                        With dr
                            EmpID = .GetOrdinal("fEMPLID")

                            While .Read
                                ListOfID.Add(.GetInt32(EmpID))
                            End While
                        End With
                    End Using
                End With
            End Using

            ' Each ID is resolved through the employee cache in ascending ID order, following the
            ' ORDER BY above.
            For Each ID As Int32 In ListOfID
                ResultList.Add(myBOS.Cache.Employees.GetEmployeeByID(ID, True))
            Next
        Else
            ' This branch skips the history tables entirely and relies on the cache's own
            ' department grouping for DepCode.
            Return myBOS.Cache.Employees.GetList(DepCode)
        End If
        Return ResultList.AsReadOnly
    End Function


    ''' <summary>
    ''' Outputs the order number and date of the employee's latest WEMPLPOSITIONHI row with an empty
    ''' position, at any date. Both stay at their reset values, "" and Nothing, when there is none.
    ''' It is the unbounded counterpart of GetEmplLastDateOffByDate.
    ''' </summary>
    Public Sub GetEmplLastDateOff(ByVal EmplID As Int32, _
                                  ByRef OrderNum As String, ByRef OrderDate As DateTime?)
        OrderDate = Nothing
        OrderNum = ""

        Using myCmd As New Data.SqlClient.SqlCommand
            With myCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' This filter compares fPOSITION to '' without trimming. SQL Server ignores
                ' trailing spaces in = comparisons, so all-space positions still match, but
                ' leading-space values would not.
                .CommandText = _
                            " SELECT TOP(1) fORDERDATE, fORDERNUM " & _
                            " FROM WEMPLPOSITIONHI " & _
                            " WHERE fEMPLID = @EmplID" & _
                            " And fPOSITION = ''  " & _
                            " ORDER BY fORDERDATE DESC"

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If .Read Then
                            OrderNum = .GetString(.GetOrdinal("fORDERNUM"))
                            OrderDate = .GetDateTime(.GetOrdinal("fORDERDATE"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Rejects any code whose first character is "9" by throwing ASException. Left returns an empty
    ''' string for an empty or Nothing code, so such input passes without error.
    ''' </summary>
    Public Sub ValidateNonSystemWFeesHoldCode(ByVal Code As String)
        ' Проверим на удержание
        If Left(Code, 1) = "9" Then
            Throw New QuataVik.Core.ASException(Resources.Resources.FeeHoldValidate)
        End If
    End Sub

#End Region ' "Script Helpers"

End Class
