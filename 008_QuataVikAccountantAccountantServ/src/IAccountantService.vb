' Defines the WCF contract through which clients work with partners, materials, services, quantity
' units, accounting documents and material availability. A client calls StartSession to get a
' session Guid, passes it with a seqNumber to every data operation, and ends with StopSession;
' GetVersion takes no session argument. List operations return a ChunkedResult, and each list
' family has a NextChunk operation that takes only the session and seqNumber, so a continuation
' can depend only on state held for that session. Document Create calls return a Guid, the same
' type the Load calls take as ISN.
Imports System.ServiceModel

''' <summary>
''' The Quatavik's Accountant service interface
''' </summary>

<ServiceContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public Interface IAccountantService

	''' <summary>
	''' Takes credentials, a database name and a culture name and returns the Guid that the other
	''' operations take as sessionId.
	''' </summary>
	<OperationContract()>
	Function StartSession(UserName As String, Password As String, DBName As String, CultureName As String) As Guid
	''' <summary>
	''' Takes only the session Guid, with no seqNumber, unlike the data operations.
	''' </summary>
	<OperationContract()>
	Sub StopSession(sessionId As Guid)
	''' <summary>
	''' Needs no session argument, so a client can call it before StartSession.
	''' </summary>
	<OperationContract()>
	Function GetVersion() As String


	''' <summary>
	''' Creates a new partner
	''' </summary>
	''' <returns>The Id of the created partner</returns>
	<OperationContract()>
	Function CreatePartner(sessionId As Guid, seqNumber As Integer, PartnerInfo As PartnerInfo) As Integer


	''' <summary>
	''' Load partner from the database by Id
	''' </summary>
	''' <param name="Id">The partner Id </param>
	''' <returns>Retuns the partner infos</returns>
	<OperationContract()>
	Function GetPartnerById(sessionId As Guid, seqNumber As Integer, Id As Integer, RaiseError As Boolean) As PartnerInfo

	''' <summary>
	''' Load partner from the database by Code
	''' </summary>
	''' <param name="Code">The partner Code </param>
	''' <returns>Retuns the partner infos</returns>
	<OperationContract()>
	Function GetPartnerByCode(sessionId As Guid, seqNumber As Integer, Code As String, RaiseError As Boolean) As PartnerInfo

	''' <summary>
	''' Loads the list of partners from the database
	''' </summary>
	''' <returns>Returns the list of partners</returns>
	<OperationContract()>
	Function GetPartnersList(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of PartnerInfo)

	''' <summary>
	''' Loads the list of partners from the database filtered by type
	''' </summary>
	''' <returns>Returns the list of partners</returns>
	<OperationContract()>
	Function GetPartnersListByType(sessionId As Guid, seqNumber As Integer, type As String) As Core.Services.ChunkedResult(Of PartnerInfo)


	''' <summary>
	''' Loads the list of partners from the database filtered by Modified date
	''' </summary>
	''' <returns>Returns the list of partners</returns>
	<OperationContract()>
	Function GetPartnersListByModifiedDate(sessionId As Guid, seqNumber As Integer, Group As String, LikeName As String, LastModified As Date, Minutes As Int16) As Core.Services.ChunkedResult(Of PartnerInfo)

	''' <summary>
	''' Loads the next chunk of the list of partners
	''' </summary>
	''' <returns>Returns the list of partners</returns>
	<OperationContract()>
	Function GetPartnersNextChunk(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of PartnerInfo)

	''' <summary>
	''' Creates a new material
	''' </summary>
	''' <returns>The Id of the created material</returns>
	<OperationContract()>
	Function CreateMaterial(sessionId As Guid, seqNumber As Integer, MaterialInfo As MaterialInfo) As Integer

	''' <summary>
	''' Updates a material
	''' </summary>
	<OperationContract()>
	Sub UpdateMaterial(sessionId As Guid, seqNumber As Integer, MaterialInfo As MaterialInfo, baddNewMaterial As Boolean)


	''' <summary>
	''' Updates a service
	''' </summary>
	<OperationContract()>
	Sub UpdateService(sessionId As Guid, seqNumber As Integer, ServiceInfoInfo As ServiceInfo)

	''' <summary>
	''' Looks a material up by numeric Id; RaiseError is passed the same way as in GetPartnerById.
	''' </summary>
	<OperationContract()>
	Function GetMaterialByID(sessionId As Guid, seqNumber As Integer, MTID As Integer, RaiseError As Boolean) As MaterialInfo

	''' <summary>
	''' Counterpart of GetMaterialByID that looks the material up by its code string.
	''' </summary>
	<OperationContract()>
	Function GetMaterialByCode(sessionId As Guid, seqNumber As Integer, MTCode As String, RaiseError As Boolean) As MaterialInfo

	''' <summary>
	''' Unfiltered material listing; GetMaterialsNextChunk returns further chunks of the same
	''' MaterialInfo element type.
	''' </summary>
	<OperationContract()>
	Function GetMaterialsList(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of MaterialInfo)


	''' <summary>
	''' Same listing narrowed by the Group and LikeName strings.
	''' </summary>
	<OperationContract()>
	Function GetMaterialsListByGroup(sessionId As Guid, seqNumber As Integer, Group As String, LikeName As String) As Core.Services.ChunkedResult(Of MaterialInfo)

	''' <summary>
	''' Adds LastModified and a Minutes count to the group and name filters; Minutes is Int16, so it
	''' cannot exceed 32767.
	''' </summary>
	<OperationContract()>
	Function GetMaterialsListByModifiedDate(sessionId As Guid, seqNumber As Integer, Group As String, LikeName As String, LastModified As Date, Minutes As Int16) As Core.Services.ChunkedResult(Of MaterialInfo)

	''' <summary>
	''' Carries no filter arguments, so which listing it continues can rest only on what the session
	''' holds.
	''' </summary>
	<OperationContract()>
	Function GetMaterialsNextChunk(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of MaterialInfo)

	''' <summary>
	''' Selects materials by an explicit list of codes instead of group or name filters.
	''' </summary>
	<OperationContract()>
	Function GetMaterialsForGivenListCodes(sessionId As Guid, seqNumber As Integer, MTCodesList As List(Of String)) As Core.Services.ChunkedResult(Of MaterialInfo)


	''' <summary>
	''' Creates a new service
	''' </summary>
	''' <returns>The Id of the created service</returns>
	<OperationContract()>
	Function CreateService(sessionId As Guid, seqNumber As Integer, ServiceInfo As ServiceInfo) As Integer

	''' <summary>
	''' Service lookup by numeric Id, mirroring GetMaterialByID.
	''' </summary>
	<OperationContract()>
	Function GetServiceByID(sessionId As Guid, seqNumber As Integer, ServID As Integer, RaiseError As Boolean) As ServiceInfo

	''' <summary>
	''' Service lookup by code, mirroring GetMaterialByCode.
	''' </summary>
	<OperationContract()>
	Function GetServiceByCode(sessionId As Guid, seqNumber As Integer, ServCode As String, RaiseError As Boolean) As ServiceInfo

	''' <summary>
	''' Unfiltered service listing, continued by GetServicesNextChunk.
	''' </summary>
	<OperationContract()>
	Function GetServicesList(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of ServiceInfo)

	''' <summary>
	''' Continuation for service listings, taking no filter arguments.
	''' </summary>
	<OperationContract()>
	Function GetServicesNextChunk(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of ServiceInfo)


	''' <summary>
	''' Quantity units use the Exchange.QuantityUnit type from the business objects rather than a
	''' contract class of this service.
	''' </summary>
	<OperationContract()>
	Function GetQuantityUnitsList(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of BusinessObjects.Exchange.QuantityUnit)

	''' <summary>
	''' Continuation for quantity unit listings.
	''' </summary>
	<OperationContract()>
	Function GetQuantityUnitsNextChunk(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of BusinessObjects.Exchange.QuantityUnit)

	''' <summary>
	''' DocTypesList is a single string, and State takes a DocumentStateEnum value such as
	''' DraftOrProcessed (0).
	''' </summary>
	<OperationContract()>
	Function GetDocumentsList(sessionId As Guid, seqNumber As Integer, DateBegin As Date, DateEnd As Date,
														 DocTypesList As String, PartnerCode As String, State As DocumentStateEnum) As Core.Services.ChunkedResult(Of DocumentsListRow)

	''' <summary>
	''' Income-document variant: the same date range, partner and state filters, without a document
	''' type list.
	''' </summary>
	<OperationContract()>
	Function GetMTIncomeDocumentsList(sessionId As Guid, seqNumber As Integer, DateBegin As Date, DateEnd As Date,
									  PartnerCode As String, State As DocumentStateEnum) As Core.Services.ChunkedResult(Of DocumentsListRow)

	''' <summary>
	''' Invoice variant that adds CurrCode to the date range, partner and state filters.
	''' </summary>
	<OperationContract()>
	Function GetMTInvoiceDocumentsList(sessionId As Guid, seqNumber As Integer, DateBegin As Date, DateEnd As Date,
									   CurrCode As String, PartnerCode As String, State As DocumentStateEnum) As Core.Services.ChunkedResult(Of DocumentsListRow)

	''' <summary>
	''' Takes the same parameters as GetDocumentsList.
	''' </summary>
	<OperationContract()>
	Function GetForETLDocumentsList(sessionId As Guid, seqNumber As Integer, DateBegin As Date, DateEnd As Date,
														 DocTypesList As String, PartnerCode As String, State As DocumentStateEnum) As Core.Services.ChunkedResult(Of DocumentsListRow)

	''' <summary>
	''' The only continuation returning DocumentsListRow, shared by all four document list
	''' operations.
	''' </summary>
	<OperationContract()>
	Function GetDocumentsNextChunk(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of DocumentsListRow)

	''' <summary>
	''' Returns a Guid, the same type LoadMTIncomeDoc takes as ISN.
	''' </summary>
	<OperationContract()>
	Function CreateMTIncomeDoc(sessionId As Guid, seqNumber As Integer, MTIncomeDocInfo As MTIncomeGEDocInfo) As Guid

	''' <summary>
	''' ISN is a Guid here while DocumentsListRow.ISN is a string, so a list value must be parsed
	''' before loading.
	''' </summary>
	<OperationContract()>
	Function LoadMTIncomeDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As MTIncomeGEDocInfo

	<OperationContract()>
	Function CreateMTInvoiceDoc(sessionId As Guid, seqNumber As Integer, MTInvoiceDocInfo As MTInvoiceGEDocInfo) As Guid

	<OperationContract()>
	Function LoadMTInvoiceDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As MTInvoiceGEDocInfo

	<OperationContract()>
	Function CreateMTReturnFromCustomerDoc(sessionId As Guid, seqNumber As Integer, MTReturnFromCustomerDocInfo As MTReturnFromCustomerGEDocInfo) As Guid

	<OperationContract()>
	Function LoadMTReturnFromCustomerDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As MTReturnFromCustomerGEDocInfo

	''' <summary>
	''' Takes only a document ISN and reports the outcome as a Boolean.
	''' </summary>
	<OperationContract()>
	Function UpdateDocETLState(sessionId As Guid, seqNumber As Integer, ISN As Guid) As Boolean

	''' <summary>
	''' Creates a retail invoice and returns a Guid like the other Create calls.
	''' </summary>
	<OperationContract()>
	Function CreateMTInvoiceRetailDoc(sessionId As Guid, seqNumber As Integer, MTInvoiceRetailDocInfo As MTInvoiceRetailDocInfo) As Guid

	<OperationContract()>
	Function CreateMTMoveDoc(sessionId As Guid, seqNumber As Integer, MTMoveDocInfo As MTMoveDocInfo) As Guid

	<OperationContract()>
	Function LoadMTMoveDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As MTMoveDocInfo

	<OperationContract()>
	Function CreateMTOverheadExpenseDoc(sessionId As Guid, seqNumber As Integer, MTOverheadExpenseDocInfo As MTOverheadExpenseDocInfo) As Guid

	<OperationContract()>
	Function LoadMTOverheadExpenseDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As MTOverheadExpenseDocInfo

	''' <summary>
	''' Cash-in documents follow the same Create and Load pattern as the material documents.
	''' </summary>
	<OperationContract()>
	Function CreateCashInDoc(sessionId As Guid, seqNumber As Integer, CashInDocInfo As CashInDocInfo) As Guid

	<OperationContract()>
	Function LoadCashInDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As CashInDocInfo

	<OperationContract()>
	Function CreateCashOutDoc(sessionId As Guid, seqNumber As Integer, CashOutDocInfo As CashOutDocInfo) As Guid

	<OperationContract()>
	Function LoadCashOutDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As CashOutDocInfo



	''' <summary>
	''' Memorial orders use the same Guid-returning Create and Guid-taking Load pair.
	''' </summary>
	<OperationContract()>
	Function CreateMemOrderDoc(sessionId As Guid, seqNumber As Integer, MemOrderDocInfo As MemOrderDocInfo) As Guid

	<OperationContract()>
	Function LoadMemOrderDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As MemOrderDocInfo

	''' <summary>
	''' Takes a PayOrderDocInfo, whose constructor defaults apply only to objects built in code.
	''' </summary>
	<OperationContract()>
	Function CreatePayOrderDoc(sessionId As Guid, seqNumber As Integer, PayOrderDocInfo As PayOrderDocInfo) As Guid

	<OperationContract()>
	Function LoadPayOrderDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As PayOrderDocInfo

	''' <summary>
	''' Every filter except AsOfDate is a string, including MinQtys; rows use the DataRow type of
	''' the MTAvailabilityDataProvider report.
	''' </summary>
	<OperationContract()>
	Function GetMTAvailability(sessionId As Guid, seqNumber As Integer, AsOfDate As Date, Storage As String, Code As String, Group As String, SyntAcc As String, MinQtys As String, PriceType As String, CurrCode As String) As Core.Services.ChunkedResult(Of BusinessObjects.Reports.MTAvailabilityDataProvider.DataRow)

	''' <summary>
	''' Continuation for availability rows, taking no filter arguments.
	''' </summary>
	<OperationContract()>
	Function GetMTAvailabilityNextChunk(sessionId As Guid, seqNumber As Integer) As Core.Services.ChunkedResult(Of BusinessObjects.Reports.MTAvailabilityDataProvider.DataRow)


End Interface
