' Models a currency exchange document with a debit side in one currency and a credit side in
' another, plus optional transit, income and expense accounts that take the difference. Both
' constructors default the two sides to the national currency at rate 1/1, and a stored document
' is then loaded through ParseBody, which FillBody mirrors key for key. Store checks the fields
' (except in ConvertMode), decides whether entries must be rebuilt, and takes them from
' GenerateSystemEntries before handing off to the base class. GenerateSystemEntries converts both
' amounts to the national currency and posts any gap to income or expense. Clone and
' PrepareToExport copy the same field set into a new document or an exchange object.
Option Strict On
Option Explicit On

Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories

Public Class CurrencyConversion
	Inherits Document

	''' <summary>
	''' Debit-side currency code. The constructor starts it at BOS.NCC(). When it differs from the
	''' national currency, its amount is converted as DbSumm * DbCurrRateValue / DbCurrRateCount,
	''' rounded to 2 places.
	''' </summary>
	Public Property DbCurrCode As String
	Public Property DbSyntAcc As String = ""
	Public Property DbPartnerCode As String = ""
	Public Property DbAnalytic1Code As String = ""
	Public Property DbAnalytic2Code As String = ""
	Public Property DbSumm As Decimal
	''' <summary>
	''' Rate quoted per DbCurrRateCount units. For example, DbSumm 250 at value 385.5 per count 10
	''' gives 250 * 385.5 / 10 = 9637.5 in national currency. A count of 0 skips the conversion and
	''' leaves the national amount at 0.
	''' </summary>
	Public Property DbCurrRateValue As Decimal
	Public Property DbCurrRateCount As Decimal

	''' <summary>
	''' The credit side mirrors the debit side. Its national-currency equivalent also drives the
	''' base Summ through CalcCrSumInNCC.
	''' </summary>
	Public Property CrCurrCode As String
	Public Property CrSyntAcc As String = ""
	Public Property CrPartnerCode As String = ""
	Public Property CrAnalytic1Code As String = ""
	Public Property CrAnalytic2Code As String = ""
	Public Property CrSumm As Decimal
	Public Property CrCurrRateValue As Decimal
	Public Property CrCurrRateCount As Decimal

	''' <summary>
	''' The transit account is used only when neither currency is national. If it is blank in that
	''' case, GenerateSystemEntries copies BOS.Params().TransitAccount into this property, so the
	''' default stays on the document.
	''' </summary>
	Public Property TransitSyntAcc As String = ""
	Public Property TransitPartnerCode As String = ""
	Public Property TransitAnalytic1Code As String = ""
	Public Property TransitAnalytic2Code As String = ""

	''' <summary>
	''' Receives a positive difference (debit worth more than credit in national currency). It is
	''' required only when that difference is above zero.
	''' </summary>
	Public Property IncSyntAcc As String = ""
	Public Property IncPartnerCode As String = ""
	Public Property IncAnalytic1Code As String = ""
	Public Property IncAnalytic2Code As String = ""

	''' <summary>
	''' Receives a negative difference. It is required only when the debit's national value is below
	''' the credit's.
	''' </summary>
	Public Property ExpSyntAcc As String = ""
	Public Property ExpPartnerCode As String = ""
	Public Property ExpAnalytic1Code As String = ""
	Public Property ExpAnalytic2Code As String = ""

	''' <summary>
	''' RoundDegree (default 2) and PrevDayRate travel with the document through FillBody,
	''' ParseBody, Clone and PrepareToExport.
	''' </summary>
	Public Property RoundDegree As Integer
	Public Property PrevDayRate As Boolean

	'Создание нового документа
	Public Sub New(ByVal BOS As BusinessObjectsServer)
		' Guid.Empty tells the second constructor not to call Load, so the result is a fresh,
		' unsaved document.
		Me.New(BOS, Guid.Empty)
	End Sub

	'Чтение документа из базы
	Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
		MyBase.New(BOS, True)
		' With these defaults both sides share one currency. GenerateSystemEntries refuses that
		' case, so a conversion needs at least one currency changed before entries can be built.
		DbCurrCode = BOS.NCC()
		DbCurrRateValue = 1
		DbCurrRateCount = 1
		DbSumm = 0
		CrCurrCode = BOS.NCC()
		CrCurrRateValue = 1
		CrCurrRateCount = 1
		CrSumm = 0
		RoundDegree = 2
		' Load runs after the defaults are set, so values read by ParseBody replace them.
		If Not mISN = Guid.Empty Then Load(mISN)
	End Sub

	''' <summary>
	''' Keys written here must match those read in ParseBody. Debit and credit partner codes are not
	''' written to the body; this class maps them to PartnerID and CrPartnerID through
	''' GettingIdentifiersFromCodes and GettingCodesFromIdentifiers.
	''' </summary>
	Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
		With bodyWriter
			.WriteString("DBCur", DbCurrCode)
			.WriteString("DBAcc", DbSyntAcc)
			.WriteDecimal("DBSumm", DbSumm)
			.WriteDecimal("DBCurRateValue", DbCurrRateValue)
			.WriteDecimal("DBCurRateCount", DbCurrRateCount)

			.WriteString("CRCur", CrCurrCode)
			.WriteString("CRAcc", CrSyntAcc)
			.WriteDecimal("CRSumm", CrSumm)
			.WriteDecimal("CRCurRateValue", CrCurrRateValue)
			.WriteDecimal("CRCurRateCount", CrCurrRateCount)

			.WriteString("TransitAcc", TransitSyntAcc)

			.WriteString("IncAcc", IncSyntAcc)
			.WriteString("ExpAcc", ExpSyntAcc)
			.WriteInteger("RoundDegree", RoundDegree)
			.WriteBoolean("PrevDayRate", PrevDayRate)

			' With 0 analytics nothing below is saved. With 1, the first-level codes and the
			' transit, income and expense partner codes are saved. With 2, the second-level codes
			' are saved as well.
			If ParamAnalyticsCount <> 0 Then
				.WriteString("DbAnalytic1Code", DbAnalytic1Code)
				.WriteString("CrAnalytic1Code", CrAnalytic1Code)
				.WriteString("TransitPartnerCode", TransitPartnerCode)
				.WriteString("TransitAnalytic1Code", TransitAnalytic1Code)
				.WriteString("IncPartnerCode", IncPartnerCode)
				.WriteString("IncAnalytic1Code", IncAnalytic1Code)
				.WriteString("ExpPartnerCode", ExpPartnerCode)
				.WriteString("ExpAnalytic1Code", ExpAnalytic1Code)
				If ParamAnalyticsCount = 2 Then
					.WriteString("DbAnalytic2Code", DbAnalytic2Code)
					.WriteString("CrAnalytic2Code", CrAnalytic2Code)
					.WriteString("TransitAnalytic2Code", TransitAnalytic2Code)
					.WriteString("IncAnalytic2Code", IncAnalytic2Code)
					.WriteString("ExpAnalytic2Code", ExpAnalytic2Code)
				End If
			End If
		End With
	End Sub

	Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
		With bodyReader
			DbCurrCode = .GetString("DBCur")
			DbSyntAcc = .GetString("DBAcc")
			DbSumm = .GetDecimal("DBSumm")
			DbCurrRateValue = .GetDecimal("DBCurRateValue")
			DbCurrRateCount = .GetDecimal("DBCurRateCount")

			CrCurrCode = .GetString("CRCur")
			CrSyntAcc = .GetString("CRAcc")
			CrSumm = .GetDecimal("CRSumm")
			CrCurrRateValue = .GetDecimal("CRCurRateValue")
			CrCurrRateCount = .GetDecimal("CRCurRateCount")

			TransitSyntAcc = .GetString("TransitAcc")

			RoundDegree = .GetInteger("RoundDegree")
			PrevDayRate = .GetBoolean("PrevDayRate")

			' In ConvertMode the body uses older keys: separate DBPart/CRPart partner keys and a
			' single IncExpAcc that fills both the income and the expense account. Partner IDs are
			' resolved at once. GettingIdentifiersFromCodes skips the Summ recalculation in this
			' mode.
			If BOS.ConvertMode Then
				DbPartnerCode = .GetString("DBPart")
				CrPartnerCode = .GetString("CRPart")
				GettingIdentifiersFromCodes()
				IncSyntAcc = .GetString("IncExpAcc")
				ExpSyntAcc = .GetString("IncExpAcc")
			Else
				IncSyntAcc = .GetString("IncAcc")
				ExpSyntAcc = .GetString("ExpAcc")
			End If

			' Reads the analytics under the same conditions FillBody writes them. A document saved
			' with a higher analytics count keeps its extra codes unread when the count is lower.
			If ParamAnalyticsCount <> 0 Then
				DbAnalytic1Code = .GetString("DbAnalytic1Code")
				CrAnalytic1Code = .GetString("CrAnalytic1Code")
				TransitPartnerCode = .GetString("TransitPartnerCode")
				TransitAnalytic1Code = .GetString("TransitAnalytic1Code")
				IncPartnerCode = .GetString("IncPartnerCode")
				IncAnalytic1Code = .GetString("IncAnalytic1Code")
				ExpPartnerCode = .GetString("ExpPartnerCode")
				ExpAnalytic1Code = .GetString("ExpAnalytic1Code")
				If ParamAnalyticsCount = 2 Then
					DbAnalytic2Code = .GetString("DbAnalytic2Code")
					CrAnalytic2Code = .GetString("CrAnalytic2Code")
					TransitAnalytic2Code = .GetString("TransitAnalytic2Code")
					IncAnalytic2Code = .GetString("IncAnalytic2Code")
					ExpAnalytic2Code = .GetString("ExpAnalytic2Code")
				End If
			End If

		End With
	End Sub

	''' <summary>
	''' The debit partner maps to the base PartnerID and the credit partner to CrPartnerID.
	''' </summary>
	Protected Overrides Sub GettingCodesFromIdentifiers()
		DbPartnerCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
		CrPartnerCode = GetPartnerCodeFromPartnerID(BOS, CrPartnerID, Nothing)
	End Sub

	''' <summary>
	''' Besides resolving partner IDs, this sets the document-level Summ and CurrCode from the
	''' credit side, so the base amount reflects what was credited, expressed in national currency.
	''' </summary>
	Protected Overrides Sub GettingIdentifiersFromCodes()
		PartnerID = GetPartnerIDFromPartnerCode(BOS, DbPartnerCode, Nothing)
		CrPartnerID = GetPartnerIDFromPartnerCode(BOS, CrPartnerCode, Nothing)

		'При конвертации внедрения подобные преобразования будут пропускаться т.к. требуемые поля в КБ пустые,
		'Т.е., расчет будет выполнен после окончательной конвертации.
		If Not BOS.ConvertMode Then
			Summ = CalcCrSumInNCC()
		End If

		' Runs in every mode, unlike the Summ update above.
		CurrCode = CrCurrCode
	End Sub

	''' <summary>
	''' A national-currency credit amount is returned unchanged. Otherwise CrSumm * CrCurrRateValue
	''' / CrCurrRateCount is rounded to 2 places; for example, 33.33 * 7 / 3 = 77.77, and 10 * 1 / 3
	''' = 3.33. A rate count of 0 returns 0 instead of dividing.
	''' </summary>
	Private Function CalcCrSumInNCC() As Decimal
		'Пересчитываем сумму кредита в НВ
		If CrCurrCode = BOS.NCC() Then
			Return CrSumm
		Else
			If Not CrCurrRateCount = 0 Then
				Return DecimalExtension.RoundAs(((CrSumm * CrCurrRateValue) / CrCurrRateCount), 2)
			Else
				Return 0
			End If
		End If
	End Function

	Public Overrides Sub Store(ByVal sr As StoreRequest)
		' Characters are stripped before any check, so the checks below see the cleaned values.
		RemoveIllegalChars()
		' All field checks run only outside ConvertMode. Converted documents skip straight to
		' entry handling.
		If Not BOS.ConvertMode Then
			BOS.CS().CheckWorkingPeriod(DocDate, True, "Date")
			If String.IsNullOrWhiteSpace(DbCurrCode) Then
				Throw New ASException(Resources.Resources.CnvrsDbCurrIsEmpty, "DbCurrCode")
			End If

			If String.IsNullOrWhiteSpace(DbSyntAcc) Then
				Throw New ASException(Resources.Resources.CnvrsDbAccountIsEmpty, "DbSyntAcc")
			End If

			Dim DbAcc As AccountsCacheRow = Nothing
			Dim CrAcc As AccountsCacheRow = Nothing

			' A missing chart-of-accounts row stops the save and reports the trimmed code. The
			' row's Ident flag then decides whether a partner code is mandatory.
			DbAcc = BOS.Cache.Accounts().GetAccountByCode(DbSyntAcc, True)
			If DbAcc Is Nothing Then Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, DbSyntAcc.Trim()), "DbSyntAcc")

			If DbAcc.Ident AndAlso String.IsNullOrWhiteSpace(DbPartnerCode) Then
				Throw New ASException(Resources.Resources.CnvrsDbPartnerIsEmpty, "DbPartnerCode")
			End If

			If DbSumm <= 0 Then
				Throw New ASException(Resources.Resources.CnvrsDbSummIsZero, "DbSumma")
			End If

			If String.IsNullOrWhiteSpace(CrCurrCode) Then
				Throw New ASException(Resources.Resources.CnvrsCrCurrIsEmpty, "CrCurrCode")
			End If

			If String.IsNullOrWhiteSpace(CrSyntAcc) Then
				Throw New ASException(Resources.Resources.CnvrsCrAccountIsEmpty, "CrSyntAcc")
			End If

			CrAcc = BOS.Cache.Accounts().GetAccountByCode(CrSyntAcc, True)
			If CrAcc Is Nothing Then Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, CrSyntAcc.Trim()), "CrSyntAcc")

			If CrAcc.Ident AndAlso String.IsNullOrWhiteSpace(CrPartnerCode) Then
				Throw New ASException(Resources.Resources.CnvrsCrPartnerIsEmpty, "CrPartnerCode")
			End If

			Dim TransitAcc As AccountsCacheRow = Nothing
			Dim IncAcc As AccountsCacheRow = Nothing
			Dim ExpAcc As AccountsCacheRow = Nothing

			' Transit, income and expense accounts are optional at this stage and are looked up
			' only when filled. A Nothing row makes the analytics checks below skip that account.
			' GenerateSystemEntries decides later which of them the amounts actually require.
			If Not String.IsNullOrWhiteSpace(TransitSyntAcc) Then
				TransitAcc = BOS.Cache.Accounts().GetAccountByCode(TransitSyntAcc, True)
				If TransitAcc Is Nothing Then Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, TransitSyntAcc.Trim()), "TransitSyntAcc")
			End If

			If Not String.IsNullOrWhiteSpace(IncSyntAcc) Then
				IncAcc = BOS.Cache.Accounts().GetAccountByCode(IncSyntAcc, True)
				If IncAcc Is Nothing Then Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, IncSyntAcc.Trim()), "IncSyntAcc")
			End If

			If Not String.IsNullOrWhiteSpace(ExpSyntAcc) Then
				ExpAcc = BOS.Cache.Accounts().GetAccountByCode(ExpSyntAcc, True)
				If ExpAcc Is Nothing Then Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, ExpSyntAcc.Trim()), "ExpSyntAcc")
			End If

			' For each account whose chart row sets Analytic1 or Analytic2, the matching code must
			' be non-blank and present in the analytic group cache. The partner checks for
			' transit, income and expense sit inside this block too, in line with FillBody, which
			' saves those partner codes only when analytics are on.
			If ParamAnalyticsCount <> 0 Then
				If DbAcc IsNot Nothing AndAlso DbAcc.Analytic1 Then
					If String.IsNullOrWhiteSpace(DbAnalytic1Code) Then
						Throw New ASException(Resources.Resources.DbAnalytic1IsEmpty, "DbAnalytic1Code")
					End If

					If BOS.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(DbAnalytic1Code, True) Is Nothing Then
						Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, DbAnalytic1Code), "DbAnalytic1Code")
					End If
				End If

				If CrAcc IsNot Nothing AndAlso CrAcc.Analytic1 Then
					If String.IsNullOrWhiteSpace(CrAnalytic1Code) Then
						Throw New ASException(Resources.Resources.CrAnalytic1IsEmpty, "CrAnalytic1Code")
					End If

					If BOS.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(CrAnalytic1Code, True) Is Nothing Then
						Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, CrAnalytic1Code), "CrAnalytic1Code")
					End If
				End If

				If TransitAcc IsNot Nothing Then
					If TransitAcc.Ident AndAlso String.IsNullOrWhiteSpace(TransitPartnerCode) Then
						Throw New ASException(Resources.Resources.TransitPartnerEmpty, "TransitPartnerCode")
					End If
					If TransitAcc.Analytic1 Then
						If String.IsNullOrWhiteSpace(TransitAnalytic1Code) Then
							Throw New ASException(Resources.Resources.TransitAnanytic1Empty, "TransitAnalytic1Code")
						End If

						If BOS.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(TransitAnalytic1Code, True) Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, TransitAnalytic1Code), "TransitAnalytic1Code")
						End If
					End If
				End If

				If IncAcc IsNot Nothing Then
					If IncAcc.Ident AndAlso String.IsNullOrWhiteSpace(IncPartnerCode) Then
						Throw New ASException(Resources.Resources.IncomePartnerEmpty, "IncPartnerCode")
					End If
					If IncAcc.Analytic1 Then
						If String.IsNullOrWhiteSpace(IncAnalytic1Code) Then
							Throw New ASException(Resources.Resources.IncomeAnalytic1Empty, "IncAnalytic1Code")
						End If

						If BOS.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(IncAnalytic1Code, True) Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, IncAnalytic1Code), "IncAnalytic1Code")
						End If
					End If
				End If

				If ExpAcc IsNot Nothing Then
					If ExpAcc.Ident AndAlso String.IsNullOrWhiteSpace(ExpPartnerCode) Then
						Throw New ASException(Resources.Resources.ExpensePartnerEmpty, "ExpPartnerCode")
					End If
					If ExpAcc.Analytic1 Then
						If String.IsNullOrWhiteSpace(ExpAnalytic1Code) Then
							Throw New ASException(Resources.Resources.ExpenseAnalytic1Empty, "ExpAnalytic1Code")
						End If

						If BOS.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(ExpAnalytic1Code, True) Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, ExpAnalytic1Code), "ExpAnalytic1Code")
						End If
					End If
				End If

				' Second-level checks apply only when two analytic levels are configured.
				If ParamAnalyticsCount = 2 Then
					If DbAcc IsNot Nothing AndAlso DbAcc.Analytic2 Then
						If String.IsNullOrWhiteSpace(DbAnalytic2Code) Then
							Throw New ASException(Resources.Resources.DbAnalytic2IsEmpty, "DbAnalytic2Code")
						End If

						If BOS.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(DbAnalytic2Code, True) Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, DbAnalytic2Code), "DbAnalytic2Code")
						End If
					End If

					If CrAcc IsNot Nothing AndAlso CrAcc.Analytic2 Then
						If String.IsNullOrWhiteSpace(CrAnalytic2Code) Then
							Throw New ASException(Resources.Resources.CrAnalytic2IsEmpty, "CrAnalytic2Code")
						End If

						If BOS.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(CrAnalytic2Code, True) Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, CrAnalytic2Code), "CrAnalytic2Code")
						End If
					End If

					If TransitAcc IsNot Nothing AndAlso TransitAcc.Analytic2 Then
						If String.IsNullOrWhiteSpace(TransitAnalytic2Code) Then
							Throw New ASException(Resources.Resources.TransitAnanytic2Empty, "TransitAnalytic2Code")
						End If

						If BOS.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(TransitAnalytic2Code, True) Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, TransitAnalytic2Code), "TransitAnalytic2Code")
						End If
					End If

					If IncAcc IsNot Nothing AndAlso IncAcc.Analytic2 Then
						If String.IsNullOrWhiteSpace(IncAnalytic2Code) Then
							Throw New ASException(Resources.Resources.IncomeAnalytic2Empty, "IncAnalytic2Code")
						End If

						If BOS.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(IncAnalytic2Code, True) Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, IncAnalytic2Code), "IncAnalytic2Code")
						End If
					End If

					If ExpAcc IsNot Nothing AndAlso ExpAcc.Analytic2 Then
						If String.IsNullOrWhiteSpace(ExpAnalytic2Code) Then
							Throw New ASException(Resources.Resources.ExpenseAnalytic2Empty, "ExpAnalytic2Code")
						End If

						If BOS.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(ExpAnalytic2Code, True) Is Nothing Then
							Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, ExpAnalytic2Code), "ExpAnalytic2Code")
						End If
					End If
				End If

			End If

			' This check comes after the analytics, so a bad analytic code is reported before a
			' zero or negative credit amount.
			If CrSumm <= 0 Then
				Throw New ASException(Resources.Resources.CnvrsCrSummIsZero, "CrSumma")
			End If

			' Automatic regeneration applies when the caller asked for no regenerate, delete or
			' draft action and no entries are stored. It then fires for a document not yet in the
			' database or one that is draft or deleted. For example, the first save of a new
			' document sets RegenerateEntries.
			If Not sr.RegenerateEntries AndAlso Not sr.DeleteEntries AndAlso Not sr.MakeDraft AndAlso GetStoredEntriesList.Count = 0 Then
				If Not StoredInDb OrElse IsDraftOrDeleted Then
					sr.RegenerateEntries = True
				End If
			End If
		End If

		' Entries are generated before SetNewEntryList. If GenerateSystemEntries throws, for
		' instance over a missing income account, the existing entry list stays untouched.
		If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
			Dim GeneratedEntries As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()

			SetNewEntryList()
			For Each entry In GeneratedEntries
				AddNewEntry(entry)
			Next entry
		End If

		' The base Store runs only when ProcessStoreMode returns False.
		If Not ProcessStoreMode(sr) Then
			MyBase.Store(sr)
		End If
	End Sub

	''' <summary>
	''' The copy is built through the new-document constructor, so it has no ID and does not take
	''' DocNum. Because it is not stored, its first Store regenerates entries unless manual entries
	''' were copied below.
	''' </summary>
	Friend Overrides Function Clone() As Document
		Dim newDoc = New CurrencyConversion(BOS)
		With newDoc
			.DocDate = DocDate
			.DbCurrCode = DbCurrCode
			.DbSyntAcc = DbSyntAcc
			.DbPartnerCode = DbPartnerCode
			.DbAnalytic1Code = DbAnalytic1Code
			.DbAnalytic2Code = DbAnalytic2Code
			.DbSumm = DbSumm
			.DbCurrRateCount = DbCurrRateCount
			.DbCurrRateValue = DbCurrRateValue

			.CrCurrCode = CrCurrCode
			.CrSyntAcc = CrSyntAcc
			.CrPartnerCode = CrPartnerCode
			.CrAnalytic1Code = CrAnalytic1Code
			.CrAnalytic2Code = CrAnalytic2Code
			.CrSumm = CrSumm
			.CrCurrRateCount = CrCurrRateCount
			.CrCurrRateValue = CrCurrRateValue

			.TransitSyntAcc = TransitSyntAcc
			.TransitPartnerCode = TransitPartnerCode
			.TransitAnalytic1Code = TransitAnalytic1Code
			.TransitAnalytic2Code = TransitAnalytic2Code

			.IncSyntAcc = IncSyntAcc
			.IncPartnerCode = IncPartnerCode
			.IncAnalytic1Code = IncAnalytic1Code
			.IncAnalytic2Code = IncAnalytic2Code

			.ExpSyntAcc = ExpSyntAcc
			.ExpPartnerCode = ExpPartnerCode
			.ExpAnalytic1Code = ExpAnalytic1Code
			.ExpAnalytic2Code = ExpAnalytic2Code

			.RoundDegree = RoundDegree
			.PrevDayRate = PrevDayRate
			.Comment = Comment

			'copy entries
			If BOS.Params().CopyDocumentEntries Then
				' Only manually edited entries are copied, and only when the parameter allows it.
				' Each is cloned against newDoc so it belongs to the copy.
				If EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
					For Each sourceEntry In GetStoredEntriesList
						.AddNewEntry(sourceEntry.Clone(newDoc))
					Next
				End If
			End If
		End With
		Return newDoc
	End Function

	''' <summary>
	'''  Формирует проводок для конвертации
	''' </summary>
	Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
		Dim Entries As New List(Of EntriesEngine.EntriesRow)

		' Entries are built only when both currencies are set, both amounts are non-zero, and the
		' currencies differ. Anything else throws, so a same-currency conversion never yields
		' entries. Negative amounts pass here; only Store rejects them.
		If Not String.IsNullOrWhiteSpace(DbCurrCode) AndAlso
			Not String.IsNullOrWhiteSpace(CrCurrCode) AndAlso
			Not DbSumm = 0 AndAlso Not CrSumm = 0 AndAlso
			Not DbCurrCode = CrCurrCode Then

			Dim DeltaNCC As Decimal
			Dim DbSumInNCC As Decimal
			Dim CrSumInNCC As Decimal
			Dim TransitAccMustBeWrited As Boolean

			' Case 1: the debit side is national, so its amount is already in national currency
			' and only the credit side is converted.
			If DbCurrCode = BOS.NCC Then
				DbSumInNCC = DbSumm
				If CrCurrRateCount <> 0 Then
					CrSumInNCC = ((CrSumm * CrCurrRateValue) / CrCurrRateCount).RoundAs(2)
				End If
			ElseIf CrCurrCode = BOS.NCC Then
				'2. UZD<>NCC UZK=NCC

				If DbCurrRateCount <> 0 Then
					DbSumInNCC = ((DbSumm * DbCurrRateValue) / DbCurrRateCount).RoundAs(2)
				End If
				CrSumInNCC = CrSumm
			Else
				'3. DK<>NCC akcva

				If DbCurrRateCount <> 0 Then
					DbSumInNCC = ((DbSumm * DbCurrRateValue) / DbCurrRateCount).RoundAs(2)
				End If
				If CrCurrRateCount <> 0 Then
					CrSumInNCC = ((CrSumm * CrCurrRateValue) / CrCurrRateCount).RoundAs(2)
				End If
				TransitAccMustBeWrited = True
			End If

			'Delta shows gain or loss
			DeltaNCC = DbSumInNCC - CrSumInNCC

			' Only case 3 needs a transit account. The parameter default is written back into
			' TransitSyntAcc, and an empty default stops generation.
			If TransitAccMustBeWrited AndAlso String.IsNullOrWhiteSpace(TransitSyntAcc) Then
				TransitSyntAcc = BOS.Params().TransitAccount
				If String.IsNullOrWhiteSpace(TransitSyntAcc) Then Throw New ASException(Resources.Resources.CnvrsTransAccIsReq, "TransitSyntAcc")
			End If

			' The income or expense account is required only for the sign that actually occurs. A
			' zero delta needs neither.
			If DeltaNCC > 0 AndAlso String.IsNullOrWhiteSpace(IncSyntAcc) Then
				Throw New ASException(Resources.Resources.CnvrsIncomeAccIsReq, "IncSyntAcc")
			End If
			If DeltaNCC < 0 AndAlso String.IsNullOrWhiteSpace(ExpSyntAcc) Then
				Throw New ASException(Resources.Resources.CnvrsExpenseAccIsReq, "ExpSyntAcc")
			End If

			' Case 1 posts debit account to credit account with SummNCC = DbSumm and SummCurr =
			' CrSumm. Any delta adds a second entry: a gain debits the credit account and credits
			' income, a loss debits expense and credits the credit account, in both cases for the
			' absolute delta with no currency amount. With +500 that gives 48500/100 and then 500
			' to income.
			If DbCurrCode = BOS.NCC Then
				If DeltaNCC = 0 Then
					Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = DbSyntAcc, .PartCodeDb = DbPartnerCode.Trim(), .Analytic1CodeDb = DbAnalytic1Code.Trim(), .Analytic2CodeDb = DbAnalytic2Code.Trim(), .CurrCodeDb = DbCurrCode,
								.SyntAccountCodeCr = CrSyntAcc, .PartCodeCr = CrPartnerCode.Trim(), .Analytic1CodeCr = CrAnalytic1Code.Trim(), .Analytic2CodeCr = CrAnalytic2Code.Trim(), .CurrCodeCr = CrCurrCode,
								.SummNCC = DbSumm, .SummCurr = CrSumm,
								.Comment = Comment, .Op = "C", .IsSystemGenerated = True
								})
				Else
					Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = DbSyntAcc, .PartCodeDb = DbPartnerCode.Trim(), .Analytic1CodeDb = DbAnalytic1Code.Trim(), .Analytic2CodeDb = DbAnalytic2Code.Trim(), .CurrCodeDb = DbCurrCode,
								.SyntAccountCodeCr = CrSyntAcc, .PartCodeCr = CrPartnerCode.Trim(), .Analytic1CodeCr = CrAnalytic1Code.Trim(), .Analytic2CodeCr = CrAnalytic2Code.Trim(), .CurrCodeCr = CrCurrCode,
								.SummNCC = DbSumm, .SummCurr = CrSumm,
								.Comment = Comment, .Op = "C", .IsSystemGenerated = True
								})
					If DeltaNCC > 0 Then
						Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = CrSyntAcc, .PartCodeDb = CrPartnerCode.Trim(), .Analytic1CodeDb = CrAnalytic1Code.Trim(), .Analytic2CodeDb = CrAnalytic2Code.Trim(), .CurrCodeDb = CrCurrCode,
									.SyntAccountCodeCr = IncSyntAcc, .PartCodeCr = IncPartnerCode, .Analytic1CodeCr = IncAnalytic1Code, .Analytic2CodeCr = IncAnalytic2Code, .CurrCodeCr = BOS.NCC,
									.SummNCC = DeltaNCC, .SummCurr = 0,
									.Comment = Comment, .Op = "C", .IsSystemGenerated = True
									})
					Else
						Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = ExpSyntAcc, .PartCodeDb = ExpPartnerCode, .Analytic1CodeDb = ExpAnalytic1Code, .Analytic2CodeDb = ExpAnalytic2Code, .CurrCodeDb = BOS.NCC(),
									.SyntAccountCodeCr = CrSyntAcc, .PartCodeCr = CrPartnerCode.Trim(), .Analytic1CodeCr = CrAnalytic1Code.Trim(), .Analytic2CodeCr = CrAnalytic2Code.Trim(), .CurrCodeCr = CrCurrCode,
									.SummNCC = Math.Abs(DeltaNCC), .SummCurr = 0,
									.Comment = Comment, .Op = "C", .IsSystemGenerated = True
									})
					End If
				End If
			ElseIf CrCurrCode = BOS.NCC Then
				' Case 2: the credit side is national. The delta is recomputed here with the same
				' formula as above, so it matches the sign checks already passed.
				If DbCurrRateCount <> 0 Then
					DbSumInNCC = ((DbSumm * DbCurrRateValue) / DbCurrRateCount).RoundAs(2)
				End If
				CrSumInNCC = CrSumm

				DeltaNCC = DbSumInNCC - CrSumInNCC

				' The main entry carries the national amount from CrSumm and the currency amount
				' from DbSumm. For example, debit 100 at 480/1 = 48000 against credit 47800
				' national gives +200. Income is then credited from the debit account.
				If DeltaNCC = 0 Then
					Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = DbSyntAcc, .PartCodeDb = DbPartnerCode.Trim(), .Analytic1CodeDb = DbAnalytic1Code.Trim(), .Analytic2CodeDb = DbAnalytic2Code.Trim(), .CurrCodeDb = DbCurrCode,
								.SyntAccountCodeCr = CrSyntAcc, .PartCodeCr = CrPartnerCode.Trim(), .Analytic1CodeCr = CrAnalytic1Code.Trim(), .Analytic2CodeCr = CrAnalytic2Code.Trim(), .CurrCodeCr = CrCurrCode,
								.SummNCC = CrSumm, .SummCurr = DbSumm,
								.Comment = Comment, .Op = "C", .IsSystemGenerated = True
								})
				Else
					Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = DbSyntAcc, .PartCodeDb = DbPartnerCode.Trim(), .Analytic1CodeDb = DbAnalytic1Code.Trim(), .Analytic2CodeDb = DbAnalytic2Code.Trim(), .CurrCodeDb = DbCurrCode,
								.SyntAccountCodeCr = CrSyntAcc, .PartCodeCr = CrPartnerCode.Trim(), .Analytic1CodeCr = CrAnalytic1Code.Trim(), .Analytic2CodeCr = CrAnalytic2Code.Trim(), .CurrCodeCr = CrCurrCode,
								.SummNCC = CrSumm, .SummCurr = DbSumm,
								.Comment = Comment, .Op = "C", .IsSystemGenerated = True
								})
					If DeltaNCC > 0 Then
						Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = DbSyntAcc, .PartCodeDb = DbPartnerCode.Trim(), .Analytic1CodeDb = DbAnalytic1Code.Trim(), .Analytic2CodeDb = DbAnalytic2Code.Trim(), .CurrCodeDb = DbCurrCode,
									.SyntAccountCodeCr = IncSyntAcc, .PartCodeCr = IncPartnerCode, .Analytic1CodeCr = IncAnalytic1Code, .Analytic2CodeCr = IncAnalytic2Code, .CurrCodeCr = BOS.NCC,
									.SummNCC = DeltaNCC, .SummCurr = 0,
									.Comment = Comment, .Op = "C", .IsSystemGenerated = True
									})
					Else
						Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = ExpSyntAcc, .PartCodeDb = ExpPartnerCode, .Analytic1CodeDb = ExpAnalytic1Code, .Analytic2CodeDb = ExpAnalytic2Code, .CurrCodeDb = BOS.NCC(),
									.SyntAccountCodeCr = DbSyntAcc, .PartCodeCr = DbPartnerCode.Trim(), .Analytic1CodeCr = DbAnalytic1Code.Trim(), .Analytic2CodeCr = DbAnalytic2Code.Trim(), .CurrCodeCr = DbCurrCode,
									.SummNCC = Math.Abs(DeltaNCC), .SummCurr = 0,
									.Comment = Comment, .Op = "C", .IsSystemGenerated = True
									})
					End If
				End If
			Else
				' Case 3: both sides are foreign, so each leg goes through the transit account in
				' national currency. A rate count of 0 leaves that side's national value at 0, so
				' its whole counterpart becomes delta.
				If DbCurrRateCount <> 0 Then
					DbSumInNCC = ((DbSumm * DbCurrRateValue) / DbCurrRateCount).RoundAs(2)
				End If
				If CrCurrRateCount <> 0 Then
					CrSumInNCC = ((CrSumm * CrCurrRateValue) / CrCurrRateCount).RoundAs(2)
				End If

				DeltaNCC = DbSumInNCC - CrSumInNCC

				' Debit to transit for DbSumInNCC, then transit to credit for CrSumInNCC. For
				' example, 100 at 520/1 = 52000 against 110 at 470/1 = 51700 gives a delta of 300.
				Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = DbSyntAcc, .PartCodeDb = DbPartnerCode.Trim(), .Analytic1CodeDb = DbAnalytic1Code.Trim(), .Analytic2CodeDb = DbAnalytic2Code.Trim(), .CurrCodeDb = DbCurrCode,
							.SyntAccountCodeCr = TransitSyntAcc, .PartCodeCr = TransitPartnerCode, .Analytic1CodeCr = TransitAnalytic1Code, .Analytic2CodeCr = TransitAnalytic2Code, .CurrCodeCr = BOS.NCC,
							.SummNCC = DbSumInNCC, .SummCurr = DbSumm,
							.Comment = Comment, .Op = "C", .IsSystemGenerated = True
							})
				Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = TransitSyntAcc, .PartCodeDb = TransitPartnerCode, .Analytic1CodeDb = TransitAnalytic1Code, .Analytic2CodeDb = TransitAnalytic2Code, .CurrCodeDb = BOS.NCC(),
							.SyntAccountCodeCr = CrSyntAcc, .PartCodeCr = CrPartnerCode.Trim(), .Analytic1CodeCr = CrAnalytic1Code.Trim(), .Analytic2CodeCr = CrAnalytic2Code.Trim(), .CurrCodeCr = CrCurrCode,
							.SummNCC = CrSumInNCC, .SummCurr = CrSumm,
							.Comment = Comment, .Op = "C", .IsSystemGenerated = True
							})

				' The delta entry closes the transit account. In the example, transit is credited
				' 52000 and debited 51700 + 300, so it nets to zero. A loss debits expense and
				' credits transit for the absolute value instead.
				If Not DeltaNCC = 0 Then
					If DeltaNCC > 0 Then
						Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = TransitSyntAcc, .PartCodeDb = TransitPartnerCode, .Analytic1CodeDb = TransitAnalytic1Code, .Analytic2CodeDb = TransitAnalytic2Code, .CurrCodeDb = BOS.NCC,
									.SyntAccountCodeCr = IncSyntAcc, .PartCodeCr = IncPartnerCode, .Analytic1CodeCr = IncAnalytic1Code, .Analytic2CodeCr = IncAnalytic2Code, .CurrCodeCr = BOS.NCC,
									.SummNCC = DeltaNCC, .SummCurr = DeltaNCC,
									.Comment = Comment, .Op = "C", .IsSystemGenerated = True
									})
					Else
						Entries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = ExpSyntAcc, .PartCodeDb = ExpPartnerCode, .Analytic1CodeDb = ExpAnalytic1Code, .Analytic2CodeDb = ExpAnalytic2Code, .CurrCodeDb = BOS.NCC(),
									.SyntAccountCodeCr = TransitSyntAcc, .PartCodeCr = TransitPartnerCode, .Analytic1CodeCr = TransitAnalytic1Code, .Analytic2CodeCr = TransitAnalytic2Code, .CurrCodeCr = BOS.NCC,
									.SummNCC = Math.Abs(DeltaNCC), .SummCurr = Math.Abs(DeltaNCC),
									.Comment = Comment, .Op = "C", .IsSystemGenerated = True
									})
					End If
				End If
			End If
		Else
			' Reached when the precondition above fails, so an empty entry list is never returned.
			Throw New ASException(Resources.Resources.ValidateEntrListIsEmpty, "Entries")
		End If

		Return Entries
	End Function

	''' <summary>
	''' Copies the document into one exchange object. The rate count is exported as the exchange
	''' base. IsDraft takes IsDraftOrDeleted, so a deleted document is flagged both draft and
	''' deleted. DocHasSystemEntries is true only for the two SystemGenerated entry states.
	''' </summary>
	Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
		Dim cnvrs = New Exchange.CurrencyConversion()
		With cnvrs
			.DocumentDate = DocDate
			.DocumentNumber = DocNum
			.DebitCurrencyCode = DbCurrCode
			.DebitSyntAcc = DbSyntAcc
			.DebitPartnerCode = DbPartnerCode
			.DebitAnalytic1Code = DbAnalytic1Code
			.DebitAnalytic2Code = DbAnalytic2Code
			.DebitAmount = DbSumm
			.DebitCurrencyExchangeRate = DbCurrRateValue
			.DebitCurrencyExchangeBase = DbCurrRateCount

			.CreditCurrencyCode = CrCurrCode
			.CreditSyntAcc = CrSyntAcc
			.CreditPartnerCode = CrPartnerCode
			.CreditAnalytic1Code = CrAnalytic1Code
			.CreditAnalytic2Code = CrAnalytic2Code
			.CreditAmount = CrSumm
			.CreditCurrencyExchangeRate = CrCurrRateValue
			.CreditCurrencyExchangeBase = CrCurrRateCount

			.TransitSyntAcc = TransitSyntAcc
			.TransitPartnerCode = TransitPartnerCode
			.TransitAnalytic1Code = TransitAnalytic1Code
			.TransitAnalytic2Code = TransitAnalytic2Code

			.IncSyntAcc = IncSyntAcc
			.IncPartnerCode = IncPartnerCode
			.IncAnalytic1Code = IncAnalytic1Code
			.IncAnalytic2Code = IncAnalytic2Code

			.ExpSyntAcc = ExpSyntAcc
			.ExpPartnerCode = ExpPartnerCode
			.ExpAnalytic1Code = ExpAnalytic1Code
			.ExpAnalytic2Code = ExpAnalytic2Code

			.RoundDegree = RoundDegree
			.PrevDayRate = PrevDayRate
			.Comment = Comment

			.IsDraft = IsDraftOrDeleted
			.IsDeleted = IsDeleted
			.DocHasSystemEntries = EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
			.ManualEntriesList = GetManualEntriesList()
		End With

		' The caller receives a single-element array holding the converted document.
		Return New Core.Exchange.ExchangeBase() {cnvrs}
	End Function
End Class
