' Acts as the accountant application's server object, built on a shared core base class and
' registered with the core as its extension. The shared constructor and the instance constructor
' set up process-wide state once. Initialize then clears the lazily built helpers: parameter
' managers, common services, metadata, data providers and the formula engine. Each accessor
' rebuilds its helper on its next call. Authenticate runs Initialize again before logging in, so
' helpers built before a login are dropped and rebuilt against the new connection. Access rights
' are copied from an access tree into a dictionary, and UserAccess reads them from there. The
' internet-bank credentials live in memory, and only the user name is written to the registry.
Imports System.Data.Common
Imports QuataVik.Accountant.BusinessObjects.DataProvider
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.GE.eWayBills
Imports QuataVik.Accountant.BusinessObjects.DBManagement
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.DBCache
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.MetaData
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.DBUtils
Imports QuataVik.Core.AccessMNG
Imports Microsoft.Win32

Public Class BusinessObjectsServer
    Inherits BusinessObjectsServerBase
    Implements IBOSExtension

#Region " Constructor "

    ''' <summary>
    ''' Runs once per process before the first use of the class, so the persistable-object setup
    ''' happens before any instance or data provider touches it.
    ''' </summary>
    Shared Sub New()
        Call AccountantPersistableObject.Initialize
    End Sub

    ''' <summary>
    ''' Core settings and the extension registration are guarded by "already done" checks, so only
    ''' the first server created in the process supplies them; later instances reuse that setup and
    ''' do not replace the registered extension.
    ''' </summary>
    Public Sub New(SQLServer As String)
        MyBase.New(SQLServer)
        If Not SettingsHelper.IsCoreInitialized Then
            SettingsHelper.InitCore(SystemTypes.Accountant, Localizations.Armenia, "AccMaster60", Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.ResourceManager, GetType(BusinessObjectsServer).Assembly.GetName().Version)
        End If
        If Not GECommon.IsBOSExtensionInitialized() Then
            GECommon.InitBOSExtension(Me)
        End If
        ' Must follow the base constructor, because it replaces the cache and clears the helper
        ' fields that the accessors below rebuild lazily.
        Initialize()
        mDemoMode = False
    End Sub

#End Region

#Region " Properties & Methods "

#Region "Private fields"
    ''' <summary>
    ''' Helper fields below are created on first access and set back to Nothing by Initialize; code
    ''' that holds one across a re-authentication keeps a stale instance bound to the old session.
    ''' </summary>
    Private mRSParManager As RSParamManager
    Private mData As DataProviders
    Private mParManager As ParamManager
    Private mCS As CommonServices
    Private mCache As DBCache.Cache
    Private mMetaDataInfo As MetaDataInfo
    Private mDemoMode As Boolean
    ''' <summary>
    ''' Filled only by FillUserAccessDictionary and never cleared by Initialize or Authenticate, so
    ''' rights stay until the next fill.
    ''' </summary>
    Private UserAccessDictionary As New Dictionary(Of UserAccessRow.UserAccessRowKey, UserAccessRow)
    Private mFormulaEngine As FormulaEngine
    ''' <summary>
    ''' Bank credentials persist across Initialize; only the completed flag is reset there.
    ''' </summary>
    Private mTBCUserName As String = ""
    Private mTBCPassword As String = ""
    Private mTBCNonce As String = ""
    Private mTBCUserAuthenticationCompleted As Boolean = False
