' Carries one invoice as a data-contract and COM-visible record and imports it into the
' business-object layer. Import builds a store request from the mode, runs the attribute
' validations, creates a server-side MTInvoiceGE document and fills it through InitializeDocument.
' It then stores the document, writes the stored document's ISN back into this record and imports
' the attachments against that ISN. Specification rows arrive through the data contract or through
' AddRow, and each becomes a server row with a sequential RowID. ContractDateDefined and
' ContractDateValue let COM clients work with the nullable contract date, which is hidden from
' COM.
Imports QuataVik.Core.Data
Imports QuataVik.Core.BusinessObjectsServer
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.IO
Imports QuataVik.Core.GE.Common
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices

Namespace Exchange

    ''' <summary>
    ''' The fixed Guid and the AutoDual class interface make the public member layout part of what
    ''' COM clients bind to. Adding, removing or reordering public members changes the dual
    ''' interface those clients see.
    ''' </summary>
    <ComVisible(True), Guid("F036A21E-B25A-4DA0-8573-5702B6145C1A"), ClassInterface(ClassInterfaceType.AutoDual), DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class MTInvoiceGE
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' The Order values fix the element order in the serialized contract. Because IsRequired is
        ''' True, the DataContractSerializer rejects input that lacks this element.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0), StringValidator(13, True, TrimMode.All)>
        Public Property DocumentNumber As String = String.Empty

        <DataMember(IsRequired:=True, Order:=1), DateValidator(False)>
        Public Property DocumentDate As Date

        <DataMember(IsRequired:=False, Order:=2), StringValidator(12, False, TrimMode.All)>
        Public Property BuyerCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=3), StringValidator(3, True, TrimMode.All)>
        Public Property CurrencyCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=4), NumberValidator(11, 4, True, False)>
        Public Property CurrencyExchangeRate As Decimal

        <DataMember(IsRequired:=True, Order:=5), NumberValidator(5, 0, True, False)>
        Public Property CurrencyExchangeBase As Decimal

        <DataMember(IsRequired:=False, Order:=6), StringValidator(50, False, TrimMode.All)>
        Public Property ContractNumber As String = String.Empty

        ''' <summary>
        ''' Nullable(Of Date) cannot cross the COM interface, so COM clients reach this value
        ''' through ContractDateDefined and ContractDateValue. Those two properties carry no
        ''' DataMember, so only ContractDate itself is serialized.
        ''' </summary>
        <ComVisible(False), DataMember(IsRequired:=False, Order:=7), DateValidator(False)>
        Public Property ContractDate As Date?

        Public Property ContractDateDefined As Boolean
            Get
                Return ContractDate.HasValue
            End Get
            Set(value As Boolean)
                ' Setting this to True keeps any existing contract date, or sets today's date
                ' when none is set. Setting it to False clears the date.
                If value Then
                    If Not ContractDate.HasValue Then ContractDate = Date.Today
                Else
                    ContractDate = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' Callers should check ContractDateDefined before reading this value.
        ''' </summary>
        Public Property ContractDateValue As Date
            Get
                ' With no contract date set, the getter returns today's date without storing it,
                ' so ContractDateDefined stays False.
                Return If(ContractDate IsNot Nothing, ContractDate.Value, Date.Today)
            End Get
            Set(value As Date)
                ' Assigning any value here makes ContractDateDefined True.
                ContractDate = value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=8), StringValidator(12, False, TrimMode.All)>
        Public Property BuyerSyntAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=9), StringValidator(12, False, TrimMode.All)>
        Public Property PrePaymentAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=10), StringValidator(12, False, TrimMode.All)>
        Public Property VATSyntAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=11), StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=12), StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=13), StringValidator(255, False, TrimMode.All)>
        Public Property Comment As String = String.Empty

        <DataMember(IsRequired:=False, Order:=14), StringValidator(100, False, TrimMode.All)>
        Public Property SupplierName As String = String.Empty

        <DataMember(IsRequired:=False, Order:=15), StringValidator(255, False, TrimMode.All)>
        Public Property SupplierLegalAddress As String = String.Empty

        <DataMember(IsRequired:=False, Order:=16), StringValidator(255, False, TrimMode.All)>
        Public Property SupplierBusinessAddress As String = String.Empty

        <DataMember(IsRequired:=False, Order:=17), StringValidator(22, False, TrimMode.All)>
        Public Property SupplierSettlementAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=18), StringValidator(20, False, TrimMode.All)>
        Public Property SupplierTaxCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=19), StringValidator(32, False, TrimMode.All)>
        Public Property SupplierManagerPost As String = String.Empty

        <DataMember(IsRequired:=False, Order:=20), StringValidator(50, False, TrimMode.All)>
        Public Property SupplierManagerName As String = String.Empty

        <DataMember(IsRequired:=False, Order:=21), StringValidator(32, False, TrimMode.All)>
        Public Property SupplierChiefAccountantPost As String = String.Empty

        <DataMember(IsRequired:=False, Order:=22), StringValidator(50, False, TrimMode.All)>
        Public Property SupplierChiefAccountantName As String = String.Empty

        <DataMember(IsRequired:=False, Order:=23), StringValidator(50, False, TrimMode.All)>
        Public Property BuyerName As String = String.Empty

        <DataMember(IsRequired:=False, Order:=24), StringValidator(255, False, TrimMode.All)>
        Public Property BuyerLegalAddress As String = String.Empty

        <DataMember(IsRequired:=False, Order:=25), StringValidator(255, False, TrimMode.All)>
        Public Property BuyerBusinessAddress As String = String.Empty

        <DataMember(IsRequired:=False, Order:=26), StringValidator(22, False, TrimMode.All)>
        Public Property BuyerSettlementAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=27), StringValidator(20, False, TrimMode.All)>
        Public Property BuyerTaxCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=28)>
        Public Property BuyerForeign As Boolean

        <DataMember(IsRequired:=False, Order:=29), StringValidator(32, False, TrimMode.All)>
        Public Property BuyerManagerPost As String = String.Empty

        <DataMember(IsRequired:=False, Order:=30), StringValidator(50, False, TrimMode.All)>
        Public Property BuyerManagerName As String = String.Empty

        <DataMember(IsRequired:=False, Order:=31), StringValidator(32, False, TrimMode.All)>
        Public Property BuyerChiefAccountantPost As String = String.Empty

        <DataMember(IsRequired:=False, Order:=32), StringValidator(50, False, TrimMode.All)>
        Public Property BuyerChiefAccountantName As String = String.Empty

        <DataMember(IsRequired:=False, Order:=33), StringValidator(1, False, TrimMode.All)>
        Public Property ShippingType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=34), StringValidator(255, False, TrimMode.All)>
        Public Property ShippingAddressStart As String = String.Empty

        <DataMember(IsRequired:=False, Order:=35), StringValidator(255, False, TrimMode.All)>
        Public Property ShippingAddressEnd As String = String.Empty

        <DataMember(IsRequired:=False, Order:=36), StringValidator(1, False, TrimMode.All)>
        Public Property TransportType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=37)>
        Public Property DriverForeign As Boolean

        <DataMember(IsRequired:=False, Order:=38), StringValidator(11, False, TrimMode.All)>
        Public Property DriverID As String = String.Empty

        <DataMember(IsRequired:=False, Order:=39), StringValidator(50, False, TrimMode.All)>
        Public Property DriverPerson As String = String.Empty

        <DataMember(IsRequired:=False, Order:=40), StringValidator(12, False, TrimMode.All)>
        Public Property CarNumber As String = String.Empty

        <DataMember(IsRequired:=False, Order:=41), StringValidator(50, False, TrimMode.All)>
        Public Property ShippingTrailer As String = String.Empty

        <DataMember(IsRequired:=False, Order:=42), StringValidator(1, False, TrimMode.All)>
        Public Property ShippingCostsType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=43), NumberValidator(16, 2, False, False)>
        Public Property ShippingCostsSumm As Decimal

        <DataMember(IsRequired:=False, Order:=44), DateValidator(True)>
        Public Property ShippingStartDate As Date?

        <DataMember(IsRequired:=False, Order:=45), StringValidator(50, False, TrimMode.All)>
        Public Property SubmittPerson As String = String.Empty

        <DataMember(IsRequired:=False, Order:=46), StringValidator(50, False, TrimMode.All)>
        Public Property ReceiverPerson As String = String.Empty

        <DataMember(IsRequired:=False, Order:=47), StringValidator(13, False, TrimMode.All)>
        Public Property WayBillN As String = String.Empty

        <DataMember(IsRequired:=False, Order:=48), StringValidator(10, False, TrimMode.All)>
        Public Property WayBillID As String = String.Empty

        <DataMember(IsRequired:=False, Order:=49), StringValidator(13, False, TrimMode.All)>
        Public Property InvoiceN As String = String.Empty

        <DataMember(IsRequired:=False, Order:=50), StringValidator(10, False, TrimMode.All)>
        Public Property InvoiceID As String = String.Empty

        <DataMember(IsRequired:=True, Order:=51), StringValidator(1, True, TrimMode.All)>
        Public Property VATType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=52), StringValidator(3, False, TrimMode.All)>
        Public Property Storage As String = String.Empty

        <DataMember(IsRequired:=False, Order:=53), NumberValidator(6, 2, False, True)>
        Public Property DiscountPercent As Decimal = 0

        <DataMember(IsRequired:=True, Order:=54), NumberValidator(16, 2, True, False)>
        Public Property TotalAmount As Decimal

        <DataMember(IsRequired:=False, Order:=55), NumberValidator(16, 2, False, False)>
        Public Property AmountVAT As Decimal

        ''' <summary>
        ''' On import, a non-blank value is parsed as a Guid and forces the stored document's ISN.
        ''' After storing, this property is overwritten with the ISN the document actually received.
        ''' Text that is not a valid Guid makes New Guid throw a FormatException before anything is
        ''' stored.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=56), StringValidator(38, False, TrimMode.All)>
        Public Property ISN As String = String.Empty

        ''' <summary>
        ''' A non-blank value is parsed as a Guid and becomes the document's BaseISN. Non-Guid text
        ''' throws FormatException during InitializeDocument.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=57), StringValidator(38, False, TrimMode.All)>
        Public Property UnitInvoiceISN As String = String.Empty

        ''' <summary>
        ''' This and the three RS state and status codes below are passed through GECommon
        ''' converters, not assigned directly, when the document is initialized.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=58), StringValidator(1, False, TrimMode.All)>
        Public Property RSWayBillState As String = String.Empty

        <DataMember(IsRequired:=False, Order:=59), StringValidator(1, False, TrimMode.All)>
        Public Property RSWayBillStatus As String = String.Empty

        <DataMember(IsRequired:=False, Order:=60), StringValidator(1, False, TrimMode.All)>
        Public Property RSInvoiceState As String = String.Empty

        <DataMember(IsRequired:=False, Order:=61), StringValidator(1, False, TrimMode.All)>
        Public Property RSInvoiceStatus As String = String.Empty

        ''' <summary>
        ''' A generic List is not COM-visible, so COM clients fill the specification through AddRow.
        ''' When this is Nothing, the document gets no rows and MaxRowId is left untouched.
        ''' </summary>
        <ComVisible(False), DataMember(IsRequired:=False, Order:=62)>
        Public Property Specification As List(Of MTInvoiceSpecificationRow)

        ''' <summary>
        ''' Order 1000 places attachments after every other member in the serialized form. They are
        ''' imported only after the document has been stored, because they are attached by the
        ''' stored document's ISN.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=1000)>
        Public Property Attachments As Attachment()

        ''' <summary>
        ''' Not COM-visible because it takes server-side types. The steps run in a fixed order:
        ''' validate, build the document, store it, then use the stored ISN.
        ''' </summary>
        <ComVisible(False)>
        Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
            ' The store request is built first because its MakeDraft flag is one input to the
            ' validation call that follows.
            Dim storeRequest = CreateStoreRequest(mode)

            ' The validation receives True when the request makes a draft or the record is marked
            ' deleted, and False otherwise.
            DoAttributeValidations(storeRequest.MakeDraft OrElse IsDeleted)

            Dim bos = CType(bosBase, BusinessObjectsServer)
            ' The server document is created against the same server instance that is later used
            ' to store it.
            Dim doc = New QuataVik.Accountant.BusinessObjects.MTInvoiceGE(bos)

            InitializeDocument(bos, doc)

            ' StoreDocument receives the document only after every field and specification row has
            ' been copied into it.
            StoreDocument(bos, doc, storeRequest, True)

            With doc
                ' Writing the ISN back lets the caller read the identifier of the stored document
                ' from this exchange record after Import returns.
                Me.ISN = .ISN.ToString
                Dim attachmentManager = New QuataVik.Core.Attachments.AttachmentsManager(bosBase)
                ' Attachments are imported only after storing, because they are keyed by the
                ' document's ISN. A Nothing Attachments array is passed on unchanged.
                attachmentManager.Import(.ISN, Me.Attachments)
            End With
        End Sub

        ''' <summary>
        ''' Copies header fields, RS state codes, specification rows, identifiers and extension data
        ''' from this record onto the server document. Import calls it before StoreDocument.
        ''' </summary>
        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As QuataVik.Accountant.BusinessObjects.MTInvoiceGE)
            With doc
                .DocNum = Me.DocumentNumber
                .DocDate = Me.DocumentDate

                .Storage = Me.Storage

                .CurrCode = Me.CurrencyCode
                .CurrExChngRate = Me.CurrencyExchangeRate
                .CurrExChngBase = Me.CurrencyExchangeBase

                ' Inside the With block, only names that start with a dot refer to the document.
                ' Bare names such as Comment read this record's own properties, just as the
                ' Me-qualified ones do.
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

                .BuyerCode = Me.BuyerCode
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

                .VATType = Me.VATType
                .SummVAT = AmountVAT

                .PrePaymentSyntAcc = PrePaymentAccount
                .Discount = Me.DiscountPercent

                .ShippingType = ShippingType
                .ShippingAddressStart = Me.ShippingAddressStart
                .ShippingAddressEnd = Me.ShippingAddressEnd
                .TransportType = Me.TransportType
                .DriverForeign = DriverForeign
                .DriverID = Me.DriverID
                .DriverPerson = DriverPerson
                .CarNumber = CarNumber
                .ShippingTrailer = ShippingTrailer
                .ShippingCostsType = ShippingCostsType
                .ShippingCostsSumm = ShippingCostsSumm
                .ShippingStartDate = Me.ShippingStartDate

                .SubmittPerson = SubmittPerson
                .ReceiverPerson = ReceiverPerson

                .WayBillN = WayBillN
                .WayBillID = WayBillID
                .InvoiceN = InvoiceN
                .InvoiceID = InvoiceID

                ' The single-character RS codes are converted through GECommon rather than copied,
                ' so the document holds whatever those converters return for the given text.
                .RSWayBillState = GECommon.SetRSWayBillState(RSWayBillState)
                .RSWayBillStatus = GECommon.SetRSWayBillStatus(RSWayBillStatus)
                .RSInvoiceState = GECommon.SetRSInvoiceState(RSInvoiceState)
                .RSInvoiceStatus = GECommon.SetRSInvoiceStatus(RSInvoiceStatus)

                ' The counter gives each specification row a zero-based RowID in list order.
                Dim i As Integer = 0
                If Specification IsNot Nothing Then
                    For Each row As MTInvoiceSpecificationRow In Specification
                        ' Each server row is created with the document as its argument.
                        ' PartyMethod is always set to AutoSelection, whatever the incoming row
                        ' holds. Summa takes the row's Amount and InitPrice takes its InitialPrice
                        ' as supplied; nothing is recalculated here.
                        .MTList.Add(New QuataVik.Accountant.BusinessObjects.MTInvoiceRetail.MTInvoiceSpecificationRow(doc) With {
                            .ItemType = row.ItemType,
                            .Storage = row.Storage,
                            .ItemCode = row.ItemCode,
                            .ItemName = row.ItemName,
                            .Quantity = row.Quantity,
                            .InitPrice = row.InitialPrice,
                            .Discount = row.Discount,
                            .Price = row.Price,
                            .Summa = row.Amount,
                            .PartyMethod = QuataVik.Core.Resources.AutoSelection,
                            .ExpenseSyntAcc = row.ExpenseSyntAccount,
                            .IncomeSyntAcc = row.IncomeSyntAccount,
                            .VAT = row.VAT,
                            .RowID = i
                        })
                        i += 1
                    Next
                    ' MaxRowId ends up equal to the number of rows. For example, three rows get
                    ' RowIDs 0, 1 and 2, and MaxRowId becomes 3. An empty, non-Nothing list sets
                    ' MaxRowId to 0.
                    .MaxRowId = i
                End If

                ' The total is assigned after the rows are added and is taken from TotalAmount as
                ' given, not summed from the rows.
                .Summ = Me.TotalAmount

                ' IsNullOrWhiteSpace treats blank or whitespace-only text the same as Nothing, so
                ' such an ISN leaves the document's own identifier in place.
                If Not String.IsNullOrWhiteSpace(Me.ISN) Then
                    .OverWriteISN_OnlyForConvert = New Guid(Me.ISN)
                End If
                If Not String.IsNullOrWhiteSpace(Me.UnitInvoiceISN) Then
                    .BaseISN = New Guid(Me.UnitInvoiceISN)
                End If

                ' Extension data is copied only when the server document reports an extension.
                ' Otherwise any extension on this record is ignored.
                If .HasExtension Then
                    .Extension.FromExchange(Me.Extension, False)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Creates the specification list on first use, so COM clients, which cannot reach the list
        ''' itself, can add rows. The returned row is already in the list, and the caller fills its
        ''' fields afterward.
        ''' </summary>
        Public Function AddRow() As MTInvoiceSpecificationRow
            If Specification Is Nothing Then
                Specification = New List(Of MTInvoiceSpecificationRow)
            End If

            Dim row = New MTInvoiceSpecificationRow()
            Specification.Add(row)
            Return row
        End Function

    End Class
End Namespace
