' Backs the storage directory: reads come from BOS.Cache.Storages, and adds, edits, deletes and
' code renames go through stored procedures on BOS.Connection(). FillData returns the cache TS and
' ReloadRequired compares a saved TS against the cache, so the two work as a pair. Add and Edit
' call UpdateDefaultStorageNotDefault with the code before writing a row marked as default. Every
' write ends with UpdateTS on the cache, reached only when it did not throw. Delete and
' EditOnlyStorageCode share ValidateDelete, which scans the document tables and USERPARAMS for the
' code before any change is made.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Data.SqlClient

Namespace Directories

    ''' <summary>
    ''' Provider for reading of Storages 
    ''' </summary>

    Public Class StoragesDataProvider
        Inherits UpdatableDataProviderBase(Of StoragesRow, BusinessObjectsServer)

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Adds every cached storage row, then passes the cache TS back through the ByRef argument
        ''' so that later ReloadRequired calls have something to compare.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            For Each row As StoragesRow In BOS.Cache.Storages.GetList

                MyBase.AddRow(row)

            Next

            TS = BOS.Cache.Storages.TS

        End Sub


        Protected Overrides Sub FillUpdatedRows(ByVal key As Object)

            ' The key is converted to a String and looked up as a storage code. An unknown code
            ' adds no row.
            Dim storage As StoragesRow = BOS.Cache.Storages.GetStorageByCode(CType(key, System.String), True)

            If (storage IsNot Nothing) Then

                MyBase.AddRow(storage)

            End If

        End Sub

        Public Overrides Function ReloadRequired(ByVal CachedTS() As Byte) As Boolean

            Return BOS.Cache.Storages.ReloadRequired(CachedTS)

        End Function

        Public Sub Add(ByVal Code As System.String, ByVal Caption As System.String, ByVal Response As System.String, ByVal Address As String, IsDefault As Boolean)

            'Call to avoid SQL injection
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Response = SettingsHelper.RemoveIllegalChars(Response)
            Address = SettingsHelper.RemoveIllegalChars(Address)

            ' asp_setDefaultStorageNotDefault runs only when the new row is to be the default, and
            ' it runs before asp_addStorage, using the already cleaned code.
            If (IsDefault) Then

                UpdateDefaultStorageNotDefault(Code)

            End If

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()

                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "asp_addStorage"

                With cmd

                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption

                    ' The parameter is named @Respons while the property is Response. SqlClient
                    ' binds stored-procedure parameters by name, so this spelling must match the
                    ' procedure exactly.
                    .Parameters.Add("@Respons", SqlDbType.NVarChar, 50).Value = Response

                    .Parameters.Add("@Address", SqlDbType.NVarChar, 255).Value = Address

                    .Parameters.Add("@Default", SqlDbType.Bit).Value = IsDefault

                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' A @Status of 2 is treated as a duplicate code and is reported with the
                    ' Core.Resources.Storage caption. UpdateTS is then skipped.
                    If CInt(.Parameters("@Status").Value) = 2 Then _
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, Code, Core.Resources.Storage))

                End With

            End Using

            BOS.Cache.Storages.UpdateTS()

        End Sub

        Public Sub Edit(ByVal Code As System.String, ByVal Caption As System.String, ByVal Response As System.String, ByVal Address As System.String, ByVal IsDefault As Boolean, ByVal TS() As Byte)

            If IsDefault Then

                UpdateDefaultStorageNotDefault(Code)

            End If

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()

                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "asp_editStorage"

                With cmd

                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption

                    .Parameters.Add("@Respons", SqlDbType.NVarChar, 50).Value = Response

                    .Parameters.Add("@Address", SqlDbType.NVarChar, 255).Value = Address

                    .Parameters.Add("@Default", SqlDbType.Bit).Value = IsDefault

                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CInt(.Parameters("@RowCount").Value) = 0 Then _
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)

                End With

            End Using

            BOS.Cache.Storages.UpdateTS()

        End Sub

        Public Sub ValidateDelete(ByVal Code As System.String)

            'Checking references to the current table

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()
                cmd.CommandTimeout = BOS.ReportQueryTimeout

                'Exists in table MTHI
                cmd.CommandText = " IF EXISTS(SELECT * FROM MTHI " & _
                                        " WHERE fSTORAGE = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                cmd.Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                ' Each of the seven document-table checks raises the same MTMoveExists message, so
                ' the text does not say which table holds the reference.
                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.MTMoveExists)

                'Exists in table SALES 
                cmd.CommandText = " IF EXISTS(SELECT * FROM SALES " & _
                                        " WHERE fSTORAGE = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.MTMoveExists)

                'Exists in table MTINCOMEREMLIST
                cmd.CommandText = " IF EXISTS(SELECT * FROM MTINCOMEREMLIST " & _
                                        " WHERE fSTORAGE = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.MTMoveExists)

                'Exists in table MTINVOICELIST
                cmd.CommandText = " IF EXISTS(SELECT * FROM MTINVOICELIST " & _
                                        " WHERE fSTORAGE = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.MTMoveExists)

                'Exists in table MTRETFROMCUSTLIST
                cmd.CommandText = " IF EXISTS(SELECT * FROM MTRETFROMCUSTLIST " & _
                                        " WHERE fSTORAGE = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.MTMoveExists)

                'Exists in table MTREVALUATIONLIST
                cmd.CommandText = " IF EXISTS(SELECT * FROM MTREVALUATIONLIST " & _
                                        " WHERE fSTORAGE = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.MTMoveExists)

                'Exists in table MTIMPORTDECLARATIONLIST
                cmd.CommandText = " IF EXISTS(SELECT * FROM MTIMPORTDECLARATIONLIST " & _
                                        " WHERE fSTORAGE = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.MTMoveExists)

                'Exists in table USERPARAMS
                cmd.CommandText = " IF EXISTS(SELECT * FROM USERPARAMS " & _
                                        " WHERE fVALUE = @Code   " & _
                                        " AND fPARAMID  = " & CStr(212) & ") " & _
                                    " SELECT 1 ELSE SELECT 0 "

                ' This final check matches fVALUE against the code only for rows whose fPARAMID is
                ' 212, a number concatenated into the SQL as literal text. A hit raises
                ' StorageExistenceInUserParamsTable instead of MTMoveExists.
                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.StorageExistenceInUserParamsTable)

            End Using

        End Sub

        Public Sub Delete(ByVal Code As System.String, ByVal TS() As Byte)

            ValidateDelete(Code)

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()

                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "asp_deleteStorage"

                With cmd

                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CInt(.Parameters("@RowCount").Value) = 0 Then _
                        Throw New ASException(Core.Resources.RowChangedWhenDeleted)

                End With
            End Using

            BOS.Cache.Storages.UpdateTS()

        End Sub

        ''' <summary>
        ''' Called only from Add and Edit, and only when IsDefault is True. It passes just the code,
        ''' defines no output parameters and checks no result, so it fails only if ExecuteNonQuery
        ''' throws.
        ''' </summary>
        Private Sub UpdateDefaultStorageNotDefault(Code As System.String)

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_setDefaultStorageNotDefault"
                With cmd.Parameters.Add("@Code", SqlDbType.NChar, 3)
                    .Value = Code
                End With
                cmd.ExecuteNonQuery()
            End Using

        End Sub

        Public Sub EditOnlyStorageCode(OldCode As System.String, NewCode As System.String, TS() As Byte)

            ValidateDelete(OldCode)

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_EditOnlyStorageCode"

                With cmd

                    .Parameters.Add("@OldCode", SqlDbType.NChar, 3).Value = OldCode
                    .Parameters.Add("@NewCode", SqlDbType.NChar, 3).Value = NewCode

                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, NewCode, Core.Resources.Storage))
                    End If

                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    End If
                End With

            End Using

            BOS.Cache.Storages.UpdateTS()

        End Sub


    End Class

End Namespace
