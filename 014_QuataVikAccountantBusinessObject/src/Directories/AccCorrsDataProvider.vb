' Maintains the list of account correspondence pairs, each a SyntAcc linked to a CorrSyntAcc with
' a description. Reads are served from BOS.Cache.AccCorrs: FillData loads every pair along with
' the cache timestamp, FillUpdatedRows reloads one pair by its key, and ReloadRequired asks the
' cache whether a stored timestamp is out of date. Writes go straight to stored procedures on
' BOS.Connection. Each Add, Edit or Delete that finishes without an exception then calls UpdateTS
' on the cache. AccCorrsRow carries one pair and can test itself against an AccCorrsRowKey.
Imports QuataVik.Core
Imports System.Data.SqlClient

Namespace Directories
Public Class AccCorrsDataProvider
    Inherits UpdatableDataProviderBase(Of AccCorrsRow, BusinessObjectsServer)

    Friend Sub New(BOS As BusinessObjectsServer)
        MyBase.new(BOS)
    End Sub

    ''' <summary>
    ''' Returns False, which matches FillData and FillUpdatedRows reading from BOS.Cache instead of
    ''' running a query of their own.
    ''' </summary>
    Public Overrides ReadOnly Property IsSSQLBased As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Adds every cached pair and then passes the cache's timestamp back through TS, so a later
    ''' ReloadRequired call has a value to compare against.
    ''' </summary>
    Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS As Byte())
        For Each Row In BOS.Cache.AccCorrs.GetList
            AddRow(Row)
        Next
        TS = BOS.Cache.AccCorrs.TS
    End Sub

    Protected Overrides Sub FillUpdatedRows(key As Object)
        ' key must be an AccCorrsRowKey or CType throws; if the cache no longer holds the pair,
        ' for example after a delete, no row is added.
        Dim Row = BOS.Cache.AccCorrs.GetAccCorrByPairs(CType(key, AccCorrsRow.AccCorrsRowKey))
        If Row IsNot Nothing Then
            AddRow(Row)
        End If
    End Sub

    Public Overrides Function ReloadRequired(CachedTS As Byte()) As Boolean
        Return BOS.Cache.AccCorrs.ReloadRequired(CachedTS)
    End Function

    Public Sub Add(SyntAcc As String, CorrSyntAcc As String, Description As String)

        ' All three inputs are cleaned before the call, so the stored pair and the pair named in
        ' any duplicate message are the same strings.
        SyntAcc = SettingsHelper.RemoveIllegalChars(SyntAcc)
        CorrSyntAcc = SettingsHelper.RemoveIllegalChars(CorrSyntAcc)
        Description = SettingsHelper.RemoveIllegalChars(Description)

        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_addAccCorr"
            With cmd
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                .Parameters.Add("@AccCorr", SqlDbType.NVarChar, 12).Value = CorrSyntAcc
                .Parameters.Add("@Descr", SqlDbType.NVarChar, 4000).Value = Description
                ' The procedure reports through @Status; a value of 2 means the pair already
                ' exists and becomes an ASException naming both codes, and any other value counts
                ' as success.
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccCorExists, SyntAcc, CorrSyntAcc))
                End If
            End With
        End Using
        ' Reached only when nothing was thrown, so a rejected duplicate leaves the cache stamp
        ' unchanged.
        BOS.Cache.AccCorrs.UpdateTS()
    End Sub

    Public Sub Edit(SyntAcc As String, CorrSyntAcc As String, SyntAccOld As String, CorrSyntAccOld As String,
                    Description As String, TS As Byte())
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_editAccCorr"
            With cmd
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                .Parameters.Add("@AccCorr", SqlDbType.NVarChar, 12).Value = CorrSyntAcc
                ' The old pair identifies the row to change, which lets the pair itself be
                ' renamed, while @Acc and @AccCorr carry the new codes.
                .Parameters.Add("@AccOld", SqlDbType.NVarChar, 12).Value = SyntAccOld
                .Parameters.Add("@AccCorrOld", SqlDbType.NVarChar, 12).Value = CorrSyntAccOld
                .Parameters.Add("@Descr", SqlDbType.NVarChar, 4000).Value = Description
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' Status is checked before RowCount, so a clash with an existing pair is reported
                ' in preference to a concurrency failure.
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccCorExists, SyntAcc, CorrSyntAcc))
                End If
                ' Zero affected rows means no row matched the old pair together with the supplied
                ' TS, so the edit is refused as changed by someone else.
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenEdited)
                End If
            End With
        End Using
        BOS.Cache.AccCorrs.UpdateTS()
    End Sub
    Public Sub Delete(SyntAcc As String, CorrSyntAcc As String, TS As Byte())
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_deleteAccCorr"
            With cmd
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                .Parameters.Add("@AccCorr", SqlDbType.NVarChar, 12).Value = CorrSyntAcc
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' As in Edit, zero affected rows means the pair and TS no longer matched, and the
                ' delete is refused.
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                End If
            End With
        End Using
        BOS.Cache.AccCorrs.UpdateTS()
    End Sub
End Class

Public Class AccCorrsRow
    Implements IMatchedUpdateKey

    Private _SyntAcc As String = ""
    Private _CorrSyntAcc As String = ""
    Private _Description As String = ""
    Public TS(0 To 7) As Byte

    ''' <summary>
    ''' Identifies a row by both account codes together; FillUpdatedRows and Matched both cast their
    ''' Object argument to this type.
    ''' </summary>
    Public Class AccCorrsRowKey
        Property SyntAcc As String
        Property CorrSyntAcc As String
    End Class


    Public Property SyntAcc As String
        Get
            Return _SyntAcc
        End Get
        Set(value As String)
            _SyntAcc = value
        End Set
    End Property

    Public Property CorrSyntAcc As String
        Get
            Return _CorrSyntAcc
        End Get
        Set(value As String)
            _CorrSyntAcc = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' True only when both codes equal those in the key; a key of any other type makes CType throw.
    ''' </summary>
    Public Function Matched(Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
        Dim CurrKey As AccCorrsRowKey = CType(Key, AccCorrsRowKey)
        Return CurrKey.SyntAcc = SyntAcc AndAlso CurrKey.CorrSyntAcc = CorrSyntAcc
    End Function

    ''' <summary>
    ''' TS is an array, so the clone refers to the same eight bytes as the original rather than to a
    ''' copy of them.
    ''' </summary>
    Public Function Clone() As AccCorrsRow
        Return New AccCorrsRow() With {
        .SyntAcc = SyntAcc,
        .CorrSyntAcc = CorrSyntAcc,
        .Description = Description,
        .TS = TS
        }
    End Function
End Class
End Namespace
