' Defines a document that moves items from the storage in StorageExpense to the storage in
' StorageIncome, with header fields and a list of specification rows that refer to materials by
' code. Header fields go through the document body writer and reader, while rows and draft party
' selections are read and written with stored procedures. MTExpDocSelectedPartiesList holds party
' rows linked to specification rows by matching their grid row to RowID, and Load, Store, Clone
' and GenerateSystemEntries all rely on that link. Store validates rows, regenerates entries,
' records draft party choices, runs MTEngine expense and income movements, rewrites the rows and
' recomputes Summ before calling the base Store last.
Imports System.Collections.Generic
Imports QuataVik.Core
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.DXErrorProvider
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports AccountantBO = QuataVik.Accountant.BusinessObjects.Resources

Public Class MTMove
	Inherits Document


	''' <summary>
	''' Party rows chosen for this document, restored by Load and Clone and consumed by Store and
	''' GenerateSystemEntries; each one is tied to a specification row through MTRowFindPredicate
	''' using the row's RowID.
	''' </summary>
	Public MTExpDocSelectedPartiesList As List(Of MTEngine.PartyRow)

	''' <summary>
	''' Account code that FindAccInList compares against; Store sets it to the trimmed income
	''' account of the current row just before each FindIndex call.
	''' </summary>
	Private mGridRowAcc As String

#Region "Properties"
	'----------сохраняемые поля----------
	Private _MaxRowId As Int32


	''' <summary>
	''' Stored in the document body; in ConvertMode ParseBody overwrites it with the number of
	''' imported rows, so a body holding three rows yields 3.
	''' </summary>
	Public Property MaxRowId As Int32
		Set(ByVal value As Int32)
			_MaxRowId = Value
		End Set
		Get
			Return _MaxRowId
		End Get
	End Property


	Private _BookNum As String

	Public Property BookNum As String
		Set(ByVal value As String)
			_BookNum = Value
		End Set
		Get
			Return _BookNum
		End Get
	End Property

	Private _BookPage As Int32

	Public Property BookPage As Int32
		Set(ByVal value As Int32)
			_BookPage = Value
		End Set
		Get
			Return _BookPage
		End Get
	End Property

	Private _BookLine As Int32

	Public Property BookLine As Int32
		Set(ByVal value As Int32)
			_BookLine = Value
		End Set
		Get
			Return _BookLine
		End Get
	End Property


	''' <summary>
	''' The four Tax* fields are not written by FillBody; GettingCodesFromIdentifiers derives them
	''' from InvoiceNumber, InvoiceDate and ExportedType, and GettingIdentifiersFromCodes writes
	''' them back.
	''' </summary>
	Private _TaxExportType As String

	Public Property TaxExportType As String
		Set(ByVal value As String)
			_TaxExportType = Value
		End Set
		Get
			Return _TaxExportType
		End Get
	End Property


	Private _TaxInvoiceSeries As String

	Public Property TaxInvoiceSeries As String
		Set(ByVal value As String)
			_TaxInvoiceSeries = Value
		End Set
		Get
			Return _TaxInvoiceSeries
		End Get
	End Property

	Private _TaxInvoiceNumber As String

	Public Property TaxInvoiceNumber As String
		Set(ByVal value As String)
			_TaxInvoiceNumber = Value
		End Set
		Get
			Return _TaxInvoiceNumber
		End Get
	End Property


	Private _TaxInvoiceDate As Nullable(Of DateTime)

	Public Property TaxInvoiceDate As Nullable(Of DateTime)
		Set(ByVal value As Nullable(Of DateTime))
			_TaxInvoiceDate = Value
		End Set
		Get
			Return _TaxInvoiceDate
		End Get
	End Property


	Private _TransportationMethod As String

	Public Property TransportationMethod As String
		Set(ByVal value As String)
			_TransportationMethod = Value
		End Set
		Get
			Return _TransportationMethod
		End Get
	End Property


	Private _StorageExpense As String

	Public Property StorageExpense As String
		Set(ByVal value As String)
			_StorageExpense = Value
		End Set
		Get
			Return _StorageExpense
		End Get
	End Property


	Private _StorageIncome As String

	Public Property StorageIncome As String
		Set(ByVal value As String)
			_StorageIncome = Value
		End Set
		Get
			Return _StorageIncome
		End Get
	End Property


	Private _Chief As String

	Public Property Chief As String
		Set(ByVal value As String)
			_Chief = Value
		End Set
		Get
			Return _Chief
		End Get
	End Property


	Private _Mediator As String

	Public Property Mediator As String
		Set(ByVal value As String)
			_Mediator = Value
		End Set
		Get
			Return _Mediator
		End Get
	End Property


	Private _Allower As String

	Public Property Allower As String
		Set(ByVal value As String)
			_Allower = Value
		End Set
		Get
			Return _Allower
		End Get
	End Property

	Private _PrintWithSellingPrice As String

	Public Property PrintWithSellingPrice As String
		Set(ByVal value As String)
			_PrintWithSellingPrice = Value
		End Set
		Get
			Return _PrintWithSellingPrice
		End Get
	End Property


	Private _MTList As List(Of MTMoveSpecificationRow)

	Public Property MTList As List(Of MTMoveSpecificationRow)
		Set(ByVal value As List(Of MTMoveSpecificationRow))
			_MTList = Value
		End Set
		Get
			Return _MTList
		End Get
	End Property
