' Serializable record for a material-income exchange document, holding header fields plus a list
' of specification rows. A caller fills the properties, adding rows with AddRow or by assigning
' Specification, and then calls Import. Import validates the attributes and builds a business
' object from this record. InitializeDocument copies every field onto that object, and
' StoreDocument saves it. The stored object's ISN is then written back into this record. Rows sent
' with RowID -1 get generated ids from NextFreeRowId, which keeps them clear of any id already
' used in the batch.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Imports Quatavik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.GE.Common.GECommon
Imports QuataVik.Core

Namespace Exchange
    ''' <summary>
    ''' Exposed to COM under a fixed Guid with an auto-dual class interface, and serialized as a
    ''' data contract; the DataMember Order values 0 to 40 below fix the member order in the
    ''' serialized form.
    ''' </summary>
    <ComVisible(True), Guid("192A4111-31D1-4E43-9B45-7171811CF2E0"), ClassInterface(ClassInterfaceType.AutoDual)>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class MTIncomeGE
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' Sets each string property to an empty string so none starts as Nothing. Decimals,
        ''' DocumentDate and the nullable ShippingStartDate keep their type defaults, and
        ''' Specification stays Nothing until AddRow or an assignment creates it. An empty ISN
        ''' matters: InitializeDocument only forces an identifier when ISN is non-blank.
        ''' </summary>
        Public Sub New()
            Me.DocumentNumber = String.Empty
            Me.PartnerName = String.Empty
            Me.Comment = String.Empty
            Me.CurrencyCode = String.Empty
            Me.Storage = String.Empty
            Me.PartnerCode = String.Empty
            Me.PartnerAccount = String.Empty
            Me.PrePaymentAccount = String.Empty
            Me.AnalyticGroup1 = String.Empty
            Me.AnalyticGroup2 = String.Empty

            Me.IncomeType = String.Empty
            Me.VATType = String.Empty
            Me.ISN = String.Empty
            Me.ShippingType = String.Empty
            Me.ShippingAddressStart = String.Empty
            Me.ShippingAddressEnd = String.Empty
            Me.TransportType = String.Empty
            Me.DriverID = String.Empty
            Me.DriverPerson = String.Empty
            Me.CarNumber = String.Empty
            Me.ShippingTrailer = String.Empty
            Me.ShippingCostsType = String.Empty
            Me.SubmittPerson = String.Empty
            Me.ReceiverPerson = String.Empty
            Me.WayBillN = String.Empty
            Me.WayBillID = String.Empty
            Me.InvoiceN = String.Empty
            Me.InvoiceID = String.Empty
            Me.RSWayBillState = String.Empty
            Me.RSWayBillStatus = String.Empty
            Me.RSInvoiceState = String.Empty
            Me.RSInvoiceStatus = String.Empty
            Me.IncludeVATInCost = False

        End Sub
        Private _DocumentNumber As String
        ''' <summary>
        ''' Each property is a plain wrapper over its backing field with no logic of its own; checks
        ''' come only from the validator attributes when Import calls DoAttributeValidations. Across
        ''' the file, the boolean passed to StringValidator matches the DataMember IsRequired flag.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(13, True, TrimMode.All)>
        Public Property DocumentNumber As String
            Get
                Return _DocumentNumber
            End Get
            Set(value As String)
                _DocumentNumber = value
            End Set
        End Property

        Private _PartnerName As String
        ''' <exclude />
        <DataMember(IsRequired:=False, Order:=1)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property PartnerName As String
            Get
                Return _PartnerName
            End Get
            Set(value As String)
                _PartnerName = value
            End Set
        End Property

        Private _DocumentDate As DateTime
        ''' <summary>
        ''' Not nullable and marked DateValidator(False), unlike ShippingStartDate, which is
        ''' nullable and uses DateValidator(True).
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=2)>
        <DateValidator(False)>
        Public Property DocumentDate As DateTime
            Get
                Return _DocumentDate
            End Get
            Set(value As DateTime)
                _DocumentDate = value
            End Set
        End Property

        Private _Comment As String
        ''' <summary>
        ''' Copied unchanged to the business object's Comment.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=3)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property Comment As String
            Get
                Return _Comment
            End Get
            Set(value As String)
                _Comment = value
            End Set
        End Property

        Private _CurrencyCode As String
        ''' <summary>
        ''' Copied to CurrCode; together with the two exchange fields below it, it is required in
        ''' the contract.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=4)>
        <StringValidator(3, True, TrimMode.All)>
        Public Property CurrencyCode As String
            Get
                Return _CurrencyCode
            End Get
            Set(value As String)
                _CurrencyCode = value
            End Set
        End Property

        Private _CurrencyExchangeRate As Decimal
        ''' <summary>
        ''' Copied unchanged to CurrExChngRate; nothing here checks it against CurrencyCode.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=5)>
        <NumberValidator(11, 4, True, False)>
        Public Property CurrencyExchangeRate As Decimal
            Get
                Return _CurrencyExchangeRate
            End Get
            Set(value As Decimal)
                _CurrencyExchangeRate = value
            End Set
        End Property

        Private _CurrencyExchangeBase As Decimal
        ''' <summary>
        ''' Copied unchanged to CurrExChngBase.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=6)>
        <NumberValidator(5, 0, True, False)>
        Public Property CurrencyExchangeBase As Decimal
            Get
                Return _CurrencyExchangeBase
            End Get
            Set(value As Decimal)
                _CurrencyExchangeBase = value
            End Set
        End Property

        ''' <exclude />
        Private _Storage As String
        ''' <summary>
        ''' Required in the contract and copied to the business object's Storage.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=7)>
        <StringValidator(3, True, TrimMode.All)>
        Public Property Storage As String
            Get
                Return _Storage
            End Get
            Set(value As String)
                _Storage = value
            End Set
        End Property

        Private _PartnerCode As String
        ''' <exclude />
        <DataMember(IsRequired:=False, Order:=8)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property PartnerCode As String
            Get
                Return _PartnerCode
            End Get
            Set(value As String)
                _PartnerCode = value
            End Set
        End Property

        Private _PartnerAccount As String
        ''' <exclude />
        <DataMember(IsRequired:=False, Order:=9)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property PartnerAccount As String
            Get
                Return _PartnerAccount
            End Get
            Set(value As String)
                _PartnerAccount = value
            End Set
        End Property

        Private _PrePaymentAccount As String
        ''' <exclude />
        <DataMember(IsRequired:=False, Order:=10)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property PrePaymentAccount As String
            Get
                Return _PrePaymentAccount
            End Get
            Set(value As String)
                _PrePaymentAccount = value
            End Set
        End Property

        Private _AnalyticGroup1 As String
        ''' <summary>
        ''' This and AnalyticGroup2 are copied unchanged to the same-named business object
        ''' properties.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=11)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup1 As String
            Get
                Return _AnalyticGroup1
            End Get
            Set(value As String)
                _AnalyticGroup1 = value
            End Set
        End Property

        Private _AnalyticGroup2 As String
        <DataMember(IsRequired:=False, Order:=12)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup2 As String
            Get
                Return _AnalyticGroup2
            End Get
            Set(value As String)
                _AnalyticGroup2 = value
            End Set
        End Property

        Private _AmountVAT As Decimal
        ''' <summary>
        ''' Copied straight to SummVAT after the rows are added; it is not recomputed from the rows'
        ''' VAT values, so a caller must keep the two consistent.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=13)>
        <NumberValidator(16, 2, False, False)>
        Public Property AmountVAT As Decimal
            Get
                Return _AmountVAT
            End Get
            Set(value As Decimal)
                _AmountVAT = value
            End Set
        End Property

        Private _IncomeType As String
        ''' <exclude />
        <DataMember(IsRequired:=True, Order:=14)>
        <StringValidator(1, True, TrimMode.All)>
        Public Property IncomeType As String
            Get
                Return _IncomeType
            End Get
            Set(value As String)
                _IncomeType = value
            End Set
        End Property

        Private _VATType As String
        ''' <exclude />
        <DataMember(IsRequired:=False, Order:=15)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property VATType As String
            Get
                Return _VATType
            End Get
            Set(value As String)
                _VATType = value
            End Set
        End Property

        ''' <exclude />
        Private _ISN As String
        ''' <summary>
        ''' Works both ways. On input, a non-blank value is parsed with New Guid and forced as the
        ''' document identifier, so text that is not a Guid makes Import throw. On output, Import
        ''' replaces it with the stored document's ISN.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=16)>
        <StringValidator(38, False, TrimMode.All)>
        Public Property ISN As String
            Get
                Return _ISN
            End Get
            Set(value As String)
                _ISN = value
            End Set
        End Property

        Private _ShippingType As String
        ''' <exclude />
        <DataMember(IsRequired:=False, Order:=17)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property ShippingType As String
            Get
                Return _ShippingType
            End Get
            Set(value As String)
                _ShippingType = value
            End Set
        End Property

        Private _ShippingAddressStart As String
        <DataMember(IsRequired:=False, Order:=18)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property ShippingAddressStart As String
            Get
                Return _ShippingAddressStart
            End Get
            Set(value As String)
                _ShippingAddressStart = value
            End Set
        End Property

        Private _ShippingAddressEnd As String
        <DataMember(IsRequired:=False, Order:=19)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property ShippingAddressEnd As String
            Get
                Return _ShippingAddressEnd
            End Get
            Set(value As String)
                _ShippingAddressEnd = value
            End Set
        End Property

        Private _TransportType As String
        <DataMember(IsRequired:=False, Order:=20)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property TransportType As String
            Get
                Return _TransportType
            End Get
            Set(value As String)
                _TransportType = value
            End Set
        End Property

        Private _DriverID As String
        <DataMember(IsRequired:=False, Order:=21)>
        <StringValidator(11, False, TrimMode.All)>
        Public Property DriverID As String
            Get
                Return _DriverID
            End Get
            Set(value As String)
                _DriverID = value
            End Set
        End Property

        Private _DriverPerson As String
        <DataMember(IsRequired:=False, Order:=22)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property DriverPerson As String
            Get
                Return _DriverPerson
            End Get
            Set(value As String)
                _DriverPerson = value
            End Set
        End Property

        Private _CarNumber As String
        <DataMember(IsRequired:=False, Order:=23)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property CarNumber As String
            Get
                Return _CarNumber
            End Get
            Set(value As String)
                _CarNumber = value
            End Set
        End Property

        Private _ShippingTrailer As String
        <DataMember(IsRequired:=False, Order:=24)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property ShippingTrailer As String
            Get
                Return _ShippingTrailer
            End Get
            Set(value As String)
                _ShippingTrailer = value
            End Set
        End Property

        Private _ShippingCostsType As String
        <DataMember(IsRequired:=False, Order:=25)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property ShippingCostsType As String
            Get
                Return _ShippingCostsType
            End Get
            Set(value As String)
                _ShippingCostsType = value
            End Set
        End Property

        Private _ShippingCostsSumm As Decimal
        ''' <summary>
        ''' Copied unchanged to ShippingCostsSumm; it is separate from the row amounts and from
        ''' AmountVAT.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=26)>
        <NumberValidator(16, 2, False, False)>
        Public Property ShippingCostsSumm As Decimal
            Get
                Return _ShippingCostsSumm
            End Get
            Set(value As Decimal)
                _ShippingCostsSumm = value
            End Set
        End Property

        Private _ShippingStartDate As Nullable(Of DateTime)
        ''' <summary>
        ''' Nullable, so a missing shipping start date reaches the business object as Nothing rather
        ''' than a default date.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=27)>
        <DateValidator(True)>
        Public Property ShippingStartDate As Nullable(Of DateTime)
            Get
                Return _ShippingStartDate
            End Get
            Set(value As Nullable(Of DateTime))
                _ShippingStartDate = value
            End Set
        End Property

        Private _SubmittPerson As String
        <DataMember(IsRequired:=False, Order:=28)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property SubmittPerson As String
            Get
                Return _SubmittPerson
            End Get
            Set(value As String)
                _SubmittPerson = value
            End Set
        End Property

        Private _ReceiverPerson As String
        <DataMember(IsRequired:=False, Order:=29)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property ReceiverPerson As String
            Get
                Return _ReceiverPerson
            End Get
            Set(value As String)
                _ReceiverPerson = value
            End Set
        End Property

        Private _WayBillN As String
        ''' <summary>
        ''' This, WayBillID, InvoiceN and InvoiceID are copied unchanged, unlike the four RS fields
        ''' below, which go through conversion helpers.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=30)>
        <StringValidator(13, False, TrimMode.All)>
        Public Property WayBillN As String
            Get
                Return _WayBillN
            End Get
            Set(value As String)
                _WayBillN = value
            End Set
        End Property

        Private _WayBillID As String
        <DataMember(IsRequired:=False, Order:=31)>
        <StringValidator(10, False, TrimMode.All)>
        Public Property WayBillID As String
            Get
                Return _WayBillID
            End Get
            Set(value As String)
                _WayBillID = value
            End Set
        End Property

        Private _InvoiceN As String
        <DataMember(IsRequired:=False, Order:=32)>
        <StringValidator(13, False, TrimMode.All)>
        Public Property InvoiceN As String
            Get
                Return _InvoiceN
            End Get
            Set(value As String)
                _InvoiceN = value
            End Set
        End Property

        Private _InvoiceID As String
        <DataMember(IsRequired:=False, Order:=33)>
        <StringValidator(10, False, TrimMode.All)>
        Public Property InvoiceID As String
            Get
                Return _InvoiceID
            End Get
            Set(value As String)
                _InvoiceID = value
            End Set
        End Property

        Private _RSWayBillState As String
        ''' <summary>
        ''' This and the three RS fields after it are the only values that do not go straight
        ''' across; InitializeDocument passes each through its Set... helper before assigning it.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=34)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property RSWayBillState As String
            Get
                Return _RSWayBillState
            End Get
            Set(value As String)
                _RSWayBillState = value
            End Set
        End Property

        Private _RSWayBillStatus As String
        <DataMember(IsRequired:=False, Order:=35)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property RSWayBillStatus As String
            Get
                Return _RSWayBillStatus
            End Get
            Set(value As String)
                _RSWayBillStatus = value
            End Set
        End Property

        Private _RSInvoiceState As String
        <DataMember(IsRequired:=False, Order:=36)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property RSInvoiceState As String
            Get
                Return _RSInvoiceState
            End Get
            Set(value As String)
                _RSInvoiceState = value
            End Set
        End Property

        Private _RSInvoiceStatus As String
        <DataMember(IsRequired:=False, Order:=37)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property RSInvoiceStatus As String
            Get
                Return _RSInvoiceStatus
            End Get
            Set(value As String)
                _RSInvoiceStatus = value
            End Set
        End Property

        Private _IncludeVATInCost As Boolean
        ''' <exclude />
        <DataMember(IsRequired:=False, Order:=38)>
        Public Property IncludeVATInCost As Boolean
            Get
                Return _IncludeVATInCost
            End Get
            Set(value As Boolean)
                _IncludeVATInCost = value
            End Set
        End Property

        Private _DiscountPercent As Decimal
        ''' <summary>
        ''' Header-level discount copied to the business object's Discount; each row also carries
        ''' its own Discount.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=39)>
        <NumberValidator(6, 2, False, False)>
        Public Property DiscountPercent As Decimal
            Get
                Return _DiscountPercent
            End Get
            Set(value As Decimal)
                _DiscountPercent = value
            End Set
        End Property

        Private _Specification As List(Of MTIncomeSpecificationRow)
        ''' <summary>
        ''' Hidden from COM, so COM clients build rows through AddRow, which returns each new row
        ''' for filling.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=40)>
        <ComVisible(False)>
        Public Property Specification As List(Of MTIncomeSpecificationRow)
            Get
                Return _Specification
            End Get
            Set(value As List(Of MTIncomeSpecificationRow))
                _Specification = value
            End Set
        End Property

        ''' <summary>
        ''' Order matters. The request is created first, validation runs before any business object
        ''' exists, the fields are copied, the document is stored, and only then is ISN read back.
        ''' </summary>
        <ComVisible(False)>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            Dim sr = CreateStoreRequest(mode)
            ' The flag passed to validation is true when the request makes a draft or when the
            ' record is marked deleted.
            DoAttributeValidations(sr.MakeDraft OrElse Me.IsDeleted)
            ' DirectCast throws InvalidCastException if the server passed in is not a
            ' BusinessObjectsServer.
            Dim bos = DirectCast(bosBase, BusinessObjectsServer)
            Dim ba As New BusinessObjects.MTIncomeGE(bos)
            InitializeDocument(bos, ba)
            StoreDocument(bos, ba, sr, False)
            ' Overwrites any ISN the caller supplied with the identifier held by the stored
            ' business object.
            Me.ISN = ba.ISN.ToString()
        End Sub

        ''' <summary>
        ''' Copies this record onto a new business object, renaming fields where needed, and
        ''' converts the specification rows while assigning their row ids.
        ''' </summary>
        Private Overloads Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.MTIncomeGE)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .Storage = Storage
                .CurrCode = CurrencyCode
                .CurrExChngRate = CurrencyExchangeRate
                .CurrExChngBase = CurrencyExchangeBase
                .PartnerCode = PartnerCode
                .PartnerName = PartnerName
                .PartnerSyntAcc = Me.PartnerAccount
                .PrePaymentSyntAcc = Me.PrePaymentAccount
                .AnalyticGroup1 = Me.AnalyticGroup1
                .AnalyticGroup2 = Me.AnalyticGroup2

                .Comment = Me.Comment
                .MTIncomeType = Me.IncomeType
                .VATType = Me.VATType
                .IncludeVATInCost = Me.IncludeVATInCost
                .Discount = DiscountPercent
                .ShippingType = Me.ShippingType
                .ShippingAddressStart = Me.ShippingAddressStart
                .ShippingAddressEnd = Me.ShippingAddressEnd
                .TransportType = Me.TransportType
                .DriverID = Me.DriverID
                .DriverPerson = Me.DriverPerson
                .CarNumber = Me.CarNumber
                .ShippingTrailer = Me.ShippingTrailer
                .ShippingCostsType = Me.ShippingCostsType
                .ShippingCostsSumm = Me.ShippingCostsSumm
                .ShippingStartDate = Me.ShippingStartDate
                .SubmittPerson = Me.SubmittPerson
                .ReceiverPerson = Me.ReceiverPerson
                .WayBillN = Me.WayBillN
                .WayBillID = Me.WayBillID
                .InvoiceN = Me.InvoiceN
                .InvoiceID = Me.InvoiceID
                .RSWayBillState = SetRSWayBillState(Me.RSWayBillState)
                .RSWayBillStatus = SetRSWayBillStatus(Me.RSWayBillStatus)
                .RSInvoiceState = SetRSInvoiceState(Me.RSInvoiceState)
                .RSInvoiceStatus = SetRSInvoiceStatus(Me.RSInvoiceStatus)

                ' Zero-based position of the current row in Specification; it is where
                ' NextFreeRowId starts searching for a row sent with RowID -1.
                Dim i As Integer = 0
                ' With no Specification or an empty one the document is stored without rows, and
                ' MaxRowId is left as the business object set it.
                If Me.Specification IsNot Nothing AndAlso Me.Specification.Count > 0 Then
                    ' Every explicit RowID is collected before any id is generated, so a generated
                    ' id can never equal an explicit id that appears later. Duplicate explicit ids
                    ' collapse in the set but stay duplicated on the rows.
                    Dim usedRowIds As New HashSet(Of Integer)(Me.Specification.Where(Function(r) r.RowID <> -1).Select(Function(r) r.RowID))
                    For Each row As MTIncomeSpecificationRow In Me.Specification
                        ' Values pass through without recalculation: Price becomes Cost, Amount
                        ' becomes Summa, and Account becomes SyntAcc. InitialCost falls back to
                        ' Price when InitialPrice is 0, so with InitialPrice 0 and Price 12.5 both
                        ' costs are 12.5.
                        .MTList.Add(New BusinessObjects.MTIncome.MTIncomeSpecificationRow(doc) With {
                             .MTCode = row.Code,
                             .Quantity = row.Quantity,
                             .InitialCost = If(row.InitialPrice = 0, row.Price, row.InitialPrice),
                             .Discount = row.Discount,
                             .Cost = row.Price,
                             .VAT = row.VAT,
                             .Summa = row.Amount,
                             .SyntAcc = row.Account,
                             .RowID = If(row.RowID = -1, NextFreeRowId(usedRowIds, i), row.RowID)
                            })
                        ' The counter advances for every row, explicit or generated. For RowIDs
                        ' [-1, 0, -1, 5], the used set starts as {0, 5}. Row 0 starts at 0, finds
                        ' it taken, and gets 1. Row 2 starts at 2 and gets 2. The result is [1, 0,
                        ' 2, 5].
                        i = i + 1
                    Next
                    ' One past the highest RowID in MTList; for the ids [1, 0, 2, 5] it is 6.
                    .MaxRowId = .MTList.Max(Function(x) x.RowID) + 1
                End If

                .SummVAT = AmountVAT
                ' Blank or whitespace ISN leaves the identifier to the business object; otherwise
                ' New Guid parses it and throws on malformed text.
                If Not String.IsNullOrWhiteSpace(Me.ISN) Then
                    .OverWriteISN_OnlyForConvert = New Guid(Me.ISN)
                End If
                ' Extension data is copied only when the business object reports that it has an
                ' extension.
                If .HasExtension Then
                    .Extension.FromExchange(Me.Extension, False)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Scans upward from start to the first id not in the set, then adds that id to the set, so
        ''' repeated calls with the same set never return the same id twice. For example, with used
        ''' {3, 4} and start 3 it returns 5 and the set becomes {3, 4, 5}. The caller's set is
        ''' changed in place.
        ''' </summary>
        Friend Shared Function NextFreeRowId(used As HashSet(Of Integer), start As Integer) As Integer
            Dim id As Integer = start
            While used.Contains(id)
                id += 1
            End While
            used.Add(id)
            Return id
        End Function

        ''' <summary>
        ''' Creates Specification on first use, appends a new row and returns it so the caller can
        ''' fill it in. Each call adds one more row, and Import sends every row in the list.
        ''' </summary>
        Public Function AddRow() As MTIncomeSpecificationRow
            If Me.Specification Is Nothing Then
                Me.Specification = New List(Of MTIncomeSpecificationRow)()
            End If
            Dim row As New MTIncomeSpecificationRow()
            Me.Specification.Add(row)
            Return row
        End Function

    End Class

End Namespace
