' Reads and writes one of several small code-and-caption directories, chosen by the table name
' given at construction. Reads come from the shared CodeCaptionCache entry for that table rather
' than from SQL. Add, Edit, EditOnlyCode and Delete call per-table stored procedures on
' BOS.Connection and then call UpdateTS on the same cache entry. GetLocalDifferences runs in the
' constructor and sets the procedure names, parameter sizes and code type that every write uses,
' so a table with no procedure name for an operation throws NotImplementedException for it.
' EditOnlyCode and Delete first run ValidateDelete, which refuses codes that employee-related
' tables still reference.
Imports System.Data.SqlClient
Imports QuataVik.Core

Namespace Directories

    Public Class CodeCaptionPairsDataProvider
        Inherits UpdatableDataProviderBase(Of CodeCaptionPairsRow, BusinessObjectsServer)

        ''' <summary>
        ''' Directory key that every Select Case in the class dispatches on; only STDCOMM,
        ''' DEPARTMENTS, POSITIONS, PROFESSIONS and COUNTRIES are accepted.
        ''' </summary>
        Dim sTableName As String
        Public LengthCodeField As Short
        Public LengthCaptionField As Short
        ''' <summary>
        ''' Procedure names stay Nothing for tables whose case in GetLocalDifferences does not set
        ''' them, and the write methods test them with IsNullOrWhiteSpace before doing any work.
        ''' </summary>
        Dim sAddSPsName As String
        Dim sEditSPsName As String
        Dim sEditOnlyCodeSPsName As String
        Dim sDeleteSPsName As String
        ''' <summary>
        ''' SQL type of every code parameter; each case in GetLocalDifferences sets NChar.
        ''' </summary>
        Public SqlDbTypeCodeField As SqlDbType

        ''' <summary>
        ''' Friend, so only code in this assembly creates providers. Because GetLocalDifferences
        ''' runs here, an unrecognised table name fails at construction with InvalidTableName rather
        ''' than at the first write.
        ''' </summary>
        Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal TableName As String)
            MyBase.New(BOS)
            sTableName = TableName
            GetLocalDifferences()
        End Sub

        ''' <summary>
        ''' Returns False, which matches FillData reading the cache instead of running an SQL
        ''' statement.
        ''' </summary>
        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Copies every row of this table's cache entry, then returns the cache's timestamp through
        ''' TS so that a later ReloadRequired call has a value to compare against.
        ''' </summary>
        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            For Each R In BOS.Cache.CodeCaptionCache(sTableName).GetList
                AddRow(R)
            Next
            TS = BOS.Cache.CodeCaptionCache(sTableName).TS
        End Sub

        ''' <summary>
        ''' Looks up a single row by code in the cache. When the code is no longer present, for
        ''' example after a delete, no row is added.
        ''' </summary>
        Protected Overrides Sub FillUpdatedRows(key As Object)
            Dim R = BOS.Cache.CodeCaptionCache(sTableName).GetRowByCode(key)
            If R IsNot Nothing Then AddRow(R)
        End Sub

        ''' <summary>
        ''' Passes the staleness test for a previously stored timestamp to the cache entry.
        ''' </summary>
        Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
            Return BOS.Cache.CodeCaptionCache(sTableName).ReloadRequired(CachedTS)
        End Function

        Public Sub Add(ByVal Code As String, ByVal Caption As String)
            If String.IsNullOrWhiteSpace(sAddSPsName) Then Throw New NotImplementedException
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Using Comm As New SqlCommand
                With Comm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = sAddSPsName
                    With .Parameters
                        ' Sizes come from GetLocalDifferences: for PROFESSIONS @Code is NChar(4),
                        ' and for DEPARTMENTS it is NChar(3) with @Caption as NVarChar(50).
                        .Add("@Code", SqlDbTypeCodeField, LengthCodeField).Value = Code
                        .Add("@Caption", SqlDbType.NVarChar, LengthCaptionField).Value = Caption
                        .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                        ' The command never opens BOS.Connection, so the connection must already
                        ' be open; ExecuteNonQuery throws on a closed connection.
                        Comm.ExecuteNonQuery()
                        If CType(.Item("@Status").Value, Integer) = 2 Then
                            Throw New ASException(
                                String.Format(Core.Resources.RowWithCodeAlreadyExists, Code, SingleCaption)
                            )
                        End If
                    End With
                End With
            End Using
            ' Reached only when the procedure ran without reporting a duplicate; any exception
            ' above skips the cache timestamp update.
            BOS.Cache.CodeCaptionCache(sTableName).UpdateTS()
        End Sub

        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal TS() As Byte)
            If String.IsNullOrWhiteSpace(sEditSPsName) Then Throw New NotImplementedException
            Using Comm As New SqlCommand
                With Comm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = sEditSPsName
                    With .Parameters
                        .Add("@Code", SqlDbTypeCodeField, LengthCodeField).Value = Code
                        .Add("@Caption", SqlDbType.NVarChar, LengthCaptionField).Value = Caption
                        .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                        Comm.ExecuteNonQuery()
                        ' @RowCount = 0 means that no row matched both the code and the timestamp,
                        ' so the row changed or disappeared after TS was read.
                        If CType(.Item("@RowCount").Value, Integer) = 0 Then
                            Throw New ASException(Core.Resources.RowChangedWhenEdited)
                        End If
                    End With
                End With
            End Using
            BOS.Cache.CodeCaptionCache(sTableName).UpdateTS()
        End Sub

        ''' <summary>
        ''' Renames a code and keeps its caption. ValidateDelete runs first, so a code still
        ''' referenced by employee data cannot be renamed. For STDCOMM that check returns at once,
        ''' and the missing procedure name then raises NotImplementedException.
        ''' </summary>
        Public Sub EditOnlyCode(ByVal OldCode As String, ByVal NewCode As String, ByVal TS() As Byte)
            ValidateDelete(OldCode)
            If String.IsNullOrWhiteSpace(sEditOnlyCodeSPsName) Then Throw New NotImplementedException
            Using Comm As New SqlCommand
                With Comm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = sEditOnlyCodeSPsName
                    With .Parameters
                        .Add("@OldCode", SqlDbTypeCodeField, LengthCodeField).Value = OldCode
                        .Add("@NewCode", SqlDbTypeCodeField, LengthCodeField).Value = NewCode
                        .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                        .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                        Comm.ExecuteNonQuery()
                        ' Status is checked before RowCount, so a clash with an existing NewCode
                        ' is reported ahead of a concurrency failure when both are set.
                        If CType(.Item("@Status").Value, Integer) = 2 Then
                            Throw New ASException(
                                String.Format(Core.Resources.RowWithCodeAlreadyExists, NewCode, SingleCaption)
                            )
                        End If
                        If CType(.Item("@RowCount").Value, Integer) = 0 Then
                            Throw New ASException(Core.Resources.RowChangedWhenEdited)
                        End If
                    End With
                End With
            End Using
            BOS.Cache.CodeCaptionCache(sTableName).UpdateTS()
        End Sub

        ''' <summary>
        ''' Throws an ASException when Code is still in use and returns silently otherwise. Each
        ''' check runs an IF EXISTS query that yields 1 or 0, and the result is cast to Int16.
        ''' </summary>
        Public Sub ValidateDelete(ByVal Code As String)
            Using Comm As New SqlCommand
                With Comm
                    Select Case sTableName
                        ' These directories have no reference checks, so every code passes.
                        Case "STDCOMM", "COUNTRIES"
                            Exit Sub
                        Case "DEPARTMENTS"
                            .Connection = BOS.Connection
                            .CommandText = " IF EXISTS(SELECT * FROM EMPLOYEES " &
                                           " WHERE fDEPARTMENT = @Code)  SELECT 1 ELSE SELECT 0 "
                            ' The @Code parameter is added only once; the later queries in this
                            ' case reuse it and change only CommandText on the same command.
                            .Parameters.Add("@Code", SqlDbTypeCodeField, LengthCodeField).Value = Code
                            If CType(.ExecuteScalar, Int16) > 0 Then _
                                Throw New ASException(Resources.Resources.EmployeeExistsDepartment)
                            ' The checks against WEMPLDEPHI and WENTRIES follow the same pattern.
                            ' A hit in WENTRIES produces a message that includes the code.
                            .CommandText = " IF EXISTS(SELECT * FROM WEMPLDEPHI " &
                                           " WHERE fDEPARTMENT = @Code)  SELECT 1 ELSE SELECT 0 "
                            If CType(.ExecuteScalar, Int16) > 0 Then _
                                Throw New ASException(Resources.Resources.EmployeeExistsDepartment)

                            .CommandText = " IF EXISTS(SELECT * FROM WENTRIES " &
                                           " WHERE fDEPARTMENT = @Code)  SELECT 1 ELSE SELECT 0 "
                            If CType(.ExecuteScalar, Int16) > 0 Then _
                                Throw New ASException(String.Format(Resources.Resources.ExistsWGEntriesByDepart, Code))
                        Case "PROFESSIONS"
                            .Connection = BOS.Connection
                            .CommandText = " IF EXISTS(SELECT * FROM EMPLOYEES " &
                                           " WHERE fPROFESSION = @Code)  SELECT 1 ELSE SELECT 0 "
                            .Parameters.Add("@Code", SqlDbTypeCodeField, LengthCodeField).Value = Code
                            If CType(.ExecuteScalar, Int16) > 0 Then _
                                Throw New ASException(Resources.Resources.EmployeeExistsProfession)
                        Case "POSITIONS"
                            .Connection = BOS.Connection
                            .CommandText = " IF EXISTS(SELECT * FROM EMPLOYEES " &
                                           " WHERE fPOSITION = @Code)  SELECT 1 ELSE SELECT 0 "
                            .Parameters.Add("@Code", SqlDbTypeCodeField, LengthCodeField).Value = Code
                            If CType(.ExecuteScalar, Int16) > 0 Then _
                                Throw New ASException(Resources.Resources.EmployeeExistsPosition)
                            .CommandText = " IF EXISTS(SELECT * FROM WEMPLPOSITIONHI " &
                                           " WHERE fPOSITION = @Code)  SELECT 1 ELSE SELECT 0 "
                            If CType(.ExecuteScalar, Int16) > 0 Then _
                                Throw New ASException(Resources.Resources.EmployeeExistsPosition)
                        ' Gives the same InvalidTableName error that GetLocalDifferences gives for
                        ' any other name.
                        Case Else
                            Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
                    End Select
                End With
            End Using
        End Sub

        Public Sub Delete(ByVal Code As String, ByVal TS() As Byte)
            ValidateDelete(Code)
            If String.IsNullOrWhiteSpace(sDeleteSPsName) Then Throw New NotImplementedException
            Using Comm As New SqlCommand
                With Comm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = sDeleteSPsName
                    With .Parameters
                        .Add("@Code", SqlDbTypeCodeField, LengthCodeField).Value = Code
                        .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                        Comm.ExecuteNonQuery()
                        If CType(.Item("@RowCount").Value, Integer) = 0 Then
                            Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                        End If
                    End With
                End With
            End Using
            BOS.Cache.CodeCaptionCache(sTableName).UpdateTS()
        End Sub

        ''' <summary>
        ''' Singular display name of the directory, used in the duplicate-code message of Add and
        ''' EditOnlyCode.
        ''' </summary>
        Function SingleCaption() As String
            Select Case sTableName
                Case "STDCOMM"
                    Return Core.Resources.StandartComment
                Case "DEPARTMENTS"
                    Return Resources.Resources.Department
                Case "POSITIONS"
                    Return Core.Resources.Position
                Case "PROFESSIONS"
                    Return Resources.Resources.Profession
                Case "COUNTRIES"
                    Return Core.Resources.Country
                Case Else
                    Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
            End Select
        End Function

        ''' <summary>
        ''' Per-table settings used by every write. STDCOMM gets no code-rename procedure, and
        ''' COUNTRIES gets only an add procedure, so Edit, EditOnlyCode and Delete throw
        ''' NotImplementedException for COUNTRIES.
        ''' </summary>
        Private Sub GetLocalDifferences()
            Select Case sTableName
                Case "STDCOMM"
                    LengthCodeField = 3
                    LengthCaptionField = 255
                    sAddSPsName = "asp_addStdComment"
                    sEditSPsName = "asp_editStdComment"
                    sDeleteSPsName = "asp_deleteStdComment"
                    SqlDbTypeCodeField = SqlDbType.NChar
                Case "DEPARTMENTS"
                    LengthCodeField = 3
                    LengthCaptionField = 50
                    sAddSPsName = "asp_addDepartment"
                    sEditSPsName = "asp_editDepartment"
                    sEditOnlyCodeSPsName = "asp_EditOnlyDepartmentCode"
                    sDeleteSPsName = "asp_deleteDepartment"
                    SqlDbTypeCodeField = SqlDbType.NChar
                Case "POSITIONS"
                    LengthCodeField = 3
                    LengthCaptionField = 50
                    sAddSPsName = "asp_addPosition"
                    sEditSPsName = "asp_editPosition"
                    sEditOnlyCodeSPsName = "asp_EditOnlyPositionCode"
                    sDeleteSPsName = "asp_deletePosition"
                    SqlDbTypeCodeField = SqlDbType.NChar
                Case "PROFESSIONS"
                    LengthCodeField = 4
                    LengthCaptionField = 50
                    sAddSPsName = "asp_addProfession"
                    sEditSPsName = "asp_editProfession"
                    sEditOnlyCodeSPsName = "asp_EditOnlyProfessionCode"
                    sDeleteSPsName = "asp_deleteProfession"
                    SqlDbTypeCodeField = SqlDbType.NChar
                Case "COUNTRIES"
                    LengthCodeField = 3
                    LengthCaptionField = 50
                    sAddSPsName = "asp_addCountry"
                    SqlDbTypeCodeField = SqlDbType.NChar
                Case Else
                    Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
            End Select
        End Sub

    End Class

End Namespace
