' Answers questions about accounting documents for business-object code that holds a
' BusinessObjectsServer, stored once by the constructor. It reads document-type properties and
' groupings, looks up default cash desks and bank accounts from the server cache, and checks dates
' against the working period and the salary calculation month. It also creates or loads Document
' objects through a single type-to-class dispatch, and runs duplicate and existence queries
' against the DOCUMENTS table. Every database method opens its own command on the server's shared
' connection and disposes it before returning, so callers need no setup beyond construction.
Imports QuataVik.Core

Partial Public Class CommonServices
	Inherits CommonServicesBase

	''' <summary>
	''' Kept alongside the base class's copy so this class can reach the server's Connection, Cache,
	''' Params, UserId and UpgradeMode. Every query and date check below depends on it being set.
	''' </summary>
	Protected myBOS As BusinessObjectsServer

#Region "Constructor"
	''' <summary>
	''' Friend, so only code in this assembly can build the service, always around an existing
	''' server instance.
	''' </summary>
	Friend Sub New(ByVal BOS As BusinessObjectsServer)
		MyBase.New(BOS)
		myBOS = BOS
	End Sub

#End Region

#Region "Document Properties"
	''' <summary>
	''' Unlike the other property checks, this one does not consult DocProperties; it compares the
	''' numeric type code against a fixed list that holds only code 1.
	''' </summary>
	Public Function IsDocumentCannotStoreWithEmptyEntriesList(DocType As DocumentType) As Boolean
		Return CShort(DocType).Inlist(1)
	End Function

	''' <summary>
	''' Inverts the AllowCreateAnyEntries flag from the shared per-type property table, so True
	''' means the type is barred from creating entries.
	''' </summary>
	Public Function IsDocumentCannotCreateAnyEntries(DocType As DocumentType) As Boolean
		Return Not AccountantPersistableObject.DocProperties(DocType).AllowCreateAnyEntries
	End Function

	Public Function IsDocumentCanGenerateSystemEntries(DocType As DocumentType) As Boolean
		Return AccountantPersistableObject.DocProperties(DocType).AllowGenerateSystemEntries
	End Function

	Public Function IsDocumentAllowStoreAsDraft(DocType As DocumentType) As Boolean
		Return AccountantPersistableObject.DocProperties(DocType).AllowStoreAsDraft
	End Function
#End Region

#Region "Group Document Kinds"
	''' <summary>
	''' These group checks delegate to modDocs, so all callers share one definition of each document
	''' family.
	''' </summary>
	Public Function IsMTDocument(DocType As DocumentType) As Boolean
		Return modDocs.IsMTDocument(DocType)
	End Function
	Public Function IsQWDocument(DocType As DocumentType) As Boolean
		Return modDocs.IsQWDocument(DocType)
	End Function
	Public Function IsFixedAssetsDocument(DocType As DocumentType) As Boolean
		Return modDocs.IsFixedAssetsDocument(DocType)
	End Function
	Public Function IsSalaryDocument(DocType As DocumentType) As Boolean
		Return modDocs.IsSalaryDocument(DocType)
	End Function
	Public Function IsHRDocument(DocType As DocumentType) As Boolean
		Return modDocs.IsHRDocument(DocType)
	End Function
	''' <summary>
	''' A fixed-assets document counts as grouped unless its numeric type code is 31, 32, 38, 39 or
	''' 40. Types outside the fixed-assets family are never grouped.
	''' </summary>
	Public Function IsFixedAssetsGroupedDocument(DocType As DocumentType) As Boolean
		Return modDocs.IsFixedAssetsDocument(DocType) AndAlso
			   Not CShort(DocType).Inlist(31, 32, 38, 39, 40)
	End Function

	''' <summary>
	''' Tested purely by numeric code and not by IsFixedAssetsDocument, so this list must be kept in
	''' step with the type enumeration by hand.
	''' </summary>
	Public Function IsFixedAssetsMovementTypeOfDocument(DocType As DocumentType) As Boolean
		Return CShort(DocType).Inlist(33, 35, 36, 37, 42)
	End Function
#End Region

