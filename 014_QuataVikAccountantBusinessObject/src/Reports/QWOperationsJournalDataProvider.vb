' Builds the rows of a journal of QW operations from a SQL result set filtered by dates,
' department, employee, material group, operation types and currency. A command is built first
' (reloading lookup dictionaries and the off-balance account code), then BeforeFillRows resolves
' column ordinals once, then ProcessDataReaderRow turns each record into a QWOperationsJournalRow.
' The ShowCurrencies and ShowParties flags are passed to the command builder and also gate which
' ordinals are resolved and which fields are read. They must therefore keep the same values from
' command build to the end of the fill.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports System.Data.SqlClient

Namespace Reports

	''' <summary>
	''' Fetches rows through the base updatable provider, either all rows matching the filter
	''' properties or a single key.
	''' </summary>
	Public Class QWOperationsJournalDataProvider
		Inherits QuataVik.Core.UpdatableDataProviderBase(Of QWOperationsJournalRow, BusinessObjectsServer)

		Public Property DateBegin As Date? = Nothing
		Public Property DateEnd As Date? = Nothing
		Public Property Department As String = ""
		Public Property EmplID As Integer = 0
		Public Property MaterialGroup As String = ""
		Public Property MTID As Integer
		Public Property OperationTypes As String = ""
		Public Property CurrCode As String = ""
		Public Property ShowCurrencies As Boolean
		Public Property ShowParties As Boolean
		''' <summary>
		''' When left as Guid.Empty, no key is forced. When set, it becomes the key for a command
		''' built without one.
		''' </summary>
		Public Property DocISN As Guid = Guid.Empty

		''' <summary>
		''' Column ordinals are cached per result set by BeforeFillRows so each row read avoids name
		''' lookups. The currency and party ordinals stay stale unless their flag is on.
		''' </summary>
		Private fDateOrdinal As Integer
		Private fDocNumOrdinal As Integer
		Private fBaseOrdinal As Integer
		Private fOpOrdinal As Integer
		Private fDbCrOrdinal As Integer
		Private fMTIDOrdinal As Integer
		Private fMTCodeOrdinal As Integer
		Private fCaptionOrdinal As Integer
		Private fUnitOrdinal As Integer
		Private fDepOrdinal As Integer
		Private fEmplCodeOrdinal As Integer
		Private fEmplNameOrdinal As Integer
		Private fPartIDCorrObjectOrdinal As Integer
		Private fPartCodeOrdinal As Integer
		Private fPartCaptionOrdinal As Integer
		Private fOtherCorrObjectOrdinal As Integer
		Private fCostSummOrdinal As Integer
		Private fQuantityOrdinal As Integer
		Private fCurrCodeOrdinal As Integer
		Private fCurrCostSummaOrdinal As Integer
		Private fCommentOrdinal As Integer
		Private fGroupOrdinal As Integer
		Private fDescriptionOrdinal As Integer
		Private fExpMethodOrdinal As Integer
		Private fIncomeDateOrdinal As Integer
		Private fPartyPartIdOrdinal As Integer
		Private fPartyPartCodeOrdinal As Integer
		Private fPartyPartCaptionOrdinal As Integer
		Private fPartyDocNumOrdinal As Integer
		Private fDocTypeOrdinal As Integer
		Private fPartyCostOrdinal As Integer
		Private fPartyCostVATOrdinal As Integer
		Private fPartyVATOrdinal As Integer

		''' <summary>
		''' Unit code to brief name, reloaded from the cache each time a command is built.
		''' </summary>
		Private QntUnits As New Dictionary(Of String, String)
		Private mStoragesDict As New Dictionary(Of String, StoragesRow)
		Private mFADepartmentsDict As New Dictionary(Of String, String)

		''' <summary>
		''' Operation-type directory, loaded once in the constructor and used to turn each row's
		''' operation code into its caption.
		''' </summary>
		Private mDtpQWOperations As DirectoriesInner.QWOperationsDataProvider

		Friend Sub New(ByVal BOS As BusinessObjectsServer)
			MyBase.New(BOS)
			Me.LockMode = QuataVik.Core.LockReplacmentMode.RepeatableRead

			mDtpQWOperations = BOS.Data.GetQWOperationsDataProviderInnerDir()
			mDtpQWOperations.Execute(Nothing)
		End Sub

		Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
			Return InnerMakeUpdatedSQLCommand()
		End Function

		Protected Overrides Function MakeUpdatedSQLCommand(ByVal key As Object) As SqlClient.SqlCommand
			Return InnerMakeUpdatedSQLCommand(key)
		End Function

		''' <summary>
		''' Off-balance account code copied into every row's QWAccCode. It is set while the command
		''' is built, so it is ready before any row is processed.
		''' </summary>
		Dim sQWOffBalanceAcc As String

		''' <summary>
		''' Shared by full and keyed fetches. Lookup dictionaries and the account code are refreshed
		''' here so rows read afterwards use current cache contents.
		''' </summary>
		Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As System.Data.SqlClient.SqlCommand

			QntUnits.Clear()
			QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary

			mFADepartmentsDict.Clear()
			mFADepartmentsDict = BOS.Cache.FADepartments.GetDictionary

			mStoragesDict.Clear()
			mStoragesDict = BOS.Cache.Storages.GetDictionary

			sQWOffBalanceAcc = BOS.Params.QWOffBalanceAcc

			' For a Guid, Nothing equals Guid.Empty. So an explicit key wins, a non-empty DocISN
			' is used next, and otherwise the fetch is unkeyed.
			If Key Is Nothing AndAlso DocISN <> Nothing Then Key = DocISN

			Return BOS.CS.CreateRSForQWOperationsJournal(DateBegin, DateEnd, Department, EmplID, MaterialGroup, MTID, OperationTypes, CurrCode, ShowParties, ShowCurrencies, Key)

		End Function

		Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
			With reader
				fDateOrdinal = .GetOrdinal("fDATE")
				fDocNumOrdinal = .GetOrdinal("fDOCNUM")
				fBaseOrdinal = .GetOrdinal("fBASE")
				fOpOrdinal = .GetOrdinal("fOP")
				fDbCrOrdinal = .GetOrdinal("fDBCR")

				fDepOrdinal = .GetOrdinal("fFADEPARTMENT")
				fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
				fEmplNameOrdinal = .GetOrdinal("EMPLNAME")

				fMTIDOrdinal = .GetOrdinal("fMTID")
				fMTCodeOrdinal = .GetOrdinal("fMTCODE")
				fCaptionOrdinal = .GetOrdinal("fCAPTION")
				fUnitOrdinal = .GetOrdinal("fUNIT")

				fPartIDCorrObjectOrdinal = .GetOrdinal("fPARTIDCOROBJECT")
				fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
				fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
				fOtherCorrObjectOrdinal = .GetOrdinal("fOTHERCOROBJECT")

				fCostSummOrdinal = .GetOrdinal("fCOSTSUMM")
				fQuantityOrdinal = .GetOrdinal("fQTY")

				' Currency columns are looked up only when requested. Asking for them otherwise
				' would fail if the result set lacks them.
				If ShowCurrencies Then
					fCurrCodeOrdinal = .GetOrdinal("fCUR")
					fCurrCostSummaOrdinal = .GetOrdinal("fCURCOSTSUMM")
				End If

				fCommentOrdinal = .GetOrdinal("fCOMMENT")
				fGroupOrdinal = .GetOrdinal("fGROUP")
				fDescriptionOrdinal = .GetOrdinal("fDESCR")
				fExpMethodOrdinal = .GetOrdinal("fEXPMETHOD")

				If ShowParties Then
					fIncomeDateOrdinal = .GetOrdinal("INCOMEDATE")
					fPartyPartIdOrdinal = .GetOrdinal("fPARTID")
					fPartyPartCodeOrdinal = .GetOrdinal("PARTYPARTCODE")
					fPartyPartCaptionOrdinal = .GetOrdinal("PARTYPARTCAPTION")
					fPartyDocNumOrdinal = .GetOrdinal("PARTYDOCNUM")

					fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
					fPartyCostOrdinal = .GetOrdinal("fCOST")
					fPartyCostVATOrdinal = .GetOrdinal("fCOSTVAT")
					fPartyVATOrdinal = .GetOrdinal("fVAT")
				End If
			End With
		End Sub


		''' <summary>
		''' Maps one record to a row. Correspondent-object fields depend on the operation type, and
		''' unit cost is derived from sum over quantity.
		''' </summary>
		Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
			Dim r As New QWOperationsJournalRow


			With r
				.Date = reader.GetDateTime(fDateOrdinal)
				.DocNum = reader.GetString(fDocNumOrdinal)
				.Base = reader.GetGuid(fBaseOrdinal)
				.OpType = reader.GetString(fOpOrdinal)
				.OperationCaption = mDtpQWOperations.GetValueByKey(.OpType)
				.DbCr = reader.GetBoolean(fDbCrOrdinal)
				' DbCr true marks an input, false an expense, shown as localized text.
				.InputOutput = If(.DbCr, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatOperInput, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatOperExpense)
				.Department = reader.GetString(fDepOrdinal)
				.EmployeeCode = reader.GetString(fEmplCodeOrdinal)
				.EmployeeName = reader.GetString(fEmplNameOrdinal)
				.QWID = reader.GetInt32(fMTIDOrdinal)
				.QWCode = reader.GetString(fMTCodeOrdinal)
				.Caption = reader.GetString(fCaptionOrdinal)
				.Unit = reader.GetString(fUnitOrdinal)
				' Units missing from the dictionary leave UnitBrief unset instead of failing.
				If QntUnits.ContainsKey(.Unit) Then .UnitBrief = QntUnits(.Unit)

				.QWAccCode = sQWOffBalanceAcc


				.PartIDCorrObject = reader.GetInt32(fPartIDCorrObjectOrdinal)
				.OtherCorrObject = reader.GetString(fOtherCorrObjectOrdinal)
				' QWE prefers the part code and caption when a part id is positive, else it looks
				' up a storage. QWM looks up a fixed-asset department, and QWO clears both fields.
				' Any other type leaves them unset.
				Select Case .OpType
					Case "QWE"
						If .PartIDCorrObject > 0 Then
							.CorrObjectCode = reader.GetString(fPartCodeOrdinal)
							.CorrObjectCaption = reader.GetString(fPartCaptionOrdinal)
						Else
							' The storage code is taken from OtherCorrObject via LeftAlign(3). A
							' blank code or one absent from the dictionary leaves the caption
							' unset.
							.CorrObjectCode = .OtherCorrObject.LeftAlign(3)
							If Not String.IsNullOrWhiteSpace(.CorrObjectCode) AndAlso mStoragesDict.ContainsKey(.CorrObjectCode) Then
								.CorrObjectCaption = mStoragesDict(.CorrObjectCode).Caption
							End If
						End If
					Case "QWM"
						.CorrObjectCode = .OtherCorrObject.LeftAlign(3)
						If Not String.IsNullOrWhiteSpace(.CorrObjectCode) AndAlso mFADepartmentsDict.ContainsKey(.CorrObjectCode) Then
							.CorrObjectCaption = mFADepartmentsDict(.CorrObjectCode)
						End If
					Case "QWO"
						.CorrObjectCode = ""
						.CorrObjectCaption = ""
				End Select

				.Quantity = reader.GetDecimal(fQuantityOrdinal)
				' Unit cost is sum divided by quantity, e.g. a sum of 100 over quantity 4 gives
				' 25. A zero quantity skips the division and leaves Cost unset.
				If .Quantity <> 0 Then .Cost = (reader.GetDecimal(fCostSummOrdinal) / .Quantity).RoundAs(4)
				.CostSumm = reader.GetDecimal(fCostSummOrdinal)

				If ShowCurrencies Then
					.CurrCode = reader.GetString(fCurrCodeOrdinal)

					' Currency unit cost is only computed for QWE rows whose currency differs from
					' BOS.NCC and whose quantity is non-zero.
					If .OpType = "QWE" AndAlso .CurrCode <> BOS.NCC Then
						If .Quantity <> 0 Then
							.CurrCost = (reader.GetDecimal(fCurrCostSummaOrdinal) / .Quantity).RoundAs(4)
						End If
					End If
				End If

				.Comment = reader.GetString(fCommentOrdinal)
				.Group = reader.GetString(fGroupOrdinal)
				.Description = reader.GetString(fDescriptionOrdinal)
				.MTExpMethod = reader.GetString(fExpMethodOrdinal)
				If ShowParties Then
					' Expense method "5" carries no party data: party fields are reset and the
					' party columns are not read. PartyDocNum and the party cost fields are left
					' untouched in that case.
					If .MTExpMethod = "5" Then
						.IncomeDate = Nothing
						.PartyPartID = -1
						.PartyPartCode = ""
						.PartyPartCaption = ""
						.DocType = ""
					Else
						.IncomeDate = reader.GetDateTime(fIncomeDateOrdinal)
						.PartyPartID = reader.GetInt32(fPartyPartIdOrdinal)
						.PartyPartCode = reader.GetString(fPartyPartCodeOrdinal)
						.PartyPartCaption = reader.GetString(fPartyPartCaptionOrdinal)
						.PartyDocNum = reader.GetString(fPartyDocNumOrdinal)

						Dim iDocType As Byte = reader.GetByte(fDocTypeOrdinal)
						' A document type of 0 means none and shows as empty. Other values go
						' through DecodeDocType.
						.DocType = If(iDocType = 0, "", DecodeDocType(iDocType, False))
						.PartyCost = reader.GetDecimal(fPartyCostOrdinal)
						.PartyCostVAT = reader.GetDecimal(fPartyCostVATOrdinal)
						.PartyVAT = reader.GetBoolean(fPartyVATOrdinal)
					End If
				End If

			End With
			MyBase.AddRow(r)

		End Sub

	End Class
End Namespace
