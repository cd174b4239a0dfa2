' Keeps an incoming-materials document: header fields plus a list of specification rows, each with
' department, responsible employee, material, quantity, price and amount. Header fields travel
' through FillBody/ParseBody, while rows are read and written with stored procedures keyed by the
' document ISN. Store checks the rows, optionally regenerates entries, posts rows to QWEngine as
' parties and income movements, rewrites the row table when the document is new, draft or deleted,
' and finally calls the base Store. StateNewOrDraftOrDeleted is computed after construction and
' loading, and it decides both cache-relevance checking in validators and whether rows are
' re-resolved and rewritten.
Imports System.Data.SqlClient
Imports System.Text
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports Exc = QuataVik.Accountant.BusinessObjects.Exchange

Public Class QWIncomeRem
	Inherits Document

	#Region "Fields"

	Private _Department As String = ""

	Public Property Department() As String
		Get
			Return _Department
		End Get
		Set(ByVal Value As String)
			_Department = Value
		End Set
	End Property


	''' <summary>
	''' Not written to the body; GettingIdentifiersFromCodes maps this code to EmplIDRespIn, and
	''' GettingCodesFromIdentifiers maps it back.
	''' </summary>
	Private _ResponsePersonCode As String = ""

	Public Property ResponsePersonCode() As String
		Get
			Return _ResponsePersonCode
		End Get
		Set(ByVal Value As String)
			_ResponsePersonCode = Value
		End Set
	End Property


	''' <summary>
	''' Not written to the body; it is mapped to and from PartnerID, and in Store it also refreshes
	''' PartnerName from the partner cache.
	''' </summary>
	Private _PartnerCode As String = ""

	Public Property PartnerCode() As String
		Get
			Return _PartnerCode
		End Get
		Set(ByVal Value As String)
			_PartnerCode = Value
		End Set
	End Property


	''' <summary>
	''' Holds the string form of a QWMTIncomeRemCreateTypes value; the ClosingYear value blocks
	''' turning a stored, posted document back into a draft.
	''' </summary>
	Private _CreateType As String = ""

	Public Property CreateType() As String
		Get
			Return _CreateType
		End Get
		Set(ByVal Value As String)
			_CreateType = Value
		End Set
	End Property


	''' <summary>
	''' Persisted in the body under the key "MaxRowID"; apart from ParseBody and Clone, nothing in
	''' this class assigns it.
	''' </summary>
	Private _MaxRowId As Integer
	''' <summary> The identifier of current added row </summary>
	Property MaxRowId() As Integer
		Get
			Return _MaxRowId
		End Get
		Set(value As Integer)
			_MaxRowId = value
		End Set
	End Property


	''' <summary>
	''' Rows are owned by this document: Load appends to it and Store writes it back in list order.
	''' </summary>
	Private _MTList As List(Of QWIncomeRemSpecificationRow)
	Public Property MTList() As List(Of QWIncomeRemSpecificationRow)
		Get
			Return _MTList
		End Get
		Set(Value As List(Of QWIncomeRemSpecificationRow))
			_MTList = Value
		End Set
	End Property

#End Region

#Region "Constructors"

	Public Sub New(BOS As BusinessObjectsServer)
		' Guid.Empty means a new document, so nothing is loaded.
		Me.New(BOS, Guid.Empty)
	End Sub

	Public Sub New(BOS As BusinessObjectsServer, mISN As Guid)
		MyBase.New(BOS, True, "")
		' Default for new documents; ParseBody overwrites it when a stored document is loaded.
		_CreateType = CStr(QWMTIncomeRemCreateTypes.Manual)
		CurrCode = BOS.NCC()
		' Must exist before Load, which tests Count and appends rows.
		MTList = New List(Of QWIncomeRemSpecificationRow)
		If mISN <> Guid.Empty Then
			Load(mISN)
		End If
		' Runs after Load so that StoredInDb and IsDraftOrDeleted reflect the loaded state.
		ReloadCaches()
	End Sub

	Private Sub ReloadCaches()
		' Computed once; Store relies on this value rather than rechecking, so a state change made
		' after construction is not seen there.
		StateNewOrDraftOrDeleted = Not StoredInDb OrElse IsDraftOrDeleted
		CheckDBCacheRelevance = StateNewOrDraftOrDeleted
		' Validators pass CheckDBCacheRelevance to cache lookups, so for editable documents each
		' lookup checks the database; for posted documents the three caches are refreshed once
		' here instead.
		If Not CheckDBCacheRelevance Then
			BOS.Cache.FADepartments.ReloadIfNecessary()
			BOS.Cache.Employees.ReloadIfNecessary()
			BOS.Cache.Materials.ReloadIfNecessary()
		End If
	End Sub

