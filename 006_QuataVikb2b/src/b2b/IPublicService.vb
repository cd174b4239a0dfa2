Option Strict On
Option Explicit On


Namespace b2b
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://www.quatavik.am/IntrenetTrade/Public/", ConfigurationName:="b2b.IPublicService", SessionMode:=System.ServiceModel.SessionMode.NotAllowed)>  _
    Friend Interface IPublicService
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetVersion", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetVersionResponse")>  _
        Function GetVersion() As String
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/CreateChangeRequest", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/CreateChangeRequestResponse")>  _
        Sub CreateChangeRequest(ByVal changeRequest As ChangeRequest)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetModificationsVersionNumber", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetModificationsVersionNumberRe"& _ 
            "sponse")>  _
        Function GetModificationsVersionNumber(ByVal owner As String) As ULong
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/Register", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/RegisterResponse")>  _
        Sub Register(ByVal userName As String, ByVal password As String, ByVal email As String, ByVal userRole As UserRoleEnum, ByVal taxCode As String, ByVal comment As String)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/RegisterUser", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/RegisterUserResponse")>  _
        Sub RegisterUser(ByVal userName As String, ByVal password As String, ByVal email As String, ByVal actorId As Integer)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/CheckForApplicationUpda"& _ 
            "te", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/CheckForApplicationUpdateResponse")>  _
        Function CheckForApplicationUpdate(ByVal updateRequest As AppUpdateRequest) As AppUpdateResponse
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/RegisterAppKey", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/RegisterAppKeyResponse")>  _
        Sub RegisterAppKey(ByVal appKey As AppKeyBase)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetAppKeyToken", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetAppKeyTokenResponse")>  _
        Function GetAppKeyToken(ByVal keyCode As String) As String
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetBanks", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetBanksResponse")>  _
        Function GetBanks() As System.Collections.Generic.List(Of Bank)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetOrganizationByTaxCode", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetOrganizationByTaxCodeResponse")>  _
        Function GetOrganizationByTaxCode(ByVal TaxCode As String) As Organization
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetOrganizationByActorId", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetOrganizationByActorIdResponse")>  _
        Function GetOrganizationByActorId(ByVal actorId As Integer) As Organization
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetOrganizationsByName", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetOrganizationsByNameResponse")>  _
        Function GetOrganizationsByName(ByVal Name As String) As System.Collections.Generic.List(Of Organization)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetOrganizationAccounts", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetOrganizationAccountsResponse")>  _
        Function GetOrganizationAccounts(ByVal Id As Integer) As System.Collections.Generic.List(Of Account)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetMarkersMapUrl", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetMarkersMapUrlResponse")>  _
        Function GetMarkersMapUrl(ByVal markers As System.Collections.Generic.List(Of Marker)) As String
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetPointsMapUrl", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetPointsMapUrlResponse")>  _
        Function GetPointsMapUrl(ByVal ids As System.Collections.Generic.List(Of Integer), ByVal pertainType As PertainType) As String
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetRegistrationUrl", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetRegistrationUrlResponse")>  _
        Function GetRegistrationUrl(ByVal actorId As Integer, ByVal appKeyCode As String) As String
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarUrl", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarUrlResponse")>  _
        Function GetCalendarUrl() As String
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActorProductsUrl", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActorProductsUrlResponse")>  _
        Function GetActorProductsUrl(ByVal actorId As Integer, ByVal isUrlInPatverQuatavik As Boolean) As String
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetSpheres", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetSpheresResponse")>  _
        Function GetSpheres() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of Integer, String))
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetDimensionTypes", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetDimensionTypesResponse")>  _
        Function GetDimensionTypes() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of Integer, String))
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCountries", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCountriesResponse")>  _
        Function GetCountries() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetRegions", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetRegionsResponse")>  _
        Function GetRegions() As System.Collections.Generic.List(Of String)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCities", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCitiesResponse")>  _
        Function GetCities(ByVal region As String) As System.Collections.Generic.List(Of String)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetDistricts", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetDistrictsResponse")>  _
        Function GetDistricts(ByVal region As String, ByVal city As String) As System.Collections.Generic.List(Of String)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActors", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActorsResponse")>  _
        Function GetActors(ByVal name As String, ByVal taxcode As String, ByVal showClosed As Boolean, ByVal ids As System.Collections.Generic.List(Of Integer)) As System.Collections.Generic.List(Of Actor)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActor", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActorResponse")>  _
        Function GetActor(ByVal actorId As Integer) As Actor
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActorStatistics", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActorStatisticsResponse")>  _
        Function GetActorStatistics(ByVal startDate As Date, ByVal receiverActorId As Integer, ByVal receiverActorTaxCode As String) As System.Collections.Generic.List(Of DocumentStatistics)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActorStatisticsV2", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetActorStatisticsV2Response")>  _
        Function GetActorStatisticsV2(ByVal startDate As Date, ByVal receiverActorId As Integer) As DocumentStatisticsResult
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetProducts", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetProductsResponse")>  _
        Function GetProducts(ByVal actorId As Integer, ByVal name As String, ByVal barCode As String, ByVal category As String, ByVal showUnits As Boolean, ByVal showClosed As Boolean) As ChunkedResultExtOfProduct
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetProductsNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetProductsNextChunkResponse")>  _
        Function GetProductsNextChunk(ByVal id As System.Guid) As ChunkedResultExtOfProduct
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetProduct", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetProductResponse")>  _
        Function GetProduct(ByVal id As Integer) As Product
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetProductByCode", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetProductByCodeResponse")>  _
        Function GetProductByCode(ByVal actorId As Integer, ByVal code As String) As Product
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetUnits", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetUnitsResponse")>  _
        Function GetUnits(ByVal actorId As Integer) As System.Collections.Generic.List(Of Unit)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCPAs", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCPAsResponse")>  _
        Function GetCPAs(ByVal startIndex As Integer, ByVal count As Integer) As System.Collections.Generic.List(Of CPA)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCategories", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCategoriesResponse")>  _
        Function GetCategories(ByVal startIndex As Integer, ByVal count As Integer) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCategoryName", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCategoryNameResponse")>  _
        Function GetCategoryName(ByVal code As String) As String
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetExchangeRates", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetExchangeRatesResponse")>  _
        Function GetExchangeRates(ByVal country As CountryEnum, ByVal currencyCodes As System.Collections.Generic.List(Of String), ByVal startDate As System.Nullable(Of Date), ByVal endDate As System.Nullable(Of Date), ByVal startIndex As Integer, ByVal count As Integer) As System.Collections.Generic.List(Of ExchangeRate)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCurrencies", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCurrenciesResponse")>  _
        Function GetCurrencies(ByVal country As CountryEnum) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendar", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarResponse")>  _
        Function GetCalendar(ByVal country As CountryEnum, ByVal year As UInt16, ByVal month As Byte) As Calendar
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarForPeriod", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarForPeriodResponse")>  _
        Function GetCalendarForPeriod(ByVal country As CountryEnum, ByVal startDate As Date, ByVal endDate As Date) As Calendar
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarUpdates", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarUpdatesResponse")>  _
        Function GetCalendarUpdates(ByVal country As CountryEnum, ByVal version As UInt16) As System.Collections.Generic.List(Of String)
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarAnnualHoliday"& _ 
            "s", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Public/IPublicService/GetCalendarAnnualHolidaysResponse")>  _
        Function GetCalendarAnnualHolidays(ByVal country As CountryEnum) As System.Collections.Generic.List(Of Date)
        
    End Interface
    
End Namespace
