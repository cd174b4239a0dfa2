' Lists employee fee-hold orders (WORDERS rows joined with employees and fee holds) in several
' directory views, and adds, edits and deletes single orders. InnerMakeUpdatedSQLCommand builds
' one SELECT whose columns, joins and filters depend on the directory type given to the
' constructor and on the filter properties. BeforeFillRows caches the ordinals of exactly the
' columns that query returns, and ProcessDataReaderRow reads each record through them into an
' EmployeeOrdersRow, so all three must agree on the column set for each directory type. Add, Edit
' and Delete bypass the query and call stored procedures; Edit and Delete send back the row's fTS
' bytes and raise an error when no row was affected.
Imports QuataVik.Core

Namespace Directories
    Public Class EmployeeOrdersDataProvider
        Inherits UpdatableDataProviderBase(Of EmployeeOrdersRow, BusinessObjectsServer)

        Public Property EmplListType As String = ""
        Public Property EmplListDate As Date?

        ''' <summary>
        ''' -1 means no employee filter; any other value restricts O.fEMPLID and stops key refreshes
        ''' from adding their own employee condition.
        ''' </summary>
        Public Property EmployeeID As Integer = -1
        ''' <summary>
        ''' A blank or whitespace Department or FeeHoldCode adds no filter in most branches; the HR
        ''' query compares the fee hold even when it is blank.
        ''' </summary>
        Public Property Department As String = ""
        Public Property FeeHoldCode As String = ""

        ''' <summary>
        ''' Set only by the constructor. Selects the query branch, the columns read back and the
        ''' sort order.
        ''' </summary>
        Private mDirectoryType As String

        ''' <summary>
        ''' Filled by BeforeFillRows for each result set; only the ordinals of columns that the
        ''' current directory type selects are assigned.
        ''' </summary>
        Private fDateOrdinal As Integer
        Private fEmplIDOrdinal As Integer
        Private fEmplCodeOrdinal As Integer
        Private fEmplNameOrdinal As Integer
        Private fFeeHoldCodeOrdinal As Integer
        Private fFeeHoldNameOrdinal As Integer
        Private fDepartmentOrdinal As Integer
        Private fPositionOrdinal As Integer
        Private fSummaOrdinal As Integer
        Private fDefaultOrdinal As Integer
        Private fTSOrdinal As Integer

        ''' <summary>
        ''' Copies the filters into the public properties, so callers may still change them before
        ''' loading. EmplListType is not set here and keeps its default until assigned.
        ''' </summary>
        Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal DirectoryType As String, ByVal EmplID As Integer, _
                       ByVal FHCode As String, ByVal DepCode As String, ByVal mDate As Date)
            MyBase.New(BOS)
            mDirectoryType = DirectoryType
            EmployeeID = EmplID
            FeeHoldCode = FHCode
            Department = DepCode
            EmplListDate = mDate
        End Sub

        Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
            ' Both entry points share one builder: without a key it loads the whole filtered list,
            ' with a key the same query is narrowed to one order.
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As System.Data.SqlClient.SqlCommand
            ' Read on every build, but it only changes the ALLEMPLOYEES query.
            Dim UseHRSystem As Boolean = BOS.Params.WgUseHRSystem
            Dim comm As New SqlClient.SqlCommand()
            With comm
                .Connection = BOS.Connection()
                If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                    ' Only the extended view gets the report timeout.
                    .CommandTimeout = BOS.ReportQueryTimeout
                End If

                If mDirectoryType = "ALLEMPLOYEES" Then
                    If UseHRSystem Then
                        ' For each employee, takes the amount of the latest order for @FeeHold
                        ' dated on or before @Date, and the department from the latest WEMPLDEPHI
                        ' entry on or before @Date. So an employee moved between departments is
                        ' listed under the department valid at that date, not the current one.
                        .CommandText = _
                            "WITH BYDATEORDERS (fEMPLID, ORDERDATE) " & _
                            " AS " & _
                            " (SELECT fEMPLID, max(fDATE) AS ORDERDATE " & _
                            "   FROM WORDERS" & _
                            "   WHERE fFEEHOLD = @FeeHold AND fDATE <= @Date" & _
                            "   GROUP BY fEMPLID), " & _
                            " BYDATEDEP (fEMPLID, DEPDATE) " & _
                            " AS " & _
                            " (SELECT fEMPLID, max(fORDERDATE) AS DEPDATE " & _
                            "   FROM WEMPLDEPHI" & _
                            "   WHERE fORDERDATE <= @Date" & _
                            "   GROUP BY fEMPLID) " & _
                            " SELECT E.fEMPLID, E.fEMPLCODE, E.fCAPTION AS EfCAPTION, DH.fDEPARTMENT, O.fSUMMA, O.fTS " & _
                            " FROM WORDERS AS O " & _
                            "   INNER JOIN BYDATEORDERS " & _
                            "            ON O.fEMPLID = BYDATEORDERS.fEMPLID AND fDATE = BYDATEORDERS.ORDERDATE " & _
                            "   INNER JOIN WEMPLDEPHI AS DH " & _
                            "            ON DH.fEMPLID = O.fEMPLID " & _
                            "   INNER JOIN BYDATEDEP " & _
                            "            ON DH.fEMPLID = BYDATEDEP.fEMPLID AND DH.fORDERDATE = BYDATEDEP.DEPDATE " & _
                            "   INNER JOIN EMPLOYEES AS E " & _
                            "           ON (O.fEMPLID = E.fEMPLID) " & _
                            " WHERE O.fFEEHOLD = @FeeHold "
                        ' There is no blank check here, and EmployeeID is not applied in this
                        ' query.
                        .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                        If Not String.IsNullOrWhiteSpace(Department) Then
                            .CommandText += " AND DH.fDEPARTMENT = @DepCode "
                            .Parameters.Add("@DepCode", SqlDbType.NChar, 3).Value = Department
                        End If
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EmplListDate
                    Else
                        ' WLASTORDERS takes one latest date per employee across all fee holds. The
                        ' fee hold condition added below therefore only selects among orders dated
                        ' on that one date.
                        .CommandText = " WITH " & _
                            "       WLASTORDERS (fEMPLID, MaxDate) " & _
                            " AS (SELECT fEMPLID, max(fDATE) as MaxDate " & _
                            "     FROM WORDERS " & _
                            "     WHERE fDATE <= @Date " & _
                            "     GROUP BY fEMPLID " & _
                            "     ) SELECT O.fEMPLID AS fEMPLID, O.fSUMMA AS fSUMMA, O.fTS AS fTS , " & _
                            "      E.fCAPTION AS EfCAPTION, E.fEMPLCODE AS fEMPLCODE " & _
                            " FROM WORDERS AS O " & _
                            "      INNER JOIN WLASTORDERS AS LO " & _
                            "            ON (O.fEMPLID = LO.fEMPLID AND O.fDATE = LO.MaxDate) " & _
                            "      INNER JOIN EMPLOYEES AS E " & _
                            "            ON (O.fEMPLID = E.fEMPLID) "

                        ' A dummy true condition, so every optional filter below can start with
                        ' AND.
                        .CommandText += " WHERE 1 = 1 "
                        If Not String.IsNullOrWhiteSpace(Department) Then
                            ' This branch uses the department stored on the employee card, not the
                            ' dated history used by the HR query.
                            .CommandText += " AND E.fDEPARTMENT = @DepCode "
                            .Parameters.Add("@DepCode", SqlDbType.NChar, 3).Value = Department
                        End If
                        If Not String.IsNullOrWhiteSpace(FeeHoldCode) Then
                            .CommandText += " AND O.fFEEHOLD = @FeeHold "
                            .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                        End If
                        If EmployeeID <> -1 Then
                            .CommandText += " AND O.fEMPLID = @EmplID "
                            .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                        End If
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EmplListDate
                    End If
                ElseIf mDirectoryType = "ONEEMPLOYEE" Then
                    ' Returns every order of one employee, across all dates and fee holds, with no
                    ' employee name or code columns.
                    .CommandText = "SELECT O.fEMPLID, O.fFEEHOLD, F.fCAPTION AS FHCAPTION, O.fDATE, " & _
                        "O.fSUMMA, O.fDEFAULT, O.fTS " & _
                        " FROM WFEESHOLDS AS F " & _
                        "    INNER JOIN WORDERS AS O ON F.fCODE = O.fFEEHOLD " & _
                        " WHERE O.fEMPLID = @EmplID "
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                Else
                    ' With a fee hold, the latest order is found per employee within that fee
                    ' hold. Without one, it is found per employee and fee hold. Example: an
                    ' employee with two fee-hold-A orders and one fee-hold-B order yields A's
                    ' later order plus the B order when no fee hold is given, and only A's later
                    ' order when the code is A.
                    If Not String.IsNullOrWhiteSpace(FeeHoldCode) Then
                        .CommandText = " WITH " & _
                        "       WLASTORDERS (fEMPLID, MaxDate) " & _
                        " AS (SELECT fEMPLID, max(fDATE) as MaxDate "
                    Else
                        .CommandText = " WITH " & _
                        "       WLASTORDERS (fEMPLID, fFEEHOLD, MaxDate) " & _
                        " AS (SELECT fEMPLID, fFEEHOLD, max(fDATE) as MaxDate "
                    End If


                    .CommandText += " FROM WORDERS " & _
                        " WHERE 1 = 1 "
                    If Not String.IsNullOrWhiteSpace(FeeHoldCode) Then
                        ' The matching @FeeHold parameter is added further down, under the same
                        ' blank check.
                        .CommandText += " AND fFEEHOLD = @FeeHold "
                    End If
                    ' @Date is added below in both EmployeeID paths whenever the type is "4", so
                    ' this reference always has a value.
                    If EmplListType = "4" Then
                        .CommandText += "     AND fDATE <= @Date "
                    End If

                    If Not String.IsNullOrWhiteSpace(FeeHoldCode) Then
                        .CommandText += "     GROUP BY fEMPLID ) "
                    Else
                        .CommandText += "    GROUP BY fEMPLID, fFEEHOLD ) "
                    End If

                    .CommandText += " SELECT O.fDATE, O.fEMPLID AS fEMPLID, O.fSUMMA AS fSUMMA, O.fTS AS fTS " & _
                        "      , O.fFEEHOLD AS fFEEHOLD, O.fDEFAULT AS fDEFAULT, F.fCAPTION AS FHCAPTION "

                    If mDirectoryType <> "ONEEMPLOYEE" Then
                        .CommandText += ", E.fCAPTION AS EfCAPTION, E.fEMPLCODE AS fEMPLCODE "
                    End If

                    If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                        ' IsNull turns a missing position into an empty string, because GetString
                        ' in ProcessDataReaderRow would throw on DBNull.
                        .CommandText += ", E.fDEPARTMENT AS fDEPARTMENT, IsNull(P.fCAPTION, '') AS PCAPTION "
                    End If

                    .CommandText += " FROM WORDERS AS O " & _
                        "      INNER JOIN WLASTORDERS AS LO "

                    ' When WLASTORDERS is grouped by fee hold, the join must also match the fee
                    ' hold. Otherwise another fee hold's order on the same date would be joined
                    ' too.
                    If String.IsNullOrWhiteSpace(FeeHoldCode) Then
                        .CommandText += "ON (O.fEMPLID = LO.fEMPLID AND O.fDATE = LO.MaxDate AND O.fFEEHOLD = LO.fFEEHOLD ) "
                    Else
                        .CommandText += "ON (O.fEMPLID = LO.fEMPLID AND O.fDATE = LO.MaxDate ) "
                    End If


                    .CommandText += "      INNER JOIN WFEESHOLDS AS F " & _
                        "            ON (O.fFEEHOLD = F.fCODE) "

                    If mDirectoryType <> "ONEEMPLOYEE" Then
                        .CommandText += "   INNER JOIN EMPLOYEES AS E " & _
                            "           ON (O.fEMPLID = E.fEMPLID) "
                    End If

                    If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                        .CommandText += "   LEFT OUTER JOIN POSITIONS AS P " & _
                            "       ON (E.fPOSITION = P.fCODE) "
                    End If

                    ' Ends the joins with a true WHERE, so later conditions, including key
                    ' narrowing, can be appended with AND.
                    .CommandText += "WHERE 1 = 1"

                    If Not String.IsNullOrWhiteSpace(FeeHoldCode) Then
                        .CommandText += " AND O.fFEEHOLD = @FeeHold "
                        .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                    End If
                    ' When one employee is requested, the department and employment-status filters
                    ' are skipped.
                    If EmployeeID <> -1 Then
                        .CommandText += " AND O.fEMPLID = @EmplID "
                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                        If EmplListType = "4" Then
                            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EmplListDate
                        End If
                    Else
                        If Not String.IsNullOrWhiteSpace(Department) Then
                            .CommandText += " AND E.fDEPARTMENT = @DepCode "
                            .Parameters.Add("@DepCode", SqlDbType.NChar, 3).Value = Department
                        End If
                        Select Case EmplListType
                            Case "2"
                                ' "2" keeps employees without a dismissal date, and "3" keeps
                                ' dismissed employees.
                                .CommandText += " AND E.fDATEOFF Is Null "
                            Case "3"
                                .CommandText += " AND E.fDATEOFF Is Not Null "
                            Case "4"
                                ' Keeps employees in service on @Date: hired on or before it (or
                                ' with no hire date) and dismissed on or after it (or not
                                ' dismissed).
                                .CommandText += " AND ( " & _
                                    "(E.fDATEON <= @Date AND E.fDATEOFF Is Null ) OR " & _
                                    "(E.fDATEON <= @Date AND E.fDATEOFF >= @Date) OR " & _
                                    "(E.fDATEON Is Null  AND E.fDATEOFF >= @Date) OR " & _
                                    "(E.fDATEON Is Null  AND E.fDATEOFF Is Null )" & _
                                    "        ) "
                                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EmplListDate
                        End Select
                    End If
                End If

                ' Every branch has already opened a WHERE clause, so these conditions can be added
                ' with AND. The key only adds the conditions the provider's own filters leave
                ' open. Example: with EmployeeID 12 and no fee hold, only the key's fee hold is
                ' added.
                If Not Key Is Nothing Then
                    ' CType throws if the key is of any other type.
                    Dim EmpOrdKey As EmployeeOrdersRow.EmployeeOrdersRowKey = CType(Key, EmployeeOrdersRow.EmployeeOrdersRowKey)
                    If String.IsNullOrWhiteSpace(FeeHoldCode) Then
                        .CommandText += " AND O.fFEEHOLD = @FeeHoldCode "
                        .Parameters.Add("@FeeHoldCode", SqlDbType.NChar, 3).Value = EmpOrdKey.FeeHoldCode
                    End If
                    If EmployeeID = -1 Then
                        .CommandText += " AND O.fEMPLID = @EmplKeyID "
                        .Parameters.Add("@EmplKeyID", SqlDbType.Int).Value = EmpOrdKey.EmplID
                    End If
                End If

                .CommandText += " ORDER BY "

                ' The sort follows the view: department then employee code for the extended list,
                ' employee code then date for ALLEMPLOYEES, and order date for the rest.
                Select Case mDirectoryType
                    Case "ALLEMPLOYEESEXTENDED"
                        .CommandText += " E.fDEPARTMENT, E.fEMPLCODE "
                    Case "ALLEMPLOYEES"
                        .CommandText += " E.fEMPLCODE, fDATE "
                    Case Else
                        .CommandText += " O.fDATE "
                End Select

                ' The fee hold is the last sort key in every view.
                .CommandText += ", O.fFEEHOLD "
            End With
            Return comm
        End Function

        ''' <summary>
        ''' Получает ординалы полей в результирующей выборке
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
            With reader
                ' GetOrdinal throws when a column is absent, so each condition here mirrors the
                ' columns the builder selects for that directory type.
                If mDirectoryType <> "ALLEMPLOYEES" Then fDateOrdinal = .GetOrdinal("fDATE")
                fEmplIDOrdinal = .GetOrdinal("fEMPLID")
                If Not mDirectoryType = "ALLEMPLOYEES" Then
                    fFeeHoldCodeOrdinal = .GetOrdinal("fFEEHOLD")
                    fFeeHoldNameOrdinal = .GetOrdinal("FHCAPTION")
                    fDefaultOrdinal = .GetOrdinal("fDEFAULT")
                    If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                        fDepartmentOrdinal = .GetOrdinal("fDEPARTMENT")
                        fPositionOrdinal = .GetOrdinal("PCAPTION")
                    End If
                End If
                ' Only ONEEMPLOYEE leaves out the employee code and name.
                If mDirectoryType <> "ONEEMPLOYEE" Then
                    fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                    fEmplNameOrdinal = .GetOrdinal("EfCAPTION")
                End If
                fSummaOrdinal = .GetOrdinal("fSUMMA")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        ''' <summary>
        ''' Добавляет строку в таблицу на основе текущей записи в том DataReader, который был
        ''' применен в методе BeforeFillRows(...)
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
            Dim line As New EmployeeOrdersRow()
            With line
                If mDirectoryType <> "ALLEMPLOYEES" Then
                    .OrderDate = reader.GetDateTime(fDateOrdinal)
                Else
                    ' ALLEMPLOYEES selects no fDATE, so a fixed date is stored instead. It is the
                    ' same literal that Add writes as the order date.
                    .OrderDate = #1/1/2001#
                End If
                .EmplID = reader.GetInt32(fEmplIDOrdinal)
                If Not mDirectoryType = "ALLEMPLOYEES" Then
                    ' These typed getters throw on DBNull.
                    .FeeHoldCode = reader.GetString(fFeeHoldCodeOrdinal)
                    .FeeHoldName = reader.GetString(fFeeHoldNameOrdinal)
                    .IsDefault = reader.GetBoolean(fDefaultOrdinal)
                    If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                        .Department = reader.GetString(fDepartmentOrdinal)
                        .Position = reader.GetString(fPositionOrdinal)
                    End If
                End If
                If mDirectoryType <> "ONEEMPLOYEE" Then
                    .EmplName = reader.GetString(fEmplNameOrdinal)
                    .EmplCode = reader.GetString(fEmplCodeOrdinal)
                End If
                .Summa = reader.GetDecimal(fSummaOrdinal)
                ' Copies 8 bytes of fTS into the row's existing TS array. Edit and Delete later
                ' pass these bytes back as @TS.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            ' Appends through the base class, which owns the row collection.
            MyBase.AddRow(line)
        End Sub
        ''' <summary>
        ''' Inserts one order through asp_addWOrder, always with the same fixed date. Marking it as
        ''' default first updates the employee's default accrual. EmplCode only chooses the wording
        ''' of the duplicate error.
        ''' </summary>
        Public Sub Add(EmplID As Integer, FeeHoldCode As String, Summa As Decimal, Optional IsDefault As Boolean = False, Optional EmplCode As String = "")
            ' The cleaned code is used for the default update, the insert and the error messages.
            FeeHoldCode = SettingsHelper.RemoveIllegalChars(FeeHoldCode)
            If IsDefault Then
                ' Runs before the insert, on a separate call.
                BOS.CS.UpdateDefaultAccrualForEmployee(EmplID, FeeHoldCode, #1/1/2001#)
            End If
            Using comm As New SqlClient.SqlCommand
                comm.Connection = BOS.Connection()
                comm.CommandType = CommandType.StoredProcedure
                comm.CommandText = "asp_addWOrder"
                With comm
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = #1/1/2001#
                    ' A new identifier is generated on every call.
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                    .Parameters.Add("@Summ", SqlDbType.Money).Value = Summa
                    .Parameters.Add("@Default", SqlDbType.Bit).Value = IsDefault
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' Status 2 is reported as a duplicate fee hold. With an employee code the
                    ' message names the employee, otherwise it uses the generic duplicate-code
                    ' text. Other status values are not checked.
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        If String.IsNullOrWhiteSpace(EmplCode) Then
                            Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, FeeHoldCode, QuataVik.Accountant.BusinessObjects.Resources.Resources.EmplFessHolds))
                        Else
                            Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.FeeHoldWithCodeForEmplAlreadyExists, EmplCode, FeeHoldCode))
                        End If
                    End If
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Updates one order identified by employee and fee hold through asp_editWOrder. TS must be
        ''' the bytes read with the row, so a row changed by someone else in the meantime is
        ''' rejected.
        ''' </summary>
        Public Sub Edit(EmplID As Integer, FeeHoldCode As String, Summa As Decimal, TS As Byte(), Optional IsDefault As Boolean = False)
            If IsDefault Then
                BOS.CS.UpdateDefaultAccrualForEmployee(EmplID, FeeHoldCode, #1/1/2001#)
            End If
            Using comm As New SqlClient.SqlCommand
                comm.Connection = BOS.Connection()
                comm.CommandType = CommandType.StoredProcedure
                comm.CommandText = "asp_editWOrder"
                With comm
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                    .Parameters.Add("@Summ", SqlDbType.Money).Value = Summa
                    .Parameters.Add("@Default", SqlDbType.Bit).Value = IsDefault
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' Zero rows reported by the procedure is raised as the row having changed
                    ' during editing.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End Using

        End Sub

        ''' <summary>
        ''' Deletes the order identified by employee and fee hold with the same TS check as Edit. It
        ''' makes no default-accrual update.
        ''' </summary>
        Public Sub Delete(EmplID As Integer, FeeHoldCode As String, TS() As Byte)
            Using comm As New SqlClient.SqlCommand
                comm.Connection = BOS.Connection()
                comm.CommandType = CommandType.StoredProcedure
                comm.CommandText = "asp_deleteWOrder"
                With comm
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' Zero rows reported means the row changed or was already removed, and is
                    ' raised as RowChangedWhenDeleted.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                    End If
                End With
            End Using
        End Sub


    End Class
End Namespace
