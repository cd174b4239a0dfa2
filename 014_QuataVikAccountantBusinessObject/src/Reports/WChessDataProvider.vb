' Builds a per-employee report of fee and hold totals over a date range. MakeSQLCommand selects
' employees with their position caption, optionally narrowed to one employee or one department.
' BeforeFillRows resolves column ordinals once, and ProcessDataReaderRow turns each record into a
' row whose totals start at zero. AfterFillRows then drops rows that are outside the optional
' selected-employee list or that have no entries between StartDate and EndDate. For each remaining
' employee it sums the entries into TotalFees, TotalHolds and one column per entry code, and
' records those code columns in DynamicColumns.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Engines.WGEngine
Imports System.Data.SqlClient


Namespace Reports

    Public Class WChessDataProvider
        Inherits DataProviderBase(Of WChessRow, BusinessObjectsServer)
        ''' <summary>
        ''' Rebuilt on every AfterFillRows with the distinct "OP"-prefixed entry codes found on kept
        ''' rows, in the order first met while walking the rows from last to first.
        ''' </summary>
        Public DynamicColumns As List(Of String)
        Public Property StartDate As Date
        Public Property EndDate As Date
        ''' <summary>
        ''' -1 turns off the employee filter in MakeSQLCommand; any other value, 0 included, is
        ''' matched against fEMPLID.
        ''' </summary>
        Public Property EmployeeID As Integer
        ''' <summary>
        ''' Blank or whitespace means no department filter; otherwise the value is bound as a
        ''' 3-character NChar parameter.
        ''' </summary>
        Public Property Department As String = ""

        ''' <summary>
        ''' Nothing passed to the constructor keeps every queried employee; a non-null list, even an
        ''' empty one, keeps only the IDs it contains, so an empty list removes every row.
        ''' </summary>
        Private IsForSelectedEmployees As Boolean = False
        Private ListOfSelectedEmployeesID As List(Of Integer)

        Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional SelectedRows As List(Of Integer) = Nothing)
            MyBase.New(BOS)
            LockMode = Core.LockReplacmentMode.ReadUnCommitted
            ListOfSelectedEmployeesID = SelectedRows
            IsForSelectedEmployees = SelectedRows IsNot Nothing
        End Sub


        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Dim SQLComm As New SqlClient.SqlCommand()

                With SQLComm
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .Connection = BOS.Connection

                    .CommandText = " SELECT E.fEMPLCODE AS fEMPLCODE, E.fEMPLID as fEMPLID, " & _
                                        "E.fCAPTION AS fCAPTION ," & _
                                        " E.fPOSITION AS fPOSITION, " & _
                                        "E.fDEPARTMENT AS fDEPARTMENT ," & _
                                        " E.fSOCCARDNUM AS fSOCCARDNUM, " & _
                                        "isnull(P.fCAPTION , '') AS PfCAPTION " & _
                                    " FROM EMPLOYEES AS E WITH(#Lock#)   " & _
                                          " LEFT OUTER JOIN POSITIONS AS P WITH(#Lock#)" & _
                                                        "                 ON (E.fPOSITION = P.fCODE) "
                    ' WHERE is added only when at least one filter is active, and AND only when
                    ' both are; e.g. EmployeeID 7 with Department "01" gives WHERE E.fEMPLID =
                    ' @EmplID AND E.fDEPARTMENT = @Department.
                    If EmployeeID <> -1 OrElse Not String.IsNullOrWhiteSpace(Department) Then

                        .CommandText &= " WHERE "
                        If EmployeeID <> -1 Then
                            .CommandText &= " E.fEMPLID = @EmplID "
                            .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                        End If

                        If Not String.IsNullOrWhiteSpace(Department) Then

                            If EmployeeID <> -1 Then
                                .CommandText &= " AND "
                            End If

                            .CommandText &= " E.fDEPARTMENT = @Department "
                            .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department

                        End If
                    End If
                End With

                Return SQLComm


        End Function

        Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)

            Dim wFeeHold As String
            Dim IsExclude As Boolean

            DynamicColumns = New List(Of String)
            ' Walks backwards so that removing the current row does not shift the rows still to be
            ' visited.
            For i As Integer = Rows.Count - 1 To 0 Step -1
                Dim wWChessRow As WChessRow
                wWChessRow = Rows(i)
                IsExclude = False
                If IsForSelectedEmployees Then
                    IsExclude = True
                    For Each SelectedRowID As Integer In ListOfSelectedEmployeesID
                        If SelectedRowID = wWChessRow.EmplID Then
                            IsExclude = False
                            Exit For
                        End If
                    Next
                End If

                If Not IsExclude Then
                    Dim wlstEntriesRow As List(Of WGEntriesRow)
                    wlstEntriesRow = BOS.CS.LoadWEntriesRows(wWChessRow.EmplID, StartDate, EndDate, "")
                    ' An employee with no entries in the period is dropped, and the loop below
                    ' does nothing for it.
                    If wlstEntriesRow.Count = 0 Then IsExclude = True
                    For Each wWGEntriesRow As WGEntriesRow In wlstEntriesRow
                        wFeeHold = wWGEntriesRow.FeeHold
                        ' Only non-zero amounts feed the totals. Codes 971 and 973 count as holds
                        ' and 951 goes to neither total. FHType "1", the listed 94x codes and
                        ' codes that SysFeeIsBenefit accepts count as fees unless FHCalcDue is
                        ' set. Every other code counts as a hold except 983, 987 and 989. Example:
                        ' 500 on 971 and 200 on 983 give TotalHolds 500.
                        If wWGEntriesRow.SummaR <> 0 Then
                            If wFeeHold = "971" OrElse wFeeHold = "973" Then
                                wWChessRow.TotalHolds += wWGEntriesRow.SummaR
                            ElseIf wFeeHold = "951" Then
                                'nothing
                            ElseIf wWGEntriesRow.FHType = "1" OrElse wFeeHold.Inlist({"941", "942", "943", "945"}) OrElse BOS.CS().SysFeeIsBenefit(wFeeHold) Then
                                If wWGEntriesRow.FHCalcDue = False Then
                                    wWChessRow.TotalFees += wWGEntriesRow.SummaR
                                End If

                            Else
                                If wFeeHold <> "983" AndAlso wFeeHold <> "987" AndAlso wFeeHold <> "989" Then
                                    wWChessRow.TotalHolds += wWGEntriesRow.SummaR
                                End If
                            End If
                        End If


                        ' Every entry, including zero amounts and codes left out of the totals,
                        ' also accumulates into a per-code column keyed "OP" plus the trimmed
                        ' code; two entries of 100 and 50 on "945" give row("OP945") = 150. The
                        ' comparisons above use the untrimmed code.
                        wFeeHold = "OP" & wFeeHold.Trim()

                        wWChessRow(wFeeHold) += wWGEntriesRow.SummaR
                        If Not DynamicColumns.Contains(wFeeHold) Then DynamicColumns.Add(wFeeHold)

                    Next
                End If
                If IsExclude Then
                    Rows.Remove(wWChessRow)
                End If
            Next
        End Sub


        Private fEmplIDOrdinal, fEmplTabCodeOrdinal, fEmployeeNameOrdinal, fSocCardNumOrdinal, fOptionPositionOrdinal, _
         fOptionCheckPositionOrdinal, fDepartmentOrdinal As Integer

        ''' <summary>
        ''' Ordinals are looked up once per reader and kept in the fields above for
        ''' ProcessDataReaderRow to use on each record.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal [reader] As System.Data.SqlClient.SqlDataReader)
            With reader
                fEmplIDOrdinal = .GetOrdinal("fEMPLID")
                fEmplTabCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fEmployeeNameOrdinal = .GetOrdinal("fCAPTION")
                fDepartmentOrdinal = .GetOrdinal("fDEPARTMENT")
                fSocCardNumOrdinal = .GetOrdinal("fSOCCARDNUM")
                fOptionPositionOrdinal = .GetOrdinal("fPOSITION")
                fOptionCheckPositionOrdinal = .GetOrdinal("PfCAPTION")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal [reader] As System.Data.SqlClient.SqlDataReader)
            Dim wWChessRow As WChessRow
            wWChessRow = New WChessRow
            With [reader]
                wWChessRow.EmplID = .GetInt32(fEmplIDOrdinal)
                wWChessRow.EmplTabCode = .GetString(fEmplTabCodeOrdinal)
                wWChessRow.EmployeeName = .GetString(fEmployeeNameOrdinal)
                wWChessRow.Department = .GetString(fDepartmentOrdinal)
                wWChessRow.SocCardNum = .GetString(fSocCardNumOrdinal)
                wWChessRow.PositionCode = .GetString(fOptionPositionOrdinal)
                ' PfCAPTION is ISNULL-wrapped in the query, so an employee without a matching
                ' POSITIONS row yields an empty string instead of DBNull.
                wWChessRow.Position = .GetString(fOptionCheckPositionOrdinal)
                ' Totals start at zero because AfterFillRows only adds to them.
                wWChessRow.TotalFees = 0
                wWChessRow.TotalHolds = 0
            End With
            AddRow(wWChessRow)
        End Sub


    End Class

End Namespace
