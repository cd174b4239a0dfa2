' Keeps an in-memory list of initial fixed-asset values per account code and year, read from
' FAINITVALUES, and writes changes through three stored procedures. FAInitValuesRow holds one
' record plus its eight-byte TS value, and Matched compares a row with a code-and-year key. The
' provider builds either an unfiltered SELECT sorted by year and then code, or a SELECT for one
' key. BeforeFillRows caches column ordinals, and ProcessDataReaderRow then uses them for each
' record. Edit and Delete send back the TS read with the row, and they raise an error when the
' procedure reports no affected row.
Imports QuataVik.Core

Namespace Directories
''' <summary>
''' Строка таблицы параметров Начальные значения основных средств.
''' </summary>
Public Class FAInitValuesRow
    Implements IMatchedUpdateKey

    ''' <summary>
    ''' Composite key for one row, in which both code and year must match; Matched and
    ''' MakeUpdatedSQLCommand both expect this object.
    ''' </summary>
    Public Class FAInitValuesRowKey
        Public Property Code As String
        Public Property Year As Integer
    End Class

    ''' <summary>
    ''' Счет
    ''' </summary>
    Public Property Code As String = ""

    ''' <summary>
    ''' Год
    ''' </summary>
    Public Property Year As Integer

    ''' <summary>
    ''' Начальное значение
    ''' </summary>
    Public Property InitValue As Decimal = 0

    Public TS(0 To 7) As Byte


    Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
        ' DirectCast throws InvalidCastException for any key that is not an FAInitValuesRowKey,
        ' and a Nothing key fails on the member access below.
        Dim fkey As FAInitValuesRowKey = DirectCast(key, FAInitValuesRowKey)
        Return fkey.Code = Code AndAlso fkey.Year = Year
    End Function

    Public Function Clone() As FAInitValuesRow
        ' TS is assigned by reference, so the clone and the original share one byte array, while
        ' the other properties are values or immutable strings.
        Return New FAInitValuesRow With {
            .Code = Code,
            .Year = Year,
            .InitValue = InitValue,
            .TS = TS
            }
    End Function
End Class
''' <summary>
''' Поставщик таблицы параметров Начальные значения основных средств.
''' </summary>
Public Class FAInitValuesDataProvider
    Inherits UpdatableDataProviderBase(Of FAInitValuesRow, BusinessObjectsServer)

    Friend Sub New(BOS As BusinessObjectsServer)
        MyBase.New(BOS)
    End Sub

    Private fCodeOrdinal As Integer
    Private fYearOrdinal As Integer
    Private fInitSummOrdinal As Integer
    Private fTSOrdinal As Integer

    Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
        Return InnerMakeUpdatedSQLCommand()
    End Function

    Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlClient.SqlCommand
        Return InnerMakeUpdatedSQLCommand(Key)
    End Function

    Private Year As Integer = 0

    Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
        Dim command = New SqlClient.SqlCommand
        With command
            .Connection = BOS.Connection
            .CommandText =
                " SELECT fCODE, fYEAR, fSUMM, fTS " &
                " FROM FAINITVALUES "

            ' With a key, the command selects only the rows for that code and year; without one,
            ' it returns the whole table sorted by year and then code.
            If Key IsNot Nothing Then
                .CommandText += " WHERE fCODE = @CODE AND fYEAR = @YEAR"
                Dim k = DirectCast(Key, FAInitValuesRow.FAInitValuesRowKey)
                .Parameters.Add("@CODE", SqlDbType.NChar, 2).Value = k.Code
                ' Year is sent as SmallInt, so a value outside -32768..32767 fails when the
                ' command runs.
                .Parameters.Add("@YEAR", SqlDbType.SmallInt).Value = k.Year
            Else
                .CommandText += " ORDER BY fYEAR, fCODE"
            End If
        End With
        Return command
    End Function

    Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
        With reader
            fCodeOrdinal = .GetOrdinal("fCODE")
            fYearOrdinal = .GetOrdinal("fYEAR")
            fInitSummOrdinal = .GetOrdinal("fSUMM")
            ' Ordinals are looked up once per reader so that ProcessDataReaderRow can read by
            ' index, which means this must run before the first row is processed.
            fTSOrdinal = .GetOrdinal("fTS")
        End With
    End Sub

    Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
        Dim row = New FAInitValuesRow
        With row
            .Code = reader.GetString(fCodeOrdinal)
            ' fYEAR is read as a 16-bit integer and widened to Integer.
            .Year = reader.GetInt16(fYearOrdinal)
            .InitValue = reader.GetDecimal(fInitSummOrdinal)
            ' Copies exactly eight bytes from the start of fTS into the row's TS array.
            reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
        End With
        MyBase.AddRow(row)
    End Sub

    Public Sub Add(Code As String, Year As Integer, Summa As Decimal)
        ' The cleaned code is both what gets stored and what appears in the duplicate-row message.
        Code = SettingsHelper.RemoveIllegalChars(Code)

        Using command As New SqlClient.SqlCommand
            With command
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addFAInitValue"

                With .Parameters
                    .Add("@CODE", SqlDbType.NChar, 2).Value = Code
                    .Add("@YEAR", SqlDbType.SmallInt).Value = Year
                    .Add("@SUMM", SqlDbType.Money).Value = Summa
                    .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                End With
                .ExecuteNonQuery()

                ' A status of 2 becomes a duplicate-row error naming the code and the table
                ' caption; any other status is accepted without an exception.
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(
                        String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, Resources.Resources.FAInitSumms))
                End If
            End With
        End Using
    End Sub

    Public Sub Edit(Code As String, Year As Integer, Summa As Decimal, TS() As Byte)
        Using command As New SqlClient.SqlCommand
            With command
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_editFAInitValue"

                With .Parameters
                    .Add("@CODE", SqlDbType.NChar, 2).Value = Code
                    .Add("@YEAR", SqlDbType.SmallInt).Value = Year
                    .Add("@SUMM", SqlDbType.Money).Value = Summa
                    .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                End With
                .ExecuteNonQuery()

                ' A @RowCount of 0 is raised as the RowChangedWhenEdited error; the caller
                ' supplies the TS it read with the row.
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                End If
            End With
        End Using
    End Sub

    Public Sub Delete(Code As String, Year As Integer, TS() As Byte)
        Using command As New SqlClient.SqlCommand
            With command
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteFAInitValue"

                With .Parameters
                    .Add("@CODE", SqlDbType.NChar, 2).Value = Code
                    .Add("@YEAR", SqlDbType.SmallInt).Value = Year
                    .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                End With
                .ExecuteNonQuery()

                ' Same check as in Edit, using the RowChangedWhenDeleted message.
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                End If
            End With
        End Using
    End Sub

End Class
End Namespace
