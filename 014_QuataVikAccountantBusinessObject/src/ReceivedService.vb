' Models a received-service purchase document: a header with partner, currency, VAT settings and
' invoice link, plus a list of service rows kept in the RECEIVEDSERVICELIST table. Header fields
' go through the document body writer and reader, while rows are read by direct SQL in Load and
' rewritten through stored procedures in Store. Store checks input, resolves service IDs from
' codes, optionally regenerates accounting entries with GenerateSystemEntries, and saves rows
' before calling the base store. Conversion mode changes several paths: legacy VAT codes are
' remapped, rows come from the body, and missing services are created. The nested row class
' carries per-column validators registered once per type.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.FifoEngine
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports System.Data.SqlClient

Public Class ReceivedService

	Inherits Document

#Region " Document Properties "
	' Document properties 
	' ----- Common document part -------------------

	Public Property CurrExChngRate As Decimal = 1

	''' <summary>
	''' Used as a divisor in every national-currency conversion in GenerateSystemEntries, so it must
	''' not be zero.
	''' </summary>
	Public Property CurrExChngBase As Decimal = 1

	''' <summary>
	''' Not written to the body; it is derived from PartnerID in GettingCodesFromIdentifiers, and
	''' only conversion mode reads it from the body.
	''' </summary>
	Public Property PartnerCode As String = ""

	''' <remarks>
	''' Persistent field
	''' </remarks>
	''' 
	Public Property PartnerSyntAcc As String = ""


	''' <summary>
	''' When filled and different from PartnerSyntAcc, GenerateSystemEntries nets any remaining
	''' prepayment on this account against the partner account.
	''' </summary>
	Public Property PrePaymentSyntAcc As String = ""

	''' <remarks>
	''' Persistent field
	''' </remarks>
	''' 
	Public Property ReceivedType As String = ""

	''' <summary>
	''' Document-level VAT amount, posted as one entry rather than per row; on a non-draft store
	''' with VAT type "1" or "2" it must be above zero if any row has VAT set.
	''' </summary>
	Public Property SummVAT As Decimal

	''' <summary>
	''' InvoiceN and InvoiceID are not body fields; they are packed into SpecField as 13 and 10
	''' characters and unpacked again.
	''' </summary>
	Public Property InvoiceN As String = ""
	Public Property InvoiceID As String = ""

	Public Property IncludeVATInExpense As Boolean

	''' <summary>
	''' Compared with the string form of VATInclusionMethods values (InVATTurn, NotInVATTurn) in
	''' GenerateSystemEntries.
	''' </summary>
	Public Property VATInclusionMethod As String = String.Empty

	''' <summary>
	''' Created empty in the constructor and filled by Load or, in conversion mode, by ParseBody;
	''' Store replaces the stored rows with its current content.
	''' </summary>
	Public Property ReceivedServiceList As List(Of ReceivedServiceSpecificationRow)


