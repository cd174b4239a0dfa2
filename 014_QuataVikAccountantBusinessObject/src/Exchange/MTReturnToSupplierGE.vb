' Carries a return-to-supplier document as a COM-visible data contract and turns it into a stored
' server-side BusinessObjects.MTReturnToSupplierGE. Import drives the sequence: it builds a store
' request, runs attribute validations, creates the business object, copies every property and
' specification row into it through InitializeDocument, then stores it. The exchange properties
' keep their own names and are renamed only during that copy. AddRow is how callers build the
' Specification list, since the list itself is hidden from COM.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace Exchange
#Region "Returning MT To Supplier GE"

    ''' <summary>
    ''' ComVisible, the fixed Guid and the AutoDual class interface let COM clients create and call
    ''' this type. The DataContract namespace and the Order values 0 to 55 fix the element names and
    ''' sequence of the serialized form, so renumbering breaks existing payloads.
    ''' </summary>
    <ComVisible(True), Guid("E0416EFA-4696-456C-80C0-97F17EDF3822"), ClassInterface(ClassInterfaceType.AutoDual)> _
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class MTReturnToSupplierGE
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' COM creation needs a public parameterless constructor. DataContractSerializer does not
        ''' run it or the property initializers, so an optional string element missing from a
        ''' payload stays Nothing rather than String.Empty.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' A member marked IsRequired:=True must be present in the serialized input, or
        ''' deserialization throws before Import is ever reached. The value is copied to the
        ''' business object's DocDate.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0), DateValidator(False)> _
        Public Property DocumentDate() As Date

        ''' <summary>
        ''' Copied to the business object's DocNum.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1), StringValidator(13, True, TrimMode.All)> _
        Public Property DocumentNumber() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=2), StringValidator(12, False, TrimMode.All)> _
        Public Property PartnerCode() As String = String.Empty

        ''' <summary>
        ''' PartnerAccount and TransitSyntAccount become PartnerSyntAcc and TransitSyntAcc on the
        ''' business object, and the analytic groups keep their names.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=3), StringValidator(12, False, TrimMode.All)> _
        Public Property PartnerAccount() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=4), StringValidator(12, False, TrimMode.All)> _
        Public Property TransitSyntAccount() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=5), StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup1() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=6), StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup2() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=7), StringValidator(255, False, TrimMode.All)> _
        Public Property Comment() As String = String.Empty

        ''' <summary>
        ''' The currency code, rate and base are all required and are copied unchanged to CurrCode,
        ''' CurrExChngRate and CurrExChngBase. No arithmetic on them happens here.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=8), StringValidator(3, True, TrimMode.All)> _
        Public Property CurrencyCode() As String = String.Empty

        <DataMember(IsRequired:=True, Order:=9), NumberValidator(11, 4, True, False)> _
        Public Property CurrencyExchangeRate() As Decimal

        <DataMember(IsRequired:=True, Order:=10), NumberValidator(5, 0, True, False)> _
        Public Property CurrencyExchangeBase() As Decimal

        <DataMember(IsRequired:=True, Order:=11), StringValidator(1, True, TrimMode.All)> _
        Public Property VATType() As String = String.Empty

        ''' <summary>
        ''' Optional, so an absent element leaves the Decimal at zero. It is copied to SummVAT, and
        ''' TotalAmount to Summ.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=12), NumberValidator(16, 2, False, False)> _
        Public Property AmountVAT() As Decimal

        <DataMember(IsRequired:=True, Order:=13), NumberValidator(16, 2, True, False)> _
        Public Property TotalAmount() As Decimal

        ''' <summary>
        ''' The supplier and buyer blocks are plain text copied one to one, with Settlement, Manager
        ''' and ChiefAccountant shortened to SettlAcc, Mng and ChiefAcc on the business object.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=14), StringValidator(100, False, TrimMode.All)> _
        Public Property SupplierName() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=15), StringValidator(255, False, TrimMode.All)> _
        Public Property SupplierLegalAddress() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=16), StringValidator(255, False, TrimMode.All)> _
        Public Property SupplierBusinessAddress() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=17), StringValidator(22, False, TrimMode.All)> _
        Public Property SupplierSettlementAccount() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=18), StringValidator(20, False, TrimMode.All)> _
        Public Property SupplierTaxCode() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=19), StringValidator(32, False, TrimMode.All)> _
        Public Property SupplierManagerPost() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=20), StringValidator(50, False, TrimMode.All)> _
        Public Property SupplierManagerName() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=21), StringValidator(32, False, TrimMode.All)> _
        Public Property SupplierChiefAccountantPost() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=22), StringValidator(50, False, TrimMode.All)> _
        Public Property SupplierChiefAccountantName() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=23), StringValidator(50, False, TrimMode.All)> _
        Public Property BuyerName() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=24), StringValidator(255, False, TrimMode.All)> _
        Public Property BuyerLegalAddress() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=25), StringValidator(255, False, TrimMode.All)> _
        Public Property BuyerBusinessAddress() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=26), StringValidator(22, False, TrimMode.All)> _
        Public Property BuyerSettlementAccount() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=27), StringValidator(20, False, TrimMode.All)> _
        Public Property BuyerTaxCode() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=28), StringValidator(32, False, TrimMode.All)> _
        Public Property BuyerManagerPost() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=29), StringValidator(50, False, TrimMode.All)> _
        Public Property BuyerManagerName() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=30), StringValidator(32, False, TrimMode.All)> _
        Public Property BuyerChiefAccountantPost() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=31), StringValidator(50, False, TrimMode.All)> _
        Public Property BuyerChiefAccountantName() As String = String.Empty

        ''' <summary>
        ''' The shipping and transport fields are copied unchanged. ShippingCostsSumm becomes zero
        ''' when absent.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=32), StringValidator(1, False, TrimMode.All)> _
        Public Property ShippingType() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=33), StringValidator(255, False, TrimMode.All)> _
        Public Property ShippingAddressStart() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=34), StringValidator(255, False, TrimMode.All)> _
        Public Property ShippingAddressEnd() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=35), StringValidator(1, False, TrimMode.All)> _
        Public Property TransportType() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=36), StringValidator(11, False, TrimMode.All)> _
        Public Property DriverID() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=37), StringValidator(50, False, TrimMode.All)> _
        Public Property DriverPerson() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=38), StringValidator(12, False, TrimMode.All)> _
        Public Property CarNumber() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=39), StringValidator(50, False, TrimMode.All)> _
        Public Property ShippingTrailer() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=40), StringValidator(1, False, TrimMode.All)> _
        Public Property ShippingCostsType() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=41), NumberValidator(16, 2, False, False)> _
        Public Property ShippingCostsSumm() As Decimal


        ''' <summary>
        ''' Nullable, so an absent or empty date reaches the business object as Nothing rather than
        ''' a default Date.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=42), DateValidator(True)> _
        Public Property ShippingStartDate() As Nullable(Of Date)

        <DataMember(IsRequired:=False, Order:=43), StringValidator(50, False, TrimMode.All)> _
        Public Property SubmittPerson() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=44), StringValidator(50, False, TrimMode.All)> _
        Public Property ReceiverPerson() As String = String.Empty

        ''' <summary>
        ''' The way bill and invoice numbers and IDs pass through untouched, unlike the four RS
        ''' fields below.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=45), StringValidator(13, False, TrimMode.All)> _
        Public Property WayBillN() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=46), StringValidator(10, False, TrimMode.All)> _
        Public Property WayBillID() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=47), StringValidator(13, False, TrimMode.All)> _
        Public Property InvoiceN() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=48), StringValidator(10, False, TrimMode.All)> _
        Public Property InvoiceID() As String = String.Empty

        ''' <summary>
        ''' The four RS fields stay single-character strings here. InitializeDocument converts each
        ''' one with the matching GECommon.Set function before assigning it.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=49), StringValidator(1, False, TrimMode.All)> _
        Public Property RSWayBillState() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=50), StringValidator(1, False, TrimMode.All)> _
        Public Property RSWayBillStatus() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=51), StringValidator(1, False, TrimMode.All)> _
        Public Property RSInvoiceState() As String = String.Empty

        <DataMember(IsRequired:=False, Order:=52), StringValidator(1, False, TrimMode.All)> _
        Public Property RSInvoiceStatus() As String = String.Empty

        ''' <summary>
        ''' Has no validator. It is copied directly to the business object's flag of the same name.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=53)> _
        Public Property VATIncludedInCost() As Boolean = False

        ''' <summary>
        ''' Kept as text on the wire. InitializeDocument parses it into a Guid only when it is not
        ''' blank, and a malformed value makes the Guid constructor throw a FormatException during
        ''' Import.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=54), StringValidator(38, False, TrimMode.All)> _
        Public Property BaseISN() As String = String.Empty


        ''' <summary>
        ''' Hidden from COM because a generic List cannot be exposed through COM interop, so COM
        ''' callers fill it through AddRow. It stays Nothing when no rows were sent, and
        ''' InitializeDocument then adds no rows.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=55), ComVisible(False)> _
        Public Property Specification() As List(Of MTRetToSupSpecificationRow)

        ''' <summary>
        ''' The request is created first because its MakeDraft value feeds the validation flag,
        ''' together with IsDeleted. Validation runs before the business object exists, so a failure
        ''' leaves nothing half-built. CType throws an InvalidCastException if bosBase is not a
        ''' BusinessObjectsServer.
        ''' </summary>
        <ComVisible(False)> _
        Public Overrides Sub Import(bosBase As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            Dim request As Core.StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(request.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)
            Dim doc As New BusinessObjects.MTReturnToSupplierGE(bos)
            InitializeDocument(bos, doc)
            ' Storing comes last, after InitializeDocument has filled every field and row. The
            ' final True is passed through to StoreDocument unchanged.
            StoreDocument(bos, doc, request, True)
        End Sub

        ''' <summary>
        ''' Fills the new business object from this exchange object. It translates names and
        ''' converts the RS codes, Specification rows and BaseISN, but does no validation or
        ''' calculation of its own.
        ''' </summary>
        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.MTReturnToSupplierGE)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .PartnerCode = PartnerCode
                .PartnerSyntAcc = PartnerAccount
                .TransitSyntAcc = TransitSyntAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .Comment = Comment

                .SupplierName = SupplierName
                .SupplierLegalAddress = SupplierLegalAddress
                .SupplierBusinessAddress = SupplierBusinessAddress
                .SupplierSettlAcc = SupplierSettlementAccount
                .SupplierTaxCode = SupplierTaxCode
                .SupplierMngPost = SupplierManagerPost
                .SupplierMngName = SupplierManagerName
                .SupplierChiefAccPost = SupplierChiefAccountantPost
                .SupplierChiefAccName = SupplierChiefAccountantName

                .BuyerName = BuyerName
                .BuyerLegalAddress = BuyerLegalAddress
                .BuyerBusinessAddress = BuyerBusinessAddress
                .BuyerLegalAddress = BuyerLegalAddress
                .BuyerSettlAcc = BuyerSettlementAccount
                .BuyerTaxCode = BuyerTaxCode
                .BuyerMngPost = BuyerManagerPost
                .BuyerMngName = BuyerManagerName
                .BuyerChiefAccPost = BuyerChiefAccountantPost
                .BuyerChiefAccName = BuyerChiefAccountantName

                .CurrCode = CurrencyCode
                .CurrExChngRate = CurrencyExchangeRate
                .CurrExChngBase = CurrencyExchangeBase
                .VATType = VATType
                .VATIncludedInCost = VATIncludedInCost
                .SummVAT = AmountVAT
                .Summ = TotalAmount

                .ShippingType = ShippingType
                .ShippingAddressStart = ShippingAddressStart
                .ShippingAddressEnd = ShippingAddressEnd
                .TransportType = TransportType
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
                ' Each raw single-character value goes through a GECommon helper, so the business
                ' object receives whatever that helper returns, not the string itself.
                .RSWayBillState = Core.GE.Common.GECommon.SetRSWayBillState(RSWayBillState)
                .RSWayBillStatus = Core.GE.Common.GECommon.SetRSWayBillStatus(RSWayBillStatus)
                .RSInvoiceState = Core.GE.Common.GECommon.SetRSInvoiceState(RSInvoiceState)
                .RSInvoiceStatus = Core.GE.Common.GECommon.SetRSInvoiceStatus(RSInvoiceStatus)

                ' Row IDs are assigned by position, starting at zero. For example, three
                ' specification rows get RowID 0, 1 and 2 and MaxRowID becomes 3. An empty list
                ' adds no rows and sets MaxRowID to 0. A Nothing list leaves MaxRowID as the new
                ' object set it.
                Dim rowID As Integer = 0
                If Specification IsNot Nothing Then
                    For Each row In Specification
                        ' Each row is built with doc as its owner and appended to MTList in list
                        ' order. Code maps to MTCode and Amount to Summa. PartyMethod is always
                        ' Core.Resources.AutoSelection, because the exchange row has no field for
                        ' it.
                        .MTList.Add(New BusinessObjects.MTReturnToSupplierGE.MTRetToSupSpecificationRow(doc) With
                                    {.Storage = row.Storage, _
                                    .MTCode = row.Code, _
                                    .Quantity = row.Quantity, _
                                    .Price = row.Price, _
                                    .Summa = row.Amount, _
                                    .PartyMethod = Core.Resources.AutoSelection, _
                                    .VAT = row.VAT, _
                                    .RowID = rowID})
                        rowID += 1
                    Next
                    .MaxRowID = rowID
                End If
                ' The blank check guards the Guid constructor against empty or whitespace text,
                ' which would otherwise throw. The business object's BaseISN is left as it was
                ' when no value is given.
                If Not String.IsNullOrWhiteSpace(BaseISN) Then
                    .BaseISN = New Guid(BaseISN)
                End If
            End With
        End Sub
        ''' <summary>
        ''' Ստեղծում է նոր տող և տեղադրում սպեցիֆիկացիայի տողերի ցուցակի վերջում
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddRow() As MTRetToSupSpecificationRow
            ' Creates the list on first use, so callers never need to create Specification
            ' themselves.
            If Specification Is Nothing Then
                Specification = New List(Of MTRetToSupSpecificationRow)
            End If

            ' The row is appended at the end and returned so the caller can fill in its fields.
            ' Its position in the list later becomes its RowID during Import.
            Dim Row As New MTRetToSupSpecificationRow
            Specification.Add(Row)
            Return Row
        End Function
#Region " Specification Rows Class "

#End Region

    End Class
#End Region

End Namespace
