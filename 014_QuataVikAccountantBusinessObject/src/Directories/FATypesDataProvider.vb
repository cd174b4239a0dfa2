' Loads and maintains the FATYPES directory, which forms a tree: each row's fPATH is the
' "!"-joined chain of codes from the root down to that row, at most 32 characters long. Reads go
' through the base provider, which calls BeforeFillRows once to cache column ordinals and then
' ProcessDataReaderRow for each row. Add, Edit and Delete call stored procedures and then call
' BOS.Cache.FATypes.UpdateTS. Parent lookups, subtree lists and child lists come from that cache
' rather than the database. Edit and Delete pass the row's 8-byte TS and treat a returned
' @RowCount of 0 as a concurrent change.
Imports QuataVik.Core.MetaData
Imports QuataVik.Core

Namespace Directories
    Public Class FATypesDataProvider : Inherits UpdatableDataProviderBase(Of FATypesRow, BusinessObjectsServer)
        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            MyBase.Schema = New ExtendableRowSchema(GetType(FATypesRow))
        End Sub

        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return True
                'Get the data from SSQLtables 
            End Get
        End Property
        ''' <summary>
        ''' Full loads use the key-less query ordered by fPATH; a child's path begins with its
        ''' parent's path plus "!", so each parent sorts before its descendants.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As sqlClient.sqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        ''' <summary>
        ''' Refreshing one row passes its key, which must be a String because of the DirectCast
        ''' below.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As sqlClient.sqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As sqlClient.sqlCommand
            Dim cmd As New sqlClient.sqlCommand()
            With cmd
                .Connection = BOS.Connection
                .CommandText = " SELECT * FROM FATYPES "

                If Key IsNot Nothing Then
                    .CommandText &= " WHERE fCODE = @Code "
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = DirectCast(Key, String)
                Else
                    .CommandText &= " ORDER BY fPATH "
                End If
            End With
            Return cmd
        End Function

        ''' <summary>
        ''' Set by BeforeFillRows and read by ProcessDataReaderRow, so they are valid only for the
        ''' reader they were taken from.
        ''' </summary>
        Private fCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fFAGroupOrdinal As Integer
        Private fUseLifeOrdinal As Integer
        Private fBalAccOrdinal As Integer
        Private fDepAccOrdinal As Integer
        Private fPathOrdinal As Integer
        Private fParentOrdinal As Integer
        Private fTSOrdinal As Integer

        Protected Overrides Sub BeforeFillRows(ByVal reader As sqlClient.sqlDataReader)
            With reader
                fCodeOrdinal = .GetOrdinal("fCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fFAGroupOrdinal = .GetOrdinal("fFAGROUP")
                fUseLifeOrdinal = .GetOrdinal("fUSLIFE")
                fBalAccOrdinal = .GetOrdinal("fBALACC")
                fDepAccOrdinal = .GetOrdinal("fDEPACC")
                fPathOrdinal = .GetOrdinal("fPATH")
                fParentOrdinal = .GetOrdinal("fPARENT")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As sqlClient.sqlDataReader)
            Dim row As New FATypesRow(MyBase.Schema)
            With row
                .Code = reader.GetString(fCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Path = reader.GetString(fPathOrdinal)
                ' The indent is two spaces per level below the root. For example, Path "01!05!07"
                ' splits into 3 parts, so UBound is 2 and CodeForTree is four spaces followed by
                ' the code; a root path such as "01" gets no indent.
                .CodeForTree = Space(2 * UBound(Split(.Path.Trim, "!"))) & .Code
                .FAGroup = reader.GetString(fFAGroupOrdinal)
                ' fUSLIFE is read as a 16-bit integer, and every column is read without a null
                ' check.
                .UsLife = reader.GetInt16(fUseLifeOrdinal)
                .BalAcc = reader.GetString(fBalAccOrdinal)
                .DepAcc = reader.GetString(fDepAccOrdinal)
                .Parent = reader.GetString(fParentOrdinal)
                ' Copies 8 bytes into the TS array that the row already allocates; this value is
                ' later sent back as @TS for the concurrency check.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            MyBase.AddRow(row)
        End Sub

        Public Sub Add(ByVal Code As String, ByVal Caption As String, ByVal BalAcc As String, ByVal DepAcc As String, _
                       ByVal UsLife As Int16, ByVal FAGroup As String, ByVal Parent As String)

            ' Every string input is cleaned before it is used, so the path and the account lookups
            ' below are built from the cleaned values.
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            BalAcc = SettingsHelper.RemoveIllegalChars(BalAcc)
            DepAcc = SettingsHelper.RemoveIllegalChars(DepAcc)
            FAGroup = SettingsHelper.RemoveIllegalChars(FAGroup)
            Parent = SettingsHelper.RemoveIllegalChars(Parent)

            ' A root type's path is just its code. With a parent, the path comes from the parent's
            ' cached path and is checked for length and for self-parenting.
            Dim path As String = Code.Trim
            If Not String.IsNullOrWhiteSpace(Parent) Then path = GetCodePathByParentAndValidate(Parent, Code)
            ' In ConvertMode the account checks are skipped entirely. Otherwise a blank account is
            ' allowed, but a non-blank one must exist in the accounts cache and be a leaf account.
            If Not BOS.ConvertMode Then
                If Not String.IsNullOrWhiteSpace(BalAcc) Then
                    Dim account As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(BalAcc, True)
                    If account Is Nothing Then
                        Throw New ASException(String.Format(Resources.Resources.FATypeAccNotExist, Code.Trim, Resources.Resources.FAFirstCostAcc, BalAcc.Trim), "BalAcc")
                    End If
                    'Ստուգել որ հաշիվը տերմինալային լինի
                    If Not account.Leaf Then
                        Throw New ASException(String.Format(Resources.Resources.IncorrectAccInFAType, Code.Trim, BalAcc.Trim), "BalAcc")
                    End If
                End If
                If Not String.IsNullOrWhiteSpace(DepAcc) Then
                    Dim account As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DepAcc, True)
                    If account Is Nothing Then
                        Throw New ASException(String.Format(Resources.Resources.FATypeAccNotExist, Code.Trim, Resources.Resources.FAAmortAcc, DepAcc.Trim), "DepAcc")
                    End If
                    'Ստուգել որ հաշիվը տերմինալային լինի
                    If Not account.Leaf Then
                        Throw New ASException(String.Format(Resources.Resources.IncorrectAccInFAType, Code.Trim, DepAcc.Trim), "DepAcc")
                    End If
                End If
            End If
            ' The parameter sizes match the column limits used elsewhere: 3 characters for a code
            ' and 32 for a path.
            Using cmd = New sqlClient.sqlCommand
                With cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addFAType"

                    With .Parameters
                        .Add("@Code", SqlDbType.NChar, 3).Value = Code
                        .Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                        .Add("@BalAcc", SqlDbType.NVarChar, 12).Value = BalAcc
                        .Add("@DepAcc", SqlDbType.NVarChar, 12).Value = DepAcc
                        .Add("@Uslife", SqlDbType.SmallInt).Value = UsLife
                        .Add("@FAGroup", SqlDbType.NChar, 2).Value = FAGroup
                        .Add("@Path", SqlDbType.NVarChar, 32).Value = path
                        .Add("@Parent", SqlDbType.NChar, 3).Value = Parent
                        .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With

                    .ExecuteNonQuery()
                    ' A status of 2 is reported as a duplicate code; no other status value is
                    ' checked here.
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, Code, Resources.Resources.FAType))
                    End If
                End With
            End Using

            ' Runs only if no exception was thrown above, so a failed add leaves the cache
            ' timestamp unchanged.
            BOS.Cache.FATypes.UpdateTS()
        End Sub

        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal BalAcc As String, ByVal DepAcc As String, ByVal UsLife As Int16, ByVal FAGroup As String, _
                        ByVal Parent As String, ByVal ParentOld As String, ByVal TS() As Byte)
            ' The new path is built the same way as in Add: the code alone for a root, otherwise
            ' the parent's path plus "!" plus the code.
            Dim path As String
            If String.IsNullOrWhiteSpace(Parent) Then
                path = Code.Trim
            Else
                'Ստանալ path-ը ըստ ծնողի կոդի
                path = Me.GetCodePathByParentAndValidate(Parent, Code)
            End If

            'Եթե անցյալ անգամ Parent ձև չի խաղացել,
            'ստուգել որ դաշտում թողած արժեքը մանկի կոդը չի լինի
            'Անցյալ անգամ parent ունեցել է արժեք և նորով    --> update all by child codes
            'Անցյալ անգամ parent ձև չի խաղացել և նորովհետեվ --> update it and all his children
            'Update all parent's children if needed
            Dim childrenRows As New List(Of FATypesRow)
            ' Descendant paths are rewritten only when the parent actually changes; editing other
            ' fields leaves the subtree alone.
            If Parent <> ParentOld Then
                ' Each cached subtree row is copied into a FATypesRow, including its cached TS, so
                ' the stored-procedure loop below can update it.
                For Each cacheRow As FATypesCacheRow In BOS.Cache.FATypes.GetSubTreeList(Code)
                    childrenRows.Add(New FATypesRow(schema) With {.Code = cacheRow.Code, .CodeForTree = cacheRow.CodeForTree, _
                                                                  .Caption = cacheRow.Caption, .BalAcc = cacheRow.BalAcc, _
                                                                  .DepAcc = cacheRow.DepAcc, .FAGroup = cacheRow.FAGroup, _
                                                                  .UsLife = cacheRow.UseLife, .Parent = cacheRow.Parent, _
                                                                  .Path = cacheRow.Path, .TS = cacheRow.TS})
                    ' Rejects a new parent that lies inside the type's own subtree, because that
                    ' would make the tree circular.
                    If Parent.Trim = cacheRow.Code.Trim Then Throw New ASException(Resources.Resources.ErrChildasParent, "Parent")
                Next
                ' A nonzero Count converts to True, so this runs only when the subtree is
                ' non-empty.
                If childrenRows.Count Then
                    ' The cached row supplies the old path; its prefix is what gets replaced in
                    ' each descendant.
                    Dim fatype As FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(Code, True)

                    If fatype Is Nothing Then Throw New ASException(String.Format(Resources.Resources.FATypeCodeNotExist, Code.Trim))

                    ' newPath becomes the new prefix before the code and oldPath the old one. For
                    ' example, moving 05 from under 01 to under 02 gives old prefix "01!" and new
                    ' prefix "02!", so child "01!05!07" becomes "02!05!07".
                    Dim newPath As String = ""
                    Dim num As Integer
                    If Not String.IsNullOrWhiteSpace(Parent) Then
                        ' InStrRev finds the last occurrence of the code. For example, path
                        ' "02!05" with code "05" gives 4, so newPath is Left("02!05", 3) = "02!".
                        num = InStrRev(path, Code.Trim)
                        newPath = Left(path, num - 1)
                    End If

                    Dim oldPath As String = fatype.Path.TrimEnd
                    If Not String.IsNullOrWhiteSpace(ParentOld) Then
                        ' The old prefix is cut the same way; for example, "01!05" gives "01!".
                        num = InStrRev(oldPath, Code.Trim)
                        oldPath = Left(oldPath, num - 1)
                    Else
                        ' The type was a root, so its whole old path plus "!" is the old prefix.
                        ' For example, "05!07" with new path "02!05" becomes "02!05!" & "07". If
                        ' the new parent is blank, newPath stays "", so "01!05!07" becomes
                        ' "05!07".
                        oldPath = oldPath & "!"
                        newPath = path & "!"
                    End If

                    For Each row As FATypesRow In childrenRows
                        ' Trailing spaces are removed so that the length arithmetic below works on
                        ' the real path. The first oldPath.Length characters are dropped and
                        ' newPath is put in front of what remains.
                        row.Path = row.Path.TrimEnd
                        row.Path = newPath & _
                                   Right(row.Path, row.Path.Length - oldPath.Length)

                        ' This limit is checked for each rewritten path before anything is
                        ' written, so a move that would make any descendant too deep fails without
                        ' an update.
                        If Len(row.Path) > 32 Then Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit, "Parent")
                    Next
                End If
            End If

            Using cmd = New sqlClient.sqlCommand
                With cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editFAType"

                    ' The edited row is updated first with the caller's TS. A @RowCount of 0 means
                    ' the row changed since it was read, and the method stops before touching any
                    ' child.
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@BalAcc", SqlDbType.NVarChar, 12).Value = BalAcc
                    .Parameters.Add("@DepAcc", SqlDbType.NVarChar, 12).Value = DepAcc
                    .Parameters.Add("@Uslife", SqlDbType.SmallInt).Value = UsLife
                    .Parameters.Add("@FAGroup", SqlDbType.NChar, 2).Value = FAGroup
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 32).Value = path
                    .Parameters.Add("@Parent", SqlDbType.NChar, 3).Value = Parent
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()

                    If CType(.Parameters("@RowCount").Value, Integer) = 0 Then Throw New ASException(Core.Resources.RowChangedWhenEdited)

                    ' The same command is reused for each child. Every parameter is reset per
                    ' child from that child's own values.
                    For Each row As FATypesRow In childrenRows
                        .Parameters("@Code").Value = row.Code
                        .Parameters("@Caption").Value = row.Caption
                        .Parameters("@BalAcc").Value = row.BalAcc
                        .Parameters("@DepAcc").Value = row.DepAcc
                        .Parameters("@Uslife").Value = row.UsLife
                        .Parameters("@FAGroup").Value = row.FAGroup
                        .Parameters("@Path").Value = row.Path
                        .Parameters("@Parent").Value = row.Parent
                        .Parameters("@TS").Value = row.TS
                        .ExecuteNonQuery()

                        ' Each child is checked against its cached TS, and the error message names
                        ' the code of the child that failed.
                        If CType(.Parameters("@RowCount").Value, Integer) = 0 Then Throw New Core.ASException(Core.Resources.RowChangedWhenEdited & " " & row.Code)
                    Next


                End With
            End Using

            ' Called once, after the edited row and all its children are updated.
            BOS.Cache.FATypes.UpdateTS()
        End Sub

        ''' <summary>
        ''' Checks run in this order: the parent must exist in the cache, the combined path must fit
        ''' in 32 characters, and the parent must not be the code itself. For example, parent path
        ''' "01" and code "05" give "01!05".
        ''' </summary>
        Private Function GetCodePathByParentAndValidate(ByVal ParentCode As String, ByVal Code As String) As String
            Dim parentType = BOS.Cache.FATypes.GetFATypeByCode(ParentCode, True)
            If parentType Is Nothing Then Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, Resources.Resources.FAType, ParentCode.Trim, Resources.Resources.FATypes), "Parent")
            Dim path As String = parentType.Path.Trim & "!" & Code.Trim
            If Len(path) > 32 Then Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit, "Parent")
            If ParentCode.Trim = Code.Trim Then Throw New ASException(Resources.Resources.ErrChildasParent, "Parent")
            Return path
        End Function

        ''' <summary>
        ''' A type with children in the cache cannot be deleted, and neither can one that is
        ''' referenced in FAINVNUM.
        ''' </summary>
        Public Sub ValidateDelete(ByVal Code As String)
            If BOS.Cache.FATypes.GetChildrenList(Code).Count Then
                Throw New ASException(Resources.Resources.FATypeChildrenExist)
            End If
            ValidateMTGroupExistenceInPartners(Code)
        End Sub

        ''' <summary>
        ''' Throws when any FAINVNUM row has fTYPE equal to the code; otherwise it returns silently.
        ''' </summary>
        Public Sub ValidateMTGroupExistenceInPartners(ByVal Code As String)
            Using command = New SqlClient.SqlCommand
                command.Connection = BOS.Connection
                command.CommandText = " IF EXISTS(SELECT * FROM FAINVNUM " & _
                                      " WHERE fTYPE = @Code) " & _
                                      " SELECT 1 ELSE SELECT 0 "

                With command
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code
                    If CShort(.ExecuteScalar()) > 0 Then Throw New ASException(String.Format(Resources.Resources.FACantDeleteType, Code))
                End With
            End Using
        End Sub

        ''' <summary>
        ''' The validation runs before the stored procedure, so a type with children or references
        ''' never reaches the database delete.
        ''' </summary>
        Public Sub Delete(ByVal Code As String, ByVal TS() As Byte)
            ValidateDelete(Code)
            Using cmd = New sqlClient.sqlCommand
                With cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteFAType"

                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()

                    ' A @RowCount of 0 means the TS no longer matched, or the row was already
                    ' gone.
                    If CType(.Parameters("@RowCount").Value, Integer) = 0 Then
                        Throw New Core.ASException(Core.Resources.RowChangedWhenDeleted)
                    End If

                End With
            End Using

            BOS.Cache.FATypes.UpdateTS()
        End Sub
    End Class

    ''' <summary>
    ''' Holds one FATYPES row; CodeForTree is computed while loading and is not stored in the table.
    ''' </summary>
    Public Class FATypesRow : Inherits ExtendableRow : Implements QuataVik.Core.IMatchedUpdateKey
        Public Sub New(ByVal schema As Core.MetaData.ExtendableRowSchema)
            MyBase.New(schema)
        End Sub
        Public Property Code As String = ""
        Public Property CodeForTree As String = ""
        Public Property Caption As String = ""
        Public Property BalAcc As String = ""
        Public Property DepAcc As String = ""
        Public Property UsLife As Int16
        Public Property FAGroup As String = ""
        Public Property Path As String = ""
        Public Property Parent As String = ""
        Public TS(7) As Byte
        ''' <summary>
        ''' Compares the key, which must be a String, with Code using plain string equality, so
        ''' trailing spaces count.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements QuataVik.Core.IMatchedUpdateKey.Matched
            Return DirectCast(key, String) = Me.Code
        End Function
    End Class
End Namespace
