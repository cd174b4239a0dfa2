Imports System.Data
Imports System.Data.SqlClient
Imports QuataVik.Core

Namespace Directories
    ''' <summary>
    ''' Read-only loader for the PATTERNS directory, keyed by code. Rows come back ordered by fCODE.
    ''' </summary>
    Public Class PatternsDataProvider
        Inherits UpdatableDataProviderBase(Of PatternsRow, BusinessObjectsServer)

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Column positions cached by BeforeFillRows and read by ProcessDataReaderRow for every
        ''' row, so they are valid only after BeforeFillRows has run on the current reader.
        ''' </summary>
        Dim fCodeOrdinal As Integer
        Dim fCaptionOrdinal As Integer
        Dim fBodyOrdinal As Integer
        Dim fTSOrdinal As Integer

        Protected Overrides ReadOnly Property CommandBehaviorFlag() As CommandBehavior
            Get
                ' SequentialAccess requires the columns to be read in SELECT order, and
                ' ProcessDataReaderRow follows that order.
                Return CommandBehavior.SequentialAccess
            End Get
        End Property


        ''' <summary>
        ''' A full load reuses the shared builder with no key, giving every pattern ordered by code.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        ''' <summary>
        ''' A single-row reload passes the key through; it must be a String, since DirectCast fails
        ''' on any other type, while Nothing falls back to the full ordered list.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        ''' <summary>
        ''' Both query forms share one column list, so the ordinals and the read order in
        ''' ProcessDataReaderRow suit either of them.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlCommand
            Dim Result As New SqlCommand
            With Result
                .Connection = BOS.Connection
                .CommandText = " SELECT   fCODE, fCAPTION, fBODY, fTS " & _
                               " FROM PATTERNS "
                If Key Is Nothing Then
                    .CommandText += " ORDER BY fCODE "
                Else
                    ' For example, Key "AB" yields "... FROM PATTERNS WHERE fCODE = @Code" with
                    ' @Code bound to "AB", with no ORDER BY since at most one code matches.
                    .CommandText += " WHERE fCODE = @Code "
                    ' Pattern codes are limited to 8 characters here, unlike the 20 used for
                    ' formulas.
                    .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = DirectCast(Key, String)
                End If
            End With
            Return Result
        End Function

        ''' <summary>
        ''' Looks up the ordinals once per reader instead of once per row.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                fCodeOrdinal = .GetOrdinal("fCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fBodyOrdinal = .GetOrdinal("fBODY")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim _NewRow As New PatternsRow
            With _NewRow
                ' GetString throws on a database NULL, so these three columns must never be NULL.
                .Code = reader.GetString(fCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Body = reader.GetString(fBodyOrdinal)
                ' Fills the existing 8-byte TS array in place.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            ' Hands the filled row to the base class's row collection.
            AddRow(_NewRow)
        End Sub

    End Class

End Namespace
