' Defines the exchange-side data contracts for two warehouse documents: a move of goods between
' two storages, and a return of goods from a customer that builds on the invoice contract. Both
' follow the same import path. A store request is built from the import mode, and the attribute
' validators run on the received values. The server is cast to its concrete type and a new
' business object is created. InitializeDocument copies every header field and each specification
' row onto that object, StoreDocument persists it, and the object's ISN is written back into the
' exchange object. Specification rows are numbered from zero in list order, and MaxRowId records
' how many were added.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Imports QuataVik.Core
Imports QuataVik.Core.DataValidation
Imports QuataVik.Core.Exchange

Namespace Exchange
    ''' <summary>
    ''' The COM attributes expose the class with a fixed GUID and a dual interface. The DataMember
    ''' Order values, not the declaration order, decide serialization order. For example,
    ''' TransportationMethod (13) and the fields 14–19 declared after RSWayBillStatus (49) are
    ''' emitted before the shipping block (32–49).
    ''' </summary>
    <ComVisible(True)>
    <Guid("49962F63-8A10-439C-8132-03B645BB2160")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    <DataContract(Namespace:="http://www.vendor.example/Accountant/6.0")>
    Public Class MTMoveGE
        Inherits ExchangeBaseDoc
        ''' <summary>
        ''' փաստաթղթի հերթական համարը
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(13, True, TrimMode.All)>
        Public Property DocumentNumber As String = String.Empty
        ''' <summary>
        ''' փաստաթղթի ամսաթիվը
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1)>
        <DateValidator(False)>
        Public Property DocumentDate As DateTime
        ''' <summary>
        ''' Մեկնաբանում
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property Comment As String = String.Empty
        ''' <summary>
        ''' Պահեստը որտեղից է կատարվում տեղաշարժը
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=3)>
        <StringValidator(3, True, TrimMode.All)>
        Public Property StorageExpense As String = String.Empty
        ''' <summary>
        ''' Պահեստը որտեղ է կատարվում տեղաշարժը
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=4)>
        <StringValidator(3, True, TrimMode.All)>
        Public Property StorageIncome As String = String.Empty
        ''' <summary>
        ''' Տվյալների կառավարիչ անձնագիր
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property Chief As String = String.Empty
        ''' <summary>
        ''' Միջնորդ կազմակերպության տվյալները
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=6)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property Mediator As String = String.Empty
        ''' <summary>
        ''' Տեղափոխման հիմքը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=13)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property TransportationMethod As String = String.Empty
        ''' <summary>
        ''' փոխադրման հիմքի տեսակ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=32)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property ShippingType As String = String.Empty
        ''' <summary>
        ''' ապրանքի հասցեն որտեղից
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=33)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property ShippingAddressStart As String = String.Empty
        ''' <summary>
        ''' Ապրանքի հասցեն որտեղ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=34)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property ShippingAddressEnd As String = String.Empty
        ''' <summary>
        ''' տարատեսակի կոդը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=35)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property TransportType As String = String.Empty
        ''' <summary>
        ''' Եթե դրոշակը սարքված է օտարերկրյա վարորդի համար
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=36)>
        Public Property DriverForeign As Boolean
        ''' <summary>
        ''' վարորդի ինքնության քարտի կամ անձնագրի համարը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=37)>
        <StringValidator(11, False, TrimMode.All)>
        Public Property DriverID As String = String.Empty
        ''' <summary>
        ''' վարորդի Ա․Ա․Ո․-ն կամ ազգանունն ու անունը՝ հայրանունը նշելու դեպքում
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=38)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property DriverPerson As String = String.Empty
        ''' <summary>
        '''  փոխադրող տրանսպորտային միջոցի համարանիշը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=39)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property CarNumber As String = String.Empty
        ''' <summary>
        ''' կցորդի համարանիշի բանաձևը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=40)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property ShippingTrailer As String = String.Empty
        ''' <summary>
        ''' փոխադրման ծախսը փոխկատարողի
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=41)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property ShippingCostsType As String = String.Empty
        ''' <summary>
        ''' Փոխադրման ծախսի գումարը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=42)>
        <NumberValidator(16, 2, False, False)>
        Public Property ShippingCostsSumm As Decimal '(տասնորդական կոտորակով 16,2) Փոխադրման ծախսի գումարի տվյալները
        ''' <summary>
        ''' Փոխադրում սկսած տվյալները
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=43)>
        <DateValidator(True)>
        Public Property ShippingStartDate As Date?
        ''' <summary>
        ''' Փոխանցողի անձի տվյալները
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=44)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property SubmittPerson As String = String.Empty
        ''' <summary>
        ''' Ստացողի անձի տվյալները
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=45)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property ReceiverPerson As String = String.Empty
        ''' <summary>
        ''' Ապրանքագրի համարը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=46)>
        <StringValidator(13, False, TrimMode.All)>
        Public Property WayBillN As String = String.Empty
        ''' <summary>
        ''' Ապրանքագիր գործառնության ID համարը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=47)>
        <StringValidator(10, False, TrimMode.All)>
        Public Property WayBillID As String = String.Empty
        ''' <summary>
        ''' Ապրանքագրի ստատուս
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=48)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property RSWayBillState As String = String.Empty
        ''' <summary>
        ''' Ապրանքագրի կարգավիճակը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=49)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property RSWayBillStatus As String = String.Empty
        ''' <summary>
        ''' Դրոշակը որը որոշում է տպել գործառնությունը վաճառքի գնով թե ոչ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=14)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property PrintWithSellingPrice As String = String.Empty
        ''' <summary>
        ''' Վերլուծական խմբավորման առաջին կոդը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=15)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup1 As String = String.Empty
        ''' <summary>
        ''' Վերլուծական խմբավորման երկրորդ կոդը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=16)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup2 As String = String.Empty
        ''' <summary>
        ''' փաստաթղթի թույլատրողը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=17)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property Allower As String = String.Empty
        ''' <summary>
        ''' Փաստաթղթի կոդը համակարգում
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=18)>
        <StringValidator(38, False, TrimMode.All)>
        Public Property ISN As String = String.Empty
        ''' <summary>
        ''' Փաստաթղթի տողերը
        ''' </summary>
        <ComVisible(False)>
        <DataMember(IsRequired:=False, Order:=19)>
        Public Property Specification As List(Of MTMoveSpecificationRow)
        ''' <summary>
        ''' Ներմուծում է փաստաթուղթը բազա
        ''' </summary>
        ''' <param name="bosBase"></param>
        ''' <param name="mode"></param>
        <ComVisible(False)>
        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            ' The import mode decides the store request. Its MakeDraft flag is then reused to
            ' choose how strictly the attributes are validated.
            Dim storeReq = CreateStoreRequest(mode)
            ' The validators receive True whenever the request makes a draft or IsDeleted is set,
            ' so those two cases share one validation mode. This runs before any business object
            ' exists, so the rules see the exchange values exactly as received.
            DoAttributeValidations(storeReq.MakeDraft OrElse IsDeleted)
            ' DirectCast throws InvalidCastException if the caller passes a server of another
            ' concrete type, so this method works only with BusinessObjectsServer.
            Dim bos = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc = New BusinessObjects.MTMoveGE(bos)
            ' All fields and rows must be copied before storing, because StoreDocument receives
            ' the fully populated object.
            InitializeDocument(bos, doc)
            'Վավերացնելու դեպքում պետք է փորձել կարգավիճակը փոխելուց առաջ նորմալ գրանցել
            StoreDocument(bos, doc, storeReq, True)
            ' This overwrites whatever ISN the caller supplied with the code of the stored
            ' document. After Import, the exchange object identifies the record that was actually
            ' written.
            ISN = doc.ISN.ToString()
        End Sub
        ''' <summary>
        ''' Իրականացնում է փաստաթղթի դաշտերի նշանակումը
        ''' </summary>
        ''' <param name="bos"></param>
        ''' <param name="doc"></param>
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As BusinessObjects.MTMoveGE)
            ' Header fields are copied one-to-one, with no conversion except the two waybill
            ' codes. Blank strings pass through unchanged, because every string property defaults
            ' to String.Empty.
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .StorageIncome = StorageIncome
                .StorageExpense = StorageExpense
                .Comment = Comment

                .PrintWithSellingPrice = PrintWithSellingPrice
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .ShippingType = ShippingType
                .ShippingAddressStart = ShippingAddressStart
                .ShippingAddressEnd = ShippingAddressEnd
                .TransportType = TransportType
                .DriverForeign = DriverForeign
                .DriverID = DriverID
                .DriverPerson = DriverPerson
                .CarNumber = CarNumber
                .ShippingTrailer = ShippingTrailer
                .ShippingCostsType = ShippingCostsType
                .ShippingCostsSumm = ShippingCostsSumm
                .ShippingStartDate = ShippingStartDate
                .SubmittPerson = SubmittPerson
                .ReceiverPerson = ReceiverPerson
                .WayBillN = WayBillN
                .WayBillID = WayBillID
                ' Unlike the other fields, the waybill state and status go through the GECommon
                ' helpers, so the business object gets the helper's result rather than the raw
                ' exchange string.
                .RSWayBillState = Core.GE.Common.GECommon.SetRSWayBillState(RSWayBillState)
                .RSWayBillStatus = Core.GE.Common.GECommon.SetRSWayBillStatus(RSWayBillStatus)

                ' rowId is both the next RowID and, after the loop, the row count. With three rows
                ' the RowIDs are 0, 1 and 2, and MaxRowId becomes 3.
                Dim rowId = 0
                ' When Specification is Nothing, no rows are added and MaxRowId is not touched, so
                ' a header-only import is accepted here.
                If Specification IsNot Nothing Then
                    For Each row In Specification
                        ' Each exchange row becomes a new business row owned by doc. Amount maps
                        ' to Summa. PartyMethod is always set to the AutoSelection resource,
                        ' whatever the incoming row carries. Rows are appended in list order, so
                        ' RowID follows the caller's order.
                        .MTList.Add(New BusinessObjects.MTMove.MTMoveSpecificationRow(doc) With
                                                                          {
                                                                           .MTCode = row.MTCode,
                                                                           .Quantity = row.Quantity,
                                                                           .IncomeSyntAcc = row.IncomeSyntAcc,
                                                                           .PartyMethod = Core.Resources.AutoSelection,
                                                                           .ExpenseMethod = row.ExpenseMethod,
                                                                           .Summa = row.Amount,
                                                                           .RowID = rowId
                                                                          })
                        rowId = rowId + 1
                    Next
                    ' MaxRowId is set to one past the highest RowID, i.e. the number of rows
                    ' added. For two rows, the RowIDs are 0 and 1 and MaxRowId is 2.
                    .MaxRowId = rowId
                End If

                ' These four header fields are assigned after the rows. They are plain copies and
                ' do not depend on the row loop.
                .TransportationMethod = TransportationMethod
                .Mediator = Mediator
                .Chief = Chief
                .Allower = Allower
                ' The exchange Extension is applied only when the business object reports an
                ' extension. Otherwise it is silently ignored.
                If .HasExtension Then .Extension.FromExchange(Extension, False)
            End With
        End Sub
        ''' <summary>
        ''' Ստեղծում է փաստաթղթի նոր տողի օբյեկտ
        ''' </summary>
        ''' <returns></returns>
        Public Function AddRow() As MTMoveSpecificationRow
            ' The list is created on first use, so callers can add rows without initializing
            ' Specification themselves. Each call appends exactly one new row.
            If Specification Is Nothing Then Specification = New List(Of MTMoveSpecificationRow)
            Dim row = New MTMoveSpecificationRow
            Specification.Add(row)
            ' The returned row is the same instance that is stored in the list, so values the
            ' caller sets on it afterwards are carried into Import.
            Return row
        End Function
    End Class

    ''' <summary>
    ''' The return contract inherits all invoice fields from MTInvoiceGE and adds only BaseISN. Its
    ''' Import and InitializeDocument follow the same sequence as the move document, but target
    ''' MTReturnFromCustomer.
    ''' </summary>
    <ComVisible(True)>
    <Guid("70EF398B-112F-4A23-B261-8049D98529AA")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    <DataContract(Namespace:="http://www.vendor.example/Accountant/6.0")>
    Public Class MTReturnFromCustomerGE
        Inherits MTInvoiceGE

        ''' <summary>
        ''' Հետ ներմուծվող գործառնության հիմքի ISN կոդը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=70)>
        <StringValidator(38, False, TrimMode.All)>
        Public Property BaseISN As String = String.Empty

        ''' <summary>
        ''' Ներմուծում է փաստաթուղթը բազա
        ''' </summary>
        ''' <param name="bosBase"></param>
        ''' <param name="mode"></param>
        <ComVisible(False)>
        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            ' This is the same order as the move import: build the request, validate (relaxed for
            ' drafts or deleted documents), cast, create, fill, store, and read back the ISN.
            Dim storeReq = CreateStoreRequest(mode)
            DoAttributeValidations(storeReq.MakeDraft OrElse IsDeleted)
            Dim bos = DirectCast(bosBase, BusinessObjectsServer)
            ' The business object is an MTReturnFromCustomer, so the private InitializeDocument
            ' overload of this class is the one chosen.
            Dim doc = New MTReturnFromCustomer(bos)
            InitializeDocument(bos, doc)
            'Վավերացնելու դեպքում պետք է փորձել կարգավիճակը փոխելուց առաջ նորմալ գրանցել
            StoreDocument(bos, doc, storeReq, True)
            ' After storing, ISN holds the code of the stored return document, replacing any value
            ' supplied in the exchange object.
            ISN = doc.ISN.ToString()
        End Sub
        ''' <summary>
        ''' Իրականացնում է փաստաթղթի դաշտերի նշանակումը
        ''' </summary>
        ''' <param name="bos"></param>
        ''' <param name="doc"></param>
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As MTReturnFromCustomer)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                ' The header has a single Storage, and each row also carries its own Storage,
                ' copied separately in the row loop.
                .Storage = Storage
                .CurrCode = CurrencyCode
                .CurrExChngRate = CurrencyExchangeRate
                .CurrExChngBase = CurrencyExchangeBase
                .Comment = Comment

                .Contract = ContractNumber
                .ContractDate = ContractDate
                .VATSyntAcc = VATSyntAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .SupplierBusinessAddress = SupplierBusinessAddress
                .SupplierSettlAcc = SupplierSettlementAccount
                .SupplierMngPost = SupplierManagerPost
                .SupplierMngName = SupplierManagerName
                .SupplierChiefAccPost = SupplierChiefAccountantPost
                .SupplierChiefAccName = SupplierChiefAccountantName
                .BuyerCode = BuyerCode
                .BuyerSyntAcc = BuyerSyntAccount
                .BuyerName = BuyerName
                .BuyerBusinessAddress = BuyerBusinessAddress
                .BuyerLegalAddress = BuyerLegalAddress
                .BuyerSettlAcc = BuyerSettlementAccount
                .BuyerTaxCode = BuyerTaxCode
                .BuyerMngPost = BuyerManagerPost
                .BuyerMngName = BuyerManagerName
                .BuyerChiefAccPost = BuyerChiefAccountantPost
                .BuyerChiefAccName = BuyerChiefAccountantName
                .BuyerForeign = BuyerForeign
                .VATType = VATType
                .SummVAT = AmountVAT
                .Discount = DiscountPercent
                .ShippingAddressStart = ShippingAddressStart
                .ShippingAddressEnd = ShippingAddressEnd
                .TransportType = TransportType
                .DriverForeign = DriverForeign
                .DriverID = DriverID
                .DriverPerson = DriverPerson
                .CarNumber = CarNumber
                .ShippingTrailer = ShippingTrailer
                .ShippingCostsType = ShippingCostsType
                .ShippingCostsSumm = ShippingCostsSumm
                .ShippingStartDate = ShippingStartDate
                .SubmittPerson = SubmittPerson
                .ReceiverPerson = ReceiverPerson
                .WayBillN = WayBillN
                .WayBillID = WayBillID
                .InvoiceN = InvoiceN
                .InvoiceID = InvoiceID
                ' All four RS codes, for waybill and invoice state and status, go through the
                ' GECommon helpers instead of being assigned directly.
                .RSWayBillState = Core.GE.Common.GECommon.SetRSWayBillState(RSWayBillState)
                .RSWayBillStatus = Core.GE.Common.GECommon.SetRSWayBillStatus(RSWayBillStatus)
                .RSInvoiceState = Core.GE.Common.GECommon.SetRSInvoiceState(RSInvoiceState)
                .RSInvoiceStatus = Core.GE.Common.GECommon.SetRSInvoiceStatus(RSInvoiceStatus)
                ' Return rows reuse the retail invoice row type. Each one is created with doc as
                ' its owner before being filled.
                Dim newRow As BusinessObjects.MTInvoiceRetail.MTInvoiceSpecificationRow
                Dim rowId = 0
                If Specification IsNot Nothing Then
                    ' Row fields are copied name by name. InitialPrice, Amount, CostAmount,
                    ' VATAmount and the three account codes map to the shorter business-object
                    ' names.
                    For Each row In Specification
                        newRow = New BusinessObjects.MTInvoiceRetail.MTInvoiceSpecificationRow(doc)
                        With newRow
                            .ItemType = row.ItemType
                            .Storage = row.Storage
                            .ItemCode = row.ItemCode
                            .Quantity = row.Quantity
                            .InitPrice = row.InitialPrice
                            .Discount = row.Discount
                            .Price = row.Price
                            .Summa = row.Amount
                            .VAT = row.VAT
                            .CostPrice = row.CostPrice
                            .CostSumma = row.CostAmount
                            .VATSumma = row.VATAmount
                            .CostSyntAcc = row.CostSyntAccount
                            .ExpenseSyntAcc = row.ExpenseSyntAccount
                            .IncomeSyntAcc = row.IncomeSyntAccount
                            ' PartyMethod is cleared here, unlike the move document, which always
                            ' sets AutoSelection.
                            .PartyMethod = String.Empty
                            .RowID = rowId
                            ' For a services row, the party reference points at the document
                            ' itself and at the row's own index; a services row at index 2 gets
                            ' PartyRow 2. The ISN used is whatever doc holds at this point, before
                            ' StoreDocument runs.
                            If .ItemType = CStr(InvoiceRowType.Services) Then
                                .PartyBase = doc.ISN
                                .PartyRow = rowId
                            Else
                                ' Rows of any other item type get no party reference: an empty
                                ' GUID and a PartyRow of -1.
                                .PartyBase = Guid.Empty
                                .PartyRow = -1
                            End If
                        End With
                        ' Each row is added only after all of its fields, including the party
                        ' reference, are set.
                        .MTList.Add(newRow)
                        rowId = rowId + 1
                    Next
                    ' As in the move document, MaxRowId equals the number of rows added and is
                    ' left untouched when Specification is Nothing.
                    .MaxRowId = rowId
                End If
                ' The document total is taken from TotalAmount as sent, not summed from the row
                ' amounts, so the two can differ if the caller sends inconsistent values.
                .Summ = TotalAmount
                ' An empty or whitespace-only BaseISN leaves the base reference unset. Any other
                ' text must be a valid GUID, because the Guid constructor throws FormatException
                ' otherwise.
                If Not String.IsNullOrWhiteSpace(BaseISN) Then
                    .BaseISN = New Guid(BaseISN)
                End If
            End With
        End Sub
    End Class
End Namespace
