' Loads, adds, edits and deletes formula records in the FORMULAS table, and evaluates formulas
' through the server's formula engine. Reads go through the base provider: MakeSQLCommand or
' MakeUpdatedSQLCommand builds the query, BeforeFillRows caches column ordinals, and
' ProcessDataReaderRow turns each record into a FormulasRow. Writes call stored procedures on the
' shared BOS connection. Edit and Delete pass the row's 8-byte TS value and treat zero affected
' rows as a concurrent change. Calculate and CalculateList either collect error messages or
' rethrow them as ASException.
Imports System.Data
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace Directories
    Public Class FormulasDataProvider
        Inherits UpdatableDataProviderBase(Of FormulasRow, BusinessObjectsServer)


        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Column positions are filled by BeforeFillRows and read by ProcessDataReaderRow, so the
        ''' former must run before any row is processed.
        ''' </summary>
        Dim fCodeOrdinal As Integer
        Dim fCaptionOrdinal As Integer
        Dim fExpressionOrdinal As Integer
        Dim fTSOrdinal As Integer

        Protected Overrides ReadOnly Property CommandBehaviorFlag() As CommandBehavior
            Get
                ' With sequential access each column has to be read in ascending ordinal order,
                ' which is why ProcessDataReaderRow reads the columns in the same order the SELECT
                ' lists them.
                Return CommandBehavior.SequentialAccess
            End Get
        End Property

        Protected Overrides Function MakeSQLCommand() As SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        ''' <summary>
        ''' With no key the command returns every formula sorted by code. With a key it returns only
        ''' the row whose code matches. The key must be a String, or DirectCast throws.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlCommand
            Dim Result As New SqlCommand
            With Result
                .Connection = BOS.Connection
                .CommandText = " SELECT   fCODE, fCAPTION, fEXPRESSION, fTS " & _
                               " FROM FORMULAS "
                If Key Is Nothing Then
                    .CommandText += " ORDER BY fCODE "
                Else
                    .CommandText += " WHERE fCODE = @Code "
                    .Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = DirectCast(Key, String)
                End If
            End With
            Return Result
        End Function

        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                fCodeOrdinal = .GetOrdinal("fCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fExpressionOrdinal = .GetOrdinal("fEXPRESSION")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim _NewRow As New FormulasRow
            With _NewRow
                .Code = reader.GetString(fCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Expression = reader.GetString(fExpressionOrdinal)
                ' Copies the 8-byte row version straight into the TS array that the row already
                ' allocates, so no new array is created.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            AddRow(_NewRow)
        End Sub


        Public Sub Add(ByVal Code As String, ByVal Caption As String, ByVal Expression As String)
            ' All three values pass through RemoveIllegalChars before insert, unlike Edit, which
            ' sends its arguments as given.
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Expression = SettingsHelper.RemoveIllegalChars(Expression)
            Using InsertCommand As New SqlClient.SqlCommand
                With InsertCommand
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addFormula"
                    With .Parameters
                        .Add("@Code", SqlDbType.NVarChar, 20).Value = Code
                        .Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                        .Add("@Expression", SqlDbType.NVarChar, Expression.Length).Value = Expression
                        .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With
                    .ExecuteNonQuery()
                    ' The procedure reports status 2 when the code is already taken. That case is
                    ' turned into a duplicate-code error, and other status values pass silently.
                    If CInt(.Parameters.Item("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, Code, Core.Resources.Formula))
                    End If
                End With
            End Using
        End Sub

        ''' <summary>
        ''' The TS argument is the version read earlier. If the row has changed since then, the
        ''' procedure updates nothing, and the zero row count becomes an error.
        ''' </summary>
        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal Expression As String, ByVal TS() As Byte)
            Using EditCommand As New SqlClient.SqlCommand
                With EditCommand
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editFormula"
                    With .Parameters
                        .Add("@Code", SqlDbType.NVarChar, 20).Value = Code
                        .Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                        .Add("@Expression", SqlDbType.NVarChar, Expression.Length).Value = Expression
                        .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With
                    .ExecuteNonQuery()
                    If CInt(.Parameters.Item("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End Using
        End Sub

        Public Sub ValidateDelete(ByVal Code As String)
            ' Codes whose first two characters are "01" through "07" are refused, so Delete never
            ' reaches the database for them.
            If Left(Code, 2).Inlist("01", "02", "03", "04", "05", "06", "07") Then _
               Throw New ASException(Resources.CodeBeg01to06CantDelete)
        End Sub

        Public Sub Delete(ByVal Code As String, ByVal TS() As Byte)
            ValidateDelete(Code)
            Using DeleteCommand As New SqlClient.SqlCommand
                With DeleteCommand
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteFormula"
                    With .Parameters
                        .Add("@Code", SqlDbType.NVarChar, 20).Value = Code
                        .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With
                    .ExecuteNonQuery()
                    If CInt(.Parameters.Item("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                    End If
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Returns 0 on failure when RaiseError is False, leaving the message in errmsg. When
        ''' RaiseError is True, only the message is rethrown as an ASException.
        ''' </summary>
        Public Function Calculate(ByVal Code As String, ByVal DateBegin As Date, ByVal DateEnd As Date, ByRef errmsg As String, Optional ByVal RaiseError As Boolean = False, Optional ByVal FormulaText As Object = Nothing) As Decimal
            Dim _FormulaValue As Decimal = 0
            Try
                With BOS.GetFormulaEngine(DateBegin, DateEnd)
                    Dim FormulaValue As Decimal = .fMake(Code, DateBegin, DateEnd, FormulaText)
                    ' The raw value is divided by RoundRate before AsRound applies Precision. For
                    ' example, with RoundRate 1000 a raw 12345.6 becomes 12.3456 before rounding.
                    _FormulaValue = .AsRound(FormulaValue / .RoundRate, .Precision)
                End With
            Catch ex As Exception
                If Not RaiseError Then
                    errmsg = ex.Message
                Else
                    Throw New ASException(ex.Message)
                End If
            End Try
            Return _FormulaValue
        End Function

        ''' <summary>
        ''' Unlike Calculate, this applies no RoundRate or rounding. A new formula engine is
        ''' requested for every code.
        ''' </summary>
        Public Function CalculateList(ByVal Codes As List(Of String), ByVal DateBegin As Date, ByVal DateEnd As Date, Optional ByVal RaiseError As Boolean = False, Optional ByRef ErrorCodes As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, Decimal)
            Dim _result As New Dictionary(Of String, Decimal)
            If _
                IsNothing(ErrorCodes) Then ErrorCodes = New Dictionary(Of String, String)
            For Each Code In Codes
                Dim FormulaValue As Decimal
                Try
                    With BOS.GetFormulaEngine(DateBegin, DateEnd)
                        FormulaValue = .fMake(Code, DateBegin, DateEnd, Nothing)
                        _result.Add(Code, FormulaValue)
                    End With
                Catch ex As Exception
                    If Not RaiseError Then
                        ' A code listed twice whose first evaluation succeeded fails at
                        ' _result.Add and is recorded here. A code that fails twice makes this Add
                        ' throw out of the loop.
                        ErrorCodes.Add(Code, ex.Message)
                    Else
                        Throw New ASException(ex.Message)
                    End If
                End Try
            Next
            Return _result
        End Function

 
    End Class

End Namespace