#Region "Defaults Request"
	''' <summary>
	''' Takes the first cash desk from the cached list filtered by CurrCode. When the list is empty
	''' it returns Nothing rather than throwing, so callers must test the result.
	''' </summary>
	Public Function GetDefaultCashDeskRow(Optional CurrCode As String = "") As Directories.CashesRow
		Dim CashesList As List(Of Directories.CashesRow) = myBOS.Cache.Cashes.GetList(CurrCode)
		If CashesList.Count > 0 Then
			Return CashesList(0)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Same pattern as the cash desk lookup, but over cached bank accounts, returning only the
	''' SettlAccount text. An empty list yields String.Empty instead of Nothing.
	''' </summary>
	Public Function GetDefaultSettlementAccount(Optional CurrCode As String = "") As String
		Dim SettlementAccounts As List(Of Directories.AccountInBanksRow) = myBOS.Cache.AccountInBanks.GetList(CurrCode, "")
		If SettlementAccounts.Count > 0 Then
			Return SettlementAccounts(0).SettlAccount
		Else
			Return String.Empty
		End If
	End Function
#End Region

	''' <summary>
	''' Queries the database directly rather than the cache. The answer is True when at least one
	''' ACCOUNTSINBANK row has exactly this fACCOUNT value; the parameter is typed NVarChar(22).
	''' </summary>
	Public Function ISMyOwnSettlementAccount(SettlAcc As String) As Boolean
		Using SQLC As New SqlClient.SqlCommand
			SQLC.Connection = myBOS.Connection
			SQLC.CommandText = " SELECT fACCOUNT FROM ACCOUNTSINBANK  WHERE fACCOUNT = @Account "
			With SQLC.Parameters
				.Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAcc
			End With
			Using SQLR As SqlClient.SqlDataReader = SQLC.ExecuteReader()
				If SQLR.Read() Then
					Return True
				Else
					Return False
				End If
			End Using
		End Using
	End Function

