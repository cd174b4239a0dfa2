Namespace DBCache
''' <summary>
''' Each accessor creates its cache from BOS on the first call and returns the same instance
''' afterwards, until Reset clears that field.
''' </summary>
Public Class Cache
    Inherits QuataVik.Core.DBCache.CacheBase

    ''' <summary>
    ''' The server handed to the constructor; every accessor and each per-table code-caption cache
    ''' is built from this same instance, so all caches here read through one BusinessObjectsServer.
    ''' </summary>
    Private BOS As BusinessObjectsServer
    ''' <summary>
    ''' Each of these fields stays Nothing until its accessor first runs; the accessor is the only
    ''' code here that assigns an instance, and Reset is the only code that sets the materials,
    ''' services or partners field back to Nothing.
    ''' </summary>
    Private _accountsCache As AccountsCache
    Private _mtGroupCache As MTGroupCache
    Private _materialsCache As MaterialsCache
    Private _servicesCache As ServicesCache
    Private _partnerGroupCache As PartnerGroupCache
    Private _partnersCache As PartnersCache
    Private _employeesCache As EmployeesCache
    ''' <summary>
    ''' Maps a table name to its cache; entries are only ever added, so the dictionary grows by one
    ''' for each distinct name requested.
    ''' </summary>
    Private _codeCaptionCache As Dictionary(Of String, CodeCaptionPairsCache)
    Private _accCorrsCache As AccCorrsCache
    Private _accountInBanksCache As AccountInBanksCache
    Private _cashesCache As CashesCache
    Private _faTypesCache As FATypesCache
    Private _faGroupsCache As FAGroupsCache
    Private _faDepartmentsCache As FADepartmentsCache
    Private _storagesCache As StoragesCache
    Private _qntUnitsCache As QntUnitsCache
    Private _analyticGroup1Cache As AnalyticGroup1Cache
    Private _analyticGroup2Cache As AnalyticGroup2Cache
    Private _assetsCache As AssetsCache

    Friend Sub New(ByVal _BOS As BusinessObjectsServer)
        ' The base receives the same server before the local field is set, so both hold one
        ' reference to it.
        MyBase.New(_BOS)
        BOS = _BOS
        ' The dictionary is created here, so CodeCaptionCache never meets Nothing. Its default
        ' comparer is case-sensitive.
        _codeCaptionCache = New Dictionary(Of String, CodeCaptionPairsCache)()
    End Sub

    Public Function Accounts() As AccountsCache
        ' Constructing AccountsCache happens on the first call only; every later call just returns
        ' the stored field.
        If _accountsCache Is Nothing Then
            _accountsCache = New AccountsCache(BOS)
        End If
        Return _accountsCache
    End Function

    Public Function MTGroup() As MTGroupCache
        If _mtGroupCache Is Nothing Then
            _mtGroupCache = New MTGroupCache(BOS)
        End If
        Return _mtGroupCache
    End Function

    Public Function Materials() As MaterialsCache
        ' Testing for Nothing rather than keeping a separate flag is what lets Reset force a
        ' rebuild: after Reset, this check sees Nothing again and a new MaterialsCache is built
        ' from BOS.
        If _materialsCache Is Nothing Then
            _materialsCache = New MaterialsCache(BOS)
        End If
        Return _materialsCache
    End Function

    Public Function Services() As ServicesCache
        If _servicesCache Is Nothing Then
            _servicesCache = New ServicesCache(BOS)
        End If
        Return _servicesCache
    End Function

    Public Function PartnerGroup() As PartnerGroupCache
        If _partnerGroupCache Is Nothing Then
            _partnerGroupCache = New PartnerGroupCache(BOS)
        End If
        Return _partnerGroupCache
    End Function

    Public Function Partners() As PartnersCache
        If _partnersCache Is Nothing Then
            _partnersCache = New PartnersCache(BOS)
        End If
        Return _partnersCache
    End Function

    Public Function Employees() As EmployeesCache
        If _employeesCache Is Nothing Then
            _employeesCache = New EmployeesCache(BOS)
        End If
        Return _employeesCache
    End Function

    ''' <summary>
    ''' Keeps one cache per table name, built on first request. Names differing only in case get
    ''' separate caches, and Nothing as TableName makes the Dictionary throw ArgumentNullException.
    ''' </summary>
    Public Function CodeCaptionCache(ByVal TableName As String) As CodeCaptionPairsCache
        ' Trace: CodeCaptionCache("T") on an empty dictionary finds no key, adds a new cache for
        ' "T", then returns it; a second call with "T" skips the Add and returns that same
        ' instance.
        If Not _codeCaptionCache.ContainsKey(TableName) Then
            _codeCaptionCache.Add(TableName, New CodeCaptionPairsCache(BOS, TableName))
        End If
        ' The lookup cannot miss here, because the key either existed already or was added just
        ' above.
        Return _codeCaptionCache(TableName)
    End Function

    Public Function AccCorrs() As AccCorrsCache
        If _accCorrsCache Is Nothing Then
            _accCorrsCache = New AccCorrsCache(BOS)
        End If
        Return _accCorrsCache
    End Function

    Public Function AccountInBanks() As AccountInBanksCache
        If _accountInBanksCache Is Nothing Then
            _accountInBanksCache = New AccountInBanksCache(BOS)
        End If
        Return _accountInBanksCache
    End Function

    Public Function Cashes() As CashesCache
        If _cashesCache Is Nothing Then
            _cashesCache = New CashesCache(BOS)
        End If
        Return _cashesCache
    End Function

    Public Function FATypes() As FATypesCache
        If _faTypesCache Is Nothing Then
            _faTypesCache = New FATypesCache(BOS)
        End If
        Return _faTypesCache
    End Function

    Public Function FAGroups() As FAGroupsCache
        If _faGroupsCache Is Nothing Then
            _faGroupsCache = New FAGroupsCache(BOS)
        End If
        Return _faGroupsCache
    End Function

    Public Function FADepartments() As FADepartmentsCache
        If _faDepartmentsCache Is Nothing Then
            _faDepartmentsCache = New FADepartmentsCache(BOS)
        End If
        Return _faDepartmentsCache
    End Function

    Public Function Storages() As StoragesCache
        If _storagesCache Is Nothing Then
            _storagesCache = New StoragesCache(BOS)
        End If
        Return _storagesCache
    End Function

    Public Function QntUnits() As QntUnitsCache
        If _qntUnitsCache Is Nothing Then
            _qntUnitsCache = New QntUnitsCache(BOS)
        End If
        Return _qntUnitsCache
    End Function

    Public Function AnalyticGroup1() As AnalyticGroup1Cache
        If _analyticGroup1Cache Is Nothing Then
            _analyticGroup1Cache = New AnalyticGroup1Cache(BOS)
        End If
        Return _analyticGroup1Cache
    End Function

    Public Function AnalyticGroup2() As AnalyticGroup2Cache
        If _analyticGroup2Cache Is Nothing Then
            _analyticGroup2Cache = New AnalyticGroup2Cache(BOS)
        End If
        Return _analyticGroup2Cache
    End Function

    Public Function Assets() As AssetsCache
        ' Reset does not clear this field, so once built the same AssetsCache is returned for the
        ' life of this Cache object.
        If _assetsCache Is Nothing Then
            _assetsCache = New AssetsCache(BOS)
        End If
        Return _assetsCache
    End Function

    ''' <summary>
    ''' Only materials, services and partners are dropped and rebuilt on next access. The other
    ''' caches, the code-caption dictionary included, keep their instances apart from whatever
    ''' MyBase.Reset clears.
    ''' </summary>
    Public Overrides Sub Reset()
        ' The base reset runs first; the three fields are dropped only after it returns, so an
        ' exception thrown there leaves them in place.
        MyBase.Reset()
        ' Callers still holding an instance from an earlier Materials, Services or Partners call
        ' keep that old object; only calls made after Reset receive the rebuilt one.
        _materialsCache = Nothing
        _servicesCache = Nothing
        _partnersCache = Nothing
    End Sub

End Class
End Namespace