#End Region

#Region "Methods"

	''' <summary>
	''' Keys must match those in ParseBody exactly, including the capitalisation of "MaxRowID".
	''' </summary>
	Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
		bodyWriter.WriteString("CreateType", CreateType)
		bodyWriter.WriteString("Department", Department)
		bodyWriter.WriteInteger("MaxRowID", MaxRowId)
	End Sub

	Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
		With bodyReader
			CreateType = .GetString("CreateType")
			Department = .GetString("Department")
			MaxRowId = .GetInteger("MaxRowID")
		End With
	End Sub

	Protected Overrides Sub GettingCodesFromIdentifiers()
		PartnerCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
		ResponsePersonCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespIn, Nothing)
	End Sub

	Protected Overrides Sub GettingIdentifiersFromCodes()
		PartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
		EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, ResponsePersonCode, Nothing)
		' The header total is recomputed from the rows whenever IDs are resolved, e.g. rows with
		' Summa 10.50 and 4.50 give Summ = 15.00.
		Summ = CalcMTListSumm()
	End Sub

	''' <summary>
	''' The base load runs first; rows are then read only if the list is empty, so loading into an
	''' object that already holds rows keeps them and appends no duplicates.
	''' </summary>
	Public Overrides Sub Load(mISN As Guid)
		MyBase.Load(mISN)
		If MTList.Count = 0 Then
			Using cmd As New SqlCommand
				cmd.Connection = BOS.Connection
				cmd.CommandType = CommandType.StoredProcedure
				cmd.CommandText = "asp_LoadQWIncomeRemList"
				With cmd
					.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
					Using rdr As SqlDataReader = cmd.ExecuteReader
						With rdr
							' Ordinals are resolved once before the loop; GetOrdinal throws if the
							' procedure returns no column of that name.
							Dim Department = .GetOrdinal("fDEPARTMENT")
							Dim EmplID = .GetOrdinal("fEMPLID")
							Dim EmplCode = .GetOrdinal("fEMPLCODE")
							Dim MTID = .GetOrdinal("fMTID")
							Dim MTName = .GetOrdinal("fMTNAME")
							Dim FullCaption = .GetOrdinal("fFULLCAPTION")
							Dim UnitBrief = .GetOrdinal("fUNITBRIEF")
							Dim Cost = .GetOrdinal("fCOST")
							Dim Quantity = .GetOrdinal("fQUANTITY")
							Dim Summa = .GetOrdinal("fSUMMA")

							Dim RowID = .GetOrdinal("fROWID")
							Dim RowNum = .GetOrdinal("fROWNUM")
							Dim MTCode = .GetOrdinal("fMTCODE")
							Dim UnitFraction = .GetOrdinal("fUNITFRACTION")

							Dim MTRow As QWIncomeRemSpecificationRow
							While .Read
								' The typed getters need exact column types (smallint row number,
								' int IDs, decimal amounts) and throw on a NULL value; the row
								' gets Me as owner so its validators can reach the server and
								' cache flag.
								MTRow = New QWIncomeRemSpecificationRow(Me)

								MTRow.RowNum = .GetInt16(RowNum)
								MTRow.Department = .GetString(Department)

								MTRow.EmployeeID = .GetInt32(EmplID)
								MTRow.EmployeeCode = .GetString(EmplCode)

								MTRow.MTID = .GetInt32(MTID)
								MTRow.MTName = .GetString(MTName)
								MTRow.FullName = .GetString(FullCaption)
								MTRow.UnitBrief = .GetString(UnitBrief)
								MTRow.Cost = .GetDecimal(Cost)
								MTRow.Quantity = .GetDecimal(Quantity)
								MTRow.Summa = .GetDecimal(Summa)

								MTRow.RowID = .GetInt32(RowID)
								MTRow.MTCode = .GetString(MTCode)
								MTRow.UnitFraction = .GetBoolean(UnitFraction)

								MTList.Add(MTRow)
							End While
						End With
					End Using
				End With
			End Using
		End If

	End Sub

	Public Overrides Sub Store(ByVal sr As StoreRequest)

		RemoveIllegalChars()
		QWEngine.Initialize()

		' Only a non-draft save requires at least one row; drafts may be empty.
		If (Not sr.MakeDraft) AndAlso MTList.Count = 0 Then
			Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Resources.Resources.MTLIST), "MTList")
		End If

		' The date is checked against the working period before anything is posted or written.
		BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")

		Summ = CalcMTListSumm()
		Dim mMTID As Integer
		Dim mMTISN As Guid
		Dim mPartnerID As Integer

		' An unknown partner code leaves PartnerName unchanged.
		If Not String.IsNullOrWhiteSpace(PartnerCode) Then
			Dim Partner = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
			If Partner IsNot Nothing Then
				PartnerName = Partner.Caption
			End If
		End If

		' For editable documents every row's employee and material IDs are re-resolved from their
		' codes before validation.
		If StateNewOrDraftOrDeleted Then
			'Проверка по умолчанию, 
			'Если ввели неверно код материала, то найдется первый подходящий
			BOS.Cache.QntUnits.ReloadIfNecessary()
			BOS.Cache.Materials.ReloadIfNecessary()
			BOS.Cache.Employees.ReloadIfNecessary()

			' Declared once outside the loop and passed to each material lookup; when set, the
			' unit's Fraction flag is copied to UnitFraction, which ValidateQuantity uses to
			' reject fractional quantities.
			Dim mtr As Directories.MaterialsCacheRow = Nothing
			For Each row In Me.MTList
				row.EmployeeID = GetEmployeeIdFromCode(BOS, row.EmployeeCode, Nothing, False)
				row.MTID = GetMaterialIdFromCode(BOS, row.MTCode, mtr, False)

				If mtr IsNot Nothing Then
					Dim qu = BOS.Cache.QntUnits.GetQntUnitByCode(mtr.Unit, False)
					If qu IsNot Nothing Then
						row.UnitFraction = qu.Fraction
					End If
				End If
			Next

			' Runs the registered property validators over every row after IDs and UnitFraction
			' have been refreshed.
			DocumentGridRow.ValidateList(MTList, Nothing, False)
		End If

		' The entry list is replaced only when regeneration is requested and the regeneration
		' check passes; otherwise existing entries stay.
		If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then

			Dim newEntries = GenerateSystemEntries()

			SetNewEntryList()
			For Each entry In newEntries
				AddNewEntry(entry)
			Next
		End If

		' When ProcessStoreMode returns True, posting, row writes and the base Store are all
		' skipped.
		If Not ProcessStoreMode(sr) Then

			' An order number is assigned for a new document or when its date has changed.
			If Not StoredInDb OrElse DocDate <> OldDocDate Then
				DocOrderNum = GetDocOrderNum()
			End If

			' Existing rows are removed first because the block at the end re-inserts the whole
			' list; without this a stored document would get duplicate rows.
			If StoredInDb AndAlso StateNewOrDraftOrDeleted Then
				DeleteQWIncomeRemList()
			End If

			' Turning a stored, posted document into a draft deletes its transactions, except for
			' ClosingYear documents, which raise an error instead.
			If sr.MakeDraft AndAlso (Not IsDraftOrDeleted) AndAlso StoredInDb Then
				'если пытаемся сохранить в проект документ любого класса кроме 
				'прихода с нулевой себестоимостью, то удаляем все проводки документа
				' в противном случае - перевод в проект не разрешен и генерируется ошибка
				If CreateType = CStr(QWMTIncomeRemCreateTypes.ClosingYear) Then
					Throw New ASException(Resources.Resources.ArchivationMTQWRemDraftNotPermitted)
				Else
					QWEngine.DeleteTrans(True)
				End If
			End If

			If MTList.Count <> 0 Then

				mPartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
				'Проведение по складу'
				'Мы используем проведения заново, если документ только изменен или если документ еще ранее не проводился
				If (Not sr.MakeDraft) AndAlso IsDraftOrDeleted Then

					For Each Row In MTList
						mMTISN = ISN
						mMTID = Row.RowID

						'Создаем партию МЦ
						'Приход'
						QWEngine.CreateQWParty(Row.MTID, DocDate, mPartnerID, Row.Cost, Row.Cost, False, mMTISN, mMTID, mMTISN, mMTID, False, Guid.Empty)
						'Перемещение партии на приход МЦ
						QWEngine.QWIncome(Row.Department, Row.EmployeeID, mMTISN, mMTID, CurrCode, Row.MTID, Row.Quantity,
										  Row.Summa, Row.Summa, Row.RowID, mPartnerID, "", "QWE")
					Next
				ElseIf Not sr.MakeDraft Then

					'Проведение по складу'
					'Мы используем проведения заново, если документ только изменен или если документ еще ранее не проводился
					Dim _RowID = 0
					' For a non-draft save of an already posted document, a new document creates
					' parties and movements, while a stored one only updates the partner on
					' existing parties.
					For Each Row In MTList
						mMTISN = ISN
						mMTID = Row.RowID
						'Создаем партию МЦ'
						If Not StoredInDb Then
							' In archivation mode RowIDs are renumbered from zero in list order,
							' e.g. three rows get 0, 1 and 2, and that number becomes the party
							' key.
							If BOS.ArchivationMode Then
								Row.RowID = _RowID
								mMTID = Row.RowID
								_RowID += 1
							End If

							QWEngine.CreateQWParty(Row.MTID, DocDate, mPartnerID, Row.Cost, Row.Cost, False, mMTISN, mMTID, mMTISN, mMTID, False, Guid.Empty)
							QWEngine.QWIncome(Row.Department, Row.EmployeeID, mMTISN, mMTID, CurrCode, Row.MTID, Row.Quantity,
											  Row.Summa, Row.Summa, Row.RowID, mPartnerID, "", "QWE")
						Else
							QWEngine.UpdateQWParty(mPartnerID, Row.RowID)
						End If
					Next

					' Stored documents also get the partner updated on their header rows.
					If StoredInDb Then
						QWEngine.UpdateQWHIRows(mPartnerID, "")
					End If

				End If
			End If

			' RowNum is written from list position starting at 0, not from each row's RowNum
			' property; Department is sent as a three-character NChar.
			If StateNewOrDraftOrDeleted Then
				'Добавляем строки
				Dim RowNum As Int16 = 0

				For Each Row In MTList
					Using cmd As New SqlCommand
						cmd.Connection = BOS.Connection
						cmd.CommandType = CommandType.StoredProcedure
						cmd.CommandText = "asp_addQWIncomeRemList"
						With cmd
							.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
							.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Row.Department
							.Parameters.Add("@EmplID", SqlDbType.Int).Value = Row.EmployeeID
							.Parameters.Add("@MTID", SqlDbType.Int).Value = Row.MTID
							.Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = RowNum
							.Parameters.Add("@Cost", SqlDbType.Money).Value = Row.Cost
							.Parameters.Add("@Quantity", SqlDbType.Money).Value = Row.Quantity
							.Parameters.Add("@Summa", SqlDbType.Money).Value = Row.Summa

							.Parameters.Add("@RowID", SqlDbType.Int).Value = Row.RowID
							RowNum += 1

							.ExecuteNonQuery()
						End With
					End Using
				Next
			End If

			' The base Store runs last, after all warehouse and row writes.
			MyBase.Store(sr)
		End If

	End Sub

	''' <summary>
	''' Returns 0 for an empty list.
	''' </summary>
	Private Function CalcMTListSumm() As Decimal
		Dim Sum As Decimal = 0
		For Each MTRow In MTList
			Sum += MTRow.Summa
		Next

		Return Sum
	End Function

	''' <summary>
	''' Only a full delete removes the row table; a plain delete keeps the rows.
	''' </summary>
	Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
		If IsFullDelete Then
			DeleteQWIncomeRemList()
		End If
		MyBase.Delete(IsFullDelete)
	End Sub

	Private Sub DeleteQWIncomeRemList()
		Using cmd As New SqlCommand
			cmd.Connection = BOS.Connection
			cmd.CommandType = CommandType.StoredProcedure
			cmd.CommandText = "asp_deleteQWIncomeRemList"
			With cmd
				.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
				.ExecuteNonQuery()
			End With
		End Using
	End Sub

	''' <summary>
	''' Builds a new unsaved document: ISN, CreateType, Summ and PartnerName are not copied, so
	''' CreateType reverts to Manual from the constructor.
	''' </summary>
	Friend Overrides Function Clone() As Document
		Dim doc = New QWIncomeRem(BOS)
		doc.DocDate = DocDate
		doc.Department = Department
		doc.ResponsePersonCode = ResponsePersonCode
		doc.PartnerCode = PartnerCode
		doc.Comment = Comment
		doc.MaxRowId = MaxRowId
		For Each MTRow As QWIncomeRemSpecificationRow In MTList
			Dim NewMTRow As New QWIncomeRemSpecificationRow(doc)
			MTRow.Clone(NewMTRow)
			doc.MTList.Add(NewMTRow)
		Next
		Return doc
	End Function

 
	''' <summary>
	''' Exports codes rather than IDs: RowID, EmployeeID and MTID are not included in the exchange
	''' rows.
	''' </summary>
	Public Overrides Function PrepareToExport() As ExchangeBase()

		Dim exchObject As New Exc.QWIncomeRem()
		With exchObject
			.DocumentNumber = DocNum
			.DocumentDate = DocDate
			.Department = Department
			.MTResponsiblePerson = ResponsePersonCode
			.PartnerCode = PartnerCode
			.Comment = Comment
			.Specification = New List(Of Exc.QWIncomeRemSpecificationRow)()
			Dim exchangeRow As Exc.QWIncomeRemSpecificationRow
			For Each row As QWIncomeRemSpecificationRow In Me.MTList
				exchangeRow = New Exc.QWIncomeRemSpecificationRow()
				exchangeRow.Department = row.Department
				exchangeRow.MTResponsiblePerson = row.EmployeeCode
				exchangeRow.Code = row.MTCode
				exchangeRow.Quantity = row.Quantity
				exchangeRow.Price = row.Cost
				exchangeRow.Amount = row.Summa
				.Specification.Add(exchangeRow)
			Next
			' IsDraftOrDeleted is True for deleted documents too, so a deleted document is
			' exported with IsDraft set as well as IsDeleted.
			.IsDraft = IsDraftOrDeleted
			.IsDeleted = IsDeleted
		End With

		Return {exchObject}

	End Function

	''' <summary>
	''' Grid row for one material line; setters that change a value reset the force-validation bit
	''' for the name used as a key in the shared constructor.
	''' </summary>
	Public Class QWIncomeRemSpecificationRow
		Inherits DocumentGridRow

		Private _department As String = String.Empty
		<DocumentGridColumn("Department")> _
		Public Property Department() As String
			Get
				Return _department
			End Get
			Set(ByVal Value As String)
				If _department <> Value Then
					ResetForceValidationBit("Department")
					_department = Value
				End If
			End Set
		End Property

		''' <summary>
		''' No validation reset here; Store derives this ID from EmployeeCode.
		''' </summary>
		Private _EmployeeID As Integer
		<DocumentGridColumn("EmployeeID")> _
		Public Property EmployeeID() As Integer
			Get
				Return _EmployeeID
			End Get
			Set(ByVal Value As Integer)
				_EmployeeID = Value
			End Set
		End Property

		Private _employeeCode As String = String.Empty
		<DocumentGridColumn("EmployeeCode")> _
		Public Property EmployeeCode() As String
			Get
				Return _employeeCode
			End Get
			Set(ByVal Value As String)
				If _employeeCode <> Value Then
					ResetForceValidationBit("EmployeeCode")
					_employeeCode = Value
				End If
			End Set
		End Property

		Private _mtCode As String = String.Empty
		<DocumentGridColumn("Code")> _
		Public Property MTCode() As String
			Get
				Return _mtCode
			End Get
			Set(ByVal Value As String)
				If _mtCode <> Value Then
					ResetForceValidationBit("MTCode")
					_mtCode = Value
				End If
			End Set
		End Property

		Private _RowNum As Int16
		<DocumentGridColumn("RowNum")> _
		Public Property RowNum() As Int16
			Get
				Return _RowNum
			End Get
			Set(ByVal Value As Int16)
				_RowNum = Value
			End Set
		End Property

		''' <summary>
		''' Stays -1 until Load or Store resolves it from MTCode.
		''' </summary>
		Private _MTID As Integer = -1
		<DocumentGridColumn("MTID")> _
		Public Property MTID() As Integer
			Get
				Return _MTID
			End Get
			Set(ByVal Value As Integer)
				_MTID = Value
			End Set
		End Property

		Private _quantity As Decimal
		<DocumentGridColumn("QTY")> _
		Public Property Quantity() As Decimal
			Get
				Return _quantity
			End Get
			Set(ByVal Value As Decimal)
				If _quantity <> Value Then
					ResetForceValidationBit("Quantity")
					_quantity = Value
				End If
			End Set
		End Property

		Private _cost As Decimal
		<DocumentGridColumn("Cost")> _
		Public Property Cost() As Decimal
			Get
				Return _cost
			End Get
			Set(ByVal Value As Decimal)
				If _cost <> Value Then
					ResetForceValidationBit("Cost")
					_cost = Value
				End If
			End Set
		End Property

		Private _summa As Decimal
		<DocumentGridColumn("Summa")> _
		Public Property Summa() As Decimal
			Get
				Return _summa
			End Get
			Set(ByVal Value As Decimal)
				If _summa <> Value Then
					ResetForceValidationBit("Summa")
					_summa = Value
				End If
			End Set
		End Property

		''' <summary>
		''' Together with the document ISN it identifies the row's warehouse party in QWEngine.
		''' </summary>
		Private _RowID As Integer
		<DocumentGridColumn("RowId")> _
		Public Property RowID() As Integer
			Get
				Return _RowID
			End Get
			Set(ByVal Value As Integer)
				_RowID = Value
			End Set
		End Property

		''' <summary>
		''' False by default, so quantities must be whole numbers until Load or Store sets it from
		''' the material's unit.
		''' </summary>
		Public Property UnitFraction As Boolean = False
		Public Property MTName As String = ""
		Public Property FullName As String = ""
		Public Property UnitBrief As String = ""

		''' <summary>
		''' Registers the validators once per type, keyed by property name; the keys must match the
		''' strings passed to ResetForceValidationBit in the setters.
		''' </summary>
		Shared Sub New()
			RegisterPropertyValidators(GetType(QWIncomeRemSpecificationRow), True,
				New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From
				{{"Department", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
									ValidateDepartment(CType(row, QWIncomeRemSpecificationRow), info)
								End Sub},
				 {"EmployeeCode", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
									  ValidateEmployeeCode(CType(row, QWIncomeRemSpecificationRow), info)
								  End Sub},
				 {"MTCode", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
								ValidateCode(CType(row, QWIncomeRemSpecificationRow), info)
							End Sub},
				 {"Quantity", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
								  ValidateQuantity(CType(row, QWIncomeRemSpecificationRow), info)
							  End Sub},
				 {"Cost", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
							  ValidateCost(CType(row, QWIncomeRemSpecificationRow), info)
						  End Sub},
				 {"Summa", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
							   ValidateSumma(CType(row, QWIncomeRemSpecificationRow), info)
						   End Sub}})
		End Sub

		Public Sub New(po As PersistableObject)
			MyBase.New(po)
		End Sub

		Private Shared Sub ValidateDepartment(row As QWIncomeRemSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.EmptyStringValidate(row.Department, info, Resources.Resources.FAWhereabouts)
			' The lookup runs even after the empty-string check, and when the department is not
			' found its critical error text replaces any earlier one.
			If CType(row.PO.BOSBase, BusinessObjectsServer).Cache.FADepartments.GetFADepartmentByCode(row.Department, row.PO.CheckDBCacheRelevance, True) Is Nothing Then
				info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
				info.ErrorText = String.Format(Resources.Resources.FADepartmentNotExist, row.Department)
			End If
		End Sub

		Private Shared Sub ValidateEmployeeCode(row As QWIncomeRemSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.EmptyStringValidate(row.EmployeeCode, info, Resources.Resources.FAPersonInCharge)
			' The employee lookup is skipped when the empty check has already marked a critical
			' error.
			If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
				PropertyValidator.ValidateEmployeeCode(CType(row.PO.BOSBase, BusinessObjectsServer), row.EmployeeCode, info, row.PO.CheckDBCacheRelevance)
			End If
		End Sub

		Private Shared Sub ValidateCode(row As QWIncomeRemSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.EmptyStringValidate(row.MTCode, info, Core.Resources.Code)
			If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
				PropertyValidator.ValidateMaterial(CType(row.PO.BOSBase, BusinessObjectsServer), row.MTCode, info, row.PO.CheckDBCacheRelevance)
			End If
		End Sub

		Private Shared Sub ValidateCost(row As QWIncomeRemSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			' A price of zero is accepted; only negative prices fail.
			PropertyValidators.NonNegativeValidate(row.Cost, info, Core.Resources.Price)
		End Sub


		Private Shared Sub ValidateQuantity(row As QWIncomeRemSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			PropertyValidators.PositiveValidate(row.Quantity, info, Core.Resources.Quantity)
			' Example: Quantity 2.5 with UnitFraction False gives Fix = 2, which differs, so the
			' error is critical; 3.0 passes.
			If row.UnitFraction = False AndAlso row.Quantity <> Fix(row.Quantity) Then
				info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
				info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
			End If
		End Sub

		Private Shared Sub ValidateSumma(row As QWIncomeRemSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
			' Unlike Cost, the amount must be strictly positive.
			PropertyValidators.PositiveValidate(row.Summa, info, Core.Resources.Summa)
		End Sub


	End Class

#End Region

End Class