#End Region

	''' <summary>
	''' Creates an unsaved document, because an empty Guid skips Load in the main constructor.
	''' </summary>
	Public Sub New(ByVal bos As BusinessObjectsServer)
		Me.New(bos, Guid.Empty)
	End Sub

	Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
		' Every string field is set to empty and both lists are created before Load, so ParseBody
		' and Load can fill them and later code can call Trim and Count on them without null
		' checks.
		MyBase.New(bos, True, "")
		BookNum = String.Empty
		BookPage = 0
		BookLine = 0
		TaxExportType = String.Empty
		TaxInvoiceSeries = String.Empty
		TaxInvoiceNumber = String.Empty
		TransportationMethod = String.Empty
		StorageExpense = String.Empty
		StorageIncome = String.Empty
		Chief = String.Empty
		Mediator = String.Empty
		Allower = String.Empty
		PrintWithSellingPrice = String.Empty
		MTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
		MTList = New List(Of MTMoveSpecificationRow)
		If Not (isn = Guid.Empty) Then Load(isn)

		' Runs after Load because it reads StoredInDb and the draft or deleted state that loading
		' sets.
		ReloadCaches()

	End Sub

	Protected Sub ReloadCaches()
		' Unsaved, draft and deleted documents are the only ones whose rows Store validates and
		' rewrites; the row validators read CheckDBCacheRelevance through row.PO.
		StateNewOrDraftOrDeleted = Not StoredInDb OrElse IsDraftOrDeleted
		CheckDBCacheRelevance = StateNewOrDraftOrDeleted

		' Posted documents refresh the materials and accounts caches here, while the other states
		' have them reloaded inside Store instead.
		If (Not CheckDBCacheRelevance) Then
			BOS.Cache.Materials().ReloadIfNecessary()
			BOS.Cache.Accounts.ReloadIfNecessary()
		End If
	End Sub

#Region "бизнес-методы"

	Protected Overrides Function GetExtensionDefinition() As Core.MetaData.DocumentExtensionDefinition
		Return BOS.MetaDataInfo.GetDocumentExtensionDefinition("MTMove")
	End Function

	'заполнение тела документа
	Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
		' Common header fields are written first, then this document's own fields under fixed keys
		' that ParseBody reads back with the same names.
		CommonFillBody(bodyWriter)

		'заполнение полей описываемых документ.свойствами
		bodyWriter.WriteString("BookNum", Me.BookNum)
		bodyWriter.WriteInteger("BookPage", Me.BookPage)
		bodyWriter.WriteInteger("BookLine", Me.BookLine)
		bodyWriter.WriteString("TransportationMethod", Me.TransportationMethod)
		bodyWriter.WriteString("StorageExpense", Me.StorageExpense)
		bodyWriter.WriteString("StorageIncome", Me.StorageIncome)
		bodyWriter.WriteString("Chief", Me.Chief)
		bodyWriter.WriteString("Mediator", Me.Mediator)
		bodyWriter.WriteString("Allower", Me.Allower)
		bodyWriter.WriteString("PrintWithSellingPrice", Me.PrintWithSellingPrice)
		bodyWriter.WriteInteger("MaxRowId", Me.MaxRowId)
	End Sub


	''' <summary>
	''' Reads back the keys written by FillBody; the specification list comes from the body only in
	''' ConvertMode, otherwise Load fills it from the database.
	''' </summary>
	Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
		CommonParseBody(bodyReader)

		With bodyReader
			Me.BookNum = .GetString("BookNum")
			Me.BookPage = .GetInteger("BookPage")
			Me.BookLine = .GetInteger("BookLine")

			Me.TransportationMethod = .GetString("TransportationMethod")
			Me.StorageExpense = .GetString("StorageExpense")
			Me.StorageIncome = .GetString("StorageIncome")
			Me.Chief = .GetString("Chief")
			Me.Mediator = .GetString("Mediator")
			Me.Allower = .GetString("Allower")
			Me.PrintWithSellingPrice = .GetString("PrintWithSellingPrice")
			Me.MaxRowId = .GetInteger("MaxRowId")

			If BOS.ConvertMode Then
				' Imported rows get RowNum and RowID numbered 0, 1, 2 in list order, so three rows
				' get IDs 0 to 2 and MaxRowId becomes 3.
				Me.MTList = .GetList("MTLIST", Function() New MTMoveSpecificationRow(Me))
				Dim nRowID As Int16 = 0
				For Each row As MTMoveSpecificationRow In MTList
					row.RowNum = nRowID
					row.RowID = nRowID
					nRowID += 1
					' The check matches only after the last row, so MaxRowId is left untouched
					' when the imported list is empty.
					If (nRowID = MTList.Count()) Then
						Me.MaxRowId = nRowID
					End If
				Next
			End If

		End With

	End Sub

	Protected Overrides Sub GettingCodesFromIdentifiers()
		MyBase.GettingCodesFromIdentifiers()

		' Splits the invoice number into a one-character series and up to ten following
		' characters, for example "A123" gives series "A" and number "123".
		Me.TaxInvoiceSeries = Left(Me.InvoiceNumber, 1)
		Me.TaxInvoiceNumber = Mid(Me.InvoiceNumber, 2, 10)
		Me.TaxInvoiceDate = Me.InvoiceDate
		Me.TaxExportType = Me.ExportedType

	End Sub

	Protected Overrides Sub GettingIdentifiersFromCodes()
		MyBase.GettingIdentifiersFromCodes()

		' LeftAlign(1) is applied to the series so that it fills the single leading position that
		' GettingCodesFromIdentifiers reads back as the series.
		Me.InvoiceNumber = Me.TaxInvoiceSeries.LeftAlign(1) + Me.TaxInvoiceNumber
		Me.InvoiceDate = Me.TaxInvoiceDate
		Me.ExportedType = Me.TaxExportType
	End Sub

	''' <summary>
	''' Loads the base document, restores the party selections, then reads the specification rows
	''' unless ParseBody already supplied them in ConvertMode.
	''' </summary>
	Public Overrides Sub Load(ByVal isn As Guid)
		Dim mtNewDocLine As MTMoveSpecificationRow
		Dim MTIDOrd As Int32, nameOrd As Int32, fullNameOrd As Int32, unitBriefOrd As Int32, quantityOrd As Int32, summaOrd As Int32, expMethodOrd As Int32, MTExpMethodOrd As Int32, accIncExpOrd As Int32, rowIdOrd As Int32
		Dim rowNumOrd As Int32, mtCodeOrd As Int32, unitFractionOrd As Int32, partyMethodOrd As Int32

		MyBase.Load(isn)

		If Not BOS.ConvertMode Then
			' Posted documents take party rows from the document specification list and drafts
			' take them from the draft list; deleted documents keep the empty list made by the
			' constructor.
			If Not Me.IsDraftOrDeleted Then
				MTExpDocSelectedPartiesList = BOS.CS().RestoreMTExpDocSpecList(isn)
			ElseIf Not Me.IsDeleted Then
				MTExpDocSelectedPartiesList = BOS.CS().RestoreMTExpDraftList(isn)
			End If
		End If
		' A non-empty list here means ParseBody filled it in ConvertMode, and reading the database
		' as well would add the rows a second time.
		If MTList.Count = 0 Then

			If Me.IsDraft Then
				' Draft party data is refreshed against the expense storage before the rows are
				' read, because draft row sums are computed below from each party's Cost.
				For Each p As MTEngine.PartyRow In MTExpDocSelectedPartiesList
					BOS.CS.RefreshPartyData(p, StorageExpense)
				Next
			End If

			Using sp As New SqlCommand()
				sp.Connection = BOS.Connection()
				sp.CommandType = CommandType.StoredProcedure
				sp.CommandText = "asp_LoadMTMoveList"

				With sp.Parameters
					.Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
				End With

				Using dr As SqlDataReader = sp.ExecuteReader()
					With dr
						MTIDOrd = .GetOrdinal("fMTID")
						nameOrd = .GetOrdinal("fMTNAME")
						fullNameOrd = .GetOrdinal("fFULLCAPTION")
						unitBriefOrd = .GetOrdinal("fUNITBRIEF")
						quantityOrd = .GetOrdinal("fQUANTITY")
						summaOrd = .GetOrdinal("fSUMMA")
						expMethodOrd = .GetOrdinal("fEXPMETHOD")
						MTExpMethodOrd = .GetOrdinal("MTEXPMETHOD")
						accIncExpOrd = .GetOrdinal("fACCINCEXP")
						rowIdOrd = .GetOrdinal("fROWID")
						rowNumOrd = .GetOrdinal("fROWNUM")
						mtCodeOrd = .GetOrdinal("fMTCODE")
						unitFractionOrd = .GetOrdinal("fUNITFRACTION")
						partyMethodOrd = .GetOrdinal("fPARTYMETHOD")
						' Column ordinals are resolved once before the loop, so a missing column
						' fails at GetOrdinal before any row is built.
						While .Read()
							mtNewDocLine = New MTMoveSpecificationRow(Me)
							mtNewDocLine.MTID = .GetInt32(MTIDOrd)
							mtNewDocLine.RowNum = .GetInt16(rowNumOrd)
							mtNewDocLine.MTName = .GetString(nameOrd)
							mtNewDocLine.FullName = .GetString(fullNameOrd)
							mtNewDocLine.UnitBrief = .GetString(unitBriefOrd)
							mtNewDocLine.Quantity = .GetDecimal(quantityOrd)
							mtNewDocLine.RowID = .GetInt32(rowIdOrd)


							' Drafts read the expense method from the MTEXPMETHOD column and
							' posted documents from fEXPMETHOD.
							If Me.IsDraft Then
								mtNewDocLine.ExpenseMethod = .GetString(MTExpMethodOrd)
							Else
								mtNewDocLine.ExpenseMethod = .GetString(expMethodOrd)
							End If

							' For a draft with chosen parties, Summa is the sum of each party's
							' ExpQty times Cost rounded to 2 places, for example 2 × 1.25 plus 1.5
							' × 2.00 gives 2.50 + 3.00 = 5.50; otherwise the stored fSUMMA is
							' used.
							If Me.IsDraft AndAlso .GetBoolean(partyMethodOrd) Then
								Dim rowPredicate = New MTRowFindPredicate(mtNewDocLine.RowID)
								Dim predicateList = MTExpDocSelectedPartiesList.FindAll(AddressOf rowPredicate.FindGridRowInList)

								For Each mdp In predicateList
									mtNewDocLine.Summa += (mdp.ExpQty * mdp.Cost).RoundAs(2)
								Next
							Else
								mtNewDocLine.Summa = .GetDecimal(summaOrd)
							End If


							mtNewDocLine.IncomeSyntAcc = .GetString(accIncExpOrd)
							mtNewDocLine.MTCode = .GetString(mtCodeOrd)
							mtNewDocLine.UnitFraction = .GetBoolean(unitFractionOrd)
							' The stored bit becomes one of two resource strings, and Store turns
							' it back into a bit by comparing with AutoSelection.
							mtNewDocLine.PartyMethod = If(.GetBoolean(partyMethodOrd), Core.Resources.PartySelected, Core.Resources.AutoSelection)

							' Rows of deleted documents are reset to automatic selection because
							' no party list is restored for them.
							If IsDeleted = True Then
								mtNewDocLine.PartyMethod = Core.Resources.AutoSelection
							End If

							Me.MTList.Add(mtNewDocLine)
						End While
					End With
				End Using
			End Using
		End If
	End Sub

	''' <summary>
	''' Adds up Summa over all rows and returns 0 for an empty list; Store uses it for Summ.
	''' </summary>
	Private Function CalcMTListSumm() As Decimal
		CalcMTListSumm = 0
		For Each gRow As MTMoveSpecificationRow In MTList
			CalcMTListSumm += gRow.Summa
		Next
	End Function

	Public Overrides Sub Store(ByVal sr As StoreRequest)
		Dim listMDP As New List(Of MTEngine.PartyRow)
		Dim mdpList As List(Of MTEngine.PartyRow)
		Dim rowPredicate As MTRowFindPredicate

		' Computed on trimmed codes, so "S1 " and "S1" count as the same storage, which later
		' requires every row to name its own income account.
		Dim isOneAccount = (StorageIncome.Trim() = StorageExpense.Trim())

		RemoveIllegalChars()

		' Only drafts may be saved with no rows.
		If Not sr.MakeDraft AndAlso MTList.Count = 0 Then _
		   Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Core.Resources.ItemList),
							   "MTList")

		' MTEngine is initialized before any of its methods are called further down.
		MTEngine.Initialize()

		If Not BOS.ConvertMode Then
			BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")

			If Not sr.MakeDraft AndAlso String.IsNullOrWhiteSpace(StorageIncome) Then _
				Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Storage),
									  "StorageIncome")
		End If
		' валидация планового счета
		If Me.StateNewOrDraftOrDeleted Then
			BOS.Cache.QntUnits().ReloadIfNecessary()
			BOS.Cache.Materials().ReloadIfNecessary()
			BOS.Cache.Accounts.ReloadIfNecessary()

			Dim mtCache As MaterialsCacheRow = Nothing
			Dim nMTID As Int32
			Dim accCode As AccountsCacheRow
			Dim oMaterial As New Material(BOS)

			For Each mtf As MTMoveSpecificationRow In MTList
				' The MTID is resolved from the code for every row here, so an ID loaded earlier
				' is replaced by the current one.
				nMTID = GetMaterialIdFromCode(BOS, mtf.MTCode, mtCache, False)
				mtf.MTID = nMTID

				' In ConvertMode an unknown code creates a new material, copies its unit fraction
				' and, if the row has none, its expense method, then reloads the materials cache
				' so later rows can find it.
				If BOS.ConvertMode AndAlso mtf.MTID = -1 Then
					mtf.MTID = GetNewMaterialDocument(BOS, mtf.MTCode, mtf.MTName, mtf.ExpenseMethod, oMaterial)
					mtf.UnitFraction = oMaterial.UnitFraction
					If String.IsNullOrWhiteSpace(mtf.ExpenseMethod) Then mtf.ExpenseMethod = oMaterial.ExpenseMethod
					BOS.Cache.Materials.ReloadIfNecessary()
				End If

				' Outside ConvertMode the material's unit decides whether fractional quantities
				' are allowed, and a blank expense method falls back to the material's own.
				If Not BOS.ConvertMode AndAlso Not (mtCache Is Nothing) Then
					Dim unitRow As QntUnitsRow
					unitRow = BOS.Cache.QntUnits.GetQntUnitByCode(mtCache.Unit, False)
					If unitRow IsNot Nothing Then
						mtf.UnitFraction = unitRow.Fraction
					End If

					If String.IsNullOrWhiteSpace(mtf.ExpenseMethod) Then
						mtf.ExpenseMethod = mtCache.ExpenseMethod
					End If
					' A row income account is optional, but when given it must exist and be a leaf
					' account, otherwise the store fails with an error aimed at MTList.
					If Not (String.IsNullOrWhiteSpace(mtf.IncomeSyntAcc)) Then
						accCode = BOS.Cache.Accounts.GetAccountByCode(mtf.IncomeSyntAcc, True)
						If (accCode Is Nothing) Then _
						   Throw New ASException(String.Format(AccountantBO.Resources.AccNotExist, mtf.IncomeSyntAcc.Trim()), NameOf(MTList))
						If Not accCode.Leaf Then _
						 Throw New ASException(String.Format(AccountantBO.Resources.ErrEntEnAccIsAccumulate, mtf.IncomeSyntAcc.Trim()), NameOf(MTList))
					End If
				End If

			Next
			If Not BOS.ConvertMode Then
				DocumentGridRow.ValidateList(MTList, Nothing, False)
			End If
		End If

		' Entries are rebuilt from the party list before the rows are written, so
		' GenerateSystemEntries sees the current party selections.
		If sr.RegenerateEntries AndAlso Me.ValidateOnRegenerateSystemEntries(sr) Then
			Dim entries = GenerateSystemEntries()
			SetNewEntryList()

			For Each entry In entries
				AddNewEntry(entry)
			Next
		ElseIf sr.IsImported AndAlso sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
			SetNewEntryList()
		End If

		' ProcessStoreMode may finish the store on its own, in which case nothing below runs,
		' including the base Store.
		If ProcessStoreMode(sr) Then Exit Sub

		If Not BOS.ConvertMode Then
			'при изменении даты документа требуется пересчет номера документа в журнале!
			If Not StoredInDb OrElse DocDate <> OldDocDate Then
				DocOrderNum = GetDocOrderNum()
			End If
		End If

		' Draft bookkeeping by transition: posted to draft deletes the stored MTEngine
		' transactions, draft to draft and draft to posted clear the old draft party list, and a
		' deleted document turned into a draft clears nothing.
		If sr.MakeDraft Then
			If Not IsDraftOrDeleted Then
				If StoredInDb Then
					MTEngine.DeleteTrans(True)
				End If
			ElseIf Not IsDeleted Then
				DeleteMTExpDraftList(BOS, Me.ISN)
			End If
		ElseIf IsDraft Then
			DeleteMTExpDraftList(BOS, Me.ISN)
		End If

		' Saving a draft records, for each row with chosen parties, the party entries kept by
		' FindGridRowGtZeroQtyInList, so that Load can rebuild them through RestoreMTExpDraftList.
		If sr.MakeDraft Then
			For Each mtf In MTList
				If mtf.PartyMethod = Core.Resources.PartySelected Then
					rowPredicate = New MTRowFindPredicate(mtf.RowID)
					mdpList = MTExpDocSelectedPartiesList.FindAll(AddressOf rowPredicate.FindGridRowGtZeroQtyInList)

					For Each mdp In mdpList
						Using sp As New SqlCommand()
							sp.Connection = BOS.Connection()
							sp.CommandType = CommandType.StoredProcedure
							sp.CommandText = "asp_addMTExpDraftList"

							With sp
								.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
								.Parameters.Add("@RowID", SqlDbType.Int).Value = mdp.GridRow
								.Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = mdp.Base
								.Parameters.Add("@PartyRow", SqlDbType.Int).Value = mdp.Row
								.Parameters.Add("@Quantity", SqlDbType.Money).Value = mdp.ExpQty
								.Parameters.Add("@Summa", SqlDbType.Money).Value = mdp.ExpSumma
								.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = mdp.SyntAcc
								.ExecuteNonQuery()
							End With
						End Using
					Next
				End If
			Next
		End If


		' summaMove is passed to every Expense call, and its value after each call becomes that
		' row's Summa; listMDP is one list reused for all rows.
		Dim summaMove As Decimal = 0
		' Posting a document that is currently a draft or deleted runs the full expense and income
		' movement for every row.
		If Not sr.MakeDraft AndAlso Me.IsDraftOrDeleted Then
			If MTList.Count <> 0 Then
				If Not BOS.ConvertMode Then
					MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
					MTEngine.CheckParamValues(StorageExpense, "")
					MTEngine.CheckParamValues(StorageIncome, "")

					For Each mtf In MTList
						' When both storages are the same, a row without its own income account is
						' rejected, because the move would otherwise leave the items on the same
						' storage and account.
						If isOneAccount AndAlso String.IsNullOrWhiteSpace(mtf.IncomeSyntAcc) Then Throw New ASException(AccountantBO.Resources.ValidMTMoveStoragesvalues)
						MTEngine.Expense(StorageExpense,
								   mtf.MTID,
								   mtf.MTCode,
								   mtf.ExpenseMethod,
								   mtf.Quantity,
								   0,
								   0,
								   BOS.NCC,
								   0,
								   mtf.RowID,
								   -1,
								   StorageIncome,
								   "M",
								   mtf.PartyMethod = Core.Resources.AutoSelection, listMDP, summaMove)

						mtf.Summa = summaMove
						' With a single storage, a party still carrying an expense quantity on the
						' row's income account means that account was not changed, so the store is
						' rejected.
						If (isOneAccount) Then
							mGridRowAcc = mtf.IncomeSyntAcc.Trim()
							Dim idx As Int32 = listMDP.FindIndex(AddressOf FindAccInList)
							If (idx >= 0) Then _
							Throw New ASException(AccountantBO.Resources.AllAccMustBeChanged)
						End If
						' The income side uses the same row ID and listMDP that Expense has just
						' worked on, so it must follow the Expense call for that row.
						MTEngine.IncomeForMove(StorageIncome, mtf.MTID, mtf.IncomeSyntAcc, mtf.RowID, StorageExpense, "M", listMDP)

					Next
				End If
			End If
		ElseIf Not sr.MakeDraft AndAlso MTList.Count <> 0 Then
			If Not BOS.ConvertMode Then
				' A new posted document runs the same movement as a posted draft; an already
				' stored posted document calls UpdateMTHIRows instead.
				If Not StoredInDb Then
					MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
					MTEngine.CheckParamValues(StorageExpense, "")
					MTEngine.CheckParamValues(StorageIncome, "")

					For Each mtf In MTList
						If isOneAccount AndAlso String.IsNullOrWhiteSpace(mtf.IncomeSyntAcc) Then Throw New ASException(AccountantBO.Resources.ValidMTMoveStoragesvalues)
						MTEngine.Expense(StorageExpense,
								   mtf.MTID,
								   mtf.MTCode,
								   mtf.ExpenseMethod,
								   mtf.Quantity,
								   0,
								   0,
								   BOS.NCC,
								   0,
								   mtf.RowID,
								   -1,
								   StorageIncome,
								   "M",
								   mtf.PartyMethod = Core.Resources.AutoSelection, listMDP, summaMove)

						mtf.Summa = summaMove
						If (isOneAccount) Then
							mGridRowAcc = mtf.IncomeSyntAcc.Trim()
							Dim idx As Int32 = listMDP.FindIndex(AddressOf FindAccInList)
							If (idx >= 0) Then _
							Throw New ASException(AccountantBO.Resources.AllAccMustBeChanged)
						End If
						MTEngine.IncomeForMove(StorageIncome, mtf.MTID, mtf.IncomeSyntAcc, mtf.RowID, StorageExpense, "M", listMDP)

					Next
				Else
					MTEngine.UpdateMTHIRows()
				End If
			End If
		End If

		' Rows are rewritten only for unsaved, draft or deleted documents: stored rows are deleted
		' and all rows are inserted again with RowNum renumbered 0, 1, 2 in list order, while
		' RowID is kept.
		If StateNewOrDraftOrDeleted Then

			If StoredInDb Then
				DeleteMTMoveList(BOS, Me.ISN)
			End If

			Dim nRowNum As Int16 = 0
			For Each mf In Me.MTList

				Using sp As New SqlCommand()
					sp.Connection = BOS.Connection()
					sp.CommandType = CommandType.StoredProcedure
					sp.CommandText = "asp_addMTMoveList"

					With sp
						.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
						.Parameters.Add("@MTID", SqlDbType.Int).Value = mf.MTID
						.Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = nRowNum
						.Parameters.Add("@Quantity", SqlDbType.Money).Value = mf.Quantity
						' Draft rows with automatic selection are saved with a zero sum, and the
						' in-memory Summa is zeroed too, which lowers Summ computed below.
						If sr.MakeDraft AndAlso mf.PartyMethod = Core.Resources.AutoSelection Then mf.Summa = 0
						.Parameters.Add("@Summa", SqlDbType.Money).Value = mf.Summa
						.Parameters.Add("@AccIncExp", SqlDbType.NVarChar, 12).Value = If(mf.IncomeSyntAcc Is Nothing, "", mf.IncomeSyntAcc)
						.Parameters.Add("@ExpMethod", SqlDbType.Char, 1).Value = mf.ExpenseMethod
						.Parameters.Add("@RowID", SqlDbType.Int).Value = mf.RowID
						' The bit is true only for a non-blank method other than AutoSelection, so
						' a blank method is stored as automatic.
						.Parameters.Add("@PartyMethod", SqlDbType.Bit).Value = (Not String.IsNullOrWhiteSpace(mf.PartyMethod) AndAlso mf.PartyMethod <> Core.Resources.AutoSelection)

						nRowNum += CType(1, Int16)
						.ExecuteNonQuery()
					End With
				End Using
			Next
		End If

		If Not BOS.ConvertMode Then
			' Summ is recomputed after Store has refreshed the row sums, and the base Store runs
			' last so it sees the final header values.
			Me.Summ = CalcMTListSumm()
		End If

		MyBase.Store(sr)
	End Sub

	Public Overrides Sub Delete(Optional ByVal fullDelete As Boolean = False)
		If fullDelete Then
			' A full delete removes the specification rows before the base document is deleted.
			DeleteMTMoveList(BOS, Me.ISN)
		End If

		MyBase.Delete(fullDelete)
	End Sub

	''' <summary>
	''' Copies the header and rows into a new unsaved document; DocNum and the tax invoice series,
	''' number and date are not copied, though TaxExportType is.
	''' </summary>
	Friend Overrides Function Clone() As Document
		Dim mtIn As New MTMove(BOS)

		With mtIn
			.DocDate = Me.DocDate
			.StorageExpense = Me.StorageExpense
			.StorageIncome = Me.StorageIncome
			.Chief = Me.Chief
			.Mediator = Me.Mediator
			.Comment = Me.Comment
			.MaxRowId = Me.MaxRowId

			.BookNum = Me.BookNum
			.BookPage = Me.BookPage
			.BookLine = Me.BookLine

			.TaxExportType = Me.TaxExportType
			.TransportationMethod = Me.TransportationMethod
			.PrintWithSellingPrice = Me.PrintWithSellingPrice

			.AnalyticGroup1 = Me.AnalyticGroup1
			.AnalyticGroup2 = Me.AnalyticGroup2
			.Allower = Me.Allower

			' Party selections are restored from the source document's stored lists, so unsaved
			' changes to the source's selections are not carried over.
			If Not Me.IsDraftOrDeleted Then
				.MTExpDocSelectedPartiesList = BOS.CS().RestoreMTExpDocSpecList(Me.ISN)
			ElseIf Not Me.IsDeleted Then
				.MTExpDocSelectedPartiesList = BOS.CS().RestoreMTExpDraftList(Me.ISN)
			End If

			Dim mtDocLine As MTMoveSpecificationRow

			For Each mtLine As MTMoveSpecificationRow In MTList
				mtDocLine = New MTMoveSpecificationRow(mtIn)
				mtLine.Clone(mtDocLine)
				' Rows with automatic selection start the copy with a zero sum and without party
				' entries, so only explicitly chosen parties carry over.
				If mtDocLine.PartyMethod = Core.Resources.AutoSelection Then
					mtDocLine.Summa = 0
					Dim rowPredicate As New MTRowFindPredicate(mtDocLine.RowID)
					.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowPredicate.FindGridRowInList)
				End If


				.MTList.Add(mtDocLine)
			Next


			If HasExtension Then .Extension = Me.Extension.Clone()

			' Stored entries are copied only when the parameter allows it, the source entries were
			' edited by hand and at least one exists.
			If (BOS.Params().CopyDocumentEntries) AndAlso (Me.EntryState = EntryStates.ManualEdited) AndAlso (GetStoredEntriesList.Count > 0) Then
				For Each enititem As EntriesEngine.EntriesRow In GetStoredEntriesList()
					.AddNewEntry(enititem.Clone(mtIn))
				Next
			End If
		End With

		Return mtIn
	End Function

