' Reads, adds, edits and deletes rows of a hierarchical analytic-group directory stored in
' ANALYTICGROUPS1. Each row's path is its ancestors' codes and its own code joined by "!". Loading
' runs through the base class: MakeSQLCommand or MakeUpdatedSQLCommand builds the SELECT,
' BeforeFillRows caches column ordinals, and ProcessDataReaderRow turns each record into a row.
' Writes check parents and path lengths against the shared AnalyticGroup1 cache first, then call
' stored procedures that receive the row timestamp for concurrency checks. UpdateTS on the cache
' is called only after a procedure reports success.
Imports QuataVik.Core


Namespace Directories
    Public Class AnalyticGroup1DataProvider
        Inherits UpdatableDataProviderBase(Of AnalyticGroup1Row, BusinessObjectsServer)


        ''' <summary>
        ''' Column ordinals are set by BeforeFillRows and read by ProcessDataReaderRow for every
        ''' record, so BeforeFillRows must run before any row is processed.
        ''' </summary>
        Private fCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fAccumulativeOrdinal As Integer
        Private fParentOrdinal As Integer
        Private fPathOrdinal As Integer
        Private fTSOrdinal As Integer

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.new(BOS)
        End Sub

        ''' <summary>
        ''' Full load: with no key, the query returns every group sorted by fPATH.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        ''' <summary>
        ''' Single-row reload: the key is cast with DirectCast to String, so callers must pass the
        ''' code as a String, or an InvalidCastException is thrown.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(ByVal key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(key)
        End Function

        ''' <summary>
        ''' Both overrides share this builder; Nothing as the key selects all rows, and any other
        ''' key filters to one code.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlClient.SqlCommand
            Dim cmd As New SqlClient.SqlCommand()
            With cmd
                .Connection = BOS.Connection()
                .CommandText = " SELECT  " + _
                               " fCODE," + _
                               " fCAPTION," + _
                               " fACCUMULATIVE," + _
                               " fPATH," + _
                               " fPARENT," + _
                               " fTS " + _
                               " FROM ANALYTICGROUPS1 "
                If Key IsNot Nothing Then '~~ ֈñ ò õáă³ÛÏáí Analytic ³µ ÙÇëÉáñïóÇá
                    .CommandText += " WHERE fCODE = @code "
                    ' The code is bound as a 12-character parameter, the same size the write
                    ' procedures use for codes.
                    .Parameters.Add("@code", SqlDbType.NVarChar, 12).Value = DirectCast(Key, String)

                Else '~~ ֈñ áÝñÇù ²ÛÙïí Analytic ³µ ÙÇëÉáñïóÇá
                    .CommandText += " ORDER BY fPATH "
                End If

            End With
            Return cmd
        End Function

        ''' <summary>
        ''' Looks up each ordinal once per reader instead of by name for every row.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                fCodeOrdinal = .GetOrdinal("fCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fAccumulativeOrdinal = .GetOrdinal("fACCUMULATIVE")
                fParentOrdinal = .GetOrdinal("fPARENT")
                fPathOrdinal = .GetOrdinal("fPATH")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        ''' <summary>
        ''' Builds one row per record and hands it to AddRow. Every column is read with a typed
        ''' getter, so a NULL in any of them makes the reader throw.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim item As New AnalyticGroup1Row

            With item
                .Code = reader.GetString(fCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Accumulative = reader.GetBoolean(fAccumulativeOrdinal)
                .Parent = reader.GetString(fParentOrdinal)
                .Path = reader.GetString(fPathOrdinal)
                ' Indents the code by two spaces per nesting level, counted from the "!"
                ' separators. Path "A!B!C" splits into three parts and UBound gives 2, so four
                ' spaces are prefixed; a root path without a separator gets none.
                .CodeForTree = Space(2 * UBound(Split(.Path.Trim(), "!"))) & .Code
                ' fTS is read as 8 bytes into the row's TS array; Edit and Delete take such a
                ' value and send it as @TS.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With

            AddRow(item)
        End Sub


        ''' <summary>
        ''' Cleans the inputs, builds the path, then inserts through asp_addAnalyticGroup1. Only
        ''' Code is trimmed; Caption and Parent keep their spaces after RemoveIllegalChars.
        ''' </summary>
        Public Sub Add(ByVal Code As String, ByVal Caption As String _
                    , ByVal Parent As String, ByVal Accumulative As Boolean)
            Code = SettingsHelper.RemoveIllegalChars(Code).Trim
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Parent = SettingsHelper.RemoveIllegalChars(Parent)

            ' A blank or whitespace parent makes a root row whose path is just its code. Otherwise
            ' the parent must exist in the cache and the combined path must fit in 104 characters.
            Dim Path As String = Code
            If Not String.IsNullOrWhiteSpace(Parent) Then
                Path = GetCodePathByParentAndValidate(Parent, Code)
            End If

            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addAnalyticGroup1"

                    '~~ òáøï²ùù»ñáõÙÁ
                    With .Parameters
                        .Add("@Code", SqlDbType.NVarChar, 12).Value = Code
                        .Add("@Caption", SqlDbType.NVarChar, 255).Value = Caption
                        .Add("@Accumulative", SqlDbType.Bit).Value = Accumulative
                        .Add("@Path", SqlDbType.NVarChar, 104).Value = Path
                        .Add("@Parent", SqlDbType.NChar, 12).Value = Parent
                        ' The procedure reports 2 in @Status when the code is already taken; no
                        ' other status value is checked.
                        .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With

                    '~~´³ÝáÕ ½·³óáõÙÁ
                    .ExecuteNonQuery()

                    If CInt(.Parameters("@Status").Value) = 2 Then _
                        Throw New ASException( _
                            String.Format( _
                                QuataVik.Core.Resources.RowWithCodeAlreadyExists _
                                , Code, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1))
                End With
            End Using

            ' Reached only when the insert did not report a duplicate code.
            BOS.Cache.AnalyticGroup1.UpdateTS()
        End Sub

        ''' <summary>
        ''' Updates one group and, when its parent changes, rewrites the stored paths of its subtree
        ''' rows so they follow the new position. All new paths are computed and length-checked
        ''' against the cache before any database call, so an invalid move fails before anything is
        ''' written.
        ''' </summary>
        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal Accumulative As Boolean _
                , ByVal Parent As String, ByVal ParentOld As String, ByVal TS() As Byte)
            '~~ գٳñ³ÝÏóáõÙ ïÇñÁ ³Õ»ÏïÇ·á ßÕá¹³ë,  ï³ñÇ Path »õ, »õ· Parent-Ç ÃÇíÇÝùÁ »ñµ³Ûñ ¿ÇÝ  ECH 90020.27.07.2018.
            '~~ ´Ù³ñïñáí  TS ïñ³Ù³¹ñáõÙÁ
            Dim Path As String
            ' Unlike Add, Code is not cleaned here; a root's path is just the trimmed code.
            If String.IsNullOrWhiteSpace(Parent) Then
                Path = Code.Trim
            Else
                Path = GetCodePathByParentAndValidate(Parent, Code)
            End If
            Dim SubTreeList As New List(Of AnalyticGroup1Row)
            Dim I As Integer
            Dim ChangedRow As String
            Dim SourcePath As String
            ' Paths only change when the parent changes, so caption or flag edits skip the subtree
            ' work and SubTreeList stays empty.
            If Parent <> ParentOld Then
                ' Copies each cached subtree row into an editable row. A new parent that lies
                ' inside the subtree is rejected, because it would make the tree a cycle.
                For Each D As AnalyticGroup1CacheRow In BOS.Cache.AnalyticGroup1.GetSubTreeList(Code, True)
                    SubTreeList.Add(New AnalyticGroup1Row With {.Code = D.Code, .Caption = D.Caption, .CodeForTree = D.CodeForTree _
                                                                , .Accumulative = D.Accumulative, .Parent = D.ParentCode, .Path = D.Path, .TS = D.TS})
                    If Parent.Trim = D.Code.Trim Then
                        Throw New ASException(Resources.Resources.ErrChildasParent, "Parent")
                    End If
                Next
                If SubTreeList.Count <> 0 Then
                    ' The edited node must still be in the cache, because its old path supplies
                    ' the prefix being replaced.
                    Dim D As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Code, True)
                    If D Is Nothing Then _
                        Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Code.Trim))
                    ' ChangedRow is the new prefix and SourcePath the old one; each subtree path
                    ' keeps whatever follows the old prefix. Moving X from A (path "A!X") to B
                    ' gives new path "B!X", ChangedRow "B!" and SourcePath "A!", so "A!X!Y"
                    ' becomes "B!X!Y".
                    ChangedRow = ""
                    ' When a node moves to the root, ChangedRow stays empty: from "A!X",
                    ' SourcePath is "A!", so "A!X!Y" becomes "X!Y".
                    If Not String.IsNullOrWhiteSpace(Parent) Then
                        I = InStrRev(Path, Code.Trim)
                        ChangedRow = Left(Path, I - 1)
                    End If
                    SourcePath = D.Path.TrimEnd
                    If Not String.IsNullOrWhiteSpace(ParentOld) Then
                        I = InStrRev(SourcePath, Code.Trim)
                        SourcePath = Left(SourcePath, I - 1)
                    Else
                        SourcePath = SourcePath & "!"
                        ChangedRow = Path & "!"
                    End If
                    For Each AnRow As AnalyticGroup1Row In SubTreeList
                        ' Trailing spaces are trimmed first so the suffix length is measured on
                        ' the real text.
                        AnRow.Path = AnRow.Path.TrimEnd
                        AnRow.Path = ChangedRow & Right(AnRow.Path, AnRow.Path.Length - SourcePath.Length)
                        ' Each rewritten path must fit the same 104-character limit as the @Path
                        ' parameter.
                        If Len(AnRow.Path) > 104 Then
                            Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit, "Parent")
                        End If
                    Next
                End If
            End If
            ' The edited row is saved first. The same command is then reused for each subtree row,
            ' with only the parameter values swapped and each row carrying its own cached TS.
            Using cmd As New SqlClient.SqlCommand()
                With cmd
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editAnalyticGroup1"
                    .Parameters.Add("@Code", SqlDbType.NVarChar, 12).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = Caption
                    .Parameters.Add("@Accumulative", SqlDbType.Bit).Value = Accumulative
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 104).Value = Path
                    .Parameters.Add("@Parent", SqlDbType.NChar, 12).Value = Parent

                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()

                    ' A zero @RowCount means no row matched both the code and the TS, so the row
                    ' changed or vanished after it was read. The exception stops the remaining
                    ' subtree updates.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then _
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    For Each D As AnalyticGroup1Row In SubTreeList
                        .Parameters("@Code").Value = D.Code
                        .Parameters("@Caption").Value = D.Caption
                        .Parameters("@Accumulative").Value = D.Accumulative
                        .Parameters("@Path").Value = D.Path
                        .Parameters("@Parent").Value = D.Parent
                        .Parameters("@TS").Value = D.TS
                        .ExecuteNonQuery()
                        ' The failing subtree code is appended so the message names the descendant
                        ' that changed.
                        If CInt(.Parameters("@RowCount").Value) = 0 Then _
                            Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited & " " & D.Code)
                    Next
                End With
            End Using

            BOS.Cache.AnalyticGroup1.UpdateTS()
        End Sub

        ''' <summary>
        ''' Builds the path for Code under ParentCode from the parent's cached path. It rejects a
        ''' missing parent, a path over 104 characters, and a node named as its own parent. Parent
        ''' path "A!B" with code "C" gives "A!B!C".
        ''' </summary>
        Private Function GetCodePathByParentAndValidate(ByVal ParentCode As String, ByVal Code As String) As String
            Dim ParentRow As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(ParentCode, True)
            If ParentRow Is Nothing Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName _
                                             , Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, ParentCode.Trim, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1), "Parent")
            Dim Path As String = ParentRow.Path.Trim & "!" & Code.Trim
            If Len(Path) > 104 Then Throw New ASException(Accountant.BusinessObjects.Resources.Resources.ValidateDepthLevIsLimit, "Parent")
            If ParentCode.Trim = Code.Trim Then Throw New ASException(Accountant.BusinessObjects.Resources.Resources.ErrChildasParent, "Parent")
            Return Path
        End Function

        ''' <summary>
        ''' A group passes only if it has no child groups and nothing refers to it: no entries, no
        ''' draft entries of documents that are not deleted, and no nonzero balances. Each failed
        ''' check throws.
        ''' </summary>
        Public Sub ValidateDelete(ByVal Code As String)
            If BOS.Cache.AnalyticGroup1.GetChildrenList(Code, True).Count <> 0 _
                    Then Throw New ASException(Resources.Resources.AnalyticGroupChildrenExist)
            ValidateAnalytic1GroupExistenceInTables(Code)
        End Sub

        Public Sub Delete(ByVal Code As String, ByVal TS() As Byte)
            '~~ Ð³ñ³Ù³Ï»ÉáõÙ ٻ̳ñ³Ý ûñÇݳ·ñ£ ³Ûëûñ ܻ߳  Codeí³Ýóí³÷ëï Analytic»ñÇ ¹ñáõÃÛ³Ý ùÝáõó³Ýó ÙÇ Áݹ³ÛÇÝ Ãí³Ýù

            ValidateDelete(Code)

            Using cmd As New SqlClient.SqlCommand()
                With cmd
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteAnalyticGroup1"

                    '~~ òáøï²ùù»ñáõÙÁ
                    With .Parameters
                        .Add("@Code", SqlDbType.NVarChar, 12).Value = Code

                        .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With

                    '~~´³ÝáÕ ½·³óáõÙÁ
                    .ExecuteNonQuery()

                    If CInt(.Parameters("@RowCount").Value) = 0 Then _
                                Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                End With
            End Using

            BOS.Cache.AnalyticGroup1.UpdateTS()
        End Sub

        '~~ õÅïáëÇ ÙÇçáóÝ»ñÁ Çë³ñ³ÏïÇóí³Í Analytic»ñÇÝ, »Ã»÷ áñáÝó³ÛÇÝ ïáÏáóÁ Çñ³Ï³Ý ¿İ Analytic»ñÇ á·áõÙ³ÝÝ»ñÇÝ:
        ' 26.01.2016   Makes new method for validating before editing Analytic1's code.
        Public Sub ValidateEditOnlyCode(ByVal Code As String)

            '~~ ²Ûëûñ ܻ߳ ûñÇݳ·ñ Analytic»ñÇ ¹ñáõÃÛ³Ý ùÝáõó³Ýó ÙÇ Áݹ³ÛÇÝ Ãí³Ýù
            If BOS.Cache.AnalyticGroup1.GetChildrenList(Code, True).Count <> 0 _
                    Then Throw New ASException(Resources.Resources.GroupEditErrChildrenExist)

            ' After the children check, the same usage checks as for deletion apply, so a
            ' referenced code cannot be renamed.
            Call ValidateAnalytic1GroupExistenceInTables(Code)

        End Sub

        Public Sub ValidateAnalytic1GroupExistenceInTables(ByVal Code As String)
            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .CommandText = " SELECT TOP(1) fACC " & _
                                   " FROM ENTRIES" & _
                                   " WHERE fANALYTIC1 = @Analytic1 "
                    .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Code

                    Using reader = .ExecuteReader
                        With reader
                            ' The message names the account of the first matching entry.
                            If .Read Then Throw New ASException(String.Format(Resources.Resources.WithAccAndAnalytic1ExistTransaction, .GetString(.GetOrdinal("fACC")).Trim, Code))

                        End With
                    End Using

                    ' Only the command text changes; the parameter collection stays, so @Analytic1
                    ' keeps its value. The deleted state is concatenated into the SQL as its
                    ' numeric enum value.
                    .CommandText = " SELECT TOP(1) DE.fACCDB, DE.fACCCR, DE.fANALYTIC1DB, DE.fANALYTIC1CR " & _
                                   " FROM DRAFTENTRIES AS DE " & _
                                   "   INNER JOIN DOCUMENTS AS D " & _
                                   "           ON (DE.fBASE = D.fISN) " & _
                                   " WHERE (DE.fANALYTIC1DB = @Analytic1 OR DE.fANALYTIC1CR = @Analytic1) " & _
                                   "   AND NOT D.fDOCSTATE = " & DocumentState.Deleted & " "
                    Using reader = .ExecuteReader
                        With reader
                            If .Read Then
                                ' Reports the debit account when the debit analytic equals Code,
                                ' otherwise the credit account.
                                Throw New ASException(String.Format(Resources.Resources.WithAccAndAnalytic1ExistDraftTransaction, .GetString(.GetOrdinal(If(.GetString(.GetOrdinal("fANALYTIC1DB")) = Code, "fACCDB", "fACCCR"))).Trim, Code))
                            End If
                        End With
                    End Using


                    .CommandText = " SELECT fREM, fCURREM, fINITREM, fINITCURREM, fACC" &
                                   " FROM ACCREST " &
                                   " WHERE fANALYTIC1 = @Analytic1"

                    Using reader = .ExecuteReader
                        With reader
                            Dim fREMixOrdinal As Integer = .GetOrdinal("fREM")
                            Dim fCURREMixOrdinal As Integer = .GetOrdinal("fCURREM")
                            Dim fINITREMixOrdinal As Integer = .GetOrdinal("fINITREM")
                            Dim fINITCURREMixOrdinal As Integer = .GetOrdinal("fINITCURREM")

                            ' Every balance row for the code is read; the first with any of its
                            ' four remainders not zero stops the check.
                            While .Read
                                '~~ ÃÇî²ê ÐÐ Í³é³ÛÇÝ ýáÝ¹áõÃÛáõÝ ãÇ ëï³óíáõÙ Áݹ³ÛÇÝ Analytic³Ùµ 1 áï ï³ñ³óÝáõÙ 
                                If .GetDecimal(fREMixOrdinal) <> 0 OrElse _
                                .GetDecimal(fCURREMixOrdinal) <> 0 OrElse _
                                .GetDecimal(fINITREMixOrdinal) <> 0 OrElse _
                                .GetDecimal(fINITCURREMixOrdinal) <> 0 _
                                    Then
                                    Throw New ASException(String.Format(Resources.Resources.WithAccAndAnalytic1RemExist, .GetString(.GetOrdinal("fACC")).Trim, Code))
                                End If
                            End While
                        End With
                    End Using

                End With
            End Using
        End Sub

        '30.06.2016   Analytic1 Visual Refactoring.
        Public Sub EditOnlyAnalytic1Code(ByVal OldCode As String, ByVal NewCode As String, ByVal Path As String, ByVal TS() As Byte)
            ' Renaming is allowed only for a group with no children and no references, so only its
            ' own path needs rewriting.
            Call ValidateEditOnlyCode(OldCode)

            '~~ Recalculate Path
            If Path.Length > OldCode.Length _
                Then
                ' Replaces the trailing old code with the new one, which requires Path to end with
                ' OldCode. Path "A!OLD" with old code "OLD" and new code "NEW9" becomes "A!NEW9".
                ' A path no longer than the old code is a root, so its path becomes the new code.
                Path = Left(Path, Path.Length - OldCode.Length) & NewCode
                If Len(Path) > 104 Then _
                    Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit)
            Else
                Path = NewCode
            End If

            Using cmd As New SqlClient.SqlCommand()
                '~~ Save to DB
                With cmd
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_EditOnlyAnalyticGroup1Code"

                    '~~ òáøï²ùù»ñáõÙÁ
                    With .Parameters
                        .Add("@OldCode", SqlDbType.NVarChar, 12).Value = OldCode
                        .Add("@NewCode", SqlDbType.NVarChar, 12).Value = NewCode
                        .Add("@Path", SqlDbType.NVarChar, 104).Value = Path

                        .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                        .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With

                    '~~´³ÝáÕ ½·³óáõÙÁ
                    .ExecuteNonQuery()

                    ' A @Status of 2 means NewCode is already taken, and a zero @RowCount means
                    ' the row changed after TS was read; the duplicate check runs first.
                    If CInt(.Parameters("@Status").Value) = 2 Then _
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, NewCode, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1))
                    If CInt(.Parameters("@RowCount").Value) = 0 Then _
                                Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                End With
            End Using

            BOS.Cache.AnalyticGroup1().UpdateTS()
        End Sub
    End Class

End Namespace
