' Builds the rows of a journal of material operations from a single SQL reader query and turns raw
' codes into captions for display. The command comes from BOS.CS.CreateRSForMTOperationsJournal
' with the filter properties. BeforeFillRows then resolves the column ordinals once,
' ProcessDataReaderRow turns each record into an MTOperationsJournalRow, and AfterFillRows
' post-processes the finished list. The ShowCurrencies, ShowSalePrice, ShowVATSumma, ShowParties
' and ShowMTAdditionalColumns flags are passed to the command and also decide which columns are
' read, so they must not change between building the command and reading it. The caption
' dictionaries are refreshed each time a command is built and are read by the row step.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Core

Namespace Reports

	''' <summary>
	''' Works in one of two modes, fixed in the constructor: the general journal, which can take a
	''' key, and the T-account mode, which takes a party filter and merges matching credit rows
	''' after loading.
	''' </summary>
	Public Class MTOperationsJournalDataProvider
		Inherits UpdatableDataProviderBase(Of MTOperationsJournalRow, BusinessObjectsServer)

		Public Property DateBegin As Date? = Nothing
		Public Property DateEnd As Date? = Nothing
		Public Property Storage As String = ""
		Public Property MaterialGroup As String = ""
		Public Property MTID As Int32
		Public Property AccountCode As String = ""
		Public Property PartnerID As Int32
		Public Property OperationTypes As String = ""
		Public Property ShowParties As Boolean
		Public Property CurrCode As String = ""
		Public Property ShowCurrencies As Boolean
		Public Property ShowSalePrice As Boolean
		Public Property ShowVATSumma As Boolean
		''' <summary>
		''' PartyBase and PartyRow reach the query only in T-account mode; the general mode passes
		''' Nothing and -1 in their place.
		''' </summary>
		Public Property PartyBase As Guid = Nothing
		Public Property PartyRow As Integer = -1
		''' <summary>
		''' For storages and groups, "1" keeps the raw code, "2" puts the caption in a separate
		''' field, and any other value rewrites the code as "code - caption". For MT codes only "2"
		''' has an effect, and it fills MTCodeCaption.
		''' </summary>
		Public Property MTCodeCaptionOption As String = ""
		Public Property MTGroupCodeCaptionOption As String = ""
		Public Property StorageCodeCaptionOption As String = ""
		Public Property ShowMTAdditionalColumns As Boolean
		''' <summary>
		''' When command building gets no key, a non-empty DocISN is used as the key instead.
		''' </summary>
		Public Property DocISN As Guid = Guid.Empty

		''' <summary>
		''' These are column ordinals cached by BeforeFillRows. Those for a disabled option keep
		''' their old values and are read only under that same option.
		''' </summary>
		Dim fDateOrdinal, fDocNumOrdinal, fBaseOrdinal, fOpOrdinal, fDbCrOrdinal, fStorageOrdinal, fMTIDOrdinal As Integer
		Dim fMTCodeOrdinal, fCaptionOrdinal, fUnitOrdinal, fAccOrdinal, fPartIDCorrObjectOrdinal, fPartCodeOrdinal, fPartCaptionOrdinal As Integer
		Dim fOtherCorrObjectOrdinal, fAnGroup1Ordinal, fAnGroup2Ordinal, fCostSummOrdinal, fQuantityOrdinal, fSummaOrdinal, fVATSummOrdinal As Integer
		Dim fCurrCodeOrdinal, fCurrSummaOrdinal, fCurrCostSummaOrdinal, fCostVATSummOrdinal, fCommentOrdinal, fGroupOrdinal, fDescriptionOrdinal As Integer
		Dim fExpMethodOrdinal, fBarCodeOrdinal, fVATOrdinal, fFullCaptionOrdinal, fCPACodeOrdinal, fIncomeDateOrdinal, fPartyPartIdOrdinal As Integer
		Dim fPartyPartCodeOrdinal, fPartyPartCaptionOrdinal, fPartyDocNumOrdinal, fDocTypeOrdinal, fPartyCostOrdinal, fPartyCostVATOrdinal, fMTBodyOrdinal As Integer
		''' <summary>
		''' These map codes to captions. MTGroups and Storages are refilled only when their caption
		''' option is not "1".
		''' </summary>
		Dim QntUnits, MTGroups, Storages As New Dictionary(Of String, String)
		Dim mFADepartmentsDict As New Dictionary(Of String, String)
		Dim mStoragesDict As New Dictionary(Of String, StoragesRow)
		Dim mAccountsDict As New Dictionary(Of String, AccountsCacheRow)
		''' <summary>
		''' Holds the operations directory, loaded once in the constructor and used to look up the
		''' caption of each row's operation type.
		''' </summary>
		Dim mDtpMTOperations As MTOperationsDataProvider
		Dim bOnlyForTAccount As Boolean

		Public Sub New(BOS As BusinessObjectsServer, Optional OnlyForTAccount As Boolean = False)
			MyBase.New(BOS)
			Me.LockMode = LockReplacmentMode.RepeatableRead
			bOnlyForTAccount = OnlyForTAccount
			Me.Schema = New MetaData.ExtendableRowSchema(GetType(MTOperationsJournalRow))
			' Registers the Product document extension definition as XML columns over the Body
			' field, which ProcessDataReaderRow fills from EXTBODY.
			Me.Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Product"), "Body", "")
			mDtpMTOperations = BOS.Data.GetMTOperationsDataProviderInnerDir(False)
			' Executed here once so that GetValueByKey works in every later ProcessDataReaderRow
			' call.
			mDtpMTOperations.Execute(Nothing)
		End Sub

		Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
			' The full load and the keyed refresh share one builder; the full load passes no key.
			Return InnerMakeUpdatedSQLCommand()
		End Function

		Protected Overrides Function MakeUpdatedSQLCommand(key As Object) As SqlClient.SqlCommand
			Return InnerMakeUpdatedSQLCommand(key)
		End Function

		Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
			' Each dictionary is taken from the cache again on every build, so captions follow the
			' current directories.
			QntUnits.Clear()
			QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary
			mFADepartmentsDict.Clear()
			mFADepartmentsDict = BOS.Cache.FADepartments.GetDictionary
			mStoragesDict.Clear()
			mStoragesDict = BOS.Cache.Storages.GetDictionary
			mAccountsDict.Clear()
			mAccountsDict = BOS.Cache.Accounts.GetDictionary

			If Key Is Nothing AndAlso DocISN <> Guid.Empty Then Key = DocISN

			If MTGroupCodeCaptionOption <> "1" Then
				Me.MTGroups.Clear()
				' Add throws on a duplicate code, so the cached group list must hold unique codes;
				' the same holds for storages below.
				For Each LMTGr As MTGroupRow In BOS.Cache.MTGroup.GetList("", True)
					Me.MTGroups.Add(LMTGr.Code, LMTGr.Caption)
				Next
			End If

			If StorageCodeCaptionOption <> "1" Then
				Me.Storages.Clear()
				For Each LStorage As StoragesRow In BOS.Cache.Storages.GetList
					Me.Storages.Add(LStorage.Code, LStorage.Caption)
				Next
			End If

			Dim rsCommand As SqlClient.SqlCommand
			' The T-account call passes Nothing for the key and False for the additional-columns
			' flag, and passes the party filter instead.
			If bOnlyForTAccount Then
				rsCommand = BOS.CS.CreateRSForMTOperationsJournal(
					DateBegin, DateEnd, Storage, MaterialGroup, MTID, AccountCode,
					PartnerID, OperationTypes, CurrCode, ShowParties, ShowCurrencies,
					ShowSalePrice, ShowVATSumma, Nothing, True, PartyBase, PartyRow, False
				)
			Else
				rsCommand = BOS.CS.CreateRSForMTOperationsJournal(
					DateBegin, DateEnd, Storage, MaterialGroup, MTID, AccountCode,
					PartnerID, OperationTypes, CurrCode, ShowParties, ShowCurrencies,
					ShowSalePrice, ShowVATSumma, Key, False, Nothing, -1, ShowMTAdditionalColumns
				)
			End If
			Return rsCommand
		End Function

		Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
			With reader
				' GetOrdinal throws when a column is absent, so each optional column is looked up
				' only under the same flag that ProcessDataReaderRow checks before reading it.
				fDateOrdinal = .GetOrdinal("fDATE")
				fDocNumOrdinal = .GetOrdinal("fDOCNUM")
				fBaseOrdinal = .GetOrdinal("fBASE")
				fOpOrdinal = .GetOrdinal("fOP")
				fDbCrOrdinal = .GetOrdinal("fDBCR")
				fStorageOrdinal = .GetOrdinal("fSTORAGE")
				fMTIDOrdinal = .GetOrdinal("fMTID")
				fMTCodeOrdinal = .GetOrdinal("fMTCODE")
				fCaptionOrdinal = .GetOrdinal("fCAPTION")
				fUnitOrdinal = .GetOrdinal("fUNIT")
				fAccOrdinal = .GetOrdinal("fACC")
				fPartIDCorrObjectOrdinal = .GetOrdinal("fPARTIDCOROBJECT")
				fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
				fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
				fOtherCorrObjectOrdinal = .GetOrdinal("fOTHERCOROBJECT")
				fAnGroup1Ordinal = .GetOrdinal("fANALYTIC1")
				fAnGroup2Ordinal = .GetOrdinal("fANALYTIC2")
				fExpMethodOrdinal = .GetOrdinal("fEXPMETHOD")
				fCostSummOrdinal = .GetOrdinal("fCOSTSUMM")
				fQuantityOrdinal = .GetOrdinal("fQTY")
				' The currency sale sum column is needed only when sale prices are shown as well.
				If ShowCurrencies Then
					fCurrCodeOrdinal = .GetOrdinal("fCUR")
					fCurrCostSummaOrdinal = .GetOrdinal("fCURCOSTSUMM")
					If ShowSalePrice Then
						fSummaOrdinal = .GetOrdinal("fSUMM")
						fCurrSummaOrdinal = .GetOrdinal("fCURSUMM")
					End If
				ElseIf ShowSalePrice Then
					fSummaOrdinal = .GetOrdinal("fSUMM")
				End If
				If ShowVATSumma Then
					fCostVATSummOrdinal = .GetOrdinal("fCOSTVATSUMM")
					If ShowSalePrice Then
						fVATSummOrdinal = .GetOrdinal("fVATSUMM")
					End If
				End If
				fCommentOrdinal = .GetOrdinal("fCOMMENT")
				fGroupOrdinal = .GetOrdinal("fGROUP")
				fDescriptionOrdinal = .GetOrdinal("fDESCR")
				fMTBodyOrdinal = .GetOrdinal("EXTBODY")
				If ShowMTAdditionalColumns Then
					fCPACodeOrdinal = .GetOrdinal("fCPACODE")
					fBarCodeOrdinal = .GetOrdinal("fBARCODE")
					fVATOrdinal = .GetOrdinal("MVAT")
					fFullCaptionOrdinal = .GetOrdinal("fFULLCAPTION")
				End If
				If ShowParties Then
					fIncomeDateOrdinal = .GetOrdinal("INCOMEDATE")
					fPartyPartIdOrdinal = .GetOrdinal("fPARTID")
					fPartyPartCodeOrdinal = .GetOrdinal("PARTYPARTCODE")
					fPartyPartCaptionOrdinal = .GetOrdinal("PARTYPARTCAPTION")
					fPartyDocNumOrdinal = .GetOrdinal("PARTYDOCNUM")
					fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
					fPartyCostOrdinal = .GetOrdinal("fCOST")
					fPartyCostVATOrdinal = .GetOrdinal("fCOSTVAT")
				End If
			End With
		End Sub

		Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
			Dim LDocType As Byte
			Dim LRow As New MTOperationsJournalRow(Schema)
			With LRow
				.Date = reader.GetDateTime(fDateOrdinal)
				.DocNum = reader.GetString(fDocNumOrdinal)
				.Base = reader.GetGuid(fBaseOrdinal)
				.OpType = reader.GetString(fOpOrdinal)
				.OperationCaption = mDtpMTOperations.GetValueByKey(.OpType)
				.DbCr = reader.GetBoolean(fDbCrOrdinal)
				.InputOutput = If(.DbCr, Resources.Resources.MatOperInput, Resources.Resources.MatOperExpense)
				.Storage = reader.GetString(fStorageOrdinal)
				.DatabaseName = BOS.DatabaseName
				' With an option of "3", storage "01" and caption "Main", the field becomes "01 -
				' Main". A code missing from the map is left unchanged.
				If StorageCodeCaptionOption <> "1" AndAlso Storages.ContainsKey(.Storage) Then
					If StorageCodeCaptionOption = "2" Then
						.StorageCaption = Storages(.Storage)
					Else
						.Storage = String.Format("{0} - {1}", .Storage.Trim, Storages(.Storage))
					End If
				End If
				.MTID = reader.GetInt32(fMTIDOrdinal)
				.MTCode = reader.GetString(fMTCodeOrdinal)
				.Caption = reader.GetString(fCaptionOrdinal)
				If MTCodeCaptionOption = "2" Then
					.MTCodeCaption = String.Format("{0} - {1}", .MTCode.Trim, .Caption)
				End If
				.Unit = reader.GetString(fUnitOrdinal)
				If QntUnits.ContainsKey(.Unit) Then .UnitBrief = QntUnits(.Unit)
				.MTAccCode = reader.GetString(fAccOrdinal)
				.MTExpMethod = reader.GetString(fExpMethodOrdinal)
				If ShowMTAdditionalColumns Then
					.CPACode = reader.GetString(fCPACodeOrdinal)
					.BarCode = reader.GetString(fBarCodeOrdinal)
					.VAT = reader.GetBoolean(fVATOrdinal)
					.FullCaption = reader.GetString(fFullCaptionOrdinal)
				End If
				.PartIDCorrObject = reader.GetInt32(fPartIDCorrObjectOrdinal)
				.OtherCorrObject = reader.GetString(fOtherCorrObjectOrdinal)
				.AnGroup1 = reader.GetString(fAnGroup1Ordinal)
				.AnGroup2 = reader.GetString(fAnGroup2Ordinal)


				' The correspondent object depends on the operation type. I, R, T, O, V, W and B
				' use the partner columns. For M, D and K, the OtherCorrObject value after
				' LeftAlign(3) is looked up among storages, and Q looks it up among departments. E
				' uses the whole value as an account code. Any other type leaves the code and
				' caption unset, and so does a key that is absent from its map.
				Select Case .OpType
					Case "I", "R", "T", "O", "V", "W", "B"
						.CorrObjectCode = reader.GetString(fPartCodeOrdinal)
						.CorrObjectCaption = reader.GetString(fPartCaptionOrdinal)
					Case "M", "D", "K"
						.CorrObjectCode = .OtherCorrObject.LeftAlign(3)
						If Not String.IsNullOrWhiteSpace(.CorrObjectCode) AndAlso mStoragesDict.ContainsKey(.CorrObjectCode) Then
							.CorrObjectCaption = mStoragesDict(.CorrObjectCode).Caption
						End If
					Case "Q"
						.CorrObjectCode = .OtherCorrObject.LeftAlign(3)
						If Not String.IsNullOrWhiteSpace(.CorrObjectCode) AndAlso mFADepartmentsDict.ContainsKey(.CorrObjectCode) Then
							.CorrObjectCaption = mFADepartmentsDict(.CorrObjectCode)
						End If
					Case "E"
						.CorrObjectCode = .OtherCorrObject
						If Not String.IsNullOrWhiteSpace(.CorrObjectCode) AndAlso mAccountsDict.ContainsKey(.CorrObjectCode) Then
							.CorrObjectCaption = mAccountsDict(.CorrObjectCode).Caption
						End If
				End Select

				.Quantity = reader.GetDecimal(fQuantityOrdinal)
				.CostSumm = reader.GetDecimal(fCostSummOrdinal)
				' A nonzero Decimal converts to True, so this skips division by zero and leaves
				' Cost at its default. For example, CostSumm 100 and Quantity 3 give 33.333…
				' before RoundAs(4).
				If .Quantity Then .Cost = CDec(.CostSumm / .Quantity).RoundAs(4)
				If ShowVATSumma Then
					.CostVATSumm = reader.GetDecimal(fCostVATSummOrdinal)
					If .Quantity Then
						' Unlike Cost, the VAT price is not passed through RoundAs.
						.CostVATPrice = CDec(.CostVATSumm / .Quantity)
					End If
				End If

				If ShowCurrencies Then
					.CurrCode = reader.GetString(fCurrCodeOrdinal)
					If .OpType = "I" OrElse .OpType = "W" Then
						If .CurrCode <> BOS.NCC() Then
							If .Quantity Then
								.CurrCost = CDec(reader.GetDecimal(fCurrCostSummaOrdinal) / .Quantity).RoundAs(4)
							End If
						End If
					End If
				End If

				If ShowSalePrice Then
					' Sale amounts are read only for R, T and V operations, even when the columns
					' are present for other types.
					If .OpType = "R" OrElse .OpType = "T" OrElse .OpType = "V" Then
						.SaleSumm = reader.GetDecimal(fSummaOrdinal)
						If .Quantity Then .SalePrice = CDec(.SaleSumm / .Quantity).RoundAs(4)
						If ShowVATSumma Then
							.SaleVATSumm = reader.GetDecimal(fVATSummOrdinal)
							If .Quantity Then
								.SaleVATPrice = CDec(.SaleVATSumm / .Quantity)
							End If
						End If
						If ShowCurrencies Then
							.SaleSummCurr = reader.GetDecimal(fCurrSummaOrdinal)
							If .Quantity Then .SalePriceCurr = CDec(.SaleSummCurr / .Quantity).RoundAs(4)
						End If
					End If
				End If

				.Comment = reader.GetString(fCommentOrdinal)
				.Group = reader.GetString(fGroupOrdinal)
				' Follows the same option rules as storages, with "1" leaving the group code as
				' read.
				If MTGroupCodeCaptionOption <> "1" AndAlso MTGroups.ContainsKey(.Group) Then
					If MTGroupCodeCaptionOption = "2" Then
						.GroupCaption = MTGroups(.Group)
					Else
						.Group = String.Format("{0} - {1}", .Group.Trim, MTGroups(.Group))
					End If
				End If
				.Description = reader.GetString(fDescriptionOrdinal)

				If ShowParties Then
					' Rows with expense method "5" carry no party details: the party fields get
					' fixed empty values and the party columns are not read.
					If .MTExpMethod = "5" Then
						.IncomeDate = Nothing
						.PartyPartID = -1
						.PartyPartCode = ""
						.DocType = ""
					Else
						.IncomeDate = reader.GetDateTime(fIncomeDateOrdinal)
						.PartyPartID = reader.GetInt32(fPartyPartIdOrdinal)
						.PartyPartCode = reader.GetString(fPartyPartCodeOrdinal)
						.PartyPartCaption = reader.GetString(fPartyPartCaptionOrdinal)
						.PartyDocNum = reader.GetString(fPartyDocNumOrdinal)
						LDocType = reader.GetByte(fDocTypeOrdinal)
						' A document type of 0 means none and maps to an empty string.
						.DocType = If(LDocType = 0, "", DecodeDocType(LDocType, False))
						.PartyCost = reader.GetDecimal(fPartyCostOrdinal)
						.PartyCostVAT = reader.GetDecimal(fPartyCostVATOrdinal)
					End If
				End If

				.Body = reader.GetString(fMTBodyOrdinal)
			End With

			AddRow(LRow)
		End Sub

		Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)
			'//	В случае выборки для материального счета не выбираем ряды не относящиеся к разделу
			If bOnlyForTAccount Then
				Dim bMerged As Boolean
				Dim DbCrWasTrue As Boolean = False
				Dim LastStorage As String = ""
				Dim LastBase As New Guid
				Dim LastCost As Decimal = -1
				For LRowInd = Rows.Count - 1 To 0 Step -1
					Dim LRow = Rows(LRowInd)
					With LRow
						bMerged = False
						' A credit row merges into the kept row after it when that row is also a
						' credit with the same Storage, Base and Cost. For example, a kept R row
						' with quantity 6, cost sum 15 and sale sum 30, plus a current R row with
						' quantity 4, cost sum 10 and sale sum 20, gives quantity 10, cost sum 25
						' and a sale price of 50 / 10 = 5.
						If Not .DbCr AndAlso Not DbCrWasTrue AndAlso LastStorage = .Storage AndAlso LastBase = .Base AndAlso LastCost = .Cost Then
							Dim MergeRow = Rows(LRowInd + 1)
							With MergeRow
								.Quantity += LRow.Quantity
								' Only R and T rows add their sale sums; for any other type the
								' merged row's sale price becomes 0.
								If LRow.OpType = "R" OrElse LRow.OpType = "T" Then
									.SaleSumm += LRow.SaleSumm
									.SaleVATSumm += LRow.SaleVATSumm
									If LRow.Quantity Then
										.SalePrice = CDec(.SaleSumm / .Quantity).RoundAs(4)
									End If
								Else
									.SalePrice = 0
								End If
								.CostSumm += LRow.CostSumm
								.CostVATSumm += LRow.CostVATSumm
								bMerged = True
							End With
						End If
						' Each kept row gets a correspondent object type. O and B lose their code
						' and caption, I, R, T, V and W get "A", M gets "B", and every other type
						' gets "C" with the caption cleared.
						If Not bMerged Then
							Select Case .OpType
								Case "O", "B"
									.CorrObjectCode = ""
									.CorrObjectCaption = ""
								Case "I", "R", "T", "V", "W"
									.CorrObjectType = "A"
								Case "M"
									.CorrObjectType = "B"
								Case Else
									.CorrObjectType = "C"
									.CorrObjectCaption = ""
							End Select
							' The sale price is recomputed from the sale sum for R and T and set
							' to zero otherwise, which includes V rows that had one.
							If LRow.OpType = "R" OrElse LRow.OpType = "T" Then
								If LRow.Quantity Then
									.SalePrice = CDec(.SaleSumm / .Quantity).RoundAs(4)
								End If
							Else
								.SalePrice = 0
							End If
							' Only kept rows update the comparison state, so a run of matching
							' credit rows all fold into the same row.
							DbCrWasTrue = .DbCr : LastStorage = .Storage : LastBase = .Base : LastCost = .Cost
						Else
							' The row is removed by reference after its amounts were added to the
							' kept row.
							Rows.Remove(LRow)
						End If
					End With
				Next
			End If
		End Sub

	End Class

End Namespace