#End Region

	''' <summary>
	''' Match predicate for Store: a party row whose trimmed account equals mGridRowAcc and whose
	''' expense quantity is not zero.
	''' </summary>
	Private Function FindAccInList(xRow As MTEngine.PartyRow) As Boolean
		Return (xRow.SyntAcc.Trim() = mGridRowAcc) AndAlso (xRow.ExpQty <> 0)
	End Function

	''' <summary>
	''' Builds one exchange document with the header fields and one specification item per row, in
	''' list order.
	''' </summary>
	Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
		Dim exportDoc = New Exchange.MTMove()
		With exportDoc
			.DocumentNumber = Me.DocNum
			.DocumentDate = Me.DocDate
			.Comment = Me.Comment
			.StorageIncome = Me.StorageIncome
			.StorageExpense = Me.StorageExpense
			.PrintWithSellingPrice = Me.PrintWithSellingPrice
			.AnalyticGroup1 = Me.AnalyticGroup1
			.AnalyticGroup2 = Me.AnalyticGroup2
			.Mediator = Me.Mediator
			.Chief = Me.Chief
			.Allower = Me.Allower
			.BookNumber = Me.BookNum
			.BookPage = Me.BookPage
			.BookRow = Me.BookLine
			.TaxInvoiceSeries = Me.TaxInvoiceSeries
			.TaxInvoiceNumber = Me.TaxInvoiceNumber
			.TaxInvoiceDate = Me.TaxInvoiceDate
			.TransportationMethod = Me.TransportationMethod
			.TaxExportType = Me.TaxExportType

			.Specification = New List(Of Exchange.MTMoveSpecificationRow)

			Dim newRow As Exchange.MTMoveSpecificationRow
			For Each row In Me.MTList
				newRow = New Exchange.MTMoveSpecificationRow()
				newRow.MTCode = row.MTCode
				newRow.Quantity = row.Quantity
				newRow.Amount = row.Summa
				newRow.IncomeSyntAcc = row.IncomeSyntAcc
				newRow.ExpenseMethod = row.ExpenseMethod
				newRow.PartyMethod = row.PartyMethod
				.Specification.Add(newRow)
			Next

			' Deleted documents are exported as drafts, with IsDeleted telling them apart.
			.IsDraft = Me.IsDraftOrDeleted
			.IsDeleted = Me.IsDeleted

			' System entries are reported when the entry state is SystemGenerated_Processed or
			' ManualEdited.
			.DocHasSystemEntries = CShort(Me.EntryState).Inlist(EntryStates.SystemGenerated_Processed, EntryStates.ManualEdited)
			.ManualEntriesList = Me.GetManualEntriesList()

			If (HasExtension) Then
				.Extension = Extension.ToExchange("http://accounting.example/Accountant/6.0")
			End If
		End With

		Return New Core.Exchange.ExchangeBase() {exportDoc}

	End Function

	''' <summary>
	''' Builds one entry for each party row with a non-zero ExpSumma, crediting the party's account
	''' and debiting the row's income account, or the party's own account when the row has none, in
	''' which case debit and credit are the same.
	''' </summary>
	Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
		Dim genEntries As New List(Of EntriesEngine.EntriesRow)
		Dim SyntAccountCodeDBCurr = String.Empty
		Dim Analytic1CodeDBCurr = String.Empty
		Dim Analytic2CodeDBCurr = String.Empty
		Dim Analytic1CodeCRCurr = String.Empty
		Dim Analytic2CodeCRCurr = String.Empty

		BOS.Cache.Accounts.ReloadIfNecessary()

		For Each row As MTMoveSpecificationRow In Me.MTList
			Dim rowPredicate As New MTRowFindPredicate(row.RowID)
			Dim MDPList As List(Of MTEngine.PartyRow) = Me.MTExpDocSelectedPartiesList.FindAll(AddressOf rowPredicate.FindGridRowInList)

			For Each mdp In MDPList

				If mdp.ExpSumma <> 0 Then
					SyntAccountCodeDBCurr = If(String.IsNullOrWhiteSpace(row.IncomeSyntAcc), mdp.SyntAcc, row.IncomeSyntAcc)
					Analytic1CodeDBCurr = String.Empty
					Analytic2CodeDBCurr = String.Empty

					' Analytic codes are filled only when analytics are enabled, and a side gets
					' the document's analytic group only if its account's Analytic1 or Analytic2
					' flag is set.
					If ParamAnalyticsCount <> 0 Then
						If Not String.IsNullOrWhiteSpace(SyntAccountCodeDBCurr) Then
							Dim oAcc = BOS.Cache.Accounts.GetAccountByCode(SyntAccountCodeDBCurr, False)
							If (oAcc IsNot Nothing) Then
								Analytic1CodeDBCurr = If(oAcc.Analytic1, Me.AnalyticGroup1.Trim(), String.Empty)
								Analytic2CodeDBCurr = If(oAcc.Analytic2, Me.AnalyticGroup2.Trim(), String.Empty)
							End If
						End If

						Analytic1CodeCRCurr = String.Empty
						Analytic2CodeCRCurr = String.Empty

						If Not String.IsNullOrWhiteSpace(mdp.SyntAcc.Trim()) Then
							Dim oAcc = BOS.Cache.Accounts.GetAccountByCode(mdp.SyntAcc.Trim(), False)
							If (oAcc IsNot Nothing) Then
								Analytic1CodeCRCurr = If(oAcc.Analytic1, Me.AnalyticGroup1.Trim(), String.Empty)
								Analytic2CodeCRCurr = If(oAcc.Analytic2, Me.AnalyticGroup2.Trim(), String.Empty)
							End If
						End If
					End If

					genEntries.Add(New EntriesEngine.EntriesRow(Me) With {
				.SyntAccountCodeDb = SyntAccountCodeDBCurr,
				.PartCodeDb = "",
				.Analytic1CodeDb = Analytic1CodeDBCurr,
				.Analytic2CodeDb = Analytic2CodeDBCurr,
				.CurrCodeDb = BOS.NCC(),
				.SyntAccountCodeCr = mdp.SyntAcc,
				.PartCodeCr = "",
				.Analytic1CodeCr = Analytic1CodeCRCurr,
				.Analytic2CodeCr = Analytic2CodeCRCurr,
				.CurrCodeCr = BOS.NCC(),
				.SummNCC = mdp.ExpSumma,
				.SummCurr = .SummNCC,
				.Comment = Me.Comment,
				.Op = "M",
				.IsSystemGenerated = True})

				End If
			Next
		Next

		' The raw entries are passed through CompactEntries and DeleteRowsWithSameDbCr before they
		' are returned.
		modDocs.CompactEntries(genEntries)
		DeleteRowsWithSameDbCr(genEntries)

		Return genEntries
	End Function

	''' <summary>
	''' One line of the specification grid; its ID, row number and sum are set by Load, Store and
	''' ParseBody, and its code, quantity and account are checked by validators registered once per
	''' type.
	''' </summary>
	Public Class MTMoveSpecificationRow
		Inherits DocumentGridRow