#End Region

	''' <summary>
	''' Initialise new object. 
	''' </summary>
	''' <param name="bos">Business logic layer object.</param>
	''' <remarks>
	''' Set up default values.
	''' </remarks>
	Public Sub New(ByVal bos As BusinessObjectsServer)
		' Guid.Empty tells the main constructor to skip loading, giving a fresh document with
		' defaults.
		Me.New(bos, Guid.Empty)
	End Sub

	''' <summary>
	''' Initialise new object &amp; load from DB if <paramref name="isn"/> is not empty. 
	''' </summary>
	''' <param name="bos">Business logic layer object.</param>
	''' <param name="isn">Document id.</param>
	''' <remarks>
	''' Set up default values.
	''' </remarks>
	Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
		' Defaults are set before Load so that values read from the database overwrite them.
		MyBase.New(bos, True, "")
		ReceivedType = "1"
		' Armenian localization defaults VAT type to "1", every other localization to "2"; rows
		' and entries branch on these codes.
		VATType = If(SettingsHelper.Localization = Localizations.Armenia, "1", "2")

		ReceivedServiceList = New List(Of ReceivedServiceSpecificationRow)

		' Load runs before the list could be read, and it fills rows only when the list is still
		' empty.
		If isn <> Guid.Empty Then Load(isn)

		' Row validators pass this flag to the service and account checks; it is set only after
		' any load has finished.
		CheckDBCacheRelevance = True
	End Sub

#Region " DB Methods "

	''' <summary>
	''' Fill document body.
	''' </summary>
	''' <param name="bodyWriter">Body data writer.</param>
	''' <remarks>
	''' Used for storing document.
	''' </remarks>
	Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
		' The keys written here must match those read in ParseBody; the type's key is spelled
		' "RecivedType" and must stay that way to read stored documents.
		CommonFillBody(bodyWriter)
		bodyWriter.WriteDecimal("CurExChng", CurrExChngRate)
		bodyWriter.WriteDecimal("CourseCount", CurrExChngBase)
		bodyWriter.WriteBoolean("IncludeVATInExpense", IncludeVATInExpense)
		bodyWriter.WriteString("VATInclusionMethod", VATInclusionMethod)
		bodyWriter.WriteString("PartnerAcc", PartnerSyntAcc)
		bodyWriter.WriteString("PrePaymentAcc", PrePaymentSyntAcc)
		bodyWriter.WriteString("RecivedType", ReceivedType)
		bodyWriter.WriteDecimal("SummVAT", SummVAT)
	End Sub

	''' <summary>
	''' Load Document properties from DB.
	''' </summary>
	''' <param name="bodyReader">Body data reader.</param>
	''' <remarks>
	''' Used for loading from database.
	''' </remarks>
	Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
		' Reads back exactly the keys FillBody writes; the extra keys below exist only in data
		' being converted.
		CommonParseBody(bodyReader)
		With bodyReader
			CurrExChngRate = .GetDecimal("CurExChng")
			CurrExChngBase = .GetDecimal("CourseCount")
			IncludeVATInExpense = .GetBoolean("IncludeVATInExpense")
			VATInclusionMethod = .GetString("VATInclusionMethod")
			PartnerSyntAcc = .GetString("PartnerAcc")
			PrePaymentSyntAcc = .GetString("PrePaymentAcc")
			ReceivedType = .GetString("RecivedType")
			SummVAT = .GetDecimal("SummVAT")
			' Conversion mode also reads currency, invoice, partner code and the full row list
			' from the body, then maps codes to IDs.
			If BOS.ConvertMode Then
				VATType = .GetString("VATType")
				' Legacy VAT codes shift up by one; the ElseIf matters, since a "2" becomes "3"
				' and must not be shifted again to "4".
				If VATType = "3" Then
					VATType = "4"
				ElseIf VATType = "2" Then
					VATType = "3"
				End If
				CurrCode = .GetString("CurCode")
				ExportedType = .GetString("ExportedType")
				InvoiceNumber = .GetString("InvNum")
				InvoiceDate = .GetDate("InvDate")
				PartnerCode = .GetString("Partner")
				' GettingIdentifiersFromCodes is called here with ConvertMode on, so it sets
				' PartnerID and SpecField but not Summ or PartnerName.
				GettingIdentifiersFromCodes()
				ReceivedServiceList = .GetList(Of ReceivedServiceSpecificationRow)("SERVICELIST", Function() New ReceivedServiceSpecificationRow(Me))
			ElseIf BOS.UpgradeMode Then
				' During an upgrade, only databases at version 603 hold the currency code in the
				' body, so it is read just for them.
				If CShort(BOS.CoreParams().DBVersion) = 603 Then
					CurrCode = .GetString("CurCode")
				End If
			End If
		End With
	End Sub

	''' <summary>
	''' Replace document identifiers with appropriate codes, creasting opportunity to specify them on the offline copy of the database and to load it into the main database.
	''' </summary>
	Protected Overrides Sub GettingCodesFromIdentifiers()
		Dim partner As Partner = Nothing
		' The partner found is not used further; only its code is kept.
		PartnerCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, partner)
		' SpecField holds the invoice number in characters 1 to 13 and the invoice ID in
		' characters 14 to 23, matching the packing in GettingIdentifiersFromCodes.
		InvoiceN = Left(SpecField, 13).TrimEnd()
		InvoiceID = Mid(SpecField, 14, 10).TrimEnd()
	End Sub

	''' <summary>
	''' Replace codes with appropriate identifiers
	''' </summary>		
	Protected Overrides Sub GettingIdentifiersFromCodes()
		Dim partner As Partner = Nothing
		PartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, partner)
		' In conversion mode the rows are not final yet, so the total and partner name are left as
		' they are.
		If Not BOS.ConvertMode Then
			' The document total is the plain sum of row Summa values, e.g. rows of 1000 and 250
			' give 1250, with no VAT adjustment.
			Summ = CalcReceivedServiceListSumm()
			PartnerName = ""
			If partner IsNot Nothing Then
				PartnerName = partner.Caption
			End If
		End If

		' Reverse of GettingCodesFromIdentifiers; the unpacking assumes LeftAlign yields exactly
		' 13 characters so that position 14 starts the invoice ID.
		SpecField = InvoiceN.LeftAlign(13) & InvoiceID.LeftAlign(10)
	End Sub


	''' <summary>
	''' Adds up Summa over all rows; an empty list gives 0.
	''' </summary>
	Private Function CalcReceivedServiceListSumm() As Decimal
		Dim m As Decimal = 0
		For Each mRow In ReceivedServiceList
			m += mRow.Summa
		Next
		Return m
	End Function

	''' <summary>
	''' Loads received service list from DB.
	''' </summary>
	''' <param name="isn">Document id.</param>
	Public Overrides Sub Load(isn As Guid)
		' The base load parses the body, which in conversion mode may already fill the row list;
		' the SQL below runs only when it did not.
		MyBase.Load(isn)
		If ReceivedServiceList.Count = 0 Then
			Dim mRow As ReceivedServiceSpecificationRow
			Dim serv_id, serv_name, quantity, price, price_vat, vat, summa, sylnt_acc, row_num, serv_code, Unit_brief, Unit_fraction As Integer
			Using cmd As New SqlCommand
				cmd.Connection = BOS.Connection()
				' Inner joins with services and quantity units mean a row whose service or unit
				' record is missing is not loaded; rows come back in stored row-number order.
				cmd.CommandText = " SELECT   LIST.fSERVID, LIST.fSERVNAME , LIST.fQUANTITY, LIST.fPRICE, LIST.fPRICEVAT, LIST.fVAT , LIST.fSUMMA, LIST.fACC, LIST.fROWNUM , SERV.fSERVCODE , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " & _
				" FROM RECEIVEDSERVICELIST AS LIST " & _
				"         INNER JOIN SERVICES AS SERV " & _
				"                 ON (LIST.fSERVID = SERV.fSERVID) " & _
				"         INNER JOIN QNTUNIT " & _
				"                 ON (QNTUNIT.fCODE = SERV.fUNIT) " & _
				" WHERE fISN = @ISN " & _
				" ORDER BY fROWNUM "
				cmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
				Using rdr = cmd.ExecuteReader
					With rdr
						' Ordinals are looked up once by column name so the loop reads by index;
						' the variables are declared Integer because they hold ordinals, not
						' values.
						serv_id = .GetOrdinal("fSERVID")
						quantity = .GetOrdinal("fQUANTITY")
						price = .GetOrdinal("fPRICE")
						price_vat = .GetOrdinal("fPRICEVAT")
						vat = .GetOrdinal("fVAT")
						summa = .GetOrdinal("fSUMMA")
						sylnt_acc = .GetOrdinal("fACC")
						row_num = .GetOrdinal("fROWNUM")
						serv_code = .GetOrdinal("fSERVCODE")
						serv_name = .GetOrdinal("fSERVNAME")
						Unit_brief = .GetOrdinal("fUNITBRIEF")
						Unit_fraction = .GetOrdinal("fUNITFRACTION")
						While rdr.Read()
							mRow = New ReceivedServiceSpecificationRow(Me)
							mRow.ServID = rdr.GetInt32(serv_id)
							mRow.Quantity = rdr.GetDecimal(quantity)
							mRow.Price = rdr.GetDecimal(price)
							mRow.PriceVAT = rdr.GetDecimal(price_vat)
							mRow.VAT = rdr.GetBoolean(vat)
							mRow.Summa = rdr.GetDecimal(summa)
							mRow.SyntAcc = rdr.GetString(sylnt_acc)
							' fROWNUM is a SmallInt, matching the Short RowNum and the SmallInt
							' parameter used when rows are saved.
							mRow.RowNum = rdr.GetInt16(row_num)
							mRow.ServCode = rdr.GetString(serv_code)
							mRow.ServName = rdr.GetString(serv_name)
							mRow.UnitBrief = rdr.GetString(Unit_brief)
							' Load takes the unit's fraction flag from the join, and Store
							' refreshes it from the unit cache, so the quantity validator always
							' knows whether fractions are allowed.
							mRow.UnitFraction = rdr.GetBoolean(Unit_fraction)
							ReceivedServiceList.Add(mRow)
						End While
					End With
				End Using
			End Using
		End If
	End Sub

	''' <summary>
	''' Store document.
	''' </summary>
	''' <param name="sr">Store options request.</param>
	''' <remarks></remarks>
	Public Overrides Sub Store(sr As StoreRequest)
		' The checks below are skipped in conversion mode, so converted data is saved without
		' period, account or row checks.
		RemoveIllegalChars()
		If Not BOS.ConvertMode Then
			BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")

			' An empty partner account is allowed, but a filled one must exist and be a leaf,
			' since entries cannot post to a summary account.
			If Not String.IsNullOrWhiteSpace(PartnerSyntAcc) Then
				Dim partnerAccount As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(PartnerSyntAcc, True)
				If partnerAccount Is Nothing Then
					Throw New ASException(String.Format(Resources.Resources.AccNotExist, PartnerSyntAcc.Trim()), "PartnerSyntAcc")
				End If
				If Not partnerAccount.Leaf Then
					Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, PartnerSyntAcc.Trim()), "PartnerSyntAcc")
				End If
			End If

			' Drafts skip the VAT and row checks, so incomplete rows can be saved as drafts.
			If Not sr.MakeDraft Then
				' For VAT types "1" and "2", a missing document VAT amount is rejected only if at
				' least one row is flagged as carrying VAT.
				If VATType.Inlist({"1", "2"}) Then
					If SummVAT <= 0 Then
						For Each row In ReceivedServiceList
							If row.VAT Then
								Throw New ASException(Resources.Resources.ValidSummaVAT, "SummVAT")
							End If
						Next
					End If
				End If
				' Every row needs a service code and a non-zero amount; the first failing row
				' stops the store.
				For Each mRow As ReceivedServiceSpecificationRow In ReceivedServiceList
					If String.IsNullOrWhiteSpace(mRow.ServCode) Then
						Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Code), "ReceivedServiceList")
					End If
					If mRow.Summa = 0 Then
						Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Summa), "ReceivedServiceList")
					End If
				Next
			End If
		End If

		' Receives the service created in conversion mode so the row can take its caption.
		Dim s As Service = Nothing

		' Cache directories for optimizing work with servant tables 
		BOS.Cache.Services.ReloadIfNecessary()
		' Reloaded once before the loop so the per-row code lookups run against current caches.
		BOS.Cache.QntUnits.ReloadIfNecessary()
		BOS.Cache.Accounts.ReloadIfNecessary()

		For Each Row As ReceivedServiceSpecificationRow In ReceivedServiceList
			' Converted rows carry only an amount, so they become one unit at that price, always
			' flagged as carrying VAT.
			If BOS.ConvertMode Then
				Row.Quantity = 1
				Row.Price = Row.Summa
				Row.ServID = GetServiceIDFromServiceCodeOnlyForConvert(BOS, Row.ServCode, Row.ServName)
				' A ServID of -1 means no service exists for the code, so a new service record is
				' created and the service cache reloaded, letting later rows with the same code
				' find it.
				If Row.ServID = -1 Then
					Row.ServID = GetNewServiceDocument(BOS, Row.ServCode, Row.ServName, "", s)
					If s IsNot Nothing Then
						Row.ServName = s.Caption
					End If
					BOS.Cache.Services().ReloadIfNecessary()
				End If
				Row.PriceVAT = Row.Price
				Row.VAT = True

			Else
				Dim serviceRow As ServicesCacheRow = Nothing
				' Normal rows are identified by code alone, so ServID is always rebuilt from
				' ServCode; this also serves imported rows, which carry no ID.
				Row.ServID = GetServiceIdFromCode(BOS, Row.ServCode, serviceRow, False)
				If serviceRow IsNot Nothing Then
					Dim unit As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(serviceRow.Unit, False)
					If unit IsNot Nothing Then Row.UnitFraction = unit.Fraction
					' Only imported rows with an empty name take the service caption; names typed
					' by users are kept.
					If sr.IsImported AndAlso String.IsNullOrWhiteSpace(Row.ServName) Then
						Row.ServName = serviceRow.Caption
					End If
				End If
				' PriceVAT starts equal to Price; for VAT type "2" with VAT on the row, the VAT
				' part worked out to 4 decimals is subtracted.
				Row.PriceVAT = Row.Price
				If VATType = "2" Then
					If Row.VAT Then
						Row.PriceVAT -= BOS.CS.CalcVATAmountByType(Row.PriceVAT, VATType, 4)
					End If
				End If
			End If
		Next
		If Not BOS.ConvertMode Then
			' The grid validators registered in the row class run here over the whole list, after
			' ServID and UnitFraction have been filled.
			DocumentGridRow.ValidateList(ReceivedServiceList, "ReceivedServiceList", False)
		End If
		' Entries are rebuilt only on request and when the base validation allows it; the
		' generated list replaces the current entries.
		If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
			Dim el = GenerateSystemEntries()
			SetNewEntryList()
			For Each row In el
				AddNewEntry(row)
			Next
		End If
		If Not ProcessStoreMode(sr) Then
			' A filled invoice ID links the document to that invoice; if it was cleared on a
			' stored document, the old link is removed.
			If Not String.IsNullOrWhiteSpace(InvoiceID) Then
				BOS.CS.StoreWayBillInvoiceIds("", InvoiceID, Me)
			ElseIf StoredInDb Then
				BOS.CS.DeleteFromWayBillInvoiceIds(ISN)
			End If
			If StoredInDb Then
				' Stored rows are deleted and all current rows inserted again, which is how
				' removed or reordered rows reach the table.
				DeleteReceivedServiceList()
			End If
			If ReceivedServiceList.Count <> 0 Then
				' Rows are renumbered 0, 1, 2 in list order whatever RowNum they had, so the next
				' Load returns them in the same order.
				Dim i As Short = 0
				For Each mRow As ReceivedServiceSpecificationRow In ReceivedServiceList
					Using cmd As New SqlCommand
						cmd.Connection = BOS.Connection()
						cmd.CommandType = Data.CommandType.StoredProcedure
						cmd.CommandText = "asp_addReceivedServiceList"
						With cmd
							With .Parameters
								.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
								.Add("@ServID", SqlDbType.Int).Value = mRow.ServID
								.Add("@ServName", SqlDbType.NVarChar, 200).Value = mRow.ServName
								.Add("@Quantity", SqlDbType.Money).Value = mRow.Quantity
								.Add("@Price", SqlDbType.Money).Value = mRow.Price
								.Add("@PriceVAT", SqlDbType.Money).Value = mRow.PriceVAT
								.Add("@VAT", SqlDbType.Bit).Value = mRow.VAT
								.Add("@Summa", SqlDbType.Money).Value = mRow.Summa
								.Add("@Acc", SqlDbType.NVarChar, 12).Value = mRow.SyntAcc
								mRow.RowNum = i
								.Add("@RowNum", SqlDbType.SmallInt).Value = mRow.RowNum
							End With
							.ExecuteNonQuery()
						End With
					End Using
					i += 1S
				Next
			End If
			' The base store runs after the rows have been written.
			MyBase.Store(sr)
		End If
	End Sub

	Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
		' The invoice link is removed on every delete when an invoice ID is set, while the rows go
		' only on a full delete.
		If Not String.IsNullOrWhiteSpace(InvoiceID) Then
			BOS.CS.DeleteFromWayBillInvoiceIds(ISN)
		End If
		If IsFullDelete Then
			DeleteReceivedServiceList()
		End If
		MyBase.Delete(IsFullDelete)
	End Sub

	''' <summary>
	''' Clone the object.
	''' </summary>
	''' <returns>The cloned object.</returns>
	''' <remarks>
	''' Use for copying document.
	''' </remarks>
	Friend Overrides Function Clone() As Document
		' Uses the one-argument constructor, so the copy is new and unsaved, with default VAT type
		' and an empty row list before the fields below are set.
		Dim et As New ReceivedService(BOS)
		With et
			.DocDate = DocDate
			.CurrCode = CurrCode
			.CurrExChngRate = CurrExChngRate
			.CurrExChngBase = CurrExChngBase
			.PartnerCode = PartnerCode
			.PartnerSyntAcc = PartnerSyntAcc
			.PrePaymentSyntAcc = PrePaymentSyntAcc
			.AnalyticGroup1 = AnalyticGroup1
			.AnalyticGroup2 = AnalyticGroup2
			.InvoiceNumber = InvoiceNumber
			.InvoiceDate = InvoiceDate
			.ReceivedType = ReceivedType
			.VATType = VATType
			.IncludeVATInExpense = IncludeVATInExpense
			.VATInclusionMethod = VATInclusionMethod
			.SummVAT = SummVAT
			.Comment = Comment
			Dim mNewRow As ReceivedServiceSpecificationRow
			For Each mRow As ReceivedServiceSpecificationRow In ReceivedServiceList
				' Each copied row is built with the new document as its owner, then filled from
				' the source row.
				mNewRow = New ReceivedServiceSpecificationRow(et)
				mRow.Clone(mNewRow)
				.ReceivedServiceList.Add(mNewRow)
			Next
			' Entries are copied only when the parameter allows it and the source entries were
			' edited by hand; otherwise the copy gets fresh entries when it is stored.
			If BOS.Params.CopyDocumentEntries Then
				If EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
					For Each row In GetStoredEntriesList
						.AddNewEntry(row.Clone(et))
					Next
				End If
			End If
		End With
		Return et
	End Function

	Private Sub DeleteReceivedServiceList()
		Using cmd As New SqlCommand
			cmd.Connection = BOS.Connection
			cmd.CommandType = Data.CommandType.StoredProcedure
			cmd.CommandText = "asp_deleteReceivedServiceList"
			cmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
			cmd.ExecuteNonQuery()
		End Using
	End Sub

