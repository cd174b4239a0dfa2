' Serves the material group tree and writes changes to it. Reads come from BOS.Cache.MTGroup,
' filtered by the parent and sort order given at construction. Add, Edit, Delete and
' EditOnlyMTGroupCode call stored procedures and then call UpdateTS on that cache; an exception
' thrown earlier skips that call. Each group keeps a Path of trimmed codes joined by "!" from the
' root down, capped at 48 characters to match the @Path parameter, and Edit recomputes the paths
' of a whole subtree when the parent changes.
Imports System.Collections.Generic
Imports QuataVik.Core
Imports System.Data
Imports QuataVik.Core.GenUtil
Imports System.Data.SqlClient

Namespace Directories

    Public Class MTGroupDataProvider
        Inherits UpdatableDataProviderBase(Of MTGroupRow, BusinessObjectsServer)

        ''' <summary>
        ''' Parent filter handed to the cache's GetList in FillData; empty by default.
        ''' </summary>
        Private mParentAccount As String
        ''' <summary>
        ''' Passed to GetList together with the parent filter; True by default.
        ''' </summary>
        Private mSortAsTree As Boolean

        Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal ParentAccount As String = "", Optional ByVal SortAsTree As Boolean = True)

            MyBase.New(BOS)
            mParentAccount = ParentAccount
            mSortAsTree = SortAsTree
        End Sub
        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Rows come from the cache rather than the database, and the cache's TS is handed back so
        ''' later ReloadRequired calls can compare against it.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            For Each mtgp As MTGroupRow In BOS.Cache.MTGroup.GetList(mParentAccount, mSortAsTree)
                AddRow(mtgp)
            Next

            TS = BOS.Cache.MTGroup.TS

        End Sub

        ''' <summary>
        ''' The key is used as a group code; a code the cache does not know adds nothing.
        ''' </summary>
        Protected Overrides Sub FillUpdatedRows(ByVal key As Object)

            Dim dRow As MTGroupRow = BOS.Cache.MTGroup.GetMTGroupByCode(CStr(key), True)
            If dRow IsNot Nothing Then AddRow(dRow)

        End Sub

        Public Overrides Function ReloadRequired(ByVal CachedTS() As Byte) As Boolean

            Return BOS.Cache.MTGroup.ReloadRequired(CachedTS)

        End Function

        ''' <summary>
        ''' Returns Nothing when the cache has no group with this code.
        ''' </summary>
        Public Function GetRowByCode(ByVal Code As String) As MTGroupRow

            Dim ValidRow As MTGroupRow = Nothing
            Dim DataRow As MTGroupRow = BOS.Cache.MTGroup.GetMTGroupByCode(Code, True)
            If DataRow IsNot Nothing Then ValidRow = DataRow

            Return ValidRow

        End Function

        ''' <summary>
        ''' All three inputs are stripped of illegal characters first, so the cleaned code is what
        ''' gets stored. With no parent the path is just the trimmed code.
        ''' </summary>
        Public Sub Add(ByVal Code As String, ByVal Caption As String, ByVal Parent As String)

            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Parent = SettingsHelper.RemoveIllegalChars(Parent)

            Dim Path As String = Code.Trim

            If Not String.IsNullOrWhiteSpace(Parent) Then
                Path = GetCodePathByParentAndValidate(Parent, Code)
            End If

            Using cmd = New SqlCommand
                cmd.Connection = BOS.Connection()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_addMTGroup"
                With cmd
                    .Parameters.Add("@Code", SqlDbType.NChar, 5).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 48).Value = Path
                    .Parameters.Add("@Parent", SqlDbType.NChar, 5).Value = Parent

                    ' An output value of 2 means the code is already taken and is reported as a
                    ' duplicate-code error.
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CType(.Parameters("@Status").Value, Integer) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, Resources.Resources.MaterialGroup))
                    End If

                End With

            End Using

            BOS.Cache.MTGroup.UpdateTS()

        End Sub

        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal Parent As String, ByVal ParentOld As String, ByVal TS() As Byte)

            Dim Path As String

            If String.IsNullOrWhiteSpace(Parent) Then
                Path = Code.Trim
            Else
                Path = GetCodePathByParentAndValidate(Parent, Code)
            End If

            Dim MTGroupOldList As New List(Of MTGroupRow)()
            ' Compared untrimmed, so a parent that differs only in trailing spaces also counts as
            ' a change.
            Dim ParentisChanged As Boolean = (Parent <> ParentOld)

            If ParentisChanged Then

                ' The rows of the subtree under Code are cloned so paths can be rewritten without
                ' touching the cached objects. Finding the new parent inside that subtree would
                ' create a cycle, so it is rejected.
                For Each MtGp In BOS.Cache.MTGroup.GetSubTreeList(Code)

                    MTGroupOldList.Add(MtGp.Clone())
                    If Parent.Trim() = MtGp.Code.Trim() Then Throw New ASException(Resources.Resources.ErrChildasParent, "Parent")

                Next

                If MTGroupOldList.Count <> 0 Then

                    Dim MTGroupCodePathInDB As MTGroupRow = BOS.Cache.MTGroup.GetMTGroupByCode(Code, True)
                    If MTGroupCodePathInDB Is Nothing Then Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, Code.Trim()))

                    Dim NewPath As String = ""
                    Dim OldPath As String
                    Dim Index As Integer

                    ' NewPath is the new prefix, meaning everything in Path before the code. For
                    ' Path "P1!P2!C" and code "C", InStrRev gives 7 and NewPath is "P1!P2!". With
                    ' no new parent it stays empty.
                    If Not String.IsNullOrWhiteSpace(Parent) Then
                        Index = InStrRev(Path, Code.Trim)
                        NewPath = Left(Path, Index - 1)

                    End If
                    OldPath = MTGroupCodePathInDB.Path.TrimEnd

                    ' OldPath becomes the old prefix in the same way, for example "X!" from "X!C".
                    ' For a former root "C" there is no prefix, so "!" is appended to both sides:
                    ' OldPath "C!" and NewPath "P1!P2!C!".
                    If Not String.IsNullOrWhiteSpace(ParentOld) Then
                        Index = InStrRev(OldPath, Code.Trim)
                        OldPath = Left(OldPath, Index - 1)
                    Else
                        OldPath = OldPath + "!"
                        NewPath = Path + "!"

                    End If

                    ' Each clone keeps its suffix after the old prefix and gains the new one:
                    ' "X!C!D" with OldPath "X!" and NewPath "P1!P2!" becomes "P1!P2!C!D". Any
                    ' result over 48 characters aborts before anything is written.
                    For Each mtget As MTGroupRow In MTGroupOldList

                        mtget.Path = mtget.Path.TrimEnd
                        mtget.Path = NewPath & Microsoft.VisualBasic.Right(mtget.Path, mtget.Path.Length - OldPath.Length)

                        If Len(mtget.Path) > 48 Then

                            Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit, "Parent")

                        End If

                    Next

                End If

            End If

            ' The edited group is written first. The same command is then reused for each
            ' rewritten subtree row with that clone's TS, and a zero @RowCount names the failing
            ' row's code.
            Using cmd = New SqlCommand

                With cmd

                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editMTGroup"

                    .Parameters.Add("@Code", SqlDbType.NChar, 5).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 48).Value = Path
                    .Parameters.Add("@Parent", SqlDbType.NChar, 5).Value = Parent
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CType(.Parameters("@RowCount").Value, Integer) = 0 Then Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)

                    For Each dt As MTGroupRow In MTGroupOldList

                        .Parameters("@Code").Value = dt.Code
                        .Parameters("@Caption").Value = dt.Caption
                        .Parameters("@Path").Value = dt.Path
                        .Parameters("@Parent").Value = dt.Parent
                        .Parameters("@TS").Value = dt.TS

                        .ExecuteNonQuery()

                        If CType(.Parameters("@RowCount").Value, Integer) = 0 Then Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited & " " & dt.Code)

                    Next

                End With

            End Using

            ' The Materials cache TS is updated as well, but only when the parent changed.
            BOS.Cache.MTGroup.UpdateTS()
            If ParentisChanged Then BOS.Cache.Materials.UpdateTS()
        End Sub

        ''' <summary>
        ''' Builds the parent's trimmed path plus "!" plus the trimmed code, so "01!02" and "05"
        ''' give "01!02!05". Throws if the parent is not cached, if the result exceeds 48
        ''' characters, or if the code is its own parent.
        ''' </summary>
        Private Function GetCodePathByParentAndValidate(ByVal ParentCode As String, ByVal Code As String) As String

            Dim dRow As MTGroupRow = BOS.Cache.MTGroup.GetMTGroupByCode(ParentCode, True)
            If dRow Is Nothing Then Throw New ASException(String.Format(Resources.Resources.MaterialGroupNotExist, Code.Trim(), ParentCode.Trim()))

            Dim Path As String = (dRow.Path.Trim() & "!" + Code.Trim())

            If Len(Path) > 48 Then Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit, "Parent")
            If ParentCode.Trim() = Code.Trim() Then Throw New ASException(Resources.Resources.ErrChildasParent, "Parent")

            Return Path

        End Function


        ''' <summary>
        ''' Only direct children are checked, and a group with none must also be unused by any
        ''' material.
        ''' </summary>
        Public Sub ValidateDelete(ByVal Code As String)
            If BOS.Cache.MTGroup.GetChildrenList(Code).Count <> 0 Then Throw New ASException(Resources.Resources.MTGpChildrenExist)

            ValidateMTGroupExistenceInMaterials(Code)
        End Sub

        ''' <summary>
        ''' Validation runs first, so a group with children or materials never reaches the
        ''' procedure.
        ''' </summary>
        Public Sub Delete(ByVal Code As String, ByVal TS() As Byte)

            ValidateDelete(Code)

            Using cmd = New SqlCommand()
                cmd.Connection = BOS.Connection()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_deleteMTGroup"

                With cmd
                    .Parameters.Add("@Code", SqlDbType.NChar, 5).Value = Code
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    If CType(.Parameters("@RowCount").Value, Integer) = 0 Then Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                End With
            End Using

            BOS.Cache.MTGroup.UpdateTS()

        End Sub

        Public Sub ValidateEditOnlyCode(ByVal Code As String)

            If BOS.Cache.MTGroup.GetChildrenList(Code).Count <> 0 Then
                Throw New ASException(Resources.Resources.GroupEditErrChildrenExist)
            End If

            ValidateMTGroupExistenceInMaterials(Code)
        End Sub

        ''' <summary>
        ''' The inline query returns 1 if any MATERIALS row has fGROUP equal to the code and 0
        ''' otherwise, and a result of 1 throws.
        ''' </summary>
        Public Sub ValidateMTGroupExistenceInMaterials(ByVal Code As String)

            Using cmd = New SqlCommand

                With cmd
                    .Connection = BOS.Connection()
                    .CommandText = " IF EXISTS(SELECT * FROM MATERIALS " & _
                               " WHERE fGROUP = @Code) " & _
                               " SELECT 1 ELSE SELECT 0 "
                    .Parameters.Add("@Code", SqlDbType.NChar, 5).Value = Code

                    If CType(.ExecuteScalar(), Short) > 0 Then
                        Throw New ASException(Resources.Resources.MaterialExistsTYPE)
                    End If
                End With
            End Using

        End Sub

        ''' <summary>
        ''' Allowed only for a group with no children and no materials. When Path is longer than
        ''' OldCode, its last OldCode.Length characters are replaced, so "01!02!OLD" becomes
        ''' "01!02!NEW". Otherwise the path is just NewCode.
        ''' </summary>
        Public Sub EditOnlyMTGroupCode(ByVal OldCode As String, ByVal NewCode As String, ByVal Path As String, ByVal TS() As Byte)

            ValidateEditOnlyCode(OldCode)

            If Path.Length > OldCode.Length Then
                Path = Microsoft.VisualBasic.Left(Path, Path.Length - OldCode.Length) & NewCode
                If Len(Path) > 48 Then Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit)
            Else
                Path = NewCode
            End If

            Using cmd = New SqlCommand

                With cmd
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_EditOnlyMTGroupCode"
                    .Parameters.Add("@OldCode", SqlDbType.NChar, 5).Value = OldCode
                    .Parameters.Add("@NewCode", SqlDbType.NChar, 5).Value = NewCode
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 48).Value = Path
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    ' A @Status of 2 means NewCode is already used, and a @RowCount of 0 means the
                    ' row changed. Status is checked first.
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CType(.Parameters("@Status").Value, Integer) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, NewCode, Resources.Resources.MaterialGroup))
                    End If

                    If CType(.Parameters("@RowCount").Value, Integer) = 0 Then Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                End With
            End Using

            BOS.Cache.MTGroup.UpdateTS()

        End Sub

    End Class



End Namespace