#Region "Working Period"
	''' <summary>
	''' Checks whether CurrentDate lies inclusively between the begin and end dates from
	''' GetWorkingPeriod. Outside that range it either throws an ASException tagged with ControlName
	''' or, with GenerateError False, returns False. In upgrade mode the check is skipped and the
	''' result is always True.
	''' </summary>
	Public Function CheckWorkingPeriod(CurrentDate As DateTime, Optional GenerateError As Boolean = True, Optional ControlName As String = Nothing) As Boolean
		If myBOS.UpgradeMode Then Return True
		Dim IsNoError As Boolean = True
		Dim DateBegin, DateEnd As Date
		Dim IsUserPeriod As Boolean
		GetWorkingPeriod(DateBegin, DateEnd, IsUserPeriod)
		If CurrentDate > DateEnd OrElse CurrentDate < DateBegin Then
			If GenerateError Then
				' The message names the user when the period came from the user's own settings,
				' and shows only the dates when the global period applies.
				If IsUserPeriod Then
					Throw New ASException(String.Format(Core.Resources.ErrDateNotInUserPeriod, myBOS.UserName, DateBegin.FormatDDMMYY(), DateEnd.FormatDDMMYY()), ControlName)
				Else
					Throw New ASException(String.Format(Core.Resources.ErrDateIsNotInPeriod, DateBegin.FormatDDMMYY(), DateEnd.FormatDDMMYY()), ControlName)
				End If
			End If
			IsNoError = False
		End If
		Return IsNoError
	End Function

	''' <summary>
	''' Validates an operation date against the calendar month of the salary calculation date
	''' WgCalcDate. By default the date must fall within that month. With bChekcOnlyLessCalcDate it
	''' only has to be on or after the month's first day.
	''' </summary>
	Public Function CheckWGCalcDate(CurrentDate As DateTime, Operation As String, Optional bChekcOnlyLessCalcDate As Boolean = False, Optional GenerateError As Boolean = True, Optional ControlName As String = Nothing) As Boolean
		If myBOS.UpgradeMode Then Return True
		Dim IsNoError As Boolean = True
		Dim mSalaryCalcDate As Date = myBOS.Params.WgCalcDate.Value
		' First day of the calculation month, for example 1 March when WgCalcDate is 15 March.
		Dim mPerEddMonthBegin As Date = DateSerial(Year(mSalaryCalcDate), Month(mSalaryCalcDate), 1)
		' Last day of the month: the first of the next month minus one day. For 15 March that is 1
		' April less a day, 31 March. For December, month 13 rolls DateSerial over to 1 January of
		' the next year, so the end is 31 December.
		Dim mPerEddMonthEnd As Date = DateAdd("d", -1, DateSerial(Year(mSalaryCalcDate), Month(mSalaryCalcDate) + 1, 1))
		If bChekcOnlyLessCalcDate Then
			If CurrentDate < mPerEddMonthBegin Then
				If GenerateError Then
					Throw New ASException(String.Format(Resources.Resources.WOperDateMustBeGrateCalcDate, Operation), ControlName)
				End If
				IsNoError = False
			End If
		Else
			If CurrentDate < mPerEddMonthBegin OrElse CurrentDate > mPerEddMonthEnd Then
				If GenerateError Then
					' The message shows the calculation month by name together with its year,
					' taken from WgCalcDate.
					Throw New ASException(String.Format(Resources.Resources.WGOperInvalidDate, Operation, mSalaryCalcDate.MonthName(False, True) & " " & Year(mSalaryCalcDate)), ControlName)
				End If
				IsNoError = False
			End If
		End If
		Return IsNoError
	End Function

	''' <summary>
	''' Accepts only the strings "1" and "2". Any other value, including one with surrounding
	''' spaces, raises an ASException naming the bad value.
	''' </summary>
	Public Function CheckPaymentType(PaymentType As String) As Boolean
		Dim IsNoError As Boolean = True
		If Not PaymentType.Inlist("2", "1") Then
			IsNoError = False
			Throw New ASException(String.Format(Resources.Resources.WrongPaymentType, PaymentType))
		End If
		Return IsNoError
	End Function

	''' <summary>
	''' Overload with no arguments that checks the reverse relation: the salary calculation date
	''' itself must lie inside the current working period. It always throws rather than returning a
	''' flag, and unlike the checks above it is not bypassed in upgrade mode.
	''' </summary>
	Public Sub CheckWGCalcDate()
		Dim mSalaryCalcDate As Date = myBOS.Params.WgCalcDate.Value
		Dim mDateBegin, mDateEnd As Date
		Dim IsUserPeriod As Boolean
		GetWorkingPeriod(mDateBegin, mDateEnd, IsUserPeriod)
		If mSalaryCalcDate > mDateEnd OrElse mSalaryCalcDate < mDateBegin Then
			If IsUserPeriod Then
				Throw New ASException(String.Format(Resources.Resources.ErrCalcDateIsNotInUsetPeriod, mSalaryCalcDate.FormatDDMMYY(), myBOS.UserName, mDateBegin.FormatDDMMYY(), mDateEnd.FormatDDMMYY()))
			Else
				Throw New ASException(String.Format(Resources.Resources.ErrCalcDateIsNotInPeriod, mSalaryCalcDate.FormatDDMMYY(), mDateBegin.FormatDDMMYY(), mDateEnd.FormatDDMMYY()))
			End If
		End If
	End Sub

	''' <summary>
	''' A timesheet year is valid only when it equals the year of WgCalcDate. TabelCode is used only
	''' to build the error text.
	''' </summary>
	Public Function CheckTabelYear(TabelCode As String, TabelYear As Short, Optional GenerateError As Boolean = True, Optional ControlName As String = Nothing) As Boolean
		Dim IsNoError As Boolean = True
		If TabelYear <> Year(myBOS.Params.WgCalcDate.Value) Then
			If GenerateError Then
				Throw New ASException(String.Format(Resources.Resources.WgInvalidTabelYear, TabelCode, TabelYear, Year(myBOS.Params.WgCalcDate.Value)), ControlName)
			End If
			IsNoError = False
		End If
		Return IsNoError
	End Function

	''' <summary>
	''' Fills the three ByRef outputs. If the current user has a DateBegin setting, that user's
	''' begin and end dates are used and IsUserPeriod is True. Otherwise the global dates stored
	''' under id -1 are used.
	''' </summary>
	Public Sub GetWorkingPeriod(ByRef DateBegin As Date, ByRef DateEnd As Date, ByRef IsUserPeriod As Boolean)
		Dim ParObj As ParamManager = myBOS.Params
		Dim UserId As Short = myBOS.UserId
		Dim UserDateBegin As Date?

		Try
			' An ASException while reading the user's begin date is treated as today's date, which
			' also makes the period count as the user's own.
			UserDateBegin = ParObj.DateBegin(UserId)
		Catch E As ASException
			UserDateBegin = Today
		End Try

		' A Nothing begin date with no exception means the user has no personal period, which
		' selects the global branch.
		IsUserPeriod = UserDateBegin.HasValue
		If IsUserPeriod Then
			DateBegin = UserDateBegin.Value
			Try
				DateEnd = ParObj.DateEnd(UserId).Value
			Catch E As ASException
				' A failing user end date falls back to today, so the period runs from the user's
				' begin date through today.
				DateEnd = Today
			End Try
		Else
			' The global branch calls .Value directly, so both global dates must be present.
			DateBegin = ParObj.DateBegin(-1).Value
			DateEnd = ParObj.DateEnd(-1).Value
		End If

		ParObj = Nothing
	End Sub

#End Region

#Region "GetDocument"

	''' <summary>
	''' Guid.Empty is the signal GetDocumentByDocType uses to build a fresh, unsaved document
	''' instead of loading one. Unknown types return Nothing.
	''' </summary>
	Public Function CreateNewDocument(DocType As DocumentType) As Document
		Return GetDocumentByDocType(DocType, Guid.Empty)
	End Function

	''' <summary>
	''' Loads the stored document of the given type. With forCreateCopy the caller receives a Clone
	''' rather than the loaded instance itself, which is the basis for creating a copy. A Nothing
	''' result from an unsupported type is passed through without cloning.
	''' </summary>
	Public Function LoadDocument(DocType As DocumentType, mISN As Guid, Optional forCreateCopy As Boolean = False) As Document

		Dim myDOC As Document = GetDocumentByDocType(DocType, mISN)

		If myDOC IsNot Nothing AndAlso forCreateCopy Then
			Return myDOC.Clone()
		End If
		Return myDOC
	End Function

	''' <summary>
	''' Resolves the type from the stored row first. An ISN with no DOCUMENTS row yields type 0 and
	''' is rejected here, before any document object is built.
	''' </summary>
	Public Function LoadDocument(mISN As Guid, Optional forCreateCopy As Boolean = False) As Document
		Dim DocType As DocumentType = GetDocumentDocType(mISN)
		If DocType = 0 Then Throw New ASException(Core.Resources.InvalidDocISN)
		Return LoadDocument(DocType, mISN, forCreateCopy)
	End Function

	''' <summary>
	''' Reads fDOCTYPE as a byte, matching its storage as a tiny integer, and casts it to the
	''' enumeration. It returns 0 when no row matches, which callers treat as "not found".
	''' </summary>
	Friend Function GetDocumentDocType(mISN As Guid) As DocumentType
		Using SQLC As New SqlClient.SqlCommand
			SQLC.Connection = myBOS.Connection
			SQLC.CommandText = " SELECT fDOCTYPE FROM DOCUMENTS " &
							   " WHERE fISN = @ISN "
			With SQLC.Parameters
				.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
			End With
			Using SQLR = SQLC.ExecuteReader()
				Dim rd = SQLR
				If rd.Read() Then
					Return CType(rd.GetByte(rd.GetOrdinal("fDOCTYPE")), DocumentType)
				End If
				Return 0
			End Using
		End Using
	End Function

	Public Function GetDocNameByType(DocType As DocumentType) As String
		Return modDocs.DecodeDocType(DocType, True)
	End Function

	''' <summary>
	''' Central dispatch from enumeration value to concrete Document class. Each branch uses the
	''' one-argument constructor for a new document and the ISN overload to load an existing one.
	''' Adding a document type requires a new Case here, or loading it silently returns Nothing.
	''' </summary>
	Private Function GetDocumentByDocType(DocType As DocumentType, mISN As Guid) As Document
		Select Case DocType
			Case DocumentType.MemOrderDoc
				If mISN = Guid.Empty Then
					Return New MemOrder(myBOS)
				Else
					Return New MemOrder(myBOS, mISN)
				End If
			Case DocumentType.PayOrdDoc
				If mISN = Guid.Empty Then
					Return New PayOrd(myBOS)
				Else
					Return New PayOrd(myBOS, mISN)
				End If
			Case DocumentType.CashInDoc
				If mISN = Guid.Empty Then
					Return New CashIn(myBOS)
				Else
					Return New CashIn(myBOS, mISN)
				End If
			Case DocumentType.CashOutDoc
				If mISN = Guid.Empty Then
					Return New CashOut(myBOS)
				Else
					Return New CashOut(myBOS, mISN)
				End If
			Case DocumentType.MTIncomeRemDoc
				If mISN = Guid.Empty Then
					Return New MTIncomeRem(myBOS)
				Else
					Return New MTIncomeRem(myBOS, mISN)
				End If
			Case DocumentType.MTInvoiceDoc
				If mISN = Guid.Empty Then
					Return New MTInvoiceGE(myBOS)
				Else
					Return New MTInvoiceGE(myBOS, mISN)
				End If
			Case DocumentType.MTInvoiceUnitGEDoc
				If mISN = Guid.Empty Then
					Return New MTInvoiceUnitGE(myBOS)
				Else
					Return New MTInvoiceUnitGE(myBOS, mISN)
				End If
			Case DocumentType.MTInvoiceRetailDoc
				If mISN = Guid.Empty Then
					Return New MTInvoiceRetailGE(myBOS)
				Else
					Return New MTInvoiceRetailGE(myBOS, mISN)
				End If
			Case DocumentType.MTReturnToSupplierDoc
				If mISN = Guid.Empty Then
					Return New MTReturnToSupplierGE(myBOS)
				Else
					Return New MTReturnToSupplierGE(myBOS, mISN)
				End If
			Case DocumentType.MTIncomeDoc
				If mISN = Guid.Empty Then
					Return New MTIncomeGE(myBOS)
				Else
					Return New MTIncomeGE(myBOS, mISN)
				End If
			Case DocumentType.MTMoveDoc
				If mISN = Guid.Empty Then
					Return New MTMoveGE(myBOS)
				Else
					Return New MTMoveGE(myBOS, mISN)
				End If
			Case DocumentType.MTReturnFromCustomerDoc
				If mISN = Guid.Empty Then
					Return New MTReturnFromCustomer(myBOS)
				Else
					Return New MTReturnFromCustomer(myBOS, mISN)
				End If
			Case DocumentType.InvoiceForPayDoc
				If mISN = Guid.Empty Then
					Return New InvoiceForPay(myBOS)
				Else
					Return New InvoiceForPay(myBOS, mISN)
				End If
			Case DocumentType.MTExpenseDoc
				If mISN = Guid.Empty Then
					Return New MTExpense(myBOS)
				Else
					Return New MTExpense(myBOS, mISN)
				End If
			Case DocumentType.CurrencyConversionDoc
				If mISN = Guid.Empty Then
					Return New CurrencyConversion(myBOS)
				Else
					Return New CurrencyConversion(myBOS, mISN)
				End If
			Case DocumentType.QWIncomeDoc
				If mISN = Guid.Empty Then
					Return New QWIncome(myBOS)
				Else
					Return New QWIncome(myBOS, mISN)
				End If
			Case DocumentType.QWIncomeRemDoc
				If mISN = Guid.Empty Then
					Return New QWIncomeRem(myBOS)
				Else
					Return New QWIncomeRem(myBOS, mISN)
				End If
			Case DocumentType.QWExploitDoc
				If mISN = Guid.Empty Then
					Return New QWExploit(myBOS)
				Else
					Return New QWExploit(myBOS, mISN)
				End If
			Case DocumentType.QWMoveDoc
				If mISN = Guid.Empty Then
					Return New QWMove(myBOS)
				Else
					Return New QWMove(myBOS, mISN)
				End If
			Case DocumentType.QWOffDoc
				If mISN = Guid.Empty Then
					Return New QWOff(myBOS)
				Else
					Return New QWOff(myBOS, mISN)
				End If
			Case DocumentType.MTRevaluationDoc
				If mISN = Guid.Empty Then
					Return New MTRevaluation(myBOS)
				Else
					Return New MTRevaluation(myBOS, mISN)
				End If
			Case DocumentType.MTVATCorrectionDoc
				If mISN = Guid.Empty Then
					Return New MTVATCorrection(myBOS)
				Else
					Return New MTVATCorrection(myBOS, mISN)
				End If
			Case DocumentType.MTOverheadExpDoc
				If mISN = Guid.Empty Then
					Return New MTOverheadExp(myBOS)
				Else
					Return New MTOverheadExp(myBOS, mISN)
				End If
			Case DocumentType.MTImportDeclarationDoc
				If mISN = Guid.Empty Then
					Return New MTImportDeclaration(myBOS)
				Else
					Return New MTImportDeclaration(myBOS, mISN)
				End If
			Case DocumentType.MTStockTakingDoc
				If mISN = Guid.Empty Then
					Return New MTStockTaking(myBOS)
				Else
					Return New MTStockTaking(myBOS, mISN)
				End If
			Case DocumentType.MTComplectationDoc
				If mISN = Guid.Empty Then
					Return New MTComplectation(myBOS)
				Else
					Return New MTComplectation(myBOS, mISN)
				End If
			Case DocumentType.MTDeComplectationDoc
				If mISN = Guid.Empty Then
					Return New MTDecomplectation(myBOS)
				Else
					Return New MTDecomplectation(myBOS, mISN)
				End If
			Case DocumentType.FAStockTakingDoc
				If mISN = Guid.Empty Then
					Return New FAStockTaking(myBOS)
				Else
					Return New FAStockTaking(myBOS, mISN)
				End If
			Case DocumentType.ReceivedServiceDoc
				If mISN = Guid.Empty Then
					Return New ReceivedService(myBOS)
				Else
					Return New ReceivedService(myBOS, mISN)
				End If
			Case DocumentType.SyntAccRevaluationDoc
				If mISN = Guid.Empty Then
					Return New SyntAccRevaluation(myBOS)
				Else
					Return New SyntAccRevaluation(myBOS, mISN)
				End If
			Case DocumentType.PartnerRevaluationDoc
				If mISN = Guid.Empty Then
					Return New PartnerRevaluation(myBOS)
				Else
					Return New PartnerRevaluation(myBOS, mISN)
				End If
			Case DocumentType.SyntAccPartGroupRevaluationDoc
				If mISN = Guid.Empty Then
					Return New SyntAccPartGroupRevaluation(myBOS)
				Else
					Return New SyntAccPartGroupRevaluation(myBOS, mISN)
				End If
			Case DocumentType.ReconciliationDoc
				If mISN = Guid.Empty Then
					Return New Reconciliation(myBOS)
				Else
					Return New Reconciliation(myBOS, mISN)
				End If
			' This type is served by the InvNum class rather than a class named after the type.
			Case DocumentType.FAPUR_PurchaseDoc
				If mISN = Guid.Empty Then
					Return New InvNum(myBOS)
				Else
					Return New InvNum(myBOS, mISN)
				End If
			Case DocumentType.FAPPP_PurchasePuttingDoc
				If mISN = Guid.Empty Then
					Return New FAPPP_PurchasePutting(myBOS)
				Else
					Return New FAPPP_PurchasePutting(myBOS, mISN)
				End If
			Case DocumentType.FAAMT_AmortisationDoc
				If mISN = Guid.Empty Then
					Return New FAAMT_Amortisation(myBOS)
				Else
					Return New FAAMT_Amortisation(myBOS, mISN)
				End If
			Case DocumentType.FAMOV_MovementDoc
				If mISN = Guid.Empty Then
					Return New FAMOV_Movement(myBOS)
				Else
					Return New FAMOV_Movement(myBOS, mISN)
				End If
			Case DocumentType.FAPIO_PuttingIntoOperationDoc
				If mISN = Guid.Empty Then
					Return New FAPIO_PuttingIntoOperation(myBOS)
				Else
					Return New FAPIO_PuttingIntoOperation(myBOS, mISN)
				End If
			Case DocumentType.FARIO_ReturnInOperationDoc
				If mISN = Guid.Empty Then
					Return New FARIO_ReturnInOperation(myBOS)
				Else
					Return New FARIO_ReturnInOperation(myBOS, mISN)
				End If
			Case DocumentType.FATMP_TemporaryDemountingDoc
				If mISN = Guid.Empty Then
					Return New FATMP_TemporaryDemounting(myBOS)
				Else
					Return New FATMP_TemporaryDemounting(myBOS, mISN)
				End If
			Case DocumentType.FAREC_ReconstructionDoc
				If mISN = Guid.Empty Then
					Return New FAREC_Reconstruction(myBOS)
				Else
					Return New FAREC_Reconstruction(myBOS, mISN)
				End If
			Case DocumentType.FARVL_RevaluationDoc
				If mISN = Guid.Empty Then
					Return New FARVL_Revaluation(myBOS)
				Else
					Return New FARVL_Revaluation(myBOS, mISN)
				End If
			Case DocumentType.FAPRT_PartialLiquidationDoc
				If mISN = Guid.Empty Then
					Return New FAPRT_PartialLiquidation(myBOS)
				Else
					Return New FAPRT_PartialLiquidation(myBOS, mISN)
				End If
			Case DocumentType.FASTR_StartDateDoc
				If mISN = Guid.Empty Then
					Return New FASTR_StartDate(myBOS)
				Else
					Return New FASTR_StartDate(myBOS, mISN)
				End If
			Case DocumentType.FAOFF_WriteOffDoc
				If mISN = Guid.Empty Then
					Return New FAOFF_WriteOff(myBOS)
				Else
					Return New FAOFF_WriteOff(myBOS, mISN)
				End If
			Case DocumentType.WG_ConstFeeHoldDoc
				If mISN = Guid.Empty Then
					Return New WG_ConstFeeHold(myBOS)
				Else
					Return New WG_ConstFeeHold(myBOS, mISN)
				End If
			Case DocumentType.WG_AutoFeeHoldDoc
				If mISN = Guid.Empty Then
					Return New WG_AutoFeeHold(myBOS)
				Else
					Return New WG_AutoFeeHold(myBOS, mISN)
				End If
			Case DocumentType.WG_SocBenefitCalcDoc
				If mISN = Guid.Empty Then
					Return New WG_SocBenefitCalc(myBOS)
				Else
					Return New WG_SocBenefitCalc(myBOS, mISN)
				End If
			Case DocumentType.WG_AbsencesDoc
				If mISN = Guid.Empty Then
					Return New WG_Absences(myBOS)
				Else
					Return New WG_Absences(myBOS, mISN)
				End If
			Case DocumentType.WG_PaymentDoc
				If mISN = Guid.Empty Then
					Return New WG_Payments(myBOS)
				Else
					Return New WG_Payments(myBOS, mISN)
				End If
			Case DocumentType.WG_PaymentsFromAccDoc
				If mISN = Guid.Empty Then
					Return New WG_PaymentsFromAccount(myBOS)
				Else
					Return New WG_PaymentsFromAccount(myBOS, mISN)
				End If
			Case DocumentType.WG_SyntEntriesDoc
				If mISN = Guid.Empty Then
					Return New WG_SyntEntries(myBOS)
				Else
					Return New WG_SyntEntries(myBOS, mISN)
				End If
			' The HR order classes take an extra string argument, passed here as an empty string
			' in both the new and the load case.
			Case DocumentType.HR_InOrderDoc
				If mISN = Guid.Empty Then
					Return New HR_InOrder(myBOS, "")
				Else
					Return New HR_InOrder(myBOS, mISN, "")
				End If
			Case DocumentType.HR_TransferOrderDoc
				If mISN = Guid.Empty Then
					Return New HR_TransferOrder(myBOS, "")
				Else
					Return New HR_TransferOrder(myBOS, mISN, "")
				End If
			Case DocumentType.HR_OffOrderDoc
				If mISN = Guid.Empty Then
					Return New HR_OffOrder(myBOS, "")
				Else
					Return New HR_OffOrder(myBOS, mISN, "")
				End If
			Case DocumentType.WG_AffirmWages
				If mISN = Guid.Empty Then
					Return New WG_AffirmWages(myBOS)
				Else
					Return New WG_AffirmWages(myBOS, mISN)
				End If
			' Unlisted types, including 0, produce Nothing instead of an exception.
			Case Else
				Return Nothing
		End Select
	End Function

	''' <summary>
	''' True when another non-deleted document of the same type has the same trimmed number within
	''' the same calendar year of its date. Excluding mISN lets an existing document be re-saved
	''' under its own number without clashing with itself. The uniqueness is per year, so the same
	''' number in different years does not count.
	''' </summary>
	Public Function ExistsDocByNumber(DocType As DocumentType, DocNum As String, dDate As Date, mISN As Guid) As Boolean
		Using SQLC As New SqlClient.SqlCommand
			SQLC.Connection = myBOS.Connection
			SQLC.CommandTimeout = myBOS.ReportQueryTimeout
			SQLC.CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS " &
								" WHERE fDOCTYPE = @DocType AND fDOCNUM = @DocNum " &
								"   AND year(fDATE) = @DocYear AND NOT fISN = @ISN " &
								"   AND NOT fDOCSTATE = " & DocumentState.Deleted & ") " &
								" SELECT 1 ELSE SELECT 0 "
			With SQLC.Parameters
				.Add("@DocType", SqlDbType.TinyInt).Value = DocType
				.Add("@DocNum", SqlDbType.NVarChar, 13).Value = DocNum.Trim
				.Add("@DocYear", SqlDbType.SmallInt).Value = Year(dDate)
				.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
			End With
			' The batch always selects exactly one value, 1 or 0, so ExecuteScalar never returns
			' Nothing here.
			Return CShort(SQLC.ExecuteScalar) > 0
		End Using
	End Function

	''' <summary>
	''' Finds a document by exact type, date and trimmed number, with no document-state filter, so
	''' deleted documents can match. TOP(1) picks one of several matches with no defined order.
	''' Guid.Empty means no match.
	''' </summary>
	Public Function GetDocISNByTypeDateAndNumber(DocType As DocumentType, DocDate As DateTime, DocNum As String) As Guid
		Using SQLC As New SqlClient.SqlCommand
			SQLC.Connection = myBOS.Connection
			SQLC.CommandTimeout = myBOS.ReportQueryTimeout
			SQLC.CommandText = " SELECT TOP(1) fISN FROM DOCUMENTS " &
							   " WHERE fDOCTYPE = @DocType AND fDATE = @Date AND fDOCNUM = @DocNum "
			With SQLC.Parameters
				.Add("@DocType", SqlDbType.TinyInt).Value = DocType
				' The date is sent as SmallDateTime, so the comparison with fDATE works at that
				' type's minute precision.
				.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
				.Add("@DocNum", SqlDbType.NVarChar, 13).Value = DocNum.Trim
			End With
			Using SQLR As SqlClient.SqlDataReader = SQLC.ExecuteReader()
				If SQLR.Read Then Return SQLR.GetGuid(0)
			End Using
		End Using
		Return Guid.Empty
	End Function

	''' <summary>
	''' Same per-year duplicate rule as ExistsDocByNumber, narrowed further to documents whose
	''' stored cash desk equals the trimmed CashDesk. The value compared is what
	''' dbo.asf_GetRekvValue returns for fBODY with the key 'CASH'. This lets each cash desk keep
	''' its own number sequence.
	''' </summary>
	Public Function ExistsCashDeskDocByNumber(DocType As DocumentType, DocNum As String, dDate As Date, CashDesk As String, mISN As Guid) As Boolean
		Using SQLC As New SqlClient.SqlCommand
			With SQLC
				.Connection = myBOS.Connection
				.CommandTimeout = myBOS.ReportQueryTimeout
				.CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS " &
								" WHERE fDOCTYPE = @DocType AND fDOCNUM = @DocNum " &
								"   AND year(fDATE) = @DocYear AND NOT fISN = @ISN " &
								"   AND NOT fDOCSTATE = " & DocumentState.Deleted &
								"   AND dbo.asf_GetRekvValue(fBODY, '" & "Cash".ToUpper() & "') = @CashDesk ) " &
								" SELECT 1 ELSE SELECT 0 "
				.Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocType
				.Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = DocNum.Trim
				.Parameters.Add("@DocYear", SqlDbType.SmallInt).Value = Year(dDate)
				.Parameters.Add("@CashDesk", SqlDbType.NVarChar, 8).Value = CashDesk.Trim
				.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
			End With
			Return CShort(SQLC.ExecuteScalar) > 0
		End Using
	End Function

	''' <summary>
	''' Reports whether any other document is based on BaseISN, excluding mISN itself. By default
	''' deleted documents are ignored. With IsFullDelete they count too, so a document referenced
	''' even by deleted ones is reported as still in use.
	''' </summary>
	Public Function ExistsDocByBaseISN(mISN As Guid, BaseISN As Guid, Optional IsFullDelete As Boolean = False) As Boolean
		Using SQLC As New SqlClient.SqlCommand
			With SQLC
				.Connection = myBOS.Connection
				.CommandTimeout = myBOS.ReportQueryTimeout
				' The query hint forces the I_fBASEISN index, so that index must exist in the
				' database or the query fails.
				.CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS WITH (INDEX = I_fBASEISN) " &
							   " WHERE fBASEISN = @BaseISN AND NOT fISN = @ISN " &
								If(Not IsFullDelete, "   AND NOT fDOCSTATE = " & DocumentState.Deleted, "") & " ) " &
								" SELECT 1 ELSE SELECT 0 "
				.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
				.Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
			End With
			Return CShort(SQLC.ExecuteScalar) > 0
		End Using
	End Function
#End Region

End Class
