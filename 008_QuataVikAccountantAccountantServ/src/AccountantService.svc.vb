' Exposes an accounting back end over WCF: opening and closing sessions, and creating, reading and
' listing partners, materials and services. Because the instance mode is PerCall, each request
' gets a fresh service object, so all state that must last between requests lives in the shared
' sessions manager. Every operation except GetVersion first takes a call context from that
' manager, either from credentials or from a session id plus sequence number, and disposes it with
' Using when the call ends. Writes copy the incoming Info object into an Exchange object and
' import or edit it inside a BOS transaction. Reads map business objects or cache rows back into
' Info objects, and lists are returned through GetFirstChunk with a chunk size of 50.
Imports System.Collections.Generic
Imports System.Linq
Imports System.ServiceModel
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.Services
Imports QuataVik.Accountant
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange

' NOTE: You can use the "Rename" command on the context menu to change the class name "AccountantService" in code, svc and config file together.
' NOTE: In order to launch WCF Test Client for testing this service, please select AccountantService.svc or AccountantService.svc.vb at the Solution Explorer and start debugging.
<ExceptionShielding>
<ServiceBehaviorAttribute(InstanceContextMode:=InstanceContextMode.PerCall, AddressFilterMode:=AddressFilterMode.Any)>
Partial Public Class AccountantService
    Implements IAccountantService

    ''' <summary>
    ''' Shared so that sessions outlive the per-call service instances; a new AccountantService is
    ''' built for every request, so an instance field would be empty on each call.
    ''' </summary>
    Private Shared SessionsManager As New AccountantSessionsManager

    ''' <summary>
    ''' Needs no session: it reports the version of the assembly holding this service, so a client
    ''' can call it before logging in.
    ''' </summary>
    Public Function GetVersion() As String Implements IAccountantService.GetVersion
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function
    ''' <summary>
    ''' Checks the user name, password, database and culture through the sessions manager and
    ''' returns the session id that every later call must pass. Disposing the call context does not
    ''' end the session, because StopSession is what removes it from the manager.
    ''' </summary>
    Public Function StartSession(ByVal UserName As String, ByVal Password As String, ByVal DBName As String, ByVal CultureName As String) As Guid Implements IAccountantService.StartSession
        Using callContext = SessionsManager.GetCallContext(UserName, Password, DBName, CultureName)
            Return callContext.Session.SessionId
        End Using
    End Function

    ''' <summary>
    ''' Ends the session by id in the shared manager, after which calls that pass this id no longer
    ''' find it there.
    ''' </summary>
    Public Sub StopSession(ByVal sessionId As Guid) Implements IAccountantService.StopSession
        SessionsManager.RemoveSession(sessionId)
    End Sub

#Region "Partners"

    ''' <summary>
    ''' Builds an Exchange.Partner from the incoming PartnerInfo, filling in defaults for a blank
    ''' code and long name, then imports it in a transaction. Returns the PartnerID that the import
    ''' assigns.
    ''' </summary>
    Public Function CreatePartner(ByVal sessionId As Guid, ByVal seqNumber As Integer, PartnerInfo As PartnerInfo) As Integer Implements IAccountantService.CreatePartner
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Partner As New Exchange.Partner
            Partner.Code = PartnerInfo.Code
            ' A blank or whitespace code is replaced by the next partner code kept in the session
            ' parameters; a supplied code is used as given.
            If String.IsNullOrWhiteSpace(Partner.Code) Then Partner.Code = callContext.BOS.Params.NextPartner
            Partner.Name = PartnerInfo.Name
            Partner.LongName = PartnerInfo.LongName
            ' A missing long name falls back to the short name, so the imported partner always has
            ' a long name whenever Name is set.
            If String.IsNullOrWhiteSpace(Partner.LongName) Then Partner.LongName = Partner.Name
            Partner.Type = PartnerInfo.Type
            Partner.TaxCode = PartnerInfo.TaxCode
            Partner.Address = PartnerInfo.Address
            Partner.BusinessAddress = PartnerInfo.BusinessAddress
            Partner.ManagerName = PartnerInfo.ManagerName
            Partner.ManagerPosition = PartnerInfo.ManagerPosition
            Partner.ChiefAccountantName = PartnerInfo.ChiefAccountantName
            Partner.ChiefAccountantPosition = PartnerInfo.ChiefAccountantPosition
            Partner.MainAim = PartnerInfo.MainAim
            Partner.Phone = PartnerInfo.Phone
            Partner.Email = PartnerInfo.Email
            Partner.Foreign = PartnerInfo.Foreign
            Partner.VATPayer = PartnerInfo.VATPayer
            Partner.Contract = PartnerInfo.Contract
            Partner.ContractDate = PartnerInfo.ContractDate

            Dim SettlementAccount As Exchange.PartnerSettlementAccount

            ' Nested lists are copied only when the client sent them; a Nothing list leaves
            ' Partner.SettlementAccounts unassigned instead of creating an empty one.
            If PartnerInfo.SettlementAccounts IsNot Nothing Then
                Partner.SettlementAccounts = New List(Of Exchange.PartnerSettlementAccount)
                For Each Account In PartnerInfo.SettlementAccounts
                    SettlementAccount = New Exchange.PartnerSettlementAccount
                    SettlementAccount.Account = Account.Account
                    SettlementAccount.Name = Account.Name
                    ' A settlement account sent without a name takes the bank caption that the CS
                    ' lookup finds for that account number.
                    If String.IsNullOrWhiteSpace(SettlementAccount.Name) Then _
                        SettlementAccount.Name = callContext.BOS.CS.GetBankCaptionBySettlementAccount(SettlementAccount.Account)
                    Partner.SettlementAccounts.Add(SettlementAccount)
                Next
            End If

            Dim PartnerBusinessAddress As Exchange.PartnerBusinessAddressRow
            If PartnerInfo.BusinessAddresses IsNot Nothing Then
                Partner.BusinessAddresses = New List(Of Exchange.PartnerBusinessAddressRow)
                ' Only the Name of each business address row is carried over into the Exchange
                ' row.
                For Each Address In PartnerInfo.BusinessAddresses
                    PartnerBusinessAddress = New Exchange.PartnerBusinessAddressRow
                    PartnerBusinessAddress.Name = Address.Name
                    Partner.BusinessAddresses.Add(PartnerBusinessAddress)
                Next
            End If

            ' The import runs between BeginTrans and CommitTrans, so the commit is reached only
            ' after Import returns without an exception.
            callContext.BOS.BeginTrans()
            Partner.Import(callContext.BOS, ImportMode.PreserveState)
            callContext.BOS.CommitTrans()
            'Если пересчитали следующее значение из базы переносим его в настройки клиентских параметров
            If callContext.BOS.Params.NextPartner.Trim() = Partner.Code.Trim() Then
                ' Advances the stored counter only when the code just used equals the current
                ' NextPartner after trimming, which is the case when the counter's value was
                ' consumed. A client-supplied code that differs from it leaves the counter
                ' unchanged. Partner codes here are limited to width 12.
                callContext.BOS.Params.NextPartner = StringExtension.NextDocNum(Partner.Code, 12)
            End If
            ' PartnerID is read after Import, which fills it for the new record.
            Return Partner.PartnerID
        End Using
    End Function

    ''' <summary>
    ''' RaiseError goes to the business object constructor, which decides whether a missing partner
    ''' throws. If it does not throw, PartID &gt; 0 is the found test and Nothing is returned
    ''' otherwise.
    ''' </summary>
    Public Function GetPartnerById(ByVal sessionId As Guid, ByVal seqNumber As Integer, PartId As Integer, RaiseError As Boolean) As PartnerInfo Implements IAccountantService.GetPartnerById
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Partner As New BusinessObjects.Partner(callContext.BOS, PartId, RaiseError)
            If Partner.PartID > 0 Then
                Return GetPartnerInner(Partner)
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Same lookup as GetPartnerById but by partner code, with the same PartID &gt; 0 test deciding
    ''' between a mapped PartnerInfo and Nothing.
    ''' </summary>
    Public Function GetPartnerByCode(ByVal sessionId As Guid, ByVal seqNumber As Integer, Code As String, RaiseError As Boolean) As PartnerInfo Implements IAccountantService.GetPartnerByCode
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Partner As New BusinessObjects.Partner(callContext.BOS, Code, RaiseError)
            If Partner.PartID > 0 Then
                Return GetPartnerInner(Partner)
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Maps a loaded business partner to the PartnerInfo contract, renaming fields along the way,
    ''' for example ManagerFIO to ManagerName and ChiefaccPost to ChiefAccountantPosition. It is
    ''' shared by both single-partner lookups so that they return the same shape.
    ''' </summary>
    Private Function GetPartnerInner(Partner As BusinessObjects.Partner) As PartnerInfo
        Dim Result = New PartnerInfo
        With Result
            .PartnerID = Partner.PartID
            .Code = Partner.PartCode
            .Name = Partner.Caption
            .LongName = Partner.FullCaption
            .Type = Partner.Type
            .TaxCode = Partner.TaxCode
            .Address = Partner.Address
            .BusinessAddress = Partner.BusinessAddress
            .ManagerName = Partner.ManagerFIO
            .ManagerPosition = Partner.ManagerPost
            .ChiefAccountantName = Partner.ChiefaccFIO
            .ChiefAccountantPosition = Partner.ChiefaccPost
            .MainAim = Partner.MainAIM
            .Phone = Partner.Phone
            .Email = Partner.Email
            .Foreign = Partner.Foreign
            .VATPayer = Partner.VATPayer
            .Contract = Partner.Contract
            .ContractDate = Partner.ContractDate


            Dim PartnerSettlementAccount As PartnerSettlementAccountRow
            ' The nested lists are created only when rows exist, so a partner with no accounts or
            ' addresses comes back with Nothing there rather than an empty list.
            If Partner.SettlementAccounts.Count > 0 Then
                .SettlementAccounts = New List(Of PartnerSettlementAccountRow)
                For Each SettlementAccount In Partner.SettlementAccounts
                    PartnerSettlementAccount = New PartnerSettlementAccountRow
                    PartnerSettlementAccount.Account = SettlementAccount.SettlAccount
                    PartnerSettlementAccount.Name = SettlementAccount.Caption
                    .SettlementAccounts.Add(PartnerSettlementAccount)
                Next
            End If

            Dim PartnerBusinessAddress As PartnerBusinessAddressRow
            If Partner.PartnerBusinessAddresses.Count > 0 Then
                .BusinessAddresses = New List(Of PartnerBusinessAddressRow)
                For Each BusinessAddress In Partner.PartnerBusinessAddresses
                    PartnerBusinessAddress = New PartnerBusinessAddressRow
                    PartnerBusinessAddress.Name = BusinessAddress.Caption
                    .BusinessAddresses.Add(PartnerBusinessAddress)
                Next
            End If

        End With
        Return Result
    End Function

    ''' <summary>
    ''' Reads partners from the session's cache instead of the database, passing an empty string as
    ''' the type argument, and maps each row to a PartnerInfo. Only the first 50-item chunk is
    ''' returned here.
    ''' </summary>
    Public Function GetPartnersList(ByVal sessionId As Guid, ByVal seqNumber As Integer) As ChunkedResult(Of PartnerInfo) Implements IAccountantService.GetPartnersList
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim PartnersList = callContext.BOS.Cache.Partners.GetList("")
            Dim Partners = CType(Nothing, List(Of PartnerInfo))
            Partners = New List(Of PartnerInfo)
            Dim Partner = CType(Nothing, PartnerInfo)
            For Each clientInfo In PartnersList
                Partner = New PartnerInfo
                With Partner
                    .PartnerID = clientInfo.PartID
                    .Code = clientInfo.PartCode
                    .Name = clientInfo.Caption
                    .LongName = clientInfo.FullCaption
                    .Type = clientInfo.Type
                    .TaxCode = clientInfo.TaxCode
                    .Address = clientInfo.Address
                    .ManagerName = clientInfo.ManagerFIO
                    .ManagerPosition = clientInfo.ManagerPost
                    .ChiefAccountantName = clientInfo.ChiefaccFIO
                    .ChiefAccountantPosition = clientInfo.ChiefaccPost
                    .MainAim = clientInfo.MainAIM
                    .Phone = clientInfo.Phone
                    .Email = clientInfo.Email
                    .Foreign = clientInfo.Foreign
                    .VATPayer = clientInfo.VATPayer
                    .Contract = clientInfo.Contract
                    .ContractDate = clientInfo.ContractDate
                    .BusinessAddress = clientInfo.BusinessAddress
                    ' The cache row carries just the default settlement account, so the result
                    ' holds at most one account with no name, and BusinessAddresses is never
                    ' filled by this list.
                    If Not String.IsNullOrWhiteSpace(clientInfo.DefaultSettlAcc) Then
                        .SettlementAccounts = New List(Of PartnerSettlementAccountRow)
                        .SettlementAccounts.Add(New PartnerSettlementAccountRow With {.Account = clientInfo.DefaultSettlAcc})
                    End If
                End With
                Partners.Add(Partner)
            Next
            ' The rest of the list is fetched afterwards with GetPartnersNextChunk on the same
            ' session.
            Return callContext.GetFirstChunk(Partners, 50)
        End Using
    End Function

    ''' <summary>
    ''' Identical to GetPartnersList except that the caller's type is passed to the cache's GetList,
    ''' so only the rows that the cache returns for that type are mapped.
    ''' </summary>
    Public Function GetPartnersListByType(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal type As String) As ChunkedResult(Of PartnerInfo) Implements IAccountantService.GetPartnersListByType
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim PartnersList = callContext.BOS.Cache.Partners.GetList(type)
            Dim Partners = CType(Nothing, List(Of PartnerInfo))
            Partners = New List(Of PartnerInfo)
            Dim Partner = CType(Nothing, PartnerInfo)
            For Each clientInfo In PartnersList
                Partner = New PartnerInfo
                With Partner
                    .PartnerID = clientInfo.PartID
                    .Code = clientInfo.PartCode
                    .Name = clientInfo.Caption
                    .LongName = clientInfo.FullCaption
                    .Type = clientInfo.Type
                    .TaxCode = clientInfo.TaxCode
                    .Address = clientInfo.Address
                    .ManagerName = clientInfo.ManagerFIO
                    .ManagerPosition = clientInfo.ManagerPost
                    .ChiefAccountantName = clientInfo.ChiefaccFIO
                    .ChiefAccountantPosition = clientInfo.ChiefaccPost
                    .MainAim = clientInfo.MainAIM
                    .Phone = clientInfo.Phone
                    .Email = clientInfo.Email
                    .Foreign = clientInfo.Foreign
                    .VATPayer = clientInfo.VATPayer
                    .Contract = clientInfo.Contract
                    .ContractDate = clientInfo.ContractDate
                    .BusinessAddress = clientInfo.BusinessAddress
                    If Not String.IsNullOrWhiteSpace(clientInfo.DefaultSettlAcc) Then
                        .SettlementAccounts = New List(Of PartnerSettlementAccountRow)
                        .SettlementAccounts.Add(New PartnerSettlementAccountRow With {.Account = clientInfo.DefaultSettlAcc})
                    End If
                End With
                Partners.Add(Partner)
            Next
            ' Returns the first chunk of 50; the remaining rows are read with
            ' GetPartnersNextChunk.
            Return callContext.GetFirstChunk(Partners, 50)
        End Using
    End Function

    ''' <summary>
    ''' Reads the next portion of the list that an earlier GetFirstChunk call started. Because each
    ''' request gets a new call context, the position must be kept with the session, and the type
    ''' argument PartnerInfo matches what the partner list methods stored.
    ''' </summary>
    Public Function GetPartnersNextChunk(ByVal sessionId As Guid, ByVal seqNumber As Integer) As ChunkedResult(Of PartnerInfo) Implements IAccountantService.GetPartnersNextChunk
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Return callContext.GetNextChunk(Of PartnerInfo)()
        End Using
    End Function

    ''' <summary>
    ''' Asks CS for partners filtered by group, name pattern, last-modified date and a minutes
    ''' value. Unlike the cache-based lists it maps neither settlement accounts nor business
    ''' addresses.
    ''' </summary>
    Public Function GetPartnersListByModifiedDate(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal Group As String, ByVal LikeName As String, ByVal LastModified As Date, ByVal Minuts As Short) As ChunkedResult(Of PartnerInfo) Implements IAccountantService.GetPartnersListByModifiedDate

        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim PartnersList = callContext.BOS.CS().GetPartnersListByModifiedDay(Group, LikeName, LastModified, Minuts)
            Dim Partners = New List(Of PartnerInfo)
            For Each Partner In PartnersList
                Dim PartnerInfo As New PartnerInfo
                With PartnerInfo
                    .PartnerID = Partner.PartID
                    .Code = Partner.PartCode
                    .Name = Partner.Caption
                    .LongName = Partner.FullCaption
                    .Type = Partner.Type
                    .TaxCode = Partner.TaxCode
                    .Address = Partner.Address
                    .BusinessAddress = Partner.BusinessAddress
                    .ManagerName = Partner.ManagerFIO
                    .ManagerPosition = Partner.ManagerPost
                    .ChiefAccountantName = Partner.ChiefaccFIO
                    .ChiefAccountantPosition = Partner.ChiefaccPost
                    .MainAim = Partner.MainAIM
                    .Phone = Partner.Phone
                    .Email = Partner.Email
                    .Foreign = Partner.Foreign
                    .VATPayer = Partner.VATPayer
                    .Contract = Partner.Contract
                    .ContractDate = Partner.ContractDate
                End With
                Partners.Add(PartnerInfo)
            Next
            Return callContext.GetFirstChunk(Partners, 50)
        End Using
    End Function

#End Region

#Region "Material"
    ''' <summary>
    ''' Mirrors CreatePartner for materials: it defaults a blank code from NextMaterial and a blank
    ''' long name from Name, imports the record in a transaction and returns the MTID assigned by
    ''' the import.
    ''' </summary>
    Public Function CreateMaterial(ByVal sessionId As Guid, ByVal seqNumber As Integer, MaterialInfo As MaterialInfo) As Integer Implements IAccountantService.CreateMaterial
        Using CallContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Material As New Exchange.Material
            Material.Code = MaterialInfo.Code
            If String.IsNullOrWhiteSpace(Material.Code) Then Material.Code = CallContext.BOS.Params.NextMaterial
            Material.Name = MaterialInfo.Name
            Material.LongName = MaterialInfo.LongName
            If String.IsNullOrWhiteSpace(Material.LongName) Then Material.LongName = Material.Name
            Material.Unit = MaterialInfo.Unit
            Material.Group = MaterialInfo.Group
            Material.CPACode = MaterialInfo.CPACode
            Material.Acc = MaterialInfo.Acc
            ' The contract's ExpenseMethodEnum is stored as its integer value; GetMaterialInner
            ' casts it back with CType.
            Material.ExpMethod = CInt(MaterialInfo.ExpMethod)
            Material.Description = MaterialInfo.Description
            Material.BarCode = MaterialInfo.BarCode
            Material.ExternalCode = MaterialInfo.ExternalCode
            ' Prices pass through RoundAs(4) here, while UpdateMaterial stores the incoming prices
            ' as they are.
            Material.Price = MaterialInfo.Price.RoundAs(4)
            Material.RetailPrice = MaterialInfo.RetailPrice.RoundAs(4)
            Material.CurrencyCode = MaterialInfo.CurrencyCode
            Material.CurrencyPrice = MaterialInfo.CurrencyPrice.RoundAs(4)
            Material.VAT = MaterialInfo.VAT
            Material.MinQTY = MaterialInfo.MinQTY
            Material.Coeff = MaterialInfo.Coeff

            ' The sale income and expense accounts are set only on creation; neither
            ' UpdateMaterial nor GetMaterialInner touches them.
            Material.MTSaleIncomeAcc = MaterialInfo.SaleIncomeAcc
            Material.MTRetailSaleIncomeAcc = MaterialInfo.RetailSaleIncomeAcc
            Material.MTSaleExpenseAcc = MaterialInfo.SaleExpenseAcc

            CallContext.BOS.BeginTrans()
            Material.Import(CallContext.BOS, ImportMode.PreserveState)
            CallContext.BOS.CommitTrans()
            'Если пересчитали следующее значение из базы переносим его в настройки клиентских параметров
            If CallContext.BOS.Params.NextMaterial.Trim() = Material.Code.Trim() Then
                ' Advances NextMaterial the same way as the partner counter, but with width 20,
                ' and again only when the code just used equals the stored counter value.
                CallContext.BOS.Params.NextMaterial = StringExtension.NextDocNum(Material.Code, 20)
            End If
            Return Material.MTID
        End Using
    End Function


    ''' <summary>
    ''' Changes a material found by code, or creates it only when it is absent and baddNewMaterial
    ''' is True. If it is absent and the flag is False, nothing is written, although the transaction
    ''' is still opened and committed.
    ''' </summary>
    Public Sub UpdateMaterial(ByVal sessionId As Guid, ByVal seqNumber As Integer, MaterialInfo As MaterialInfo, baddNewMaterial As Boolean) Implements IAccountantService.UpdateMaterial
        Using CallContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Material = New Exchange.Material
            Material.Code = MaterialInfo.Code
            Material.Name = MaterialInfo.Name
            Material.LongName = MaterialInfo.LongName
            Material.Group = MaterialInfo.Group
            Material.Description = MaterialInfo.Description
            Material.Unit = MaterialInfo.Unit
            Material.MinQTY = MaterialInfo.MinQTY
            Material.Coeff = MaterialInfo.Coeff
            Material.VAT = MaterialInfo.VAT
            Material.ExpMethod = CInt(MaterialInfo.ExpMethod)
            Material.BarCode = MaterialInfo.BarCode
            Material.ExternalCode = MaterialInfo.ExternalCode
            Material.Price = MaterialInfo.Price
            Material.RetailPrice = MaterialInfo.RetailPrice
            Material.CurrencyCode = MaterialInfo.CurrencyCode
            Material.CurrencyPrice = MaterialInfo.CurrencyPrice

            Dim MxQTY = ""
            CallContext.BOS.BeginTrans()
            ' Existence is checked against the session's material cache by code rather than by id,
            ' so the incoming Code must match an existing MTCode for the edit path to run.
            If CallContext.BOS.Cache.Materials.GetMaterialByCode(Material.Code, True) IsNot Nothing Then
                ' The Boolean VAT is passed to Edit as the string "1" or "0".
                Material.Edit(CallContext.BOS, "0", If(Material.VAT, "1", "0"), "0", "0", Material.Coeff, MxQTY, Material.MinQTY, Material.MaxQTY)
            Else
                If baddNewMaterial Then
                    ' Acc is copied only on the insert path, so updating an existing material
                    ' never changes its account through this call.
                    Material.Acc = MaterialInfo.Acc
                    Material.Import(CallContext.BOS, ImportMode.PreserveState)
                End If
            End If
            CallContext.BOS.CommitTrans()
            Material = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Unlike UpdateMaterial there is no existence check and no insert path: the service is always
    ''' passed to Edit, with VAT turned into "1" or "0".
    ''' </summary>
    Public Sub UpdateService(ByVal sessionId As Guid, ByVal seqNumber As Integer, ServiceInfo As ServiceInfo) Implements IAccountantService.UpdateService
        Using CallContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Service = New Exchange.Service
            Service.Code = ServiceInfo.Code
            Service.Name = ServiceInfo.Name
            Service.LongName = ServiceInfo.LongName
            Service.Unit = ServiceInfo.Unit
            Service.VAT = ServiceInfo.VAT
            Service.BarCode = ServiceInfo.BarCode
            CallContext.BOS.BeginTrans()
            Service.Edit(CallContext.BOS, "0", If(Service.VAT, "1", "0"), "0", "0")
            CallContext.BOS.CommitTrans()
            Service = Nothing
        End Using
    End Sub


    ''' <summary>
    ''' Loads the material through the business object, passing True and RaiseError to its
    ''' constructor; MTID &gt; 0 is the found test, and Nothing is returned otherwise.
    ''' </summary>
    Public Function GetMaterialByID(ByVal sessionId As Guid, ByVal seqNumber As Integer, MTID As Integer, RaiseError As Boolean) As MaterialInfo Implements IAccountantService.GetMaterialByID
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Material As New BusinessObjects.Material(callContext.BOS, MTID, True, RaiseError)
            If Material.MTID > 0 Then
                Return GetMaterialInner(Material)
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Same as GetMaterialByID but keyed by material code.
    ''' </summary>
    Public Function GetMaterialByCode(ByVal sessionId As Guid, ByVal seqNumber As Integer, MTCode As String, RaiseError As Boolean) As MaterialInfo Implements IAccountantService.GetMaterialByCode
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Material As New BusinessObjects.Material(callContext.BOS, MTCode, True, RaiseError)
            If Material.MTID > 0 Then
                Return GetMaterialInner(Material)
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Maps a loaded material to MaterialInfo, turning the stored ExpenseMethod back into
    ''' ExpenseMethodEnum and SyntAcc into Acc. No MTID or sale income and expense accounts are set
    ''' on the result.
    ''' </summary>
    Private Function GetMaterialInner(Material As BusinessObjects.Material) As MaterialInfo
        Return New MaterialInfo With {.Code = Material.MTCode, .Name = Material.Caption, .LongName = Material.FullCaption, .Unit = Material.Unit, .Group = Material.Group,
            .CPACode = Material.CPACode, .Acc = Material.SyntAcc, .ExpMethod = CType(Material.ExpenseMethod, ExpenseMethodEnum), .Description = Material.Description, .BarCode = Material.BarCode,
            .ExternalCode = Material.ExternalCode, .Price = Material.Price, .RetailPrice = Material.RetailPrice, .CurrencyCode = Material.CurrCode, .CurrencyPrice = Material.CurrPrice,
            .VAT = Material.VAT, .MinQTY = Material.MinQTY, .Coeff = Material.Coeff}
    End Function


    ''' <summary>
    ''' Builds MaterialInfo items from the material cache and then adds prices per material from its
    ''' price list rows. Only the first chunk of 50 is returned.
    ''' </summary>
    Public Function GetMaterialsList(ByVal sessionId As Guid, ByVal seqNumber As Integer) As ChunkedResult(Of MaterialInfo) Implements IAccountantService.GetMaterialsList
        Using callContext = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim MaterialsList = callContext.BOS.Cache.Materials.GetList("", "")

            Dim Materials = New List(Of MaterialInfo)
            Dim Material = CType(Nothing, MaterialInfo)

            Dim PriceLists As List(Of PriceListsRow)

            For Each MaterialInfo As Directories.MaterialsCacheRow In MaterialsList
                Material = New MaterialInfo
                With Material
                    .Code = MaterialInfo.MTCode
                    .Name = MaterialInfo.Caption
                    .LongName = MaterialInfo.FullCaption
                    .Unit = MaterialInfo.Unit
                    .Group = MaterialInfo.Group
                    .CPACode = MaterialInfo.CPACode
                    .Acc = MaterialInfo.SyntAcc
                    .ExpMethod = CType(MaterialInfo.ExpenseMethod, ExpenseMethodEnum)
                    .Description = MaterialInfo.Description
                    .BarCode = MaterialInfo.BarCode
                    .ExternalCode = MaterialInfo.ExternalCode
                    .VAT = MaterialInfo.VAT
                    .MinQTY = MaterialInfo.MinQty
                    .Coeff = MaterialInfo.Coeff

                    ' A fresh list for each material keeps one material's price rows from carrying
                    ' over into the next.
                    PriceLists = New List(Of PriceListsRow)()
                    ' Prices are filled only when this CS check returns True for the material;
                    ' otherwise Price, RetailPrice and the currency fields stay at their defaults.
                    If callContext.BOS.CS().IsAloneOrAbsentPricesByDate(False, MaterialInfo.MTID, PriceLists) Then
                        For Each Price As PriceListsRow In PriceLists
                            ' Type "2" fills RetailPrice, "1" fills Price, and "3" fills
                            ' CurrencyPrice together with CurrencyCode; rows of any other type are
                            ' ignored. If two rows share a type, the later row overwrites the
                            ' earlier one.
                            If Price.Type = "2" Then
                                .RetailPrice = Price.Price
                            ElseIf Price.Type = "1" Then
                                .Price = Price.Price
                            ElseIf Price.Type = "3" Then
                                .CurrencyPrice = Price.Price
                                .CurrencyCode = Price.CurrCode
                            End If
                        Next
                    End If

                End With
                Materials.Add(Material)
            Next
            ' Returns the first 50 mapped materials through the same chunking mechanism the
            ' partner lists use.
            Return callContext.GetFirstChunk(Materials, 50)
        End Using
    End Function
#End Region

End Class
