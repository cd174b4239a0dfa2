''' <summary>
''' Supplies the accountant module's metadata catalog on top of the core base class: named views,
''' extendable document types, data providers and field validators, each keyed by the string
''' constants declared here. The catalog properties build their dictionaries on first read and
''' return the same instance afterward. CreateDataProvider and GetValidator turn a key into a live
''' object bound to the business objects server given to the constructor. Providers are created
''' fresh on each call, and names with no case here go to the base class; validators are cached per
''' name, and an unknown name yields Nothing. The nested validators share one pattern: a blank code
''' passes unless its field is required, and a non-blank code must be found in the server's
''' directory cache.
''' </summary>
Public Class MetaDataInfo
    Inherits QuataVik.Core.MetaData.MetaDataInfo

    ''' <summary>
    ''' Document keys, used only by ExtendableDocuments. Every constant's value, not its name, is
    ''' the key stored in the dictionaries and matched by the Select Case branches below, so
    ''' changing a value changes the key callers must pass.
    ''' </summary>
    Public Const Partner As String = "Partner"
    Public Const Product As String = "Product"
    Public Const Service As String = "Service"
    Public Const Account As String = "Account"
    Public Const Employee As String = "Employee"
    Public Const MTInvoice As String = "MTInvoice"
    Public Const MTInvoiceRetail As String = "MTInvoiceRetail"
    Public Const MTIncome As String = "MTIncome"
    Public Const MTMove As String = "MTMove"
    Public Const MTComplectation As String = "MTComplectation"
    ''' <summary>
    ''' View and provider keys: each one from here through FACardReport is registered in
    ''' DataViewGroups and in DataProviders, and has its own branch in CreateDataProvider, so adding
    ''' or renaming one means touching all three places.
    ''' </summary>
    Public Const Partners As String = "Partners"
    Public Const PartnersRems As String = "PartnersRemains"
    Public Const PartnersTurnOver As String = "PartnersTurnOvers"
    ''' <summary>
    ''' The value here does not follow the constant name, as with PartnersRems, TransactionsJournal
    ''' and FACardReport below, so lookups should use the constant rather than a spelled-out name.
    ''' </summary>
    Public Const PartnersTransactionsJournal As String = "ENTRIESPART"
    Public Const Products As String = "Products"
    Public Const ProductsRems As String = "ProductsRems"
    Public Const ProductsOperJournal As String = "ProductsOperations"
    Public Const ProductsTurnOverJournal As String = "ProductsTurnOvers" ' Обороти матеріальних цінностей
    Public Const Services As String = "Services"
    Public Const ReceivedServicesJournal As String = "ReceivedServices"
    Public Const SalesJournal As String = "SalesJournal"
    Public Const Accounts As String = "Accounts"
    Public Const AccountsRems As String = "AccountsRemains"
    Public Const TransactionsJournal As String = "Entries"
    Public Const AccountsTurnOver As String = "AccountsTurnOver"
    Public Const Employees As String = "Employees"
    Public Const EmployeesOperations As String = "EmployeesOperations"
    Public Const EmployeeListReport As String = "EmployeeListReport"
    Public Const EmployeesEntries As String = "EmployeesEntries"
    Public Const DocumentsJournal As String = "DocumentsJournal"
    Public Const FACardReport As String = "FaCardReport"
    ''' <summary>
    ''' List keys appear only in DataViewGroups, with the True flag; DataProviders and
    ''' CreateDataProvider have no entry for them, so CreateDataProvider hands them to the base
    ''' class.
    ''' </summary>
    Public Const PartnersList As String = "PartnersList"
    Public Const ProductsList As String = "ProductsList"
    Public Const ServicesList As String = "ServicesList"
    Public Const AccountsList As String = "AccountsList"
    Public Const EmployeesList As String = "EmployeesList"
    ''' <summary>
    ''' Validator keys: each one is listed in Validators and handled by its own case in
    ''' GetValidator.
    ''' </summary>
    Public Const PartnerValidator As String = "PartnerValidator"
    Public Const ProductValidator As String = "ProductValidator"
    Public Const ServiceValidator As String = "ServiceValidator"
    Public Const AccountValidator As String = "AccountValidator"
    Public Const EmployeeValidator As String = "EmployeeValidator"

    ''' <summary>
    ''' Per-instance cache filled by GetValidator, so each validator name maps to one shared
    ''' validator object for the life of this metadata object; it stays Nothing until the first
    ''' GetValidator call.
    ''' </summary>
    Private mValidatorsCache As Dictionary(Of String, QuataVik.Core.MetaData.IValidate)

    ''' <summary>
    ''' Server passed to the base constructor and also kept here, so every data provider and
    ''' validator built below works against the same server and its directory cache.
    ''' </summary>
    Private mBOS As BusinessObjectsServer
    Public Sub New(ByVal bos As BusinessObjectsServer)
        MyBase.New(bos)
        mBOS = bos
    End Sub

    Public Overrides ReadOnly Property DataViewGroups As System.Collections.Generic.Dictionary(Of String, QuataVik.Core.MetaData.MetaDataInfo.ViewMetaData)
        Get
            ' Built only on the first read; later reads skip this block and return the same
            ' dictionary object, so a new view must be added inside this block to be seen at all.
            If mDataViewGroups Is Nothing Then
                mDataViewGroups = New Dictionary(Of String, QuataVik.Core.MetaData.MetaDataInfo.ViewMetaData)
                With mDataViewGroups
                    ' Entries are keyed by lvm.Name rather than by the constant directly.
                    ' Dictionary.Add throws ArgumentException on a repeated key, and the field is
                    ' already assigned at that point.
                    Dim lvm As ViewMetaData = New ViewMetaData(Partners, QuataVik.Core.Resources.Partners, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(Products, QuataVik.Accountant.BusinessObjects.Resources.Resources.Materials, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(Services, QuataVik.Core.Resources.Services, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(Accounts, QuataVik.Accountant.BusinessObjects.Resources.Resources.ChartOfAccount, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(Employees, QuataVik.Core.Resources.Employees, False)
                    .Add(lvm.Name, lvm)

                    ' Report views follow the directory views; every entry in this part of the
                    ' list passes False as the third argument, like the directories above.
                    lvm = New ViewMetaData(ProductsRems, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepAvail, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(ProductsOperJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTOperationsJournal, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(ProductsTurnOverJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepTurnOver, False)
                    .Add(lvm.Name, lvm)

                    lvm = New ViewMetaData(PartnersRems, QuataVik.Accountant.BusinessObjects.Resources.Resources.OLAPPartRemains, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(PartnersTurnOver, QuataVik.Accountant.BusinessObjects.Resources.Resources.OLAPPartTurnOver, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(PartnersTransactionsJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.OLAPPartEntries, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(ReceivedServicesJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.ReceivedServicesJournal, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(SalesJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.SalesJournal, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(AccountsRems, QuataVik.Accountant.BusinessObjects.Resources.Resources.Balance, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(AccountsTurnOver, QuataVik.Core.Resources.TurnOver, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(TransactionsJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.TransactionsJournal, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(EmployeesOperations, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgOperEmployeeList, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(EmployeeListReport, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgRepEmployList, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(EmployeesEntries, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgRepEntries, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(DocumentsJournal, QuataVik.Core.Resources.DocumentsJournal, False)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(FACardReport, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAReportCard, False)
                    .Add(lvm.Name, lvm)

                    ' The five List views reuse the captions of the matching directory views above
                    ' and differ from them only by key and by passing True.
                    lvm = New ViewMetaData(PartnersList, QuataVik.Core.Resources.Partners, True)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(ProductsList, QuataVik.Accountant.BusinessObjects.Resources.Resources.Materials, True)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(ServicesList, QuataVik.Core.Resources.Services, True)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(AccountsList, QuataVik.Accountant.BusinessObjects.Resources.Resources.ChartOfAccount, True)
                    .Add(lvm.Name, lvm)
                    lvm = New ViewMetaData(EmployeesList, QuataVik.Core.Resources.Employees, True)
                    .Add(lvm.Name, lvm)
                End With
            End If
            Return mDataViewGroups
        End Get
    End Property

    Public Overrides ReadOnly Property ExtendableDocuments As Dictionary(Of String, ExtendableDocumentMetaData)
        Get
            ' Filled once, like DataViewGroups. The registered type can differ from the key:
            ' Product maps to Material and Account maps to SyntheticAccount.
            If mExtendableDocuments Is Nothing Then
                mExtendableDocuments = New Dictionary(Of String, ExtendableDocumentMetaData)
                With mExtendableDocuments
                    .Add(Partner, New ExtendableDocumentMetaData With {.Name = Partner,
                                                                       .Caption = QuataVik.Core.Resources.Partner,
                                                                       .DocumentType = GetType(Partner)})
                    .Add(Product, New ExtendableDocumentMetaData With {.Name = Product,
                                                                       .Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialValue,
                                                                       .DocumentType = GetType(Material)})
                    .Add(Service, New ExtendableDocumentMetaData With {.Name = Service,
                                                                       .Caption = QuataVik.Core.Resources.Service,
                                                                       .DocumentType = GetType(Service)})
                    .Add(Account, New ExtendableDocumentMetaData With {.Name = Account,
                                                                       .Caption = QuataVik.Core.Resources.Account,
                                                                       .DocumentType = GetType(SyntheticAccount)})
                    ' Employee is the only document here that also sets a PrintType, here
                    ' EmployeePrint.
                    .Add(Employee, New ExtendableDocumentMetaData With {.Name = Employee,
                                                                       .Caption = QuataVik.Core.Resources.Employee,
                                                                       .DocumentType = GetType(Employee),
                                                                        .PrintType = GetType(EmployeePrint)})
                    ' The invoice, retail invoice, income and move documents map to types with a
                    ' GE suffix, while MTComplectation maps to the type of the same name.
                    .Add(MTInvoice, New ExtendableDocumentMetaData With {.Name = MTInvoice,
                                                                         .Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.MatOperRealization,
                                                                         .DocumentType = GetType(MTInvoiceGE)})
                    .Add(MTInvoiceRetail, New ExtendableDocumentMetaData With {.Name = MTInvoiceRetail,
                                                                         .Caption = QuataVik.Core.Resources.DocInvoiceRetail,
                                                                         .DocumentType = GetType(MTInvoiceRetailGE)})
                    .Add(MTIncome, New ExtendableDocumentMetaData With {.Name = MTIncome,
                                                                        .Caption = QuataVik.Core.Resources.DocMTIncome,
                                                                        .DocumentType = GetType(MTIncomeGE)})
                    .Add(MTMove, New ExtendableDocumentMetaData With {.Name = MTMove,
                                                                      .Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTMove,
                                                                      .DocumentType = GetType(MTMoveGE)})
                    .Add(MTComplectation, New ExtendableDocumentMetaData With {.Name = MTComplectation,
                                                                               .Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTComplectation,
                                                                               .DocumentType = GetType(MTComplectation)})
                End With
            End If
            Return mExtendableDocuments
        End Get
    End Property

    Public Overrides ReadOnly Property DataProviders As System.Collections.Generic.Dictionary(Of String, String)
        Get
            ' Maps each provider key to its caption and is built once. Every key listed here needs
            ' a matching Case in CreateDataProvider; otherwise the name falls through to the base
            ' class.
            If mDataProviders Is Nothing Then
                mDataProviders = New Dictionary(Of String, String)
                With mDataProviders
                    .Add(Partners, QuataVik.Core.Resources.Partners)
                    .Add(Products, QuataVik.Accountant.BusinessObjects.Resources.Resources.Materials)
                    .Add(Services, QuataVik.Core.Resources.Services)
                    .Add(Accounts, QuataVik.Accountant.BusinessObjects.Resources.Resources.ChartOfAccount)
                    .Add(Employees, QuataVik.Core.Resources.Employees)

                    .Add(ProductsRems, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepAvail)
                    .Add(ProductsOperJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTOperationsJournal)
                    .Add(ProductsTurnOverJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepTurnOver)

                    .Add(PartnersRems, QuataVik.Accountant.BusinessObjects.Resources.Resources.OLAPPartRemains)
                    .Add(PartnersTurnOver, QuataVik.Accountant.BusinessObjects.Resources.Resources.OLAPPartTurnOver)
                    .Add(PartnersTransactionsJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.OLAPPartEntries)
                    .Add(TransactionsJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.TransactionsJournal)
                    .Add(AccountsTurnOver, QuataVik.Core.Resources.TurnOver)
                    .Add(ReceivedServicesJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.ReceivedServicesJournal)
                    .Add(SalesJournal, QuataVik.Accountant.BusinessObjects.Resources.Resources.SalesJournal)
                    .Add(AccountsRems, QuataVik.Accountant.BusinessObjects.Resources.Resources.Balance)
                    .Add(EmployeesOperations, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgOperEmployeeList)
                    .Add(EmployeeListReport, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgRepEmployList)
                    .Add(EmployeesEntries, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgRepEntries)
                    .Add(DocumentsJournal, QuataVik.Core.Resources.DocumentsJournal)
                    .Add(FACardReport, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAReportCard)
                End With
            End If
            Return mDataProviders
        End Get
    End Property

    ''' <summary>
    ''' Returns a new provider on every call and caches nothing, unlike GetValidator. Every provider
    ''' built here receives mBOS, so all of them share this metadata object's server.
    ''' </summary>
    Public Overrides Function CreateDataProvider(ByVal name As String) As QuataVik.Core.IDataProvider
        Select Case name
            ' Partners, materials and services get False as a second constructor argument. Flags
            ' are passed through as-is, and their meaning lives in the provider classes.
            Case Partners : Return New Directories.PartnersWithLogDataProvider(mBOS, False)
            Case Products : Return New Directories.MaterialsWithPricesDataProvider(mBOS, False)
            Case Services : Return New Directories.ServicesWithPricesDataProvider(mBOS, False)
            Case Accounts : Return New Directories.ChartOfAccountsDataProvider(mBOS)
            Case Employees : Return New Directories.EmployeesWithLogDataProvider(mBOS)

            Case ProductsRems : Return New Reports.MTAvailabilityDataProvider(mBOS)
            Case ProductsOperJournal : Return New Reports.MTOperationsJournalDataProvider(mBOS, False)
            Case ProductsTurnOverJournal : Return New Reports.MTTurnOversDataProvider(mBOS, False)

            ' The partner remains and turnover providers, and the employee entries provider below,
            ' get Nothing for their last argument.
            Case PartnersRems : Return New Reports.PartnersRemainsDataProvider(mBOS, False, Nothing)
            Case PartnersTurnOver : Return New Reports.PartnersTurnOverDataProvider(mBOS, False, Nothing)
            ' Both journal keys build a TransactionsJournalDataProvider. They differ only in the
            ' second argument: True for the partner journal and False for the general journal.
            Case PartnersTransactionsJournal : Return New Reports.TransactionsJournalDataProvider(mBOS, True, False)
            Case TransactionsJournal : Return New Reports.TransactionsJournalDataProvider(mBOS, False, False)
            Case AccountsTurnOver : Return New Reports.SyntheticAccountsTurnoversDataProvider(mBOS)
            Case ReceivedServicesJournal : Return New Reports.ReceivedServicesJournalDataProvider(mBOS)
            Case SalesJournal : Return New Reports.SalesJournalDataProvider(mBOS)
            Case AccountsRems : Return New Reports.SyntheticAccountsRemainsDataProvider(mBOS)
            Case EmployeesOperations : Return New Reports.WEmplListOperDataProvider(mBOS)
            Case EmployeeListReport : Return New Reports.WRepEmplListDataProvider(mBOS)
            Case EmployeesEntries : Return New Reports.WEntriesDataProvider(mBOS, Nothing)
            Case DocumentsJournal : Return New Reports.DocumentsJournalDataProvider(mBOS, "ALLDOCUMENT", False, False)
            Case FACardReport : Return New Reports.FACardReportDataProvider(mBOS)
            ' Names with no case here, including the five List keys, go to the base class, which
            ' decides what an unknown name yields.
            Case Else
                Return MyBase.CreateDataProvider(name)
        End Select
    End Function

    Public Overrides ReadOnly Property Validators As Dictionary(Of String, String)
        Get
            ' Maps each validator key to a display caption and is built once like the other
            ' catalogs. The account entry uses the Accounts resource, while the account
            ' validator's own error message uses ChartOfAccount.
            If mValidators Is Nothing Then
                mValidators = New Dictionary(Of String, String)
                Dim lvs As Dictionary(Of String, String) = mValidators
                lvs.Add(PartnerValidator, QuataVik.Core.Resources.Partners)
                lvs.Add(ProductValidator, QuataVik.Accountant.BusinessObjects.Resources.Resources.Materials)
                lvs.Add(ServiceValidator, QuataVik.Core.Resources.Services)
                lvs.Add(AccountValidator, QuataVik.Accountant.BusinessObjects.Resources.Resources.Accounts)
                lvs.Add(EmployeeValidator, QuataVik.Core.Resources.Employees)
            End If
            Return mValidators
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached validator for name if there is one; otherwise it builds, caches and
    ''' returns a new one. For example, two calls with AccountValidator return the same
    ''' AccountsValidator instance.
    ''' </summary>
    Public Overrides Function GetValidator(ByVal name As String) As QuataVik.Core.MetaData.IValidate
        ' On the very first call the cache is created and the lookup is skipped, which loses
        ' nothing because the new dictionary is empty.
        If mValidatorsCache Is Nothing Then
            mValidatorsCache = New Dictionary(Of String, QuataVik.Core.MetaData.IValidate)
        ElseIf mValidatorsCache.ContainsKey(name) Then
            Return mValidatorsCache.Item(name)
        End If

        Dim lv As QuataVik.Core.MetaData.IValidate = Nothing
        ' Only the five validator keys produce a validator. Any other name leaves lv as Nothing,
        ' and unlike CreateDataProvider the base class is not consulted.
        Select Case name
            Case PartnerValidator : lv = New PartnersValidator(mBOS)
            Case ProductValidator : lv = New ProductsValidator(mBOS)
            Case ServiceValidator : lv = New ServicesValidator(mBOS)
            Case AccountValidator : lv = New AccountsValidator(mBOS)
            Case EmployeeValidator : lv = New EmployeesValidator(mBOS)
        End Select

        ' Nothing is not cached, so an unknown name is matched again on every call and keeps
        ' returning Nothing.
        If Not lv Is Nothing Then
            mValidatorsCache.Add(name, lv)
        End If
        Return lv
    End Function

    ''' <summary>
    ''' Adds this assembly's namespace to the list the base returns. The returned list is modified
    ''' in place; no copy is made here.
    ''' </summary>
    Protected Overrides Function Namespaces() As System.Collections.Generic.List(Of String)
        Dim lNamespaces As List(Of String) = MyBase.Namespaces
        lNamespaces.Add("QuataVik.Accountant.BusinessObjects")
        Return lNamespaces
    End Function

    ''' <summary>
    ''' Extends the base list with the file paths, taken from Assembly.Location, of the assemblies
    ''' holding BusinessObjectsServer, the core eWayBillsClient type and INotifyPropertyChanged.
    ''' </summary>
    Protected Overrides Function ReferencedAssemblies() As System.Collections.Generic.List(Of String)
        Dim lRefAsms As List(Of String) = MyBase.ReferencedAssemblies

        lRefAsms.Add(GetType(BusinessObjectsServer).Assembly.Location)
        lRefAsms.Add(GetType(QuataVik.Core.GE.eWayBillsClient).Assembly.Location)
        lRefAsms.Add(GetType(System.ComponentModel.INotifyPropertyChanged).Assembly.Location)

        Return lRefAsms
    End Function

    ''' <summary>
    ''' Overrides the base root namespace with a fixed Temp namespace under this assembly's
    ''' namespace.
    ''' </summary>
    Protected Overrides Function RootNamespace() As String
        Return "QuataVik.Accountant.BusinessObjects.Temp"
    End Function