#End Region


    ''' <summary>
    ''' Resets the cache to a fresh instance bound to this server and clears the other helpers and
    ''' the bank-authentication flag. DemoMode, the access dictionary and the bank user name,
    ''' password and nonce are left as they are.
    ''' </summary>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        mCache = New DBCache.Cache(Me)
        mParManager = Nothing
        mRSParManager = Nothing
        mTBCUserAuthenticationCompleted = False
        mMetaDataInfo = Nothing
        mData = Nothing
        mCS = Nothing
        mFormulaEngine = Nothing
    End Sub

    ''' <summary>
    ''' One engine is shared per server. The first call creates it with the given dates. Later calls
    ''' only overwrite DateFirst and DateLast on the same object, so an earlier caller that kept the
    ''' reference also sees the new period. For example, a call with January followed by a call with
    ''' February leaves both callers holding an engine set to February.
    ''' </summary>
    Public Function GetFormulaEngine(DateBegin As Date, DateEnd As Date) As FormulaEngine
        If IsNothing(mFormulaEngine) Then
            mFormulaEngine = New FormulaEngine(Me, DateBegin, DateEnd, 1D, 2)
        Else
            With mFormulaEngine
                .DateFirst = DateBegin
                .DateLast = DateEnd
            End With
        End If
        Return mFormulaEngine
    End Function

    ''' <summary>
    ''' Replaces the shared engine; later GetFormulaEngine calls only adjust the dates on this
    ''' instance, until Initialize clears it.
    ''' </summary>
    Public Sub SetFormulaEngine(FE As FormulaEngine)
        mFormulaEngine = FE
    End Sub

    ''' <summary>
    ''' Initialize runs first so helpers from a previous login are discarded before the connection
    ''' manager switches user or database. The login is checked against a fixed list of six
    ''' subsystems. The logged-in flag is set only if the connection manager's Authenticate returns
    ''' without throwing.
    ''' </summary>
    Public Overrides Sub Authenticate(serverName As String, userName As String, dbName As String, password As String, Optional checkSubSystems As Boolean = True)
        Initialize()
        Dim subSystems As New List(Of Short)
        subSystems.AddRange({Common.SubSystemTypes.AccountantSS, Common.SubSystemTypes.SalarySS, Common.SubSystemTypes.FixedAssetsSS, Common.SubSystemTypes.MaterialsSS, Common.SubSystemTypes.ShortLifeItemsSS, Common.SubSystemTypes.BankSS})
        mConnectionsManager.Authenticate(serverName, userName, dbName, password, subSystems, checkSubSystems)
        Set_IsLoggedIn(True)
    End Sub

    ''' <summary>
    ''' Builds a separate server on the same SQL server and logs it in with the stored user,
    ''' database and password as entered, always checking subsystems. Only DemoMode is copied over,
    ''' so the clone starts with an empty access dictionary, no bank credentials and no formula
    ''' engine.
    ''' </summary>
    Public Function Clone() As BusinessObjectsServer
        Clone = New BusinessObjectsServer(SqlServer)
        Clone.Authenticate(SqlServer, mConnectionsManager.UserName, mConnectionsManager.DbName, mConnectionsManager.UserEnteredPassword, True)
        Clone.DemoMode = DemoMode
    End Function

    Public Function Data() As DataProviders
        If mData Is Nothing Then
            mData = New DataProviders(Me)
        End If
        Return mData
    End Function

    ''' <summary>
    ''' EmergencyMode is read only when the manager is created; if it changes later, the manager
    ''' keeps the old value until Initialize clears it.
    ''' </summary>
    Public Function Params() As ParamManager
        If mParManager Is Nothing Then
            mParManager = New ParamManager(Me, EmergencyMode)
        End If
        Return mParManager
    End Function

    Private Function MyRSParams() As RSParamManager
        If mRSParManager Is Nothing Then
            mRSParManager = New RSParamManager(Me, EmergencyMode)
        End If
        Return mRSParManager
    End Function
    ''' <summary>
    ''' Lets core code that knows only the base type reach the same cached manager that Params
    ''' returns.
    ''' </summary>
    Public Overrides Function CoreParams() As ParamManagerBase
        Return Params()
    End Function

    Public Function CS() As CommonServices
        If mCS Is Nothing Then
            mCS = New CommonServices(Me)
        End If
        Return mCS
    End Function

    Public Overrides Function CSBase() As CommonServicesBase
        Return CS()
    End Function

    Public Property DemoMode As Boolean
        Set(value As Boolean)
            mDemoMode = value
        End Set
        Get
            Return mDemoMode
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the rights snapshot from scratch. Each root entry of the access tree is keyed by
    ''' its subsystem, and the whole subtree under it is flattened into entries for that subsystem.
    ''' </summary>
    Public Sub FillUserAccessDictionary(mUserAccessManager As UserAccessManager)
        UserAccessDictionary.Clear()
        For Each xNode As KeyValuePair(Of Short, AsNavigationTreeNode) In mUserAccessManager.AccessTree
            AddSubDictionary(xNode.Key, xNode.Value)
        Next
    End Sub

    ''' <summary>
    ''' Depth-first walk: the node itself is recorded before its children, each under the subsystem
    ''' of the root it came from.
    ''' </summary>
    Private Sub AddSubDictionary(Subsystem As Short, xNode As AsNavigationTreeNode)
        AddDictionaryItem(Subsystem, xNode.Command)
        For Each yNode As AsNavigationTreeNode In xNode.ChildrenList
            AddSubDictionary(Subsystem, yNode)
        Next
    End Sub

    ''' <summary>
    ''' Rights are resolved once here through the common services, operation first and then view, so
    ''' later UserAccess checks do not go back to them. Dictionary.Add throws if an equal key is
    ''' already present, so a command that appears twice under one subsystem stops the fill.
    ''' </summary>
    Private Sub AddDictionaryItem(Subsystem As Short, AccessId As Short)
        Dim mUserAccessRowKey As UserAccessRow.UserAccessRowKey = New UserAccessRow.UserAccessRowKey
        Dim mUserAccessRow As New UserAccessRow
        mUserAccessRowKey.SubSystem = Subsystem
        mUserAccessRowKey.AccessID = AccessId
        mUserAccessRow.Operation = CS.AllowOperationOrView(Subsystem, AccessId, False)
        mUserAccessRow.View = CS.AllowOperationOrView(Subsystem, AccessId, True)
        UserAccessDictionary.Add(mUserAccessRowKey, mUserAccessRow)
    End Sub

    ''' <summary>
    ''' Admins always pass. Non-admins also pass without a lookup when their access has not been
    ''' modified and the subsystem's database can be accessed. Otherwise the snapshot is scanned
    ''' entry by entry, comparing subsystem and command fields, and a missing pair yields False.
    ''' Example: subsystem 3, command 10 with View True returns the stored view flag for that pair,
    ''' or False if FillUserAccessDictionary never recorded it.
    ''' </summary>
    Public Function UserAccess(SubSystem As Short, AccessId As Short, Optional View As Boolean = False) As Boolean
        If IsAdmin OrElse (Not CS.CurrentUserAccessHasBeenModified AndAlso CS.CanAccessDB(SubSystem)) Then
            Return True
        End If
        For Each que As KeyValuePair(Of UserAccessRow.UserAccessRowKey, UserAccessRow) In UserAccessDictionary
            If que.Key.SubSystem = SubSystem AndAlso que.Key.AccessID = AccessId Then
                If View Then
                    Return que.Value.View
                Else
                    Return que.Value.Operation
                End If
            End If
        Next
        Return False
    End Function

#Region "Implementation of module interfaces"

    Public ReadOnly Property Cache As DBCache.Cache
        Get
            Return mCache
        End Get
    End Property

    ''' <summary>
    ''' Returns the same cache instance as the Cache property, typed for core code.
    ''' </summary>
    Public Overrides Function CacheBase() As CacheBase
        Return mCache
    End Function

    Public Overrides Function ApplicationName() As String
        Return "SolriVik 7.0"
    End Function

    ''' <summary>
    ''' This provider and the ones that follow in this region are created anew on each call and are
    ''' not cached on the server.
    ''' </summary>
    Public Overrides Function GetDBCreater(ByVal conn As SqlConnection) As DBCreaterBase
        Return New DBCreater(conn)
    End Function


    Public Overrides Function GetPrintTemplatesTypesDataProvider() As Core.DirectoriesInner.PrintTemplatesDataProvider
        Return New DirectoriesInner.PrintTemplatesTypesDataProvider(Me)
    End Function

    Public Overrides Function CreateExchangeProcessor() As ExchangeProcessorBase
        Return New Exchange.ExchangeProcessor()
    End Function

    Public Overrides Function DBManager() As DBManagerBase
        Return New DBManagement.DBManager(Me)
    End Function

    Public Overrides Function GetCurrencyDataProvider(Optional ByVal bWithOutNCC As Boolean = False, Optional CurrString As String = "") As CurrencyDataProviderBase
        Return New Directories.CurrencyDataProvider(Me, bWithOutNCC, CurrString, "")
    End Function

    Public Overrides Function GetBanksDataProvider() As BanksDataProviderBase
        Return New BanksDataProvider(Me)
    End Function

    ''' <summary>
    ''' mScriptProxy comes from the base class and is created here on first read; Initialize in this
    ''' class does not clear it.
    ''' </summary>
    Public Overrides ReadOnly Property ScriptProxy As ScriptProxyBase
        Get
            If mScriptProxy Is Nothing Then
                mScriptProxy = New ScriptProxy(Me)
            End If
            Return mScriptProxy
        End Get
    End Property
