' Exposes service operations that list materials, services and documents, and that read or create
' services, each through a call context opened from the session id and sequence number and
' disposed when the call ends. The list operations build the whole result in memory, turning cache
' rows, business objects or report rows into transfer objects, and return only the first chunk of
' 50. Callers then page through the rest with the matching NextChunk operation, which draws on
' what the session's context kept from that first call. The material and service lists share one
' price mapping: price list type "1" fills the base price, "2" the retail price, and "3" the
' currency price together with its currency code.
Imports QuataVik.Core.Services
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports System.ServiceModel
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Ext
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Reports
Partial Public Class AccountantService
    Implements IAccountantService

    ''' <summary>
    ''' Returns materials from the cache filtered by group and name pattern, adding price fields
    ''' where the price check allows it; the remaining items are fetched with GetMaterialsNextChunk.
    ''' </summary>
    Public Function GetMaterialsListByGroup(sessionId As Guid, ByVal seqNumber As Integer, ByVal Group As String, ByVal LikeName As String) As ChunkedResult(Of MaterialInfo) Implements IAccountantService.GetMaterialsListByGroup
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim MatCacheCollection = context.BOS.Cache.Materials.GetList(Group, LikeName)
            Dim MaterialsInfo As New List(Of MaterialInfo)
            Dim MaterialInfo As MaterialInfo
            For Each cacheRow As MaterialsCacheRow In MatCacheCollection
                MaterialInfo = New MaterialInfo
                With MaterialInfo
                    .Code = cacheRow.MTCode
                    .Name = cacheRow.Caption
                    .LongName = cacheRow.FullCaption
                    .Unit = cacheRow.Unit
                    .Group = cacheRow.Group
                    .CPACode = cacheRow.CPACode
                    .Acc = cacheRow.SyntAcc
                    .ExpMethod = cacheRow.ExpenseMethod
                    .Description = cacheRow.Description
                    .BarCode = cacheRow.BarCode
                    .ExternalCode = cacheRow.ExternalCode
                    .VAT = cacheRow.VAT
                    .MinQTY = cacheRow.MinQty
                    .Coeff = cacheRow.Coeff
                    Dim Prices As New List(Of PriceListsRow)
                    ' Price fields are filled only when this check returns True and fills Prices;
                    ' otherwise they keep their defaults. False selects materials, where the
                    ' services list passes True. If several rows share a type, the last one wins,
                    ' and rows of any other type are ignored.
                    If context.BOS.CS.IsAloneOrAbsentPricesByDate(False, cacheRow.MTID, Prices) Then
                        For Each Price As PriceListsRow In Prices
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
                MaterialsInfo.Add(MaterialInfo)
            Next
            ' Sends the first 50 items; the full list stays with the context so that
            ' GetMaterialsNextChunk can return the rest.
            Return context.GetFirstChunk(MaterialsInfo, 50)
        End Using
    End Function

    ''' <summary>
    ''' Looks up each requested material code in the cache, in input order, and maps it the same way
    ''' as GetMaterialsListByGroup.
    ''' </summary>
    Public Function GetMaterialsForGivenListCodes(sessionId As Guid, ByVal seqNumber As Integer, ByVal MTCodesList As List(Of String)) As ChunkedResult(Of MaterialInfo) Implements IAccountantService.GetMaterialsForGivenListCodes
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim cacheMats = context.BOS.Cache.Materials
            ' The cache is reloaded, if needed, once before the loop, so every lookup below reads
            ' the same cache state.
            cacheMats.ReloadIfNecessary()
            Dim cacheRow As MaterialsCacheRow = Nothing
            Dim MaterialsInfo As New List(Of MaterialInfo)
            Dim MaterialInfo As MaterialInfo
            For Each MTCode As String In MTCodesList
                cacheRow = cacheMats.GetMaterialByCode(MTCode, False)
                ' Unknown codes are skipped silently, so the result can be shorter than the input;
                ' a code listed twice yields two entries.
                If cacheRow Is Nothing Then Continue For
                MaterialInfo = New MaterialInfo
                With MaterialInfo
                    .Code = cacheRow.MTCode
                    .Name = cacheRow.Caption
                    .LongName = cacheRow.FullCaption
                    .Unit = cacheRow.Unit
                    .Group = cacheRow.Group
                    .CPACode = cacheRow.CPACode
                    .Acc = cacheRow.SyntAcc
                    .ExpMethod = cacheRow.ExpenseMethod
                    .Description = cacheRow.Description
                    .BarCode = cacheRow.BarCode
                    .ExternalCode = cacheRow.ExternalCode
                    .VAT = cacheRow.VAT
                    .MinQTY = cacheRow.MinQty
                    .Coeff = cacheRow.Coeff
                    Dim Prices As New List(Of PriceListsRow)
                    If context.BOS.CS.IsAloneOrAbsentPricesByDate(False, cacheRow.MTID, Prices) Then
                        For Each Price As PriceListsRow In Prices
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
                MaterialsInfo.Add(MaterialInfo)
            Next
            Return context.GetFirstChunk(MaterialsInfo, 50)
        End Using
    End Function

    ''' <summary>
    ''' Lists materials from a query on modification time rather than from the cache; LastModified
    ''' and Minuts are passed through unchanged to that query.
    ''' </summary>
    Public Function GetMaterialsListByModifiedDate(sessionId As Guid, seqNumber As Integer, Group As String, LikeName As String, LastModified As DateTime, Minuts As Short) As ChunkedResult(Of MaterialInfo) Implements IAccountantService.GetMaterialsListByModifiedDate
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Materials = context.BOS.CS.GetMaterialListByModifiedDay(Group, LikeName, LastModified, Minuts)
            Dim MaterialsInfo As New List(Of MaterialInfo)
            Dim MaterialInfo As MaterialInfo
            ' Unlike the cache-based lists, no price fields are set here, so they keep their
            ' defaults.
            For Each Material In Materials
                MaterialInfo = New MaterialInfo
                With MaterialInfo
                    .Code = Material.MTCode
                    .Name = Material.Caption
                    .LongName = Material.FullCaption
                    .Group = Material.Group
                    .Unit = Material.Unit
                    .BarCode = Material.BarCode
                    .ExternalCode = Material.ExternalCode
                    .ExpMethod = Material.ExpenseMethod
                    .Description = Material.Description
                    .MinQTY = Material.MinQty
                    .Coeff = Material.Coeff
                    .VAT = Material.VAT
                    .Acc = Material.SyntAcc
                End With
                MaterialsInfo.Add(MaterialInfo)
            Next
            Return context.GetFirstChunk(MaterialsInfo, 50)
        End Using
    End Function

    ''' <summary>
    ''' No list is passed in, so this returns the next part of what an earlier GetFirstChunk call of
    ''' the same item type left in this session's context.
    ''' </summary>
    Public Function GetMaterialsNextChunk(sessionId As Guid, seqNumber As Integer) As ChunkedResult(Of MaterialInfo) Implements IAccountantService.GetMaterialsNextChunk
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Return context.GetNextChunk(Of MaterialInfo)()
        End Using
    End Function

    ''' <summary>
    ''' Creates a service from the given data inside a transaction and returns the id it gets from
    ''' the import.
    ''' </summary>
    Public Function CreateService(sessionId As Guid, ByVal seqNumber As Integer, ByVal ServiceInfo As ServiceInfo) As Integer Implements IAccountantService.CreateService
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim Service As New BusinessObjects.Exchange.Service
            Service.Code = ServiceInfo.Code
            ' A blank or whitespace code takes the next number kept in the parameters; the counter
            ' is advanced only after the import succeeds.
            If String.IsNullOrWhiteSpace(Service.Code) Then
                Service.Code = context.BOS.Params.NextService
            End If
            Service.Name = ServiceInfo.Name
            Service.LongName = ServiceInfo.LongName
            ' A blank long name falls back to the short name.
            If String.IsNullOrWhiteSpace(Service.LongName) Then Service.LongName = Service.Name
            Service.Unit = ServiceInfo.Unit
            Service.Acc = ServiceInfo.Acc
            ' Prices are rounded to four decimals before import; for example, 12.345678 becomes
            ' 12.3457.
            Service.Price = ServiceInfo.Price.RoundAs(4)
            Service.RetailPrice = ServiceInfo.RetailPrice.RoundAs(4)
            Service.CurrencyCode = ServiceInfo.CurrencyCode
            Service.CurrencyPrice = ServiceInfo.CurrencyPrice.RoundAs(4)
            Service.VAT = ServiceInfo.VAT
            Service.BarCode = ServiceInfo.BarCode
            context.BOS.BeginTrans()
            Try
                Service.Import(context.BOS, QuataVik.Core.Exchange.ImportMode.PreserveState)
            Catch
                context.BOS.RollBackTrans()
                Throw
            End Try
            context.BOS.CommitTrans()
            ' Runs after commit, outside the transaction. The counter moves on whenever the stored
            ' next number matches the code just used, whether it was generated above or given by
            ' the caller. The two values are compared after trimming, and the new number is formed
            ' by NextDocNum with 20 as its argument.
            If context.BOS.Params.NextService.Trim = Service.Code.Trim Then
                context.BOS.Params.NextService = Service.Code.NextDocNum(20)
            End If
            Return Service.ServID
        End Using
    End Function

    Public Function GetServiceByID(sessionId As Guid, ByVal seqNumber As Integer, ByVal ServID As Integer, ByVal RaiseError As Boolean) As ServiceInfo Implements IAccountantService.GetServiceByID
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            ' RaiseError is passed to the constructor; when it does not throw, a ServID of zero or
            ' less is taken to mean not found, and Nothing is returned.
            Dim Service As New BusinessObjects.Service(context.BOS, ServID, True, RaiseError)
            If Service.ServID > 0 Then
                Return GetServiceInner(Service)
            End If
            Return Nothing
        End Using
    End Function

    Public Function GetServiceByCode(sessionId As Guid, ByVal seqNumber As Integer, ByVal ServCode As String, ByVal RaiseError As Boolean) As ServiceInfo Implements IAccountantService.GetServiceByCode
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            ' Same as GetServiceByID, but the service is looked up by its code.
            Dim Service As New BusinessObjects.Service(context.BOS, ServCode, True, RaiseError)
            If Service.ServID > 0 Then
                Return GetServiceInner(Service)
            End If
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Maps a loaded service to its transfer object; unlike the list, the prices come from the
    ''' service object itself, not from the price list check.
    ''' </summary>
    Private Function GetServiceInner(service As BusinessObjects.Service) As ServiceInfo
        Return New ServiceInfo() With {.Code = service.ServCode, .Name = service.Caption, .LongName = service.FullCaption, .Unit = service.Unit,
            .Acc = service.SyntAcc, .BarCode = service.BarCode, .Price = service.Price, .RetailPrice = service.RetailPrice, .CurrencyCode = service.CurrCode,
            .CurrencyPrice = service.CurrPrice, .VAT = service.VAT}
    End Function

    ''' <summary>
    ''' Returns all cached services with the shared price mapping; the remaining items are fetched
    ''' with GetServicesNextChunk.
    ''' </summary>
    Public Function GetServicesList(sessionId As Guid, ByVal seqNumber As Integer) As ChunkedResult(Of ServiceInfo) Implements IAccountantService.GetServicesList
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim SrvCacheRows = context.BOS.Cache.Services.GetList()
            Dim ServicessInfo As New List(Of ServiceInfo)
            Dim ServiceInfo As ServiceInfo
            For Each cacheRow As ServicesCacheRow In SrvCacheRows
                ServiceInfo = New ServiceInfo
                With ServiceInfo
                    .Code = cacheRow.ServCode
                    .Name = cacheRow.Caption
                    .LongName = cacheRow.FullCaption
                    .Unit = cacheRow.Unit
                    .Acc = cacheRow.SyntAcc
                    .BarCode = cacheRow.BarCode
                    .VAT = cacheRow.VAT
                    Dim Prices As New List(Of PriceListsRow)
                    ' True selects services here, where the material lists pass False, and
                    ' cacheRow.ServID is the id passed.
                    If context.BOS.CS.IsAloneOrAbsentPricesByDate(True, cacheRow.ServID, Prices) Then
                        For Each Price As PriceListsRow In Prices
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
                ServicessInfo.Add(ServiceInfo)
            Next
            Return context.GetFirstChunk(ServicessInfo, 50)
        End Using
    End Function

    Public Function GetServicesNextChunk(sessionId As Guid, seqNumber As Integer) As ChunkedResult(Of ServiceInfo) Implements IAccountantService.GetServicesNextChunk
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Return context.GetNextChunk(Of ServiceInfo)()
        End Using
    End Function

    Public Function GetDocumentsList(sessionId As Guid, seqNumber As Integer, DateBegin As DateTime, DateEnd As DateTime, DocTypesList As String, PartnerCode As String, State As DocumentStateEnum) As ChunkedResult(Of DocumentsListRow) Implements IAccountantService.GetDocumentsList
        ' Each public document list call below is a thin wrapper that picks a report type for the
        ' journal provider; this one uses "ALLDOCUMENT" with no currency filter.
        Return GetDocumentsListInner(sessionId, seqNumber, "ALLDOCUMENT", DateBegin, DateEnd, PartnerCode, State, "", DocTypesList)
    End Function

    Public Function GetMTIncomeDocumentsList(sessionId As Guid, seqNumber As Integer, DateBegin As DateTime, DateEnd As DateTime, PartnerCode As String, State As DocumentStateEnum) As ChunkedResult(Of DocumentsListRow) Implements IAccountantService.GetMTIncomeDocumentsList
        ' Uses "MTBASEDOCS" with no currency or document type filter.
        Return GetDocumentsListInner(sessionId, seqNumber, "MTBASEDOCS", DateBegin, DateEnd, PartnerCode, State)
    End Function

    Public Function GetMTInvoiceDocumentsList(sessionId As Guid, seqNumber As Integer, DateBegin As DateTime, DateEnd As DateTime, CurrCode As String, PartnerCode As String, State As DocumentStateEnum) As ChunkedResult(Of DocumentsListRow) Implements IAccountantService.GetMTInvoiceDocumentsList
        ' Uses "INVOICES" and passes the currency code through as the optional currency filter.
        Return GetDocumentsListInner(sessionId, seqNumber, "INVOICES", DateBegin, DateEnd, PartnerCode, State, CurrCode)
    End Function

    Public Function GetForETLDocumentsList(sessionId As Guid, seqNumber As Integer, DateBegin As DateTime, DateEnd As DateTime, DocTypesList As String, PartnerCode As String, State As DocumentStateEnum) As ChunkedResult(Of DocumentsListRow) Implements IAccountantService.GetForETLDocumentsList
        ' Same report type as GetDocumentsList, but the final True sets the provider's
        ' OnlyForETLExport flag.
        Return GetDocumentsListInner(sessionId, seqNumber, "ALLDOCUMENT", DateBegin, DateEnd, PartnerCode, State, "", DocTypesList, True)
    End Function

    ''' <summary>
    ''' Configures the documents journal provider from the filters, runs it, and maps each row to a
    ''' DocumentsListRow.
    ''' </summary>
    Private Function GetDocumentsListInner(sessionId As Guid, seqNumber As Integer, ReportType As String, ByVal DateBegin As DateTime, ByVal DateEnd As DateTime,
        PartnerCode As String, State As DocumentStateEnum, Optional ByVal CurrencyCode As String = "", Optional ByVal DocTypesList As String = "",
        Optional ByVal bForETLExportDoc As Boolean = False) As ChunkedResult(Of DocumentsListRow)
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim reportDataProvider = context.BOS.Data.GetDocumentsJournalDataProvider(ReportType, False, False)
            reportDataProvider.DateBegin = DateBegin
            reportDataProvider.DateEnd = DateEnd
            ' A blank currency code leaves the provider's currency filter as it is.
            If Not String.IsNullOrWhiteSpace(CurrencyCode) Then
                reportDataProvider.CurrCode = CurrencyCode
            End If
            If String.IsNullOrWhiteSpace(PartnerCode) Then
                reportDataProvider.PartnerID = -1
            Else
                Dim partner = context.BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
                ' An unknown partner code gives the same -1 as a blank one.
                reportDataProvider.PartnerID = If(partner Is Nothing, -1, partner.PartID)
            End If
            reportDataProvider.OnlyForETLExport = bForETLExportDoc
            reportDataProvider.DocState = State
            If Not String.IsNullOrWhiteSpace(DocTypesList) Then
                ' The document type list holds codes; here they are mapped to numeric type values
                ' using the type list for the same report type.
                Dim typeCodes = context.BOS.Data.GetDocumentTypesDataProviderInnerDir(False, ReportType, False, False).Execute(Nothing)
                Dim strTypes = ""
                ' Entries are compared exactly as split, with no trimming, so "A, B" yields " B",
                ' which matches only a code stored with that leading space.
                Dim arr = Split(DocTypesList, ",", , CompareMethod.Text)
                For i As Integer = 0 To arr.Count - 1
                    For Each Row In typeCodes
                        ' Each match appends ", " and the type number, which must fit in 0 to 255
                        ' for the Byte conversion. Codes with no match add nothing.
                        If Row.fCode = arr(i) Then strTypes &= ", " & CType(CType(Row.fType, Integer), Byte).ToString()
                    Next
                Next
                ' Mid drops only the first character. For example, types 3 and 7 build ", 3, 7",
                ' which becomes " 3, 7" with a leading space; if nothing matched, DocType is set
                ' to an empty string.
                reportDataProvider.DocType = Mid(strTypes, 2)
            End If
            ' Only these columns are read from each provider row.
            Dim reportTable = From row In reportDataProvider.Execute(Nothing)
                              Select row.ISN, row.Date, row.DocNum, row.PartCode, row.PartName, row.CurrCode, row.Summ, row.fDocState, row.Comment
            Dim DocumentsInfo As New List(Of DocumentsListRow)
            Dim DocumentInfo As DocumentsListRow
            For Each Row In reportTable
                DocumentInfo = New DocumentsListRow
                With DocumentInfo
                    ' The ISN is sent as a string, and the state number is cast straight to
                    ' DocumentStateEnum.
                    .ISN = Row.ISN.ToString()
                    .DocumentDate = Row.Date
                    .DocumentNumber = Row.DocNum
                    .DocumentState = CType(Row.fDocState, DocumentStateEnum)
                    .PartnerCode = Row.PartCode
                    .PartnerName = Row.PartName
                    .CurrencyCode = Row.CurrCode
                    .Amount = Row.Summ
                    .Comment = Row.Comment
                End With
                DocumentsInfo.Add(DocumentInfo)
            Next
            ' Sends the first 50 rows; GetDocumentsNextChunk returns the rest.
            Return context.GetFirstChunk(DocumentsInfo, 50)
        End Using
    End Function

    ''' <summary>
    ''' Continues the paging started by whichever document list call ran before it in this session.
    ''' </summary>
    Public Function GetDocumentsNextChunk(sessionId As Guid, seqNumber As Integer) As ChunkedResult(Of DocumentsListRow) Implements IAccountantService.GetDocumentsNextChunk
        Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
            Return context.GetNextChunk(Of DocumentsListRow)()
        End Using
    End Function

End Class
