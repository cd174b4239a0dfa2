' Loads, adds, edits, renames and deletes WTABELS records over the connection supplied by
' BusinessObjectsServer. Reading runs through the base class overrides: a SELECT is built with an
' optional fHOURS filter and an optional code filter, BeforeFillRows caches column ordinals for
' the reader, and ProcessDataReaderRow turns each record into a WTabelsRow passed to AddRow.
' Writes call stored procedures, and their output parameters are turned into ASException messages.
' Validate and ValidateYear check input without touching the database, while ValidateDelete
' queries WFEESHOLDS and WENTRIES and is run by Delete and EditOnlyTabelCode before their
' procedures.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.IHelpFunctions
Imports System.Data
Imports QuataVik.Accountant.BusinessObjects.Helper
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports System.ComponentModel

Namespace Directories
Public Class WTabelsDataProvider
    Inherits UpdatableDataProviderBase(Of WTabelsRow, BusinessObjectsServer)

    ''' <summary>
    ''' Column positions are found by BeforeFillRows and read by ProcessDataReaderRow for every row,
    ''' so they are valid only for the reader they were taken from.
    ''' </summary>
    Private fCodeOrdinal As Integer
    Private fCaptionOrdinal As Integer
    Private fYearOrdinal As Integer
    Private fHoursOrdinal As Integer

    Private fMonth01Ordinal As Integer
    Private fMonth02Ordinal As Integer
    Private fMonth03Ordinal As Integer
    Private fMonth04Ordinal As Integer
    Private fMonth05Ordinal As Integer
    Private fMonth06Ordinal As Integer
    Private fMonth07Ordinal As Integer
    Private fMonth08Ordinal As Integer
    Private fMonth09Ordinal As Integer
    Private fMonth10Ordinal As Integer
    Private fMonth11Ordinal As Integer
    Private fMonth12Ordinal As Integer
    Private fAutoCheckOrdinal As Integer
    Private fVersionOrdinal As Integer
    Private fTSOrdinal As Integer
    ''' <summary>
    ''' Set once in the constructor. When False, every query this provider builds leaves out records
    ''' whose fHOURS equals 1.
    ''' </summary>
    Private mIncludeDailyTabel As Boolean

    ''' <summary>
    ''' Declared Friend, so instances are created only inside this assembly; the flag chosen here
    ''' fixes the fHOURS filter for the provider's lifetime.
    ''' </summary>
    Friend Sub New(BOS As BusinessObjectsServer, IncludeDailyTabel As Boolean)
        MyBase.New(BOS)
        mIncludeDailyTabel = IncludeDailyTabel
    End Sub

    ''' <summary>
    ''' The full-list query is the keyed query with no key, so both share one column list and one
    ''' filter.
    ''' </summary>
    Protected Overrides Function MakeSQLCommand() As SqlCommand
        Return InnerMakeUpdatedSQLCommand()
    End Function


    Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlCommand
        Return InnerMakeUpdatedSQLCommand(Key)
    End Function

    Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlCommand
        Dim cmd As New SqlCommand

        With cmd
            .Connection = BOS.Connection()


            .CommandText = " SELECT fCODE, fCAPTION, fYEAR, fHOURS, fMONTH01, fMONTH02, fMONTH03, fMONTH04, fMONTH05 " &
                " , fMONTH01, fMONTH02, fMONTH03, fMONTH04, fMONTH05, fMONTH06 " &
                " , fMONTH07, fMONTH08, fMONTH09, fMONTH10, fMONTH11, fMONTH12, fAUTOCHECK, fVERSION, fTS " &
                " FROM WTABELS "
            If Not mIncludeDailyTabel Then
                .CommandText = .CommandText & " WHERE fHOURS <> 1 "
            End If
            ' The conjunction depends on the flag because the fHOURS clause above opens the WHERE
            ' only when the flag is False.
            If Key IsNot Nothing Then
                .CommandText = .CommandText & If(mIncludeDailyTabel, " WHERE ", " AND ") &
                    " fCODE = @CODE "
                ' The key is converted with CStr and sent as a two-character NChar parameter
                ' rather than being spliced into the text.
                cmd.Parameters.Add("@CODE", SqlDbType.NChar, 2).Value = CStr(Key)
            Else
                ' Only the unkeyed list gets an ORDER BY on fCODE.
                .CommandText = .CommandText & " ORDER BY fCODE"
            End If
        End With

        Return cmd
    End Function


    ''' <summary>
    ''' Looks each column up by name once per reader. If a listed column is missing from the result,
    ''' GetOrdinal throws before any row is read.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(reader As SqlDataReader)
        With reader
            fCodeOrdinal = .GetOrdinal("fCODE")
            fCaptionOrdinal = .GetOrdinal("fCAPTION")
            fYearOrdinal = .GetOrdinal("fYEAR")
            fHoursOrdinal = .GetOrdinal("fHOURS")
            fAutoCheckOrdinal = .GetOrdinal("fAUTOCHECK")
            fVersionOrdinal = .GetOrdinal("fVERSION")
            fMonth01Ordinal = .GetOrdinal("fMONTH01")
            fMonth02Ordinal = .GetOrdinal("fMONTH02")
            fMonth03Ordinal = .GetOrdinal("fMONTH03")
            fMonth04Ordinal = .GetOrdinal("fMONTH04")
            fMonth05Ordinal = .GetOrdinal("fMONTH05")
            fMonth06Ordinal = .GetOrdinal("fMONTH06")
            fMonth07Ordinal = .GetOrdinal("fMONTH07")
            fMonth08Ordinal = .GetOrdinal("fMONTH08")
            fMonth09Ordinal = .GetOrdinal("fMONTH09")
            fMonth10Ordinal = .GetOrdinal("fMONTH10")
            fMonth11Ordinal = .GetOrdinal("fMONTH11")
            fMonth12Ordinal = .GetOrdinal("fMONTH12")
            fTSOrdinal = .GetOrdinal("fTS")
        End With
    End Sub

    ''' <summary>
    ''' The typed getters need matching column types: fYEAR, the twelve month columns and fVERSION
    ''' must be smallint for GetInt16, fHOURS must be decimal and fAUTOCHECK must be bit. A NULL in
    ''' any of these columns throws, because no IsDBNull check is made.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(reader As SqlDataReader)
        Dim Row As New WTabelsRow

        With Row
            .Code = reader.GetString(fCodeOrdinal)
            .Caption = reader.GetString(fCaptionOrdinal)
            .Year = reader.GetInt16(fYearOrdinal)
            .Hours = reader.GetDecimal(fHoursOrdinal)

            .Month1 = reader.GetInt16(fMonth01Ordinal)
            .Month2 = reader.GetInt16(fMonth02Ordinal)
            .Month3 = reader.GetInt16(fMonth03Ordinal)
            .Month4 = reader.GetInt16(fMonth04Ordinal)
            .Month5 = reader.GetInt16(fMonth05Ordinal)
            .Month6 = reader.GetInt16(fMonth06Ordinal)
            .Month7 = reader.GetInt16(fMonth07Ordinal)
            .Month8 = reader.GetInt16(fMonth08Ordinal)
            .Month9 = reader.GetInt16(fMonth09Ordinal)
            .Month10 = reader.GetInt16(fMonth10Ordinal)
            .Month11 = reader.GetInt16(fMonth11Ordinal)
            .Month12 = reader.GetInt16(fMonth12Ordinal)
            .Version = reader.GetInt16(fVersionOrdinal)
            .AutoCheck = reader.GetBoolean(fAutoCheckOrdinal)

            ' Copies up to eight bytes of fTS into the row's TS buffer, which must already hold at
            ' least eight bytes; the TS parameters of Edit, Delete and EditOnlyTabelCode are
            ' likewise VarBinary 8.
            reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
        End With

        AddRow(Row)
    End Sub

    Public Overloads Sub Add(Code As String, Caption As String, Year As Integer, Hours As Decimal,
                             AutoCheck As Boolean, Version As Integer,
                             MonthsRows As BindingList(Of WMonthsRow))
        ' Code and Caption are cleaned before sending, so the stored code, and the code shown in a
        ' duplicate error, can differ from what the caller passed.
        Code = SettingsHelper.RemoveIllegalChars(Code)
        Caption = SettingsHelper.RemoveIllegalChars(Caption)
        Using cmd As SqlCommand = New SqlCommand()
            With cmd
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addWTabel"

                With cmd
                    .Parameters.Add("@CODE", SqlDbType.NChar, 2).Value = Code
                    .Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption
                    ' Year and the month counts go as SmallInt and Hours as SmallMoney, so values
                    ' outside those SQL ranges fail when the command runs. ValidateYear's range of
                    ' 1 to 9999 fits within SmallInt.
                    .Parameters.Add("@YEAR", SqlDbType.SmallInt).Value = Year
                    .Parameters.Add("@HOURS", SqlDbType.SmallMoney).Value = Hours
                    .Parameters.Add("@MONTH01", SqlDbType.SmallInt).Value = MonthsRows(0).Days
                    .Parameters.Add("@MONTH02", SqlDbType.SmallInt).Value = MonthsRows(1).Days
                    .Parameters.Add("@MONTH03", SqlDbType.SmallInt).Value = MonthsRows(2).Days
                    .Parameters.Add("@MONTH04", SqlDbType.SmallInt).Value = MonthsRows(3).Days
                    .Parameters.Add("@MONTH05", SqlDbType.SmallInt).Value = MonthsRows(4).Days
                    .Parameters.Add("@MONTH06", SqlDbType.SmallInt).Value = MonthsRows(5).Days
                    .Parameters.Add("@MONTH07", SqlDbType.SmallInt).Value = MonthsRows(6).Days
                    .Parameters.Add("@MONTH08", SqlDbType.SmallInt).Value = MonthsRows(7).Days
                    .Parameters.Add("@MONTH09", SqlDbType.SmallInt).Value = MonthsRows(8).Days
                    .Parameters.Add("@MONTH10", SqlDbType.SmallInt).Value = MonthsRows(9).Days
                    .Parameters.Add("@MONTH11", SqlDbType.SmallInt).Value = MonthsRows(10).Days
                    .Parameters.Add("@MONTH12", SqlDbType.SmallInt).Value = MonthsRows(11).Days
                    .Parameters.Add("@AutoCheck", SqlDbType.Bit).Value = AutoCheck
                    .Parameters.Add("@Version", SqlDbType.SmallInt).Value = Version
                    ' @Status is read after the call. Only the value 2 is acted on, as a duplicate
                    ' code, and any other value is treated as success.
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(
                            String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, QuataVik.Accountant.BusinessObjects.Resources.Resources.Tabel))
                    End If
                End With
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Uses the same procedure and checks as the list overload, but takes the twelve month counts
    ''' as separate arguments, so no list length applies.
    ''' </summary>
    Public Overloads Sub Add(Code As String, Caption As String, Year As Integer, Hours As Decimal,
                             Month01 As Integer, Month02 As Integer, Month03 As Integer, Month04 As Integer, Month05 As Integer,
                             Month06 As Integer, Month07 As Integer, Month08 As Integer, Month09 As Integer, Month10 As Integer,
                             Month11 As Integer, Month12 As Integer, AutoCheck As Boolean, Version As Integer)
        Code = SettingsHelper.RemoveIllegalChars(Code)
        Caption = SettingsHelper.RemoveIllegalChars(Caption)
        Using cmd As SqlCommand = New SqlCommand()
            With cmd
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addWTabel"

                With cmd
                    .Parameters.Add("@CODE", SqlDbType.NChar, 2).Value = Code
                    .Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@YEAR", SqlDbType.SmallInt).Value = Year
                    .Parameters.Add("@HOURS", SqlDbType.SmallMoney).Value = Hours
                    .Parameters.Add("@MONTH01", SqlDbType.SmallInt).Value = Month01
                    .Parameters.Add("@MONTH02", SqlDbType.SmallInt).Value = Month02
                    .Parameters.Add("@MONTH03", SqlDbType.SmallInt).Value = Month03
                    .Parameters.Add("@MONTH04", SqlDbType.SmallInt).Value = Month04
                    .Parameters.Add("@MONTH05", SqlDbType.SmallInt).Value = Month05
                    .Parameters.Add("@MONTH06", SqlDbType.SmallInt).Value = Month06
                    .Parameters.Add("@MONTH07", SqlDbType.SmallInt).Value = Month07
                    .Parameters.Add("@MONTH08", SqlDbType.SmallInt).Value = Month08
                    .Parameters.Add("@MONTH09", SqlDbType.SmallInt).Value = Month09
                    .Parameters.Add("@MONTH10", SqlDbType.SmallInt).Value = Month10
                    .Parameters.Add("@MONTH11", SqlDbType.SmallInt).Value = Month11
                    .Parameters.Add("@MONTH12", SqlDbType.SmallInt).Value = Month12
                    .Parameters.Add("@AutoCheck", SqlDbType.Bit).Value = AutoCheck
                    .Parameters.Add("@Version", SqlDbType.SmallInt).Value = Version
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(
                            String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, QuataVik.Accountant.BusinessObjects.Resources.Resources.Tabel))
                    End If
                End With
            End With
        End Using
    End Sub
    ''' <summary>
    ''' The checks run in order and stop at the first failure: code, caption, hours, year, then each
    ''' month row. Only Hours equal to 0 is rejected, so negative hours pass. An empty MonthsRows
    ''' passes the loop, while a row with zero or negative days fails. The number of rows is not
    ''' checked here, although Add and Edit read twelve.
    ''' </summary>
    Public Sub Validate(Code As String, Caption As String, Year As Integer, Hours As Decimal,
                        MonthsRows As BindingList(Of WMonthsRow))
        If String.IsNullOrWhiteSpace(Code) Then
            Throw New ASException(QuataVik.Core.Resources.ValidateEmptyCode)
        End If
        If String.IsNullOrWhiteSpace(Caption) Then
            Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.ValidateEmptyName)
        End If
        If Hours = 0 Then
            Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.TabelInvalidHourCount)
        End If
        ValidateYear(Year)
        For Each Row In MonthsRows
            If Row.Days <= 0 Then
                Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.TabelInvalidMonth)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Accepts 1 through 9999 inclusive. A year of 0 or 10000 throws, with the bounds 1 and 9999
    ''' formatted into the message.
    ''' </summary>
    Sub ValidateYear(year As Integer)
        If year < 1 OrElse year > 9999 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.InvalidNumberLength, QuataVik.Core.Resources.Year, 1, 9999))
        End If
    End Sub

    ''' <summary>
    ''' Unlike Add, this method sends Code and Caption as given, without RemoveIllegalChars. Month
    ''' counts are read from MonthsRows by index 0 to 11, as in Add.
    ''' </summary>
    Public Overloads Sub Edit(Code As String, Caption As String, Year As Integer, Hours As Decimal,
                              AutoCheck As Boolean, Version As Integer, MonthsRows As BindingList(Of WMonthsRow), TS() As Byte)
        Using cmd As SqlCommand = New SqlCommand()
            With cmd
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_editWTabel"

                With cmd
                    .Parameters.Add("@CODE", SqlDbType.NChar, 2).Value = Code
                    .Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@YEAR", SqlDbType.SmallInt).Value = Year
                    .Parameters.Add("@HOURS", SqlDbType.SmallMoney).Value = Hours

                    .Parameters.Add("@MONTH01", SqlDbType.SmallInt).Value = MonthsRows(0).Days
                    .Parameters.Add("@MONTH02", SqlDbType.SmallInt).Value = MonthsRows(1).Days
                    .Parameters.Add("@MONTH03", SqlDbType.SmallInt).Value = MonthsRows(2).Days
                    .Parameters.Add("@MONTH04", SqlDbType.SmallInt).Value = MonthsRows(3).Days
                    .Parameters.Add("@MONTH05", SqlDbType.SmallInt).Value = MonthsRows(4).Days
                    .Parameters.Add("@MONTH06", SqlDbType.SmallInt).Value = MonthsRows(5).Days
                    .Parameters.Add("@MONTH07", SqlDbType.SmallInt).Value = MonthsRows(6).Days
                    .Parameters.Add("@MONTH08", SqlDbType.SmallInt).Value = MonthsRows(7).Days
                    .Parameters.Add("@MONTH09", SqlDbType.SmallInt).Value = MonthsRows(8).Days
                    .Parameters.Add("@MONTH10", SqlDbType.SmallInt).Value = MonthsRows(9).Days
                    .Parameters.Add("@MONTH11", SqlDbType.SmallInt).Value = MonthsRows(10).Days
                    .Parameters.Add("@MONTH12", SqlDbType.SmallInt).Value = MonthsRows(11).Days

                    .Parameters.Add("@AutoCheck", SqlDbType.Bit).Value = AutoCheck
                    .Parameters.Add("@Version", SqlDbType.SmallInt).Value = Version
                    ' TS is sent as an eight-byte VarBinary alongside the new values.
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    ' A RowCount of 0 from the procedure becomes the RowChangedWhenEdited error;
                    ' any other count is treated as success.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End With
        End Using
    End Sub

    Public Sub ValidateDelete(Code As String)
        Using cmd = New SqlCommand()
            With cmd
                .Connection = BOS.Connection()
                .CommandText = " IF EXISTS(SELECT * FROM WFEESHOLDS " &
                    " WHERE fTABCODE = @TabCode) " &
                    " SELECT 1 ELSE SELECT 0 "
                With .Parameters
                    .Add("@TabCode", SqlDbType.NChar, 2).Value = Code
                End With
                ' The IF EXISTS batch returns 1 or 0, so any positive value means at least one
                ' referencing row exists.
                If CShort(.ExecuteScalar()) > 0 Then
                    Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.TabelExists)
                End If
                .CommandText = " IF EXISTS(SELECT * FROM WENTRIES " &
                       " WHERE fTABCODE = @TabCode) " &
                       " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar()) > 0 Then
                    Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.ExistWEntriesRowWithTabel)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' ValidateDelete runs first on its own command, so a referenced code throws before
    ''' asp_deleteWTabel is called. A RowCount of 0 from the procedure then becomes
    ''' RowChangedWhenDeleted.
    ''' </summary>
    Public Sub Delete(Code As String, TS() As Byte)
        ValidateDelete(Code)
        Using cmd As SqlCommand = New SqlCommand()
            With cmd
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteWTabel"
                With cmd
                    .Parameters.Add("@CODE", SqlDbType.NChar, 2).Value = Code
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                    End If
                End With
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Renaming a code is refused under the same rule as deleting: ValidateDelete(OldCode) throws
    ''' if any WFEESHOLDS or WENTRIES row still uses the old code.
    ''' </summary>
    Public Sub EditOnlyTabelCode(OldCode As String, NewCode As String, TS() As Byte)
        ValidateDelete(OldCode)
        Using cmd As SqlCommand = New SqlCommand()
            With cmd
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_EditOnlyTabelCode"
                With cmd
                    .Parameters.Add("@OldCode", SqlDbType.NChar, 2).Value = OldCode
                    .Parameters.Add("@NewCode", SqlDbType.NChar, 2).Value = NewCode

                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    ' @Status is checked before @RowCount, so a NewCode that already exists gives
                    ' the duplicate-code error even when RowCount is also 0.
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(
                            String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, NewCode, QuataVik.Accountant.BusinessObjects.Resources.Resources.Tabel))
                    End If
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End With
        End Using
    End Sub

End Class
End Namespace
