' Provides groups from the in-memory group cache instead of a query, as IsSSQLBased returning
' False reports. FillData and FillUpdatedRows copy cached rows, and ReloadRequired asks the same
' cache whether a caller's timestamp is stale. Add, Edit and Delete call stored procedures keyed
' by a 2-character code and call UpdateTS on the group cache after each success. Delete runs
' ValidateDelete first.
Imports QuataVik.Core

Namespace Directories
    Public Class FAGroupsDataProvider
        Inherits UpdatableDataProviderBase(Of FAGroupsRow, BusinessObjectsServer)


        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Adds every cached group and returns the cache's timestamp through TS, which a caller can
        ''' later pass to ReloadRequired.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)
            For Each row As FAGroupsRow In BOS.Cache.FAGroups.GetList()
                MyBase.AddRow(row)
            Next
            TS = BOS.Cache.FAGroups.TS
        End Sub

        ''' <summary>
        ''' Refreshes one group by code. If the cache has no such group, nothing is added.
        ''' </summary>
        Protected Overrides Sub FillUpdatedRows(ByVal key As Object)
            Dim row As FAGroupsRow = BOS.Cache.FAGroups.GetFAGroupByCode(CType(key, String), True)
            If row IsNot Nothing Then
                MyBase.AddRow(row)
            End If
        End Sub

        Public Overrides Function ReloadRequired(ByVal CachedTS() As Byte) As Boolean
            Return BOS.Cache.FAGroups.ReloadRequired(CachedTS)
        End Function

        ''' <summary>
        ''' Code and Caption are cleaned before use. A status of 2 from asp_addFAGroup means the
        ''' code already exists.
        ''' </summary>
        Public Sub Add(ByVal Code As String, ByVal Caption As String, ByVal DepPercent As Decimal)
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addFAGroup"
                    .Parameters.Add("@Code", SqlDbType.NChar, 2).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    ' SmallMoney keeps four decimal places, so a DepPercent of 12.5 is stored as
                    ' 12.5000.
                    .Parameters.Add("@DepPercent", SqlDbType.SmallMoney).Value = DepPercent
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, Code, Resources.Resources.FAGroup))
                    End If
                End With
            End Using
            BOS.Cache.FAGroups.UpdateTS()
        End Sub

        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal DepPercent As Decimal, ByVal TS As Byte())
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editFAGroup"
                    .Parameters.Add("@Code", SqlDbType.NChar, 2).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@DepPercent", SqlDbType.SmallMoney).Value = DepPercent
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End Using
            BOS.Cache.FAGroups.UpdateTS()
        End Sub

        ''' <summary>
        ''' Refuses deletion while any FAINVNUM record still has this group in fGROUP. The query
        ''' returns 1 or 0.
        ''' </summary>
        Public Sub ValidateDelete(ByVal Code As String)
            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandText = " IF EXISTS(SELECT * FROM FAINVNUM " & _
                    " WHERE fGROUP = @Code) " & _
                    " SELECT 1 ELSE SELECT 0 "
                    .Parameters.Add("@Code", SqlDbType.NChar, 2).Value = Code
                    If CType(.ExecuteScalar(), Int16) > 0 Then
                        Throw New ASException(String.Format(Resources.Resources.FACantDeleteGroup, Code))
                    End If
                End With
            End Using
        End Sub

        Public Sub Delete(ByVal Code As String, ByVal TS As Byte())
            ValidateDelete(Code)

            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteFAGroup"
                    .Parameters.Add("@Code", SqlDbType.NChar, 2).Value = Code
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                    End If
                End With
            End Using
            BOS.Cache.FAGroups.UpdateTS()
        End Sub

    End Class
End Namespace