#End Region

#Region "AS GE Interfase"

    ''' <summary>
    ''' Built on first read and cleared by Initialize, so metadata is reloaded after
    ''' re-authentication.
    ''' </summary>
    Public Overrides ReadOnly Property MetaDataInfo As Core.MetaData.MetaDataInfo
        Get
            If mMetaDataInfo Is Nothing Then
                mMetaDataInfo = New MetaDataInfo(Me)
            End If
            Return mMetaDataInfo
        End Get
    End Property

    ''' <summary>
    ''' Exposes the private lazily created manager through the extension interface; the instance is
    ''' shared until Initialize clears it.
    ''' </summary>
    Public Function RSParams() As RSParamManager Implements IBOSExtension.RSParams
        Return MyRSParams()
    End Function

    ''' <summary>
    ''' Goes through Params, so the first call may create the parameter manager.
    ''' </summary>
    Public Function ParamTaxCode() As String Implements IBOSExtension.ParamTaxCode
        Return Params.TaxCode
    End Function


    ''' <summary>
    ''' The GE directory and RS service providers below are built per call with this server as their
    ''' context. Callers that need one instance across several operations must keep the returned
    ''' object.
    ''' </summary>
    Public Function GetShippingTypesDataProviderInnerDir(Optional IsExtented As Boolean = False, Optional IsGetLocalizationCulture As Boolean = False) As Core.GE.DirectoriesInner.ShippingTypesDataProvider Implements IBOSExtension.GetShippingTypesDataProviderInnerDir
        Return New Core.GE.DirectoriesInner.ShippingTypesDataProvider(Me, IsExtented, IsGetLocalizationCulture)
    End Function


    Public Function GetShippingCostsTypesDataProviderInnerDir(Optional IsGetLocalizationCulture As Boolean = False) As Core.GE.DirectoriesInner.ShippingCostsTypesDataProvider Implements IBOSExtension.GetShippingCostsTypesDataProviderInnerDir
        Return New Core.GE.DirectoriesInner.ShippingCostsTypesDataProvider(Me, IsGetLocalizationCulture)
    End Function


    Public Function GetTransportTypesDataProviderInnerDir(Optional IncludeCarsCarrier As Boolean = True, Optional IsGetLocalizationCulture As Boolean = False) As Core.GE.DirectoriesInner.TransportTypesDataProvider Implements IBOSExtension.GetTransportTypesDataProviderInnerDir
        Return New Core.GE.DirectoriesInner.TransportTypesDataProvider(Me, IncludeCarsCarrier, IsGetLocalizationCulture)
    End Function

    Public Function GetImportFromJournalDataProviderInnerDir() As Core.GE.DirectoriesInner.ImportFromJournalDataProvider Implements IBOSExtension.GetImportFromJournalDataProviderInnerDir
        Return New Core.GE.DirectoriesInner.ImportFromJournalDataProvider(Me)
    End Function

    Public Function GetRSServiceUsersDataProvider(users As List(Of ServiceUser)) As RSServiceUsersDataProvider Implements IBOSExtension.GetRSServiceUsersDataProvider
        Return New RSServiceUsersDataProvider(Me, users)
    End Function

    Public Function GetRSServiceUsersManagmentDataProvider(Login As String, Password As String) As RSServiceUsersManagmentDataProvider Implements IBOSExtension.GetRSServiceUsersManagmentDataProvider
        Return New RSServiceUsersManagmentDataProvider(Me, Login, Password)
    End Function

    Public Function GetRSServiceCarNumbersDataProvider(IdentityCallback As RSIdentityCallback) As RSServiceCarNumbersDataProvider Implements IBOSExtension.GetRSServiceCarNumbersDataProvider
        Return New RSServiceCarNumbersDataProvider(Me, IdentityCallback)
    End Function

    Public Function GetRSServiceWayBillTypesDataProvider(IdentityCallback As RSIdentityCallback) As RSServiceWayBillTypesDataProvider Implements IBOSExtension.GetRSServiceWayBillTypesDataProvider
        Return New RSServiceWayBillTypesDataProvider(Me, IdentityCallback)
    End Function

    Public Function GetRSServiceWayBillUnitsDataProvider(IdentityCallback As RSIdentityCallback) As RSServiceWayBillUnitsDataProvider Implements IBOSExtension.GetRSServiceWayBillUnitsDataProvider
        Return New RSServiceWayBillUnitsDataProvider(Me, IdentityCallback)
    End Function

    Public Function GetRSServiceTransportTypesDataProvider(IdentityCallback As RSIdentityCallback) As RSServiceTransportTypesDataProvider Implements IBOSExtension.GetRSServiceTransportTypesDataProvider
        Return New RSServiceTransportTypesDataProvider(Me, IdentityCallback)
    End Function

    Public Function GetRSServiceWayBillsDataProvider(IdentityCallback As RSIdentityCallback) As RSServiceWayBillsDataProvider Implements IBOSExtension.GetRSServiceWayBillsDataProvider
        Return New RSServiceWayBillsDataProvider(Me, IdentityCallback)
    End Function


    Public Function GetRSServiceInvoicesDataProvider(BuyerInvoices As Boolean, IdentityCallback As RSIdentityCallback) As RSServiceInvoicesDataProvider Implements IBOSExtension.GetRSServiceInvoicesDataProvider
        Return New RSServiceInvoicesDataProvider(Me, IdentityCallback, BuyerInvoices)
    End Function

    Public Function GetRSServiceReceivedWayBillsDataProvider(IdentityCallback As RSIdentityCallback) As RSServiceReceivedWayBillsDataProvider Implements IBOSExtension.GetRSServiceReceivedWayBillsDataProvider
        Return New RSServiceReceivedWayBillsDataProvider(Me, IdentityCallback)
    End Function

    ''' <summary>
    ''' Lookups with a ByRef result fill in the found document's identifier, while the overloads
    ''' without it pass a throwaway value and only report whether a match exists.
    ''' </summary>
    Public Function ExistsMTIncomeByWayBillID(WayBillID As String, ByRef ReturnedISN As Guid) As Boolean Implements IBOSExtension.ExistsMTIncomeByWayBillID
        Return CS.ExistsMTIncomeByWayBillID(WayBillID, ReturnedISN)
    End Function

    Public Function ExistsMTIncomeByWayBillID(WayBillID As String) As Boolean Implements IBOSExtension.ExistsMTIncomeByWayBillID
        Return CS.ExistsMTIncomeByWayBillID(WayBillID, Nothing)
    End Function

    Public Function ExistsMTRetToSupByWayBillID(WayBillID As String, ByRef ReturnedISN As Guid) As Boolean Implements IBOSExtension.ExistsMTRetToSupByWayBillID
        ' Return-to-supplier checks go through the general type-and-waybill lookup, with the
        ' document type fixed to the return document.
        Return CS.ExistsMTDocByTypeWayBillID(DocumentType.MTReturnToSupplierDoc, WayBillID, ReturnedISN)
    End Function

    Public Function ExistsMTRetToSupByWayBillID(WayBillID As String) As Boolean Implements IBOSExtension.ExistsMTRetToSupByWayBillID
        Return CS.ExistsMTDocByTypeWayBillID(DocumentType.MTReturnToSupplierDoc, WayBillID, Nothing)
    End Function


    Public Function ExistsInvoiceByInvoiceID(InvoiceID As String, ByRef ReturnedISN As Guid) As Boolean Implements IBOSExtension.ExistsInvoiceByInvoiceID
        Return CS.ExistsInvoiceByInvoiceID(InvoiceID, ReturnedISN)
    End Function

    Public Function ExistsInvoiceByInvoiceID(InvoiceID As String) As Boolean Implements IBOSExtension.ExistsInvoiceByInvoiceID
        Return CS.ExistsInvoiceByInvoiceID(InvoiceID, Nothing)
    End Function

    ''' <summary>
    ''' The shipping type decides which kind of document is searched for the waybill.
    ''' </summary>
    Public Function ExistsInvoiceOrMoveByWayBillID(WayBillID As String, ShippingType As GEConst.ShippingTypes, ByRef ReturnedISN As Guid) As Boolean Implements IBOSExtension.ExistsInvoiceOrMoveByWayBillID
        Return CS.ExistsDocumentByWayBillID(WayBillID, ShippingType, ReturnedISN)
    End Function

    Public Function ExistsInvoiceOrMoveByWayBillID(WayBillID As String, ShippingType As GEConst.ShippingTypes) As Boolean Implements IBOSExtension.ExistsInvoiceOrMoveByWayBillID
        Return CS.ExistsDocumentByWayBillID(WayBillID, ShippingType, Nothing)
    End Function

    Public Function ExistsReceivedServiceByInvoiceID(InvoiceID As String, ByRef ReturnedISN As Guid) As Boolean Implements IBOSExtension.ExistsReceivedServiceByInvoiceID
        Return CS.ExistsReceivedServiceByInvoiceID(InvoiceID, ReturnedISN)
    End Function

    Public Function ExistsReceivedServiceByInvoiceID(InvoiceID As String) As Boolean Implements IBOSExtension.ExistsReceivedServiceByInvoiceID
        Return CS.ExistsReceivedServiceByInvoiceID(InvoiceID, Nothing)
    End Function

#End Region

#Region "TBC Bank"

    ''' <summary>
    ''' The user name, password and nonce are plain in-memory values set by callers; nothing here
    ''' checks them or clears them on re-authentication.
    ''' </summary>
    Public Property TBCUserName As String
        Get
            Return mTBCUserName
        End Get
        Set(value As String)
            mTBCUserName = value
        End Set
    End Property

    Public Property TBCPassword As String
        Get
            Return mTBCPassword
        End Get
        Set(value As String)
            mTBCPassword = value
        End Set
    End Property

    Public Property TBCNonce As String
        Get
            Return mTBCNonce
        End Get
        Set(value As String)
            mTBCNonce = value
        End Set
    End Property

    ''' <summary>
    ''' Only TBCUserAuthenticated sets this flag; Initialize, and so every Authenticate, resets it
    ''' to False.
    ''' </summary>
    Public ReadOnly Property TBCUserAuthenticationCompleted As Boolean
        Get
            Return mTBCUserAuthenticationCompleted
        End Get
    End Property

    ''' <summary>
    ''' Marks the session as bank-authenticated and stores only the user name under the current
    ''' user's registry, in an "Internet Bank" subkey of the application key, as value "TB".
    ''' CreateSubKey opens the key if it exists or creates it. The password and nonce are not
    ''' written.
    ''' </summary>
    Public Sub TBCUserAuthenticated()
        mTBCUserAuthenticationCompleted = True
        Dim regKey As RegistryKey
        regKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey + "\" + "Internet Bank")
        If Not regKey Is Nothing Then
            regKey.SetValue("TB", mTBCUserName)
            regKey.Close()
        End If
    End Sub

#End Region

#End Region

End Class
