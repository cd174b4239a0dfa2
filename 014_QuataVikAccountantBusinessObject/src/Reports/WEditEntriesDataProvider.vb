' Loads wage entry rows for editing from WENTRIES, joined to EMPLOYEES and WFEESHOLDS, with a
' fee/hold condition built by StringExtension.CreateListCondition from a fixed code list. Without
' a key, one query builder selects a StartDate–EndDate range, optionally for a single employee.
' With a key, it selects only the entry identified by that key, so an updated row can be reloaded.
' BeforeFillRows caches column ordinals from the reader, and ProcessDataReaderRow uses them to
' turn each record into a WEditEntriesRow. AfterFillRows then sets each row's Entries flag from
' its Base guid.
Imports QuataVik.Core
Imports System.Data.SqlClient


Namespace Reports
    Public Class WEditEntriesDataProvider
        Inherits UpdatableDataProviderBase(Of WEditEntriesRow, BusinessObjectsServer)

        ''' <summary>
        ''' Column positions cached by BeforeFillRows so each record is read by index rather than by
        ''' name.
        ''' </summary>
        Private fEntryDateOrdinal As Integer
        Private fFactDateOrdinal As Integer
        Private fVacDateOrdinal As Integer
        Private fDepartmentOrdinal As Integer
        Private fEmployeeCodeOrdinal As Integer
        Private fEmplIdOrdinal As Integer
        Private fEmployeeNameOrdinal As Integer
        Private fFeeHoldCaptionOrdinal As Integer
        Private fFeeHoldCodeOrdinal As Integer
        Private fAccOrdinal As Integer
        Private fAccCorrOrdinal As Integer
        Private fSummaROrdinal As Integer
        Private fSummaOrdinal As Integer
        Private fBaseOrdinal As Integer
        Private fOPISNOrdinal As Integer
        Private fHoursOrdinal As Integer
        Private fDaysOrdinal As Integer
        Private fGenHoursOrdinal As Integer
        Private fGenDaysOrdinal As Integer
        Private fFHTypeOrdinal As Integer
        Private fFHVarrsOrdinal As Integer
        Private fCoeffOrdinal As Integer
        Private fTabCodeOrdinal As Integer

        ''' <summary>
        ''' Inclusive bounds (SQL BETWEEN) on W.fDATE, used only by the list query and sent as
        ''' SmallDateTime, which keeps minute precision.
        ''' </summary>
        Public Property StartDate As Date
        Public Property EndDate As Date


        Public Property EmployeeID As Integer

        Friend Sub New(BOS As BusinessObjectsServer, EmplID As Integer)
            MyBase.new(BOS)

            ' The query text writes its table hints as #Lock# markers, so it is paired with this
            ' lock replacement mode.
            LockMode = LockReplacmentMode.ReadUnCommitted

            If (EmployeeID <> -1) Then
                EmployeeID = EmplID
            End If

        End Sub



        ''' <summary>
        ''' The list and the single-row reload share one builder, so both return exactly the columns
        ''' BeforeFillRows expects.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function


        Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function


        ''' <summary>
        ''' Key Nothing gives the date-range list; a WEditEntriesRowKey gives the entry with that
        ''' OPISN, employee, department and fee/hold code.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlCommand

            Dim SqlComm As SqlCommand = New SqlCommand

            With SqlComm
                ' Timeout and connection come from the server object; the command is neither
                ' opened nor disposed here.
                .CommandTimeout = Me.BOS.ReportQueryTimeout
                .Connection = Me.BOS.Connection
                ' Every alias here must match a name looked up in BeforeFillRows, or GetOrdinal
                ' fails when rows are read.
                .CommandText = " SELECT W.fDATE,W.fFACTDATE, W.fVACDATE, W.fEMPLID as fEMPLID," _
                                    & " W.fDEPARTMENT , E.fEMPLCODE as fEMPLCODE, E.fCAPTION AS EMPLNAME," _
                                    & " W.fFEEHOLD AS fFEEHOLD , WF.fCAPTION AS FeeHoldfCAPTION, W.fACC AS fACC, W.fACCCORR AS fACCCORR," _
                                    & " W.fSUMMR AS fSUMMR , W.fSUMM, W.fOPISN AS fOPISN, W.fBASE AS fBASE, W.fHOURS, W.fDAYS, W.fGENDAYS, W.fGENHOURS ," _
                                    & " W.fFHTYPE AS fFHTYPE, W.fFHVARRS, W.fTABCODE AS fTABCODE, W.fCOEFF " _
                                    & " FROM WENTRIES AS W WITH(#Lock#) " _
                                    & String.Format("   LEFT OUTER JOIN EMPLOYEES AS E WITH(#Lock#) " _
                                                        & "                ON (W.fEMPLID = E.fEMPLID) " _
                                                        & "   LEFT OUTER JOIN WFEESHOLDS AS WF WITH(#Lock#) " _
                                                        & "                ON (W.fFEEHOLD = WF.fCODE) " _
                                                        & " WHERE {0}", StringExtension.CreateListCondition("- 905 951 971 943 948 904 900 903 906 989 911", "W.fFEEHOLD", " ", False))
                ' The key branch uses no date range, so the entry is found whatever StartDate and
                ' EndDate hold.
                If Key IsNot Nothing Then
                    ' Any key that is not a WEditEntriesRowKey makes DirectCast throw
                    ' InvalidCastException.
                    Dim WKey As WEditEntriesRowKey = DirectCast(Key, WEditEntriesRowKey)
                    .CommandText &= " AND W.fOPISN = @OPISN AND W.fEMPLID = @EmplID " _
                                    & " AND W.fDEPARTMENT = @Department AND W.fFEEHOLD = @FeeHold "
                    .Parameters.Add("@OPISN", SqlDbType.UniqueIdentifier).Value = WKey.OPISN
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = WKey.EmplID
                    ' Department and fee/hold code are bound as 3-character NChar values.
                    .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = WKey.Department
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = WKey.FeeHoldCode
                Else
                    .CommandText &= " AND W.fDATE BETWEEN @StartDate AND @EndDate "

                    If EmployeeID <> -1 Then
                        .CommandText &= " AND W.fEMPLID = @EmplID "
                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                    End If
                    ' Sorted only by fact date, so entries sharing a fact date come back in no
                    ' fixed order.
                    .CommandText &= " ORDER BY W.fFACTDATE "

                    ' Added after the text is complete; SQL Server binds these parameters by name,
                    ' so their order does not matter.
                    .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate

                End If
            End With
            Return SqlComm
        End Function


        ''' <summary>
        ''' Must run before ProcessDataReaderRow, against the same reader; GetOrdinal throws
        ''' IndexOutOfRangeException for any alias missing from the query.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As SqlDataReader)
            With reader
                fEntryDateOrdinal = .GetOrdinal("fDATE")
                fFactDateOrdinal = .GetOrdinal("fFACTDATE")
                fVacDateOrdinal = .GetOrdinal("fVACDATE")
                fDepartmentOrdinal = .GetOrdinal("fDEPARTMENT")
                fEmployeeCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fEmplIdOrdinal = .GetOrdinal("fEMPLID")
                fEmployeeNameOrdinal = .GetOrdinal("EMPLNAME")
                fFeeHoldCaptionOrdinal = .GetOrdinal("FeeHoldfCAPTION")
                fFeeHoldCodeOrdinal = .GetOrdinal("fFEEHOLD")
                fAccOrdinal = .GetOrdinal("fACC")
                fAccCorrOrdinal = .GetOrdinal("fACCCORR")
                fSummaROrdinal = .GetOrdinal("fSUMMR")
                fSummaOrdinal = .GetOrdinal("fSUMM")

                fBaseOrdinal = .GetOrdinal("fBASE")
                fOPISNOrdinal = .GetOrdinal("fOPISN")
                fHoursOrdinal = .GetOrdinal("fHOURS")
                fDaysOrdinal = .GetOrdinal("fDAYS")
                fGenHoursOrdinal = .GetOrdinal("fGENHOURS")
                fGenDaysOrdinal = .GetOrdinal("fGENDAYS")
                fFHTypeOrdinal = .GetOrdinal("fFHTYPE")
                fFHVarrsOrdinal = .GetOrdinal("fFHVARRS")
                fTabCodeOrdinal = .GetOrdinal("fTABCODE")
                fCoeffOrdinal = .GetOrdinal("fCOEFF")

            End With
        End Sub

        ''' <summary>
        ''' Makes one CheckEntriesByISN call per loaded row with its Base guid, so N rows cost N
        ''' extra calls.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)
            For Each Row In Me.Rows
                Row.Entries = Me.BOS.CS.CheckEntriesByISN(Row.Base)

            Next
        End Sub


        ''' <summary>
        ''' Maps one record to a new WEditEntriesRow and adds it through AddRow.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(reader As SqlDataReader)
            Dim NewRow As New WEditEntriesRow
            With NewRow
                .EntryDate = reader.GetDateTime(fEntryDateOrdinal)
                .FactDate = reader.GetDateTime(fFactDateOrdinal)
                ' A null fVACDATE leaves VacDate without a value, since Nothing on a Date? means
                ' no value.
                If reader.IsDBNull(reader.GetOrdinal("fVACDATE")) Then
                    .VacDate = Nothing
                Else
                    .VacDate = reader.GetDateTime(fVacDateOrdinal)
                End If
                ' Only fVACDATE, EMPLNAME and FeeHoldfCAPTION are null-checked; a null in any
                ' other column makes its typed getter throw.
                .EmplID = reader.GetInt32(fEmplIdOrdinal)
                .EmployeeCode = reader.GetString(fEmployeeCodeOrdinal)
                If Not reader.IsDBNull(fEmployeeNameOrdinal) Then
                    .EmployeeName = reader.GetString(fEmployeeNameOrdinal)
                End If
                .Department = reader.GetString(fDepartmentOrdinal)
                .FeeHoldCode = reader.GetString(fFeeHoldCodeOrdinal)
                If Not reader.IsDBNull(fFeeHoldCaptionOrdinal) Then
                    .FeeHoldName = reader.GetString(fFeeHoldCaptionOrdinal)
                End If
                .AccDb = reader.GetString(fAccOrdinal)
                .AccCr = reader.GetString(fAccCorrOrdinal)
                .SummaR = reader.GetDecimal(fSummaROrdinal)
                .Summ = reader.GetDecimal(fSummaOrdinal)
                ' Base is later passed to CheckEntriesByISN in AfterFillRows, and OPISN is part of
                ' the key that Matched compares.
                .Base = reader.GetGuid(fBaseOrdinal)
                .OPISN = reader.GetGuid(fOPISNOrdinal)
                .Hours = reader.GetDecimal(fHoursOrdinal)
                .Days = reader.GetDecimal(fDaysOrdinal)
                .GenHours = reader.GetDecimal(fGenHoursOrdinal)
                .GenDays = reader.GetDecimal(fGenDaysOrdinal)
                .FHType = reader.GetString(fFHTypeOrdinal)
                .FHVarrs = reader.GetBoolean(fFHVarrsOrdinal)
                .TabCode = reader.GetString(fTabCodeOrdinal)
                .Coeff = reader.GetDecimal(fCoeffOrdinal)

            End With
            AddRow(NewRow)
        End Sub
    End Class
End Namespace
