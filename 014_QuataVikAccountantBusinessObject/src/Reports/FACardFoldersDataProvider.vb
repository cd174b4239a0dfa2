' Loads fixed-asset card rows for a report by querying inventory numbers joined with their current
' rest data and the responsible employee, filtered by folder state, department, employee,
' inventory number or asset type. The constructor loads the states directory once, so each row
' read later can carry a state caption. One private builder produces the SQL for the list, key and
' code lookups. GetRowByCode shows the order the steps need: build the command, replace lock
' placeholders, execute, cache column ordinals, then turn records into rows.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.FA
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner

Namespace Reports
	Public Class FACardFoldersDataProvider : _
	Inherits UpdatableDataProviderBase(Of FACardFoldersRow, BusinessObjectsServer)


#Region "Properties & Variables"
		Public Property FolderState() As String = String.Empty
		Public Property Department() As String = String.Empty
		''' <summary>
		''' Only -1 turns off the employee filter; the default of 0 still adds a condition for
		''' employee 0.
		''' </summary>
		Public Property EmplID() As Int32
		Public Property Type() As String = String.Empty
		''' <summary>
		''' Only -1 turns off this filter, and then Type may apply; any other value, including the
		''' default 0, filters on that exact inventory number.
		''' </summary>
		Public Property InvNumberID() As Int32

		''' <summary>
		''' Column positions are cached by BeforeFillRows and must be set before
		''' ProcessDataReaderRow reads with them.
		''' </summary>
		Private fInvNumIDOrdinal As Int32
		Private fInvNumCodeOrdinal As Int32
		Private fCaptionOrdinal As Int32
		Private fCardOrdinal As Int32
		Private fTypeOrdinal As Int32
		Private fDepartmentOrdinal As Int32
		Private fEmplIDRespInOrdinal As Int32
		Private fEmplCodeOrdinal As Int32
		Private fAMTLastDateOrdinal As Int32
		Private fBalAccOrdinal As Int32
		Private fDepAccOrdinal As Int32
		Private fExpAccOrdinal As Int32
		Private fFinIsDepreciateOrdinal As Int32
		Private fTaxIsDepreciateOrdinal As Int32
		Private fStateOrdinal As Int32
		Private fBaseOrdinal As Int32
		Private fGroupOrdinal As Int32
		Private fDateInOrdinal As Int32
		Private fPassportOrdinal As Int32
		Private fDescrOrdinal As Int32

		''' <summary>
		''' Filled once in the constructor and used for every row to turn a state code into its
		''' caption.
		''' </summary>
		Private _fsStates As DirectoriesInner.FAStatesDataProvider
		Private _isGetCommentAndPassport As Boolean