#Region "Properties"
		Private _mtCode As String

		<DocumentGridColumnAttribute("Code")>
		Public Property MTCode As String
			Set(ByVal Value As String)
				' The validation bit is reset only when the value really changes, so assigning the
				' same code keeps the earlier validation state.
				If _mtCode <> Value Then
					ResetForceValidationBit("MTCode")
					_mtCode = Value
				End If
			End Set
			Get
				Return _mtCode
			End Get
		End Property

		<DocumentGridColumnAttribute("MTID")>
		Public Property MTID As Int32

		<DocumentGridColumnAttribute("RowNum")>
		Public Property RowNum As Int16

		Private _quantity As Decimal

		<DocumentGridColumnAttribute("QTY")>
		Public Property Quantity As Decimal
			Set(ByVal Value As Decimal)
				If _quantity <> Value Then
					ResetForceValidationBit("Quantity")
					_quantity = Value
				End If
			End Set
			Get
				Return _quantity
			End Get
		End Property

		<DocumentGridColumnAttribute("Summa")>
		Public Property Summa As Decimal

		Private _incomeSyntAcc As String

		<DocumentGridColumnAttribute("AccDb")>
		Public Property IncomeSyntAcc As String
			Set(ByVal Value As String)
				If _incomeSyntAcc <> Value Then
					ResetForceValidationBit("IncomeSyntAcc")
					_incomeSyntAcc = Value
				End If
			End Set
			Get
				Return _incomeSyntAcc
			End Get
		End Property

		<DocumentGridColumnAttribute("PartyMethod")>
		Public Property PartyMethod As String

		<DocumentGridColumnAttribute("Expense")>
		Public Property ExpenseMethod As String

		''' <summary>
		''' RowID ties the row to its party entries and is kept across saves, while RowNum is
		''' renumbered by Store.
		''' </summary>
		<DocumentGridColumnAttribute("RowId")>
		Public Property RowID As Int32
		Public Property UnitFraction As Boolean
		Public Property MTName As String
		Public Property FullName As String
		Public Property UnitBrief As String
