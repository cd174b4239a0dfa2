' Serves the partner group directory: reads come from the in-memory cache on
' BusinessObjectsServer, and writes go through stored procedures on its connection. Each group's
' path is its parent's path, a "!", then its code, and a path may hold at most 48 characters to
' fit the @Path parameter. When Edit moves a group to a new parent, it rebuilds the paths of the
' moved subtree and saves each row with that row's own timestamp for concurrency checks. Delete
' and code-only edits first require that the group has no child groups and no partners. Each write
' ends with UpdateTS so cached readers know to reload.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core

Namespace Directories

    Public Class PartnerGroupDataProvider
        Inherits UpdatableDataProviderBase(Of PartnerGroupRow, BusinessObjectsServer)

        ''' <summary>
        ''' Parent filter and sort flag are passed to the cache's GetList when FillData runs.
        ''' </summary>
        Dim mParentAccount As String
        Dim mSortAsTree As Boolean

        Friend Sub New(BOS As BusinessObjectsServer, Optional ParentAccount As String = "", Optional SortAsTree As Boolean = True)
            MyBase.New(BOS)
            mParentAccount = ParentAccount
            mSortAsTree = SortAsTree
        End Sub

        ''' <summary>
        ''' False because rows come from the cache, not from a direct query.
        ''' </summary>
        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Adds each row the cache returns for the filter, then hands back the cache timestamp;
        ''' ReloadRequired later compares a stored copy of it against the cache.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS As Byte())
            Dim rw As PartnerGroupRow

            For Each rw In BOS.Cache.PartnerGroup.GetList(mParentAccount, mSortAsTree)
                AddRow(rw)
            Next
            ' Read after the rows are added; this is the value the provider reports for the loaded
            ' rows.
            TS = BOS.Cache.PartnerGroup.TS
        End Sub

        ''' <summary>
        ''' The key is a group code; if no cached group has it, nothing is added.
        ''' </summary>
        Protected Overrides Sub FillUpdatedRows(ByVal key As Object)
            Dim PartnerGroupRow = BOS.Cache.PartnerGroup().GetPartnerGroupByCode(CStr(key))
            If PartnerGroupRow IsNot Nothing Then
                AddRow(PartnerGroupRow)
            End If
        End Sub

        Public Overrides Function ReloadRequired(ByVal CachedTS() As Byte) As Boolean
            Return BOS.Cache.PartnerGroup.ReloadRequired(CachedTS)
        End Function


        ''' <summary>
        ''' Returns the cached row object itself, not a clone, or Nothing when the code is unknown.
        ''' </summary>
        Public Function GetRowByCode(Code As String) As PartnerGroupRow
            Dim Row As PartnerGroupRow = Nothing
            Dim CacheRow = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(Code)
            If Not CacheRow Is Nothing Then
                Row = CacheRow
            End If
            Return Row
        End Function

        Public Sub Add(ByVal Code As String,
            ByVal Caption As String,
            Parent As String
            )


            ' Illegal characters are removed before the path is built, so the path uses the same
            ' code that is stored.
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Parent = SettingsHelper.RemoveIllegalChars(Parent)

            ' A root group's path is just its trimmed code, e.g. "A1".
            Dim Path As String = Code.Trim

            If Not String.IsNullOrWhiteSpace(Parent) Then
                ' For a child the path comes from the parent, e.g. parent path "01" and code "A1"
                ' give "01!A1".
                Path = GetCodePathByParentAndValidate(Parent, Code)
            End If

            Using cm As New SqlCommand
                cm.Connection = BOS.Connection
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "asp_addPartType"
                With cm
                    .Parameters.Add("@Code", SqlDbType.NChar, 5).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 48).Value = Path
                    .Parameters.Add("@Parent", SqlDbType.NChar, 5).Value = Parent
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' Status 2 raises the "row with this code already exists" error; any other
                    ' status counts as success.
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, Resources.PartnerGroup))
                    End If
                End With

            End Using

            ' Bumping the cache timestamp makes ReloadRequired report true for providers holding
            ' the old one.
            BOS.Cache.PartnerGroup.UpdateTS()
        End Sub



        ''' <summary>
        ''' Unlike Add, Edit uses Code, Caption and Parent as given. The TS argument is sent for the
        ''' optimistic check on the edited row.
        ''' </summary>
        Public Sub Edit(ByVal Code As String, ByVal Caption As String, Parent As String, ParentOld As String, ByVal TS() As Byte)
            Dim Path As String
            If String.IsNullOrWhiteSpace(Parent) Then
                Path = Code.Trim
            Else

                Path = GetCodePathByParentAndValidate(Parent, Code)
            End If

            Dim rowList As New List(Of PartnerGroupRow)
            Dim row As PartnerGroupRow
            ' Descendant paths are rebuilt only when the parent changes; otherwise rowList stays
            ' empty and only the edited row is sent.
            If Parent <> ParentOld Then
                For Each row In BOS.Cache.PartnerGroup.GetSubTreeList(Code)
                    ' Rows are cloned so the rewritten paths do not change the cached objects. A
                    ' new parent found inside the subtree is rejected, because it would create a
                    ' cycle.
                    rowList.Add(row.Clone)
                    If (Parent.Trim = row.Code.Trim) Then
                        Throw New ASException(Resources.ErrChildasParent, "Parent")
                    End If
                Next

                If rowList.Count <> 0 Then

                    Dim SelRow = BOS.Cache.PartnerGroup().GetPartnerGroupByCode(Code)
                    If SelRow Is Nothing Then
                        Throw New ASException(String.Format(Resources.PartnerGroupCodeNotExist, Code.Trim))
                    End If
                    Dim pos As Integer
                    Dim newPath As String = ""
                    If Not String.IsNullOrWhiteSpace(Parent) Then

                        ' newPath becomes the new prefix in front of the code, e.g. Path "01!A1"
                        ' with code "A1" gives position 4 and prefix "01!".
                        pos = InStrRev(Path, Code.Trim)
                        newPath = Left(Path, pos - 1)
                    End If
                    Dim oldPath As String = SelRow.Path.TrimEnd

                    If Not String.IsNullOrWhiteSpace(ParentOld) Then

                        ' oldPath is cut the same way from the stored path, e.g. "02!B!A1" becomes
                        ' "02!B!".
                        pos = InStrRev(oldPath, Code.Trim)
                        oldPath = Left(oldPath, pos - 1)


                    Else

                        ' A group that was a root has only its code as its path, so both prefixes
                        ' end at the code, e.g. oldPath "A1!" and newPath "01!A1!".
                        oldPath &= "!"
                        newPath = Path & "!"
                    End If


                    For Each row In rowList

                        row.Path = row.Path.TrimEnd
                        ' The old prefix is swapped for the new one, e.g. "02!B!A1!C" with old
                        ' "02!B!" and new "01!" becomes "01!" plus "A1!C", giving "01!A1!C".
                        row.Path = newPath & Right(row.Path, row.Path.Length - oldPath.Length)

                        ' Every rebuilt descendant path must also fit in 48 characters.
                        If Len(row.Path) > 48 Then
                            Throw New ASException(Resources.ValidateDepthLevIsLimit, "Parent")
                        End If
                    Next

                End If
            End If


            Using cm As New SqlCommand
                cm.Connection = BOS.Connection
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "asp_editPartType"
                With cm
                    .Parameters.Add("@Code", SqlDbType.NChar, 5).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption


                    .Parameters.Add("@Path", SqlDbType.NVarChar, 48).Value = Path
                    .Parameters.Add("@Parent", SqlDbType.NChar, 5).Value = Parent
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' RowCount 0 means the timestamp no longer matched or the row is gone, so the
                    ' edit is refused.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If

                    ' The same command is reused for each descendant with its own values and
                    ' timestamp, and each must update one row, or the error names that row's code.
                    For Each row In rowList
                        .Parameters("@Code").Value = row.Code
                        .Parameters("@Caption").Value = row.Caption

                        .Parameters("@Path").Value = row.Path
                        .Parameters("@Parent").Value = row.Parent
                        .Parameters("@TS").Value = row.TS
                        .ExecuteNonQuery()
                        If CInt(.Parameters("@RowCount").Value) = 0 Then
                            Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited & " " & row.Code)
                        End If
                    Next
                End With

            End Using

            BOS.Cache.PartnerGroup.UpdateTS()
            ' The partners cache is bumped as well as the group cache after a move or edit.
            BOS.Cache.Partners.UpdateTS()
        End Sub

        ''' <summary>
        ''' Checks that the parent exists in the cache, that the combined path fits in 48 characters
        ''' and that a group is not its own parent, then returns the path, e.g. parent path "01!B"
        ''' plus code "C7" gives "01!B!C7".
        ''' </summary>
        Private Function GetCodePathByParentAndValidate(ParentCode As String, Code As String) As String

            Dim ParentRow = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(ParentCode)
            If ParentRow Is Nothing Then
                Throw New ASException(String.Format(Resources.ValueDoesNotExistInTheListWithName,
           QuataVik.Core.Resources.Group, ParentCode.Trim, QuataVik.Core.Resources.PartnersGroups), "Parent")
            End If
            Dim path As String = ParentRow.Path.Trim & "!" & Code.Trim

            If Len(path) > 48 Then
                Throw New ASException(Resources.ValidateDepthLevIsLimit, "Parent")
            End If

            If (ParentCode.Trim = Code.Trim) Then
                Throw New ASException(Resources.ErrChildasParent, "Parent")
            End If

            Return path
        End Function

        ''' <summary>
        ''' Deletion is blocked while child groups or partners of this group exist.
        ''' </summary>
        Public Sub ValidateDelete(Code As String)
            If BOS.Cache.PartnerGroup.GetChildrenList(Code).Count <> 0 Then
                Throw New ASException(Resources.PartGpChildrenExist)
            End If
            ValidateMTGroupExistenceInPartners(Code)
        End Sub
        Public Sub Delete(ByVal Code As String, ByVal TS() As Byte)

            ValidateDelete(Code)

            Using cm As New SqlCommand
                cm.Connection = BOS.Connection
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "asp_deletePartType"
                With cm
                    .Parameters.Add("@Code", SqlDbType.NChar, 5).Value = Code
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                    End If
                End With

            End Using
            BOS.Cache.PartnerGroup.UpdateTS()
        End Sub

        ''' <summary>
        ''' Changing a code has the same preconditions as deletion (no children, no partners), but
        ''' raises its own error message.
        ''' </summary>
        Public Sub ValidateEditOnlyCode(Code As String)
            If BOS.Cache.PartnerGroup.GetChildrenList(Code).Count <> 0 Then
                Throw New ASException(Resources.GroupEditErrChildrenExist)
            End If
            ValidateMTGroupExistenceInPartners(Code)
        End Sub
        Public Sub ValidateMTGroupExistenceInPartners(Code As String)
            Using cm As New SqlCommand
                cm.Connection = BOS.Connection
                ' Returns 1 when any partner's fTYPE equals the code, otherwise 0.
                cm.CommandText = " IF EXISTS(SELECT * FROM PARTNERS  WHERE fTYPE = @Code) " &
                " SELECT 1 ELSE SELECT 0 "

                With cm
                    .Parameters.Add("@Code", SqlDbType.NChar, 5).Value = Code

                    Dim bExistsPartner = CShort(.ExecuteScalar())
                    If (bExistsPartner > 0) Then
                        Throw New ASException(Resources.PartnerExists)
                    End If

                End With
            End Using

        End Sub

        Public Sub EditOnlyPartTypeCode(OldCode As String, NewCode As String, Path As String, ByVal TS() As Byte)
            ValidateEditOnlyCode(OldCode)
            ' The last OldCode.Length characters are replaced with NewCode, which assumes the path
            ' ends with the old code, e.g. "01!A1" with old "A1" and new "B22" becomes "01!B22". A
            ' path no longer than the old code is treated as a root, and the path becomes NewCode
            ' alone.
            If Path.Length > OldCode.Length Then
                Path = Left(Path, Path.Length - OldCode.Length) & NewCode
                If Len(Path) > 48 Then
                    Throw New ASException(Resources.ValidateDepthLevIsLimit)
                End If
            Else
                Path = NewCode

            End If


            Using cm As New SqlCommand
                cm.Connection = BOS.Connection
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "asp_EditOnlyPartTypeCode"
                With cm
                    .Parameters.Add("@OldCode", SqlDbType.NChar, 5).Value = OldCode
                    .Parameters.Add("@NewCode", SqlDbType.NChar, 5).Value = NewCode
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 48).Value = Path
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' The duplicate-code status is checked before the row count, so a clash gets
                    ' the "already exists" error rather than a concurrency error.
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, NewCode, Resources.PartnerGroup))
                    End If

                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If
                End With

            End Using
            BOS.Cache.PartnerGroup.UpdateTS()
        End Sub
    End Class

    ''' <summary>
    ''' Tree fields default to "" rather than Nothing, so they can be trimmed or concatenated
    ''' without null checks.
    ''' </summary>
    Public Class PartnerGroupRow
        Inherits CodeCaptionPairsRow


        Public Property CodeForTree As String = ""
        Public Property Path As String = ""

        Public Property Parent As String = ""

        ''' <summary>
        ''' Copies the fields into a new row; the TS array is shared with the original rather than
        ''' copied.
        ''' </summary>
        Public Function Clone() As PartnerGroupRow
            Return New PartnerGroupRow With {
            .Code = Code,
            .CodeForTree = CodeForTree,
            .Caption = Caption,
            .Path = Path,
            .Parent = Parent,
            .TS = TS
            }

        End Function
    End Class

End Namespace