#End Region

		Friend Sub New(bos As BusinessObjectsServer, Optional isGetCommentAndPassport As Boolean = False)
			MyBase.New(bos)
			' The query writes its table hints as #Lock# placeholders, which must be replaced
			' before execution, as GetRowByCode does with MakeLockReplacements.
			Me.LockMode = LockReplacmentMode.RepeatableRead
			_fsStates = bos.Data.GetFAStatesDataProviderInnerDir()
			_fsStates.Execute(Nothing)
			_isGetCommentAndPassport = isGetCommentAndPassport
		End Sub

		Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand

			' No key and no code are passed, so the filter properties decide the result and the
			' rows come back ordered by code.
			Return InnerMakeUpdatedSQLCommand()

		End Function

		Protected Overrides Function MakeUpdatedSQLCommand(key As Object) As SqlClient.SqlCommand
			Return InnerMakeUpdatedSQLCommand(key)
		End Function


		''' <summary>
		''' A key takes priority over invNumCode, and either one overrides all property filters
		''' except FolderState. ORDER BY is added only in the property-filter branch.
		''' </summary>
		Private Function InnerMakeUpdatedSQLCommand(Optional key As Object = Nothing, Optional invNumCode As String = Nothing) As SqlClient.SqlCommand
			Dim cmd As New SqlClient.SqlCommand
			With cmd
				.Connection = BOS.Connection
				.CommandTimeout = BOS.ReportQueryTimeout

				.CommandText = " SELECT  " & _
											 " INV.fINVNUMID," & _
											 " INV.fINVNUMCODE," & _
											 " INV.fCAPTION ," & _
											 " INV.fCARD," & _
											 " INV.fTYPE," & _
											 " INV.fBASE," & _
											 " INV.fGROUP," & _
											 " INV.fDATEIN ," & _
											 " INV.fPASSPORT" & If(_isGetCommentAndPassport, ", D.fCOMMENT ", " ") & "," & _
											 " FAREST.fEMPLIDRESP ," & _
											 " IsNull(EMPL.fEMPLCODE, '')  AS fEMPLCODE ," & _
											 " FAREST.fSTATE," & _
											 " FAREST.fDEPART AS fDEPARTMENT ," & _
											 " FAREST.fBALACC," & _
											 " FAREST.fDEPACC," & _
											 " FAREST.fEXPACC ," & _
											 " FAREST.fAMTLASTDATE ," & _
											 " FAREST.fFINISDEPRECIATE ," & _
											 " FAREST.fTAXISDEPRECIATE "

				.CommandText &= " FROM FAINVNUM AS INV WITH(#Lock#) " & _
												 "        INNER JOIN FAREST WITH(#Lock#) " & _
												 "                ON (FAREST.fINVNUMID = INV.fINVNUMID) " & _
												 "   LEFT OUTER JOIN EMPLOYEES AS EMPL WITH(#Lock#) " & _
												 "                ON (EMPL.fEMPLID = FAREST.fEMPLIDRESP) "
				' This is an inner join, so cards whose fBASE has no matching document are dropped
				' when comments are requested.
				If _isGetCommentAndPassport Then
					.CommandText &= "        INNER JOIN DOCUMENTS AS D " &
   															"                ON (INV.fBASE = D.fISN) "
				End If
				' The join is needed only for the type condition. With InvNumberID at 0 and Type
				' set, the join is still added, but the filter used is fINVNUMID = 0.
				If InvNumberID <= 0 AndAlso Not String.IsNullOrWhiteSpace(Type) Then
					.CommandText &= "   INNER JOIN FATYPES AS FT WITH(#Lock#) " & _
																 "           ON (FT.fCODE = INV.fTYPE) "
				End If

				.CommandText &= " WHERE 1 = 1 "
				If Not String.IsNullOrWhiteSpace(FolderState) Then
					' A FolderState of "9" is passed as the list spec "- 4". Any other value, such
					' as "1,2", becomes "+ 1,2". CreateListCondition then builds the condition on
					' FAREST.fSTATE.
					.CommandText &= StringExtension.CreateListCondition(If(FolderState = "9", "- 4", "+ " & FolderState), "FAREST.fSTATE", ",", True) & " "
				End If
				If key IsNot Nothing Then
					.CommandText &= " AND INV.fINVNUMID = @InvNumID "
					' DirectCast needs the key to be a boxed Int32; a key of any other type throws
					' InvalidCastException.
					.Parameters.Add("@InvNumID", SqlDbType.Int).Value = DirectCast(key, Int32)
				ElseIf invNumCode IsNot Nothing Then
					.CommandText &= " AND INV.fINVNUMCODE = @InvNumCode "
					.Parameters.Add("@InvNumCode", SqlDbType.NVarChar, 12).Value = invNumCode
				Else
					If Not String.IsNullOrWhiteSpace(Department) Then
						.CommandText &= " AND FAREST.fDEPART = @Department "
						.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
					End If
					If EmplID <> -1 Then
						.CommandText &= " AND FAREST.fEMPLIDRESP = @EmplID "
						.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
					End If
					If InvNumberID <> -1 Then
						.CommandText &= " AND INV.fINVNUMID = @InvNumID "
						.Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumberID
					ElseIf Not String.IsNullOrWhiteSpace(Type) Then
						' An unknown type code is rejected here with ASException, rather than
						' silently returning no rows.
						Dim ft As FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(Type, True)
						If ft Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.FATypeCodeNotExist, Type.Trim))
						End If
						' This matches the type itself and every type whose path starts with its
						' path plus "!". A path "A!B" gives the pattern "A!B!%".
						.CommandText &= " AND (FT.fCODE = @FAType OR FT.fPATH LIKE @Path) "
						.Parameters.Add("@FAType", SqlDbType.NChar, 3).Value = Type
						.Parameters.Add("@Path", SqlDbType.NVarChar, 34).Value = ft.Path.Trim & "!%"

					End If

					.CommandText &= " ORDER BY INV.fINVNUMCODE "
				End If
			End With
			Return cmd
		End Function

		Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
			With reader
				fInvNumIDOrdinal = .GetOrdinal("fINVNUMID")
				fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
				fCaptionOrdinal = .GetOrdinal("fCAPTION")
				fCardOrdinal = .GetOrdinal("fCARD")
				fTypeOrdinal = .GetOrdinal("fTYPE")
				fDepartmentOrdinal = .GetOrdinal("fDEPARTMENT")
				fEmplIDRespInOrdinal = .GetOrdinal("fEMPLIDRESP")
				fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
				fAMTLastDateOrdinal = .GetOrdinal("fAMTLASTDATE")
				fBalAccOrdinal = .GetOrdinal("fBALACC")
				fDepAccOrdinal = .GetOrdinal("fDEPACC")
				fExpAccOrdinal = .GetOrdinal("fEXPACC")
				fFinIsDepreciateOrdinal = .GetOrdinal("fFINISDEPRECIATE")
				fTaxIsDepreciateOrdinal = .GetOrdinal("fTAXISDEPRECIATE")
				fStateOrdinal = .GetOrdinal("fSTATE")
				fBaseOrdinal = .GetOrdinal("fBASE")
				fGroupOrdinal = .GetOrdinal("fGROUP")
				fDateInOrdinal = .GetOrdinal("fDATEIN")
				If _isGetCommentAndPassport Then
					fPassportOrdinal = .GetOrdinal("fPASSPORT")
					fDescrOrdinal = .GetOrdinal("fCOMMENT")
				End If
			End With
		End Sub

		''' <summary>
		''' No DBNull checks are made, so a NULL in any read column makes the typed getter throw.
		''' Only fEMPLCODE is guarded, by IsNull in the SQL.
		''' </summary>
		Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
			Dim row As New FACardFoldersRow
			With row
				.InvNumID = reader.GetInt32(fInvNumIDOrdinal)
				.InvNumCode = reader.GetString(fInvNumCodeOrdinal)
				.Card = reader.GetString(fCardOrdinal)
				.Caption = reader.GetString(fCaptionOrdinal)
				.Type = reader.GetString(fTypeOrdinal)
				.Department = reader.GetString(fDepartmentOrdinal)
				.EmplID = reader.GetInt32(fEmplIDRespInOrdinal)
				.EmplCode = reader.GetString(fEmplCodeOrdinal)
				.AMTLastDate = reader.GetDateTime(fAMTLastDateOrdinal)
				.BalAcc = reader.GetString(fBalAccOrdinal)
				.DepAcc = reader.GetString(fDepAccOrdinal)
				.ExpAcc = reader.GetString(fExpAccOrdinal)
				.FinIsDepreciate = reader.GetBoolean(fFinIsDepreciateOrdinal)
				.TaxIsDepreciate = reader.GetBoolean(fTaxIsDepreciateOrdinal)
				.Base = reader.GetGuid(fBaseOrdinal)
				.State = reader.GetString(fStateOrdinal)
				' The state caption comes from the directory loaded in the constructor, not from
				' the query.
				.StateCaption = _fsStates.GetValueByKey(.State)
				.Group = reader.GetString(fGroupOrdinal)
				.DateIn = reader.GetDateTime(fDateInOrdinal)
				If _isGetCommentAndPassport Then
					.Passport = reader.GetString(fPassportOrdinal)
					.Descr = reader.GetString(fDescrOrdinal)
				End If
			End With
			MyBase.AddRow(row)
		End Sub

		''' <summary>
		''' Replaces Rows with a new list, so any previously loaded rows are discarded. It reads at
		''' most the first matching record and returns Nothing when the code is not found.
		''' </summary>
		Public Function GetRowByCode(invNumCode As String) As FACardFoldersRow

			Dim res As FACardFoldersRow = Nothing
			Rows = New List(Of FACardFoldersRow)()

			Using cmd As SqlClient.SqlCommand = InnerMakeUpdatedSQLCommand(invNumCode:=invNumCode)
				MakeLockReplacements(cmd)
				Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehaviorFlag)
					BeforeFillRows(reader)
					If reader.Read Then
						ProcessDataReaderRow(reader)
						' Rows was just reset, so First is the row added by ProcessDataReaderRow
						' above.
						res = Rows.First()
					End If
				End Using
			End Using
			Return res

		End Function
	End Class

End Namespace
