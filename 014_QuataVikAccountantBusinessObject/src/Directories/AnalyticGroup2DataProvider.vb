' Reads and maintains a tree of analytic groups stored in ANALYTICGROUPS2, where each row's Path
' joins its ancestor codes and its own code with "!". Loading needs BeforeFillRows to run on a
' reader before ProcessDataReaderRow, because the second reads the column ordinals the first
' stores. Add, Edit, Delete and EditOnlyAnalytic2Code call stored procedures after checking
' parents and path length against BOS.Cache, and call the cache's UpdateTS only when no exception
' was thrown. Delete and code-only edits first require that the group has no children and is not
' used by entries, live draft entries or non-zero balances.
Imports System.Data.SqlClient
Imports QuataVik.Core

Namespace Directories
	Public Class AnalyticGroup2DataProvider
		Inherits UpdatableDataProviderBase(Of AnalyticGroup2Row, BusinessObjectsServer)

		''' <summary>
		''' Column ordinals written by BeforeFillRows and read by ProcessDataReaderRow for every
		''' record of the same reader.
		''' </summary>
		Private fCodeOrdinal As Integer
		Private fCaptionOrdinal As Integer
		Private fAccumulativeOrdinal As Integer
		Private fParentOrdinal As Integer
		Private fPathOrdinal As Integer
		Private fTSOrdinal As Integer

		Friend Sub New(ByVal BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub
		Protected Overrides Function MakeSQLCommand() As SqlCommand
			Return InnerMakeUpdatedSQLCommand()
		End Function

		Protected Overrides Function MakeUpdatedSQLCommand(ByVal key As Object) As SqlCommand
			Return InnerMakeUpdatedSQLCommand(key)
		End Function

		''' <summary>
		''' Without a key this returns every group ordered by path, so a parent's path, being a
		''' prefix of its children's paths, sorts ahead of them; with a key only the row whose code
		''' matches is returned.
		''' </summary>
		Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlCommand
			Dim cmd As New SqlCommand
			With cmd
				.Connection = BOS.Connection
				.CommandText = " SELECT   fCODE, fCAPTION, fACCUMULATIVE, fPATH, fPARENT, fTS " &
							   " FROM ANALYTICGROUPS2 "

				If Key IsNot Nothing Then
					.CommandText += " WHERE fCODE = @code "
					.Parameters.Add("@code", SqlDbType.NVarChar, 12).Value = CType(Key, String)
				Else
					.CommandText += " ORDER BY fPATH "
				End If
				Return cmd
			End With
		End Function

		Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
			With reader
				fCodeOrdinal = .GetOrdinal("fCODE")
				fCaptionOrdinal = .GetOrdinal("fCAPTION")
				fAccumulativeOrdinal = .GetOrdinal("fACCUMULATIVE")
				fParentOrdinal = .GetOrdinal("fPARENT")
				fPathOrdinal = .GetOrdinal("fPATH")
				fTSOrdinal = .GetOrdinal("fTS")
			End With
		End Sub

		Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)
			Dim row As New AnalyticGroup2Row
			With row
				.Code = reader.GetString(fCodeOrdinal)
				.Caption = reader.GetString(fCaptionOrdinal)
				.Accumulative = reader.GetBoolean(fAccumulativeOrdinal)
				.Parent = reader.GetString(fParentOrdinal)
				.Path = reader.GetString(fPathOrdinal)
				' Indents the code by two spaces per ancestor: Path "A!B!C" splits into three
				' parts, UBound is 2, giving four leading spaces, while a root path "A" gets none.
				.CodeForTree = Space(2 * UBound(Split(.Path.Trim, "!"))) & .Code
				' Copies the 8-byte row version into the row's TS; Edit and Delete send it back as
				' @TS, and a zero @RowCount then means the row changed in between.
				reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
			End With
			AddRow(row)
		End Sub

		''' <summary>
		''' Code is trimmed but Caption and Parent are only cleaned; a blank parent makes the group
		''' a root whose Path is just its code.
		''' </summary>
		Public Sub Add(ByVal Code As String, ByVal Caption As String, ByVal Parent As String, ByVal Accumulative As Boolean)
			Code = SettingsHelper.RemoveIllegalChars(Code).Trim
			Caption = SettingsHelper.RemoveIllegalChars(Caption)
			Parent = SettingsHelper.RemoveIllegalChars(Parent)
			Dim Path As String = Code
			If Not String.IsNullOrWhiteSpace(Parent) Then
				Path = GetCodePathByParentAndValidate(Parent, Code)
			End If
			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection
					.CommandType = CommandType.StoredProcedure
					.CommandText = "asp_addAnalyticGroup2"
					.Parameters.Add("@Code", SqlDbType.NVarChar, 12).Value = Code
					.Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = Caption
					.Parameters.Add("@Accumulative", SqlDbType.Bit).Value = Accumulative
					.Parameters.Add("@Path", SqlDbType.NVarChar, 104).Value = Path
					.Parameters.Add("@Parent", SqlDbType.NChar, 12).Value = Parent
					.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
					.ExecuteNonQuery()
					' Status 2 from the procedure signals that the code already exists.
					If CInt(.Parameters("@Status").Value) = 2 Then
						Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, Code, Resources.Resources.AnalyticGroup2))
					End If
				End With
			End Using
			BOS.Cache.AnalyticGroup2.UpdateTS()
		End Sub
		''' <summary>
		''' When the parent changes, every group in the cached subtree of Code gets its Path prefix
		''' rewritten and saved after the group itself, each checked against its own cached TS.
		''' </summary>
		Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal Accumulative As Boolean, ByVal Parent As String, ByVal ParentOld As String, ByVal TS() As Byte)
			Dim Path As String
			If String.IsNullOrWhiteSpace(Parent) Then
				Path = Code.Trim
			Else
				Path = GetCodePathByParentAndValidate(Parent, Code)
			End If

			Dim childList As New List(Of AnalyticGroup2Row)
			If Parent <> ParentOld Then
				For Each childOld As AnalyticGroup2CacheRow In BOS.Cache.AnalyticGroup2.GetSubTreeList(Code, True)
					childList.Add(New AnalyticGroup2Row With {.Code = childOld.Code, .Caption = childOld.Caption, .CodeForTree = childOld.CodeForTree,
														 .Accumulative = childOld.Accumulative, .Parent = childOld.ParentCode, .Path = childOld.Path, .TS = childOld.TS})
					' Moving a group under one of its own subtree members would create a cycle.
					If Parent.Trim = childOld.Code.Trim Then
						Throw New ASException(Resources.Resources.ErrChildasParent, "Parent")
					End If
				Next
				If childList.Count <> 0 Then
					' Despite its name this is the cache row of the group being edited, and its
					' stored Path is the old prefix source.
					Dim parentOld_Caption As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Code, True)
					If parentOld_Caption Is Nothing Then
						Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Code.Trim))
					End If

					' Worked example: X moves from parent R to Q, old Path "R!X", new Path "Q!X".
					' newPath becomes "Q!", oldPath "R!", and child "R!X!Y" keeps its last 3
					' characters "X!Y" to give "Q!X!Y".
					Dim newPath, oldPath As String, idx As Integer
					newPath = ""
					If Not String.IsNullOrWhiteSpace(Parent) Then
						idx = InStrRev(Path, Code.Trim)
						newPath = Left(Path, idx - 1)
					End If
					oldPath = parentOld_Caption.Path.TrimEnd
					If Not String.IsNullOrWhiteSpace(ParentOld) Then
						idx = InStrRev(oldPath, Code.Trim)
						oldPath = Left(oldPath, idx - 1)
					Else
						oldPath &= "!"
						newPath = Path & "!"
					End If
					For Each ex As AnalyticGroup2Row In childList
						ex.Path = ex.Path.TrimEnd
						ex.Path = newPath & Right(ex.Path, ex.Path.Length - oldPath.Length)
						' 104 is the declared size of the @Path parameter, so a longer rebased
						' path is rejected before any update is sent.
						If Len(ex.Path) > 104 Then
							Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit, "Parent")
						End If
					Next
				End If
			End If

			Dim cmd As SqlCommand
			Using cmd1 As New SqlCommand
				cmd = cmd1
				With cmd
					.Connection = BOS.Connection
					.CommandType = CommandType.StoredProcedure
					.CommandText = "asp_editAnalyticGroup2"
					.Parameters.Add("@Code", SqlDbType.NVarChar, 12).Value = Code
					.Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = Caption
					.Parameters.Add("@Accumulative", SqlDbType.Bit).Value = Accumulative
					.Parameters.Add("@Path", SqlDbType.NVarChar, 104).Value = Path
					.Parameters.Add("@Parent", SqlDbType.NChar, 12).Value = Parent
					.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
					.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
					.ExecuteNonQuery()
					' Zero means the group's TS no longer matched, and nothing is then sent for
					' the children.
					If CInt(.Parameters("@RowCount").Value) = 0 Then
						Throw New ASException(Core.Resources.RowChangedWhenEdited)
					End If

					' Reuses the same command and parameters for each child; a child changed since
					' caching stops the loop and its code is added to the message.
					For Each child As AnalyticGroup2Row In childList
						.Parameters("@Code").Value = child.Code
						.Parameters("@Caption").Value = child.Caption
						.Parameters("@Accumulative").Value = child.Accumulative
						.Parameters("@Path").Value = child.Path
						.Parameters("@Parent").Value = child.Parent
						.Parameters("@TS").Value = child.TS
						.ExecuteNonQuery()
						If CInt(.Parameters("@RowCount").Value) = 0 Then
							Throw New ASException(Core.Resources.RowChangedWhenEdited & " " & child.Code)
						End If
					Next
				End With
			End Using
			BOS.Cache.AnalyticGroup2.UpdateTS()
		End Sub

		''' <summary>
		''' Checks run in order: the parent must exist in the cache, the new path must fit in 104
		''' characters, and the parent must differ from the code. Example: parent Path "A!B" and
		''' code "C" give "A!B!C".
		''' </summary>
		Private Function GetCodePathByParentAndValidate(ByVal ParentCode As String, ByVal Code As String) As String
			Dim parentObj As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(ParentCode, True)
			If parentObj Is Nothing Then
				Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
													 Resources.Resources.AnalyticGroup2, ParentCode.Trim, Resources.Resources.AnalyticGroup2), "Parent")
			End If

			Dim Path = parentObj.Path.Trim & "!" & Code.Trim
			If Len(Path) > 104 Then
				Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit, "Parent")
			End If

			If ParentCode.Trim = Code.Trim Then
				Throw New ASException(Resources.Resources.ErrChildasParent, "Parent")
			End If
			Return Path
		End Function

		''' <summary>
		''' Groups with children cannot be deleted, and the remaining checks query the database for
		''' any use of the code.
		''' </summary>
		Public Sub ValidateDelete(ByVal Code As String)
			If BOS.Cache.AnalyticGroup2.GetChildrenList(Code, True).Count <> 0 Then
				Throw New ASException(Resources.Resources.AnalyticGroupChildrenExist)
			End If
			ValidateAnalytic2GroupExistenceInTables(Code)
		End Sub

		Public Sub Delete(ByVal Code As String, ByVal TS() As Byte)
			' Validation runs before the delete so a group in use is refused without calling the
			' procedure.
			ValidateDelete(Code)
			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection
					.CommandType = CommandType.StoredProcedure
					.CommandText = "asp_deleteAnalyticGroup2"
					.Parameters.Add("@Code", SqlDbType.NVarChar, 12).Value = Code
					.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
					.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
					.ExecuteNonQuery()
					If CInt(.Parameters("@RowCount").Value) = 0 Then
						Throw New ASException(Core.Resources.RowChangedWhenDeleted)
					End If
				End With
			End Using
			BOS.Cache.AnalyticGroup2.UpdateTS()
		End Sub

		''' <summary>
		''' Same checks as ValidateDelete with a different message; because groups with children are
		''' refused, a code change never has to rewrite descendant paths.
		''' </summary>
		Public Sub ValidateEditOnlyCode(ByVal Code As String)
			If BOS.Cache.AnalyticGroup2.GetChildrenList(Code, True).Count <> 0 Then
				Throw New ASException(Resources.Resources.GroupEditErrChildrenExist)
			End If
			ValidateAnalytic2GroupExistenceInTables(Code)
		End Sub

		Public Sub ValidateAnalytic2GroupExistenceInTables(ByVal Code As String)
			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection
					' Uses the report timeout because these lookups scan large posting tables.
					.CommandTimeout = BOS.ReportQueryTimeout
					.CommandText = " SELECT TOP(1) fACC " & _
								   " FROM ENTRIES" & _
								   " WHERE fANALYTIC2 = @Analytic2 "
					.Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Code
					Using reader As SqlDataReader = .ExecuteReader
						With reader
							If .Read() Then
								Throw New ASException(String.Format(Resources.Resources.WithAccAndAnalytic2ExistTransaction,
																	.GetString(.GetOrdinal("fACC")).Trim, Code))
							End If
						End With
					End Using

					' Only drafts of documents not in the Deleted state count; the message names
					' the debit account when the debit analytic matches Code, otherwise the credit
					' account.
					.CommandText = " SELECT TOP(1) DE.fACCDB, DE.fACCCR, DE.fANALYTIC2DB, DE.fANALYTIC2CR " & _
								   " FROM DRAFTENTRIES AS DE " & _
								   "   INNER JOIN DOCUMENTS AS D " & _
								   "           ON (DE.fBASE = D.fISN) " & _
								   " WHERE (DE.fANALYTIC2DB = @Analytic2 OR DE.fANALYTIC2CR = @Analytic2) " & _
								   "   AND NOT D.fDOCSTATE = " & CType(DocumentState.Deleted, String) & " "
					Using reader As SqlDataReader = .ExecuteReader
						With reader
							If .Read Then
								Throw New ASException(String.Format(Resources.Resources.WithAccAndAnalytic2ExistDraftTransaction,
																	.GetString(.GetOrdinal(If(.GetString(.GetOrdinal("fANALYTIC2DB")) = Code, "fACCDB", "fACCCR"))).Trim, Code))
							End If
						End With
					End Using

					' Balance rows are allowed only when all four amounts are zero; any non-zero
					' amount blocks the change.
					.CommandText = " SELECT fREM, fCURREM, fINITREM, fINITCURREM, fACC" & _
								   " FROM ACCREST " & _
								   " WHERE fANALYTIC2 = @Analytic2"
					Using reader As SqlDataReader = .ExecuteReader
						With reader
							Dim _fRem As Integer = .GetOrdinal("fREM")
							Dim _fCurRem As Integer = .GetOrdinal("fCURREM")
							Dim _fInitRem As Integer = .GetOrdinal("fINITREM")
							Dim _fInitCurRem As Integer = .GetOrdinal("fINITCURREM")
							While .Read
								If .GetDecimal(_fRem) <> 0 OrElse .GetDecimal(_fCurRem) <> 0 _
									OrElse .GetDecimal(_fInitRem) <> 0 OrElse .GetDecimal(_fInitCurRem) <> 0 Then
									Throw New ASException(String.Format(Resources.Resources.WithAccAndAnalytic2RemExist,
																		.GetString(.GetOrdinal("fACC")).Trim, Code))
								End If
							End While
						End With
					End Using
				End With
			End Using
		End Sub

		''' <summary>
		''' Replaces the trailing OldCode in the caller's Path: Path "A!OLD" with OldCode "OLD" and
		''' NewCode "NEW" gives "A!NEW", while a root whose Path is not longer than OldCode becomes
		''' NewCode.
		''' </summary>
		Public Sub EditOnlyAnalytic2Code(ByVal OldCode As String, ByVal NewCode As String, ByVal Path As String, ByVal TS() As Byte)
			ValidateEditOnlyCode(OldCode)
			If Path.Length > OldCode.Length Then
				Path = Left(Path, Path.Length - OldCode.Length) & NewCode
				If Len(Path) > 104 Then
					Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit)
				End If
			Else
				Path = NewCode
			End If

			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection
					.CommandType = CommandType.StoredProcedure
					.CommandText = "asp_EditOnlyAnalyticGroup2Code"
					.Parameters.Add("@OldCode", SqlDbType.NVarChar, 12).Value = OldCode
					.Parameters.Add("@NewCode", SqlDbType.NVarChar, 12).Value = NewCode
					.Parameters.Add("@Path", SqlDbType.NVarChar, 104).Value = Path
					.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
					.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
					.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
					.ExecuteNonQuery()
					' Status 2 means NewCode is already taken; RowCount 0 means the TS no longer
					' matched.
					If CInt(.Parameters("@Status").Value) = 2 Then
						Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, NewCode, Resources.Resources.AnalyticGroup2))
					End If
					If CInt(.Parameters("@RowCount").Value) = 0 Then
						Throw New ASException(Core.Resources.RowChangedWhenEdited)
					End If
				End With
			End Using
			BOS.Cache.AnalyticGroup2.UpdateTS()
		End Sub

	End Class
End Namespace