#End Region


	'' ' ЭКСПОРТ
	'' b2bClient
	Public Overrides Function PrepareToExport() As ExchangeBase()
		' Builds the exchange-format twin of this document; rows are exported by service code and
		' name, without ServID, PriceVAT or row number.
		Dim d As New QuataVik.Accountant.BusinessObjects.Exchange.ReceivedService()
		With d
			.DocumentNumber = DocNum
			.DocumentDate = DocDate
			.CurrencyCode = CurrCode
			.CurrencyExchangeRate = CurrExChngRate
			.CurrencyExchangeBase = CurrExChngBase
			.PartnerCode = PartnerCode
			.PartnerAccount = PartnerSyntAcc
			.PrePaymentAccount = PrePaymentSyntAcc
			.AnalyticGroup1 = AnalyticGroup1
			.AnalyticGroup2 = AnalyticGroup2
			.InvoiceNumber = InvoiceNumber
			.InvoiceDate = InvoiceDate
			.Comment = Comment
			.ReceivedType = ReceivedType
			.VATType = VATType
			.IncludeVATInExpense = IncludeVATInExpense
			.VATInclusionMethod = VATInclusionMethod
			.AmountVAT = SummVAT
			.Specification = New List(Of Exchange.ReceivedServiceSpecificationRow)()
			For Each mRow As ReceivedService.ReceivedServiceSpecificationRow In ReceivedServiceList
				.Specification.Add(New Exchange.ReceivedServiceSpecificationRow() With {
				  .Code = mRow.ServCode,
				  .Name = mRow.ServName,
				  .Quantity = mRow.Quantity,
				  .Price = mRow.Price,
				  .VAT = mRow.VAT,
				  .Amount = mRow.Summa,
				  .Account = mRow.SyntAcc
				})
			Next
			.IsDraft = IsDraftOrDeleted
			.IsDeleted = IsDeleted
			' System entries count as present when entries were edited by hand or generated and
			' processed.
			.DocHasSystemEntries = Me.EntryState.Inlist(EntryStates.ManualEdited, EntryStates.SystemGenerated_Processed)
			.ManualEntriesList = Me.GetManualEntriesList()
		End With

		Return {d}
	End Function


	''' <summary>
	''' Builds the entries: one per row crediting the partner account, optional per-row entries
	''' moving VAT into expense, one document VAT entry, and a prepayment netting entry. Running
	''' totals in document and national currency cap the netting amount.
	''' </summary>
	Public Overrides Function GenerateSystemEntries() As List(Of EntriesRow)
		Dim mSummNCC As Decimal = 0
		Dim mSummCurr As Decimal = 0
		Dim totalSumNcc As Decimal = 0
		Dim totalSumCur As Decimal = 0
		Dim mDbSyntAcc, mCrSyntAcc As String
		mDbSyntAcc = ""
		mCrSyntAcc = ""
		Dim mDbAnalytic1, mDbAnalytic2 As String
		Dim mCrAnalytic1, mCrAnalytic2 As String
		mCrAnalytic1 = ""
		mCrAnalytic2 = ""
		Dim mVatAnalytic1, mVatAnalytic2 As String
		mVatAnalytic1 = ""
		mVatAnalytic2 = ""

		Dim mPartAdvanceAcc As String
		mPartAdvanceAcc = ""

		Dim vatAmount As Decimal = 0

		' The VAT account comes from parameters; its partner code and analytics apply only where
		' the cached account tracks them.
		Dim mVatAcc = BOS.Params.DbVATAccount

		Dim mIncludeVatInExpense As List(Of EntriesRow) = New List(Of EntriesRow)
		BOS.Cache.Accounts().ReloadIfNecessary()

		Dim mVatAccData As AccountsCacheRow
		mPartAdvanceAcc = ""
		mVatAccData = BOS.Cache.Accounts().GetAccountByCode(mVatAcc, False)
		If mVatAccData IsNot Nothing Then
			' Each If(flag, value, "") fills the partner code or analytic only when the account is
			' set up to track it.
			mPartAdvanceAcc = If(mVatAccData.Ident, PartnerCode.Trim(), "")
			mVatAnalytic1 = If(mVatAccData.Analytic1, AnalyticGroup1.Trim(), "")
			mVatAnalytic2 = If(mVatAccData.Analytic2, AnalyticGroup2.Trim(), "")
		End If
		Dim mListAccoutnFromVATNotIncludedInExpense As List(Of EntriesRow) = New List(Of EntriesRow)
		Dim mEntryList As New List(Of EntriesRow)
		For Each Row As ReceivedServiceSpecificationRow In ReceivedServiceList

			' The row VAT is worked out to 2 decimals from the row amount and document VAT type.
			vatAmount = BOS.CS.CalcVATAmountByType(Row.Summa, VATType, 2)
			' The expense amount depends on the VAT setup: type "1" with VAT kept outside the VAT
			' turnover adds VAT, type "2" with VAT not in expense or in turnover subtracts it, and
			' every other case uses the row amount.
			If IncludeVATInExpense AndAlso VATInclusionMethod = CStr(VATInclusionMethods.NotInVATTurn) AndAlso VATType = "1" AndAlso Row.VAT Then
				mSummCurr = Row.Summa + vatAmount
			ElseIf VATType = "2" AndAlso Row.VAT AndAlso
			   (Not IncludeVATInExpense OrElse VATInclusionMethod = CStr(VATInclusionMethods.InVATTurn)) Then
				mSummCurr = Row.Summa - vatAmount
			Else
				mSummCurr = Row.Summa
			End If
			' National amount rounded to 2 places, e.g. 1000 at rate 12.34 and base 100 gives
			' 123.40.
			mSummNCC = ((mSummCurr * CurrExChngRate) / CurrExChngBase).RoundAs(2)
			totalSumCur += mSummCurr
			totalSumNcc += mSummNCC
			mDbAnalytic1 = ""
			mDbAnalytic2 = ""
			' Analytics are looked up only when analytics are enabled and the row has an account;
			' otherwise the debit side gets none.
			If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(Row.SyntAcc) Then
				Dim mAccount As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(Row.SyntAcc, False)
				If mAccount IsNot Nothing Then
					mDbAnalytic1 = If(mAccount.Analytic1, AnalyticGroup1.Trim(), "")
					mDbAnalytic2 = If(mAccount.Analytic2, AnalyticGroup2.Trim(), "")
				End If
			End If

			mCrAnalytic1 = ""
			mCrAnalytic2 = ""
			If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerSyntAcc) Then
				Dim mAccount As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(PartnerSyntAcc, False)
				If mAccount IsNot Nothing Then
					mCrAnalytic1 = If(mAccount.Analytic1, AnalyticGroup1.Trim(), "")
					mCrAnalytic2 = If(mAccount.Analytic2, AnalyticGroup2.Trim(), "")
				End If
			End If

			' Debit side is the row account in national currency; credit side is the partner
			' account in document currency with the partner code.
			mEntryList.Add(New EntriesRow(Me) With {
				.SyntAccountCodeDb = Row.SyntAcc,
				.PartCodeDb = "",
				.Analytic1CodeDb = mDbAnalytic1,
				.Analytic2CodeDb = mDbAnalytic2,
				.CurrCodeDb = BOS.NCC(),
				.SyntAccountCodeCr = PartnerSyntAcc,
				.PartCodeCr = PartnerCode.Trim(),
				.Analytic1CodeCr = mCrAnalytic1,
				.Analytic2CodeCr = mCrAnalytic2,
				.CurrCodeCr = CurrCode,
				.SummNCC = mSummNCC,
				.SummCurr = mSummCurr,
				.Comment = Comment,
				.Op = "M",
				.IsSystemGenerated = True
			})
			' When VAT is moved into expense within the VAT turnover, each VAT row also debits its
			' account and credits the VAT account with the row VAT; these are collected apart and
			' appended after the document VAT entry.
			If VATType.Inlist({"1", "2"}) AndAlso Row.VAT AndAlso vatAmount > 0 AndAlso
			   ReceivedType = "1" AndAlso IncludeVATInExpense AndAlso VATInclusionMethod = CStr(VATInclusionMethods.InVATTurn) Then
				mDbAnalytic1 = ""
				mDbAnalytic2 = ""
				If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(Row.SyntAcc) Then
					Dim mAccount As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(Row.SyntAcc, False)
					If mAccount IsNot Nothing Then
						mDbAnalytic1 = If(mAccount.Analytic1, AnalyticGroup1.Trim(), "")
						mDbAnalytic2 = If(mAccount.Analytic2, AnalyticGroup2.Trim(), "")
					End If
				End If

				mIncludeVatInExpense.Add(New EntriesRow(Me) With {
				   .SyntAccountCodeDb = Row.SyntAcc,
				   .PartCodeDb = "",
				   .Analytic1CodeDb = mDbAnalytic1,
				   .Analytic2CodeDb = mDbAnalytic2,
				   .CurrCodeDb = BOS.NCC(),
				   .SyntAccountCodeCr = mVatAcc,
				   .PartCodeCr = mPartAdvanceAcc,
				   .Analytic1CodeCr = mVatAnalytic1,
				   .Analytic2CodeCr = mVatAnalytic2,
				   .CurrCodeCr = CurrCode,
				   .SummCurr = BOS.CS.CalcVATAmountByType(Row.Summa, VATType, 2),
				   .SummNCC = ((.SummCurr * CurrExChngRate) / CurrExChngBase).RoundAs(2),
				   .Comment = Comment,
				   .Op = "M",
				   .IsSystemGenerated = True
				})
			End If
		Next
		' The document VAT entry uses the header SummVAT and is posted only when VAT is not moved
		' into expense, or is moved within the VAT turnover.
		If VATType.Inlist({"1", "2"}) AndAlso SummVAT > 0 AndAlso ReceivedType = "1" Then
			If Not IncludeVATInExpense OrElse IncludeVATInExpense AndAlso VATInclusionMethod = CStr(VATInclusionMethods.InVATTurn) Then
				mDbSyntAcc = mVatAcc
				mCrAnalytic1 = ""
				mCrAnalytic2 = ""
				If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerSyntAcc.Trim()) Then
					Dim mCrAccount = BOS.Cache.Accounts().GetAccountByCode(PartnerSyntAcc.Trim(), False)
					If mCrAccount IsNot Nothing Then
						mCrAnalytic1 = If(mCrAccount.Analytic1, AnalyticGroup1.Trim(), "")
						mCrAnalytic2 = If(mCrAccount.Analytic2, AnalyticGroup2.Trim(), "")
					End If
				End If
				' SummVAT is added to the running totals, so the netting cap below covers row
				' amounts plus VAT.
				mSummCurr = SummVAT
				mSummNCC = ((mSummCurr * CurrExChngRate) / CurrExChngBase).RoundAs(2)
				totalSumCur += mSummCurr
				totalSumNcc += mSummNCC
				mEntryList.Add(New EntriesRow(Me) With {
						.SyntAccountCodeDb = mDbSyntAcc,
						.PartCodeDb = mPartAdvanceAcc,
						.Analytic1CodeDb = mVatAnalytic1,
						.Analytic2CodeDb = mVatAnalytic2,
						.CurrCodeDb = BOS.NCC(),
						.SyntAccountCodeCr = PartnerSyntAcc.Trim(),
						.PartCodeCr = PartnerCode.Trim(),
						.Analytic1CodeCr = mCrAnalytic1,
						.Analytic2CodeCr = mCrAnalytic2,
						.CurrCodeCr = CurrCode,
						.SummNCC = mSummNCC,
						.SummCurr = mSummCurr,
						.Comment = Comment,
						.Op = "M",
						.IsSystemGenerated = True
					})
			End If
		End If
		For Each item As EntriesRow In mIncludeVatInExpense
			mEntryList.Add(item)
		Next
		For Each item As EntriesRow In mListAccoutnFromVATNotIncludedInExpense
			mEntryList.Add(item)
		Next
		' Netting needs both accounts set and different; with equal accounts there is nothing to
		' move.
		If Not String.IsNullOrWhiteSpace(PartnerSyntAcc) AndAlso Not String.IsNullOrWhiteSpace(PrePaymentSyntAcc) Then
			If PartnerSyntAcc <> PrePaymentSyntAcc Then
				BOS.Cache.Partners().ReloadIfNecessary()

				Dim prePayAccount As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(PrePaymentSyntAcc, False)
				Dim partAccount As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(PartnerSyntAcc, False)

				'получение остатка для авансового счета
				If StoredInDb AndAlso Not IsDraftOrDeleted Then
					' The partner is passed only when the prepayment account tracks partners and a
					' partner code is set; -1 is passed otherwise or when the partner is not in
					' the cache.
					If prePayAccount IsNot Nothing AndAlso prePayAccount.Ident AndAlso
					   Not String.IsNullOrWhiteSpace(PartnerCode) Then
						Dim part As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, False)
						If part IsNot Nothing Then
							BOS.CS().GetRemByPartAndAnalyticsForAccNetting(PrePaymentSyntAcc, part.PartID, mCrAnalytic1, mCrAnalytic2, CurrCode, DocDate, ISN, mSummCurr, mSummNCC)
						Else
							BOS.CS().GetRemByPartAndAnalyticsForAccNetting(PrePaymentSyntAcc, -1, mCrAnalytic1, mCrAnalytic2, CurrCode, DocDate, ISN, mSummCurr, mSummNCC)
						End If
					Else
						BOS.CS().GetRemByPartAndAnalyticsForAccNetting(PrePaymentSyntAcc, -1, mCrAnalytic1, mCrAnalytic2, CurrCode, DocDate, ISN, mSummCurr, mSummNCC)
					End If
				Else
					If prePayAccount IsNot Nothing AndAlso prePayAccount.Ident AndAlso
					   Not String.IsNullOrWhiteSpace(PartnerCode) Then
						Dim part As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, False)
						If part IsNot Nothing Then
							BOS.CS().GetRemByPartAndAnalytics(PrePaymentSyntAcc, part.PartID, mCrAnalytic1, mCrAnalytic2, CurrCode, DocDate, mSummCurr, mSummNCC)
						Else
							BOS.CS().GetRemByPartAndAnalytics(PrePaymentSyntAcc, -1, mCrAnalytic1, mCrAnalytic2, CurrCode, DocDate, mSummCurr, mSummNCC)
						End If
					Else
						BOS.CS().GetRemByPartAndAnalytics(PrePaymentSyntAcc, -1, mCrAnalytic1, mCrAnalytic2, CurrCode, DocDate, mSummCurr, mSummNCC)
					End If
				End If
				' Only a positive remainder is netted; zero or negative leaves the entry list
				' unchanged.
				If mSummCurr > 0 Then
					'проводки
					mCrSyntAcc = ""
					Dim mPrePayPartCode As String = ""
					mDbAnalytic1 = ""
					mDbAnalytic2 = ""
					mCrAnalytic1 = ""
					mCrAnalytic2 = ""

					If partAccount IsNot Nothing Then
						' Despite its name, mCrSyntAcc holds the partner code for the debit side
						' and stays empty when the partner account does not track partners.
						mCrSyntAcc = If(partAccount.Ident, PartnerCode.Trim(), "")
						mDbAnalytic1 = If(partAccount.Analytic1, AnalyticGroup1.Trim(), "")
						mDbAnalytic2 = If(partAccount.Analytic2, AnalyticGroup2.Trim(), "")
					End If

					If prePayAccount IsNot Nothing Then
						mPrePayPartCode = If(prePayAccount.Ident, PartnerCode.Trim(), "")
						mCrAnalytic1 = If(prePayAccount.Analytic1, AnalyticGroup1.Trim(), "")
						mCrAnalytic2 = If(prePayAccount.Analytic2, AnalyticGroup2.Trim(), "")
					End If


					' The netting amount is the smaller of the remainder and the document total,
					' e.g. remainder 300 with total 1000 nets 300, and remainder 1500 nets 1000
					' using the stored national total.
					mEntryList.Add(New EntriesRow(Me) With {
					 .SyntAccountCodeDb = PartnerSyntAcc,
					 .PartCodeDb = mCrSyntAcc,
					 .Analytic1CodeDb = mDbAnalytic1,
					 .Analytic2CodeDb = mDbAnalytic2,
					 .CurrCodeDb = CurrCode,
					 .SyntAccountCodeCr = PrePaymentSyntAcc,
					 .PartCodeCr = mPrePayPartCode,
					 .Analytic1CodeCr = mCrAnalytic1,
					 .Analytic2CodeCr = mCrAnalytic2,
					 .CurrCodeCr = CurrCode,
					 .SummNCC = If(Math.Abs(mSummCurr) < totalSumCur, Math.Abs(((mSummCurr * CurrExChngRate) / CurrExChngBase).RoundAs(2)), totalSumNcc),
					 .SummCurr = If(Math.Abs(mSummCurr) < totalSumCur, Math.Abs(mSummCurr), totalSumCur),
					 .Comment = Comment,
					 .Op = "M",
					 .IsSystemGenerated = True
				 })
				End If
			End If
		End If

		' The list goes through CompactEntries before it is returned.
		CompactEntries(mEntryList)

		Return mEntryList
	End Function


#Region " Document Grid Rows "
	' GRID ROWS 
	''' <summary>
	''' Services Specification Grid Row
	''' </summary>
	Public Class ReceivedServiceSpecificationRow
		Inherits DocumentGridRow

		''' <summary>
		''' The backing fields let each setter reset the row's forced-validation flag only when the
		''' value really changes.
		''' </summary>
		Private _servCode As String = String.Empty
		Private _servName As String = String.Empty

		<DocumentGridColumnAttribute("Code")>
		Public Property ServCode As String
			Get
				Return _servCode
			End Get
			Set(value As String)
				' Assigning the same value again leaves the validation state as it is.
				If _servCode <> value Then
					ResetForceValidationBit("ServCode")
					_servCode = value
				End If
			End Set
		End Property

		Public Property ServName As String
			Get
				Return _servName
			End Get
			Set(value As String)
				If value <> _servName Then
					ResetForceValidationBit("ServName")
					_servName = value
				End If
			End Set
		End Property

		''' <summary>
		''' -1 means the row has no resolved service; Store sets it from the code on every save.
		''' </summary>
		<DocumentGridColumnAttribute("ServID")>
		Public Property ServID As Integer = -1

		Private _quantity As Decimal = 0
		Private _price As Decimal = 0

		<DocumentGridColumnAttribute("QTY")>
		Public Property Quantity As Decimal
			Get
				Return _quantity
			End Get
			Set(value As Decimal)
				If _quantity <> value Then
					ResetForceValidationBit("Quantity")
					_quantity = value
				End If
			End Set
		End Property

		<DocumentGridColumnAttribute("Price")>
		Public Property Price As Decimal
			Get
				Return _price
			End Get
			Set(value As Decimal)
				If _price <> value Then
					ResetForceValidationBit("Price")
					_price = value
				End If
			End Set
		End Property

		''' <summary>
		''' Derived in Store from Price and the row VAT flag, so any value set beforehand is
		''' overwritten.
		''' </summary>
		<DocumentGridColumnAttribute("PriceVAT")>
		Public Property PriceVAT As Decimal

		<DocumentGridColumnAttribute("VAT")>
		Public Property VAT As Boolean

		Private _summa As Decimal = 0
		Private _syntAcc As String = String.Empty

		<DocumentGridColumnAttribute("Summa")>
		Public Property Summa As Decimal
			Get
				Return _summa
			End Get
			Set(value As Decimal)
				If _summa <> value Then
					ResetForceValidationBit("Summa")
					_summa = value
				End If
			End Set
		End Property

		<DocumentGridColumnAttribute("Acc")>
		Public Property SyntAcc As String
			Get
				Return _syntAcc
			End Get
			Set(value As String)
				If _syntAcc <> value Then
					ResetForceValidationBit("SyntAcc")
					_syntAcc = value
				End If
			End Set
		End Property

		<DocumentGridColumnAttribute("RowNum")>
		Public Property RowNum As Short
		''' <summary>
		''' UnitBrief and UnitFraction are not saved with the row; they come from the unit join in
		''' Load and the unit cache in Store.
		''' </summary>
		Public Property UnitBrief As String = ""
		Public Property UnitFraction As Boolean = False

		' Register Validation

		Shared Sub New()
			' The shared constructor registers the validators once for the type; the keys are
			' property names and must match the names passed to ResetForceValidationBit.
			RegisterPropertyValidators(GetType(ReceivedServiceSpecificationRow),
			   True,
			   New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
				 {"ServCode", Sub(row, info) ValidateServCode(row, info)},
				 {"ServName", Sub(row, info) ValidateServName(row, info)},
				 {"Quantity", AddressOf ValidateQuantity},
				 {"Price", AddressOf ValidatePrice},
				 {"Summa", AddressOf ValidateSumma},
				 {"SyntAcc", AddressOf ValidateSyntAcc}
				}
			)
		End Sub

		Public Sub New(po As QuataVik.Core.PersistableObject)
			MyBase.New(po)
		End Sub

		Private Shared Sub ValidateServCode(row As ReceivedServiceSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.EmptyStringValidate(row.ServCode, info, QuataVik.Core.Resources.Code)

			' A critical error from the empty check stops the service lookup, so an empty code
			' gives one error, not two.
			If info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then Exit Sub

			PropertyValidator.ValidateService(CType(row.PO.BOSBase, BusinessObjectsServer), row.ServCode, info, row.PO.CheckDBCacheRelevance)
		End Sub

		Private Shared Sub ValidateServName(row As ReceivedServiceSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.EmptyStringValidate(row.ServName, info, QuataVik.Core.Resources.Name)
		End Sub

		Private Shared Sub ValidatePrice(row As ReceivedServiceSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.PositiveValidate(row.Price, info, QuataVik.Core.Resources.Price)
		End Sub

		Private Shared Sub ValidateQuantity(row As ReceivedServiceSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)

			' Units without fractions need whole quantities, e.g. 2.5 gives Fix 2, which differs
			' and so becomes a critical error; 3.0 passes.
			If row.UnitFraction = False AndAlso row.Quantity <> Fix(row.Quantity) Then
				info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
				info.ErrorText = String.Format(Resources.Resources.ServiceQntUnitHavntFractionalPart, row.ServCode)
			End If
		End Sub

		Private Shared Sub ValidateSumma(row As ReceivedServiceSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.PositiveValidate(row.Summa, info, QuataVik.Core.Resources.Summa)
		End Sub

		Private Shared Sub ValidateSyntAcc(row As ReceivedServiceSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			' An empty row account is allowed; a filled one must be a leaf account.
			If String.IsNullOrWhiteSpace(row.SyntAcc) Then Exit Sub

			PropertyValidator.ValidateLeafAccount(CType(row.PO.BOSBase, BusinessObjectsServer), row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
		End Sub
	End Class
#End Region

End Class