#End Region

		Public Sub New(ByVal po As PersistableObject)
			MyBase.New(po)
			_mtCode = String.Empty
			' -1 means no material has been resolved yet, and the ConvertMode branch in Store
			' tests for it.
			Me.MTID = -1
			_quantity = 0
			_incomeSyntAcc = String.Empty
			Me.PartyMethod = String.Empty
			Me.ExpenseMethod = String.Empty
			Me.UnitFraction = False
			Me.MTName = String.Empty
			Me.FullName = String.Empty
			Me.UnitBrief = String.Empty
		End Sub


		''' <summary>
		''' Registers the validators for MTCode, Quantity and IncomeSyntAcc once for the type; these
		''' are the properties whose setters reset validation bits.
		''' </summary>
		Shared Sub New()
			'разрешаем форсировать проверку свойстов напрямую, т.к. тут нет св-в, обращающихся к BOS
			RegisterPropertyValidators(GetType(MTMoveSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, ErrorInfo)) From {
				{"MTCode", Sub(r As DocumentGridRow, info As ErrorInfo) ValidateCode(CType(r, MTMoveSpecificationRow), info)},
				{"Quantity", Sub(r As DocumentGridRow, info As ErrorInfo) ValidateQuantity(CType(r, MTMoveSpecificationRow), info)},
				{"IncomeSyntAcc", Sub(r As DocumentGridRow, info As ErrorInfo) ValidateSyntAcc(CType(r, MTMoveSpecificationRow), info)}})
		End Sub

		Private Shared Sub ValidateCode(row As MTMoveSpecificationRow, info As ErrorInfo)
			PropertyValidators.EmptyStringValidate(row.MTCode, info, Core.Resources.Code)
			' The material lookup runs only if the empty-code check did not already report a
			' critical error.
			If info.ErrorType <> ErrorType.Critical Then PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
		End Sub

		Private Shared Sub ValidateQuantity(row As MTMoveSpecificationRow, info As ErrorInfo)
			PropertyValidators.PositiveValidate(row.Quantity, info, Core.Resources.Quantity)

			' Quantities with a fractional part are critical errors when the unit does not allow
			' fractions, so 2.5 fails while 3.0 passes because Fix(3.0) equals 3; this replaces
			' any message set by the positive check.
			If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
				info.ErrorType = ErrorType.Critical
				info.ErrorText = String.Format(AccountantBO.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
			End If
		End Sub

		Private Shared Sub ValidateSyntAcc(row As MTMoveSpecificationRow, info As ErrorInfo)
			' A blank income account is allowed, and a given one must be a leaf account.
			If Not String.IsNullOrWhiteSpace(row.IncomeSyntAcc) Then
				PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.IncomeSyntAcc, info, row.PO.CheckDBCacheRelevance)
			End If
		End Sub
	End Class
End Class