#Region "Validators"
    ''' <summary>
    ''' Checks that a field holds the code of an existing partner; the other four validators below
    ''' repeat this logic with a different directory cache and list caption.
    ''' </summary>
    Private Class PartnersValidator
        Implements QuataVik.Core.MetaData.IValidate

        Private mBOS As BusinessObjectsServer

        Sub New(ByVal bos As BusinessObjectsServer)
            Me.mBOS = bos
        End Sub

        ''' <summary>
        ''' Returns True and leaves message untouched when the value is valid; message is written
        ''' only on the two paths that return False.
        ''' </summary>
        Private Function Validate(ByVal value As Object, ByVal di As QuataVik.Core.MetaData.DataItem, ByRef message As String) As Boolean Implements QuataVik.Core.MetaData.IValidate.Validate
            ' The value must be a String or Nothing for DirectCast to succeed; Nothing is then
            ' treated as blank by the next check.
            Dim code As String = DirectCast(value, String)
            ' Blank means Nothing, empty or whitespace only, for example three spaces. Such a
            ' value passes unless the data item is marked Required, and the CType here expects di
            ' to be a StringDataItem.
            If String.IsNullOrWhiteSpace(code) Then
                If CType(di, QuataVik.Core.MetaData.StringDataItem).Required Then
                    message = String.Format(Core.Resources.FieldIsEmpty, di.Caption)
                    Return False
                End If
            ElseIf Not mBOS.Cache.Partners.GetPartnerByCode(code, True) Is Nothing Then
                'ok
            Else
                ' Reached when a non-blank code is not found by the partner cache lookup, which is
                ' called with True as its second argument. The message combines the field caption,
                ' the code as typed and the partner list caption.
                message = String.Format(Core.Resources.ValueDoesNotExistInTheListWithName, di.Caption, code, Core.Resources.Partners)
                Return False
            End If

            ' Reached both by a blank optional value and by a code the cache found.
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Same logic as PartnersValidator, checked against the materials cache.
    ''' </summary>
    Private Class ProductsValidator
        Implements QuataVik.Core.MetaData.IValidate

        Private mBOS As BusinessObjectsServer

        Sub New(ByVal bos As BusinessObjectsServer)
            Me.mBOS = bos
        End Sub

        Private Function Validate(ByVal value As Object, ByVal di As QuataVik.Core.MetaData.DataItem, ByRef message As String) As Boolean Implements QuataVik.Core.MetaData.IValidate.Validate
            Dim code As String = DirectCast(value, String)
            If String.IsNullOrWhiteSpace(code) Then
                If CType(di, QuataVik.Core.MetaData.StringDataItem).Required Then
                    message = String.Format(Core.Resources.FieldIsEmpty, di.Caption)
                    Return False
                End If
            ElseIf Not mBOS.Cache.Materials.GetMaterialByCode(code, True) Is Nothing Then
                'ok
            Else
                ' A missing material code is reported with the Materials caption from this
                ' assembly's resources, not from the core resources used for partners, services
                ' and employees.
                message = String.Format(Core.Resources.ValueDoesNotExistInTheListWithName, di.Caption, code, Resources.Resources.Materials)
                Return False
            End If

            Return True
        End Function
    End Class

    ''' <summary>
    ''' Same logic as PartnersValidator, checked against the services cache and reported with the
    ''' core Services caption.
    ''' </summary>
    Private Class ServicesValidator
        Implements QuataVik.Core.MetaData.IValidate

        Private mBOS As BusinessObjectsServer

        Sub New(ByVal bos As BusinessObjectsServer)
            Me.mBOS = bos
        End Sub

        Private Function Validate(ByVal value As Object, ByVal di As QuataVik.Core.MetaData.DataItem, ByRef message As String) As Boolean Implements QuataVik.Core.MetaData.IValidate.Validate
            Dim code As String = DirectCast(value, String)
            If String.IsNullOrWhiteSpace(code) Then
                If CType(di, QuataVik.Core.MetaData.StringDataItem).Required Then
                    message = String.Format(Core.Resources.FieldIsEmpty, di.Caption)
                    Return False
                End If
            ElseIf Not mBOS.Cache.Services.GetServiceByCode(code, True) Is Nothing Then
                'ok
            Else
                message = String.Format(Core.Resources.ValueDoesNotExistInTheListWithName, di.Caption, code, Core.Resources.Services)
                Return False
            End If

            Return True
        End Function
    End Class

    ''' <summary>
    ''' Same logic as PartnersValidator, checked against the accounts cache.
    ''' </summary>
    Private Class AccountsValidator
        Implements QuataVik.Core.MetaData.IValidate

        Private mBOS As BusinessObjectsServer

        Sub New(ByVal bos As BusinessObjectsServer)
            Me.mBOS = bos
        End Sub

        Private Function Validate(ByVal value As Object, ByVal di As QuataVik.Core.MetaData.DataItem, ByRef message As String) As Boolean Implements QuataVik.Core.MetaData.IValidate.Validate
            Dim code As String = DirectCast(value, String)
            If String.IsNullOrWhiteSpace(code) Then
                If CType(di, QuataVik.Core.MetaData.StringDataItem).Required Then
                    message = String.Format(Core.Resources.FieldIsEmpty, di.Caption)
                    Return False
                End If
            ElseIf Not mBOS.Cache.Accounts.GetAccountByCode(code, True) Is Nothing Then
                'ok
            Else
                ' A missing account code is reported with the ChartOfAccount caption, not the
                ' Accounts caption that Validators shows for this validator.
                message = String.Format(Core.Resources.ValueDoesNotExistInTheListWithName, di.Caption, code, Resources.Resources.ChartOfAccount)
                Return False
            End If

            Return True
        End Function
    End Class

    ''' <summary>
    ''' Same logic as PartnersValidator, checked against the employees cache.
    ''' </summary>
    Private Class EmployeesValidator
        Implements QuataVik.Core.MetaData.IValidate

        Private mBOS As BusinessObjectsServer

        Sub New(ByVal bos As BusinessObjectsServer)
            Me.mBOS = bos
        End Sub

        Private Function Validate(ByVal value As Object, ByVal di As QuataVik.Core.MetaData.DataItem, ByRef message As String) As Boolean Implements QuataVik.Core.MetaData.IValidate.Validate
            Dim code As String = DirectCast(value, String)
            If String.IsNullOrWhiteSpace(code) Then
                If CType(di, QuataVik.Core.MetaData.StringDataItem).Required Then
                    message = String.Format(Core.Resources.FieldIsEmpty, di.Caption)
                    Return False
                End If
            ElseIf Not mBOS.Cache.Employees.GetEmployeeByCode(code, True) Is Nothing Then
                'ok
            Else
                ' Reported with the core Employees caption, the same caption that Validators and
                ' the Employees views use.
                message = String.Format(Core.Resources.ValueDoesNotExistInTheListWithName, di.Caption, code, Core.Resources.Employees)
                Return False
            End If

            Return True
        End Function
    End Class
#End Region
End Class
