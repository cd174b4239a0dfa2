Imports System.Runtime.Serialization

Namespace Exchange
#Region "Документ"
    ''' <summary>
    ''' This class is exposed to COM with a fixed GUID and an AutoDual interface. Changing the GUID
    ''' breaks existing registrations. Adding, removing or reordering public members changes the
    ''' dual interface layout that early-bound COM clients were built against. The DataContract
    ''' namespace must match the one senders use, or incoming elements are not matched to members.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("4C95C6A0-F355-4A81-85F4-086B63ED2087")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class MTInvoiceRetailGE
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' DataContractSerializer does not run this constructor when deserializing. Optional string
        ''' members absent from the incoming data therefore stay Nothing, not String.Empty. Only
        ''' objects made with New start with empty strings. Specification is not set here and stays
        ''' Nothing until it is assigned or AddRow is called.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            BuyerCode = String.Empty
            ContractNumber = String.Empty
            BuyerSyntAccount = String.Empty
            VATSyntAccount = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
            Comment = String.Empty
            SupplierName = String.Empty
            SupplierLegalAddress = String.Empty
            SupplierBusinessAddress = String.Empty
            SupplierSettlementAccount = String.Empty
            SupplierTaxCode = String.Empty
            SupplierManagerPost = String.Empty
            SupplierManagerName = String.Empty
            SupplierChiefAccountantPost = String.Empty
            SupplierChiefAccountantName = String.Empty
            BuyerName = String.Empty
            BuyerLegalAddress = String.Empty
            BuyerBusinessAddress = String.Empty
            BuyerSettlementAccount = String.Empty
            BuyerTaxCode = String.Empty
            BuyerManagerPost = String.Empty
            BuyerManagerName = String.Empty
            BuyerChiefAccountantPost = String.Empty
            BuyerChiefAccountantName = String.Empty
            BuyerStateRegisterNumber = String.Empty
            BankAcquiringAccount = String.Empty
            VATType = String.Empty
            Me.Storage = String.Empty
            ShippingType = String.Empty
            ShippingAddressStart = String.Empty
            ShippingAddressEnd = String.Empty
            TransportType = String.Empty
            DriverID = String.Empty
            DriverPerson = String.Empty
            CarNumber = String.Empty
            ShippingTrailer = String.Empty
            ShippingCostsType = String.Empty
            SubmittPerson = String.Empty
            ReceiverPerson = String.Empty
            WayBillN = String.Empty
            WayBillID = String.Empty
            InvoiceN = String.Empty
            InvoiceID = String.Empty
            ECRCheckNumber = String.Empty
            Me.CashDesk = String.Empty
            ISN = String.Empty
            DiscountPercent = Decimal.Zero
            RSWayBillState = String.Empty
            RSWayBillStatus = String.Empty
            RSInvoiceState = String.Empty
            RSInvoiceStatus = String.Empty
        End Sub

#Region "Шапка"

        ''' <summary>
        ''' This field feeds the document's DocNum. Among the string members, only this one and
        ''' VATType pass True as the second StringValidator argument. They are also the only two
        ''' string members marked IsRequired on their DataMember.
        ''' </summary>
        Private _DocumentNumber As String
        ''' <summary>
        ''' With IsRequired set to True, DataContractSerializer throws SerializationException when
        ''' this element is missing. The same applies to DocumentDate, VATType and TotalAmount.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0), StringValidator(13, True, TrimMode.All)>
        Public Property DocumentNumber() As String
            Get
                Return _DocumentNumber
            End Get
            Set(ByVal value As String)
                ' This setter, like every setter in the class, stores the value as given and does
                ' no trimming or length check at assignment. Import calls DoAttributeValidations
                ' before any value is copied to the business document.
                _DocumentNumber = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to the document's DocDate. A DateTime.MinValue left here is handed
        ''' over as it is, and no substitute date is chosen.
        ''' </summary>
        Private _DocumentDate As System.DateTime
        ''' <summary>
        ''' DocumentDate is not nullable. An object created with New and never given a date carries
        ''' DateTime.MinValue.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1), DateValidator(False)>
        Public Property DocumentDate() As System.DateTime
            Get
                Return _DocumentDate
            End Get
            Set(ByVal value As System.DateTime)
                _DocumentDate = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to the document's BuyerCode under the same name. BuyerName, the
        ''' buyer addresses and the other buyer details travel alongside it as separate members, and
        ''' nothing here looks them up from the code.
        ''' </summary>
        Private _BuyerCode As String
        <DataMember(IsRequired:=False, Order:=2), StringValidator(12, False, TrimMode.All)>
        Public Property BuyerCode() As String
            Get
                Return _BuyerCode
            End Get
            Set(ByVal value As String)
                _BuyerCode = value
            End Set
        End Property


        ''' <summary>
        ''' This value goes to the document's Contract member. ContractDate is a separate nullable
        ''' member, so a contract number can arrive with no date.
        ''' </summary>
        Private _ContractNumber As String
        <DataMember(IsRequired:=False, Order:=3), StringValidator(50, False, TrimMode.All)>
        Public Property ContractNumber() As String
            Get
                Return _ContractNumber
            End Get
            Set(ByVal value As String)
                _ContractNumber = value
            End Set
        End Property


        ''' <summary>
        ''' ContractDate and ShippingStartDate are nullable. Nothing means no date and is handed to
        ''' the document unchanged.
        ''' </summary>
        Private _ContractDate As System.Nullable(Of DateTime)
        ''' <summary>
        ''' DocumentDate and ContractDate pass False to DateValidator, while ShippingStartDate
        ''' passes True. That is the only difference among the three date members' validators.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=4), DateValidator(False)>
        Public Property ContractDate() As System.Nullable(Of DateTime)
            Get
                Return _ContractDate
            End Get
            Set(ByVal value As System.Nullable(Of DateTime))
                _ContractDate = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to BuyerSyntAcc, and VATSyntAccount below goes to VATSyntAcc. Both
        ''' share the first StringValidator argument of 12 with BuyerCode and the two analytic
        ''' groups.
        ''' </summary>
        Private _BuyerSyntAccount As String
        <DataMember(IsRequired:=False, Order:=5), StringValidator(12, False, TrimMode.All)>
        Public Property BuyerSyntAccount() As String
            Get
                Return _BuyerSyntAccount
            End Get
            Set(ByVal value As String)
                _BuyerSyntAccount = value
            End Set
        End Property


        Private _VATSyntAccount As String
        <DataMember(IsRequired:=False, Order:=6), StringValidator(12, False, TrimMode.All)>
        Public Property VATSyntAccount() As String
            Get
                Return _VATSyntAccount
            End Get
            Set(ByVal value As String)
                _VATSyntAccount = value
            End Set
        End Property


        ''' <summary>
        ''' AnalyticGroup1 and AnalyticGroup2 are copied unchanged to document members of the same
        ''' names.
        ''' </summary>
        Private _AnalyticGroup1 As String
        <DataMember(IsRequired:=False, Order:=7), StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup1() As String
            Get
                Return _AnalyticGroup1
            End Get
            Set(ByVal value As String)
                _AnalyticGroup1 = value
            End Set
        End Property


        Private _AnalyticGroup2 As String
        <DataMember(IsRequired:=False, Order:=8), StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup2() As String
            Get
                Return _AnalyticGroup2
            End Get
            Set(ByVal value As String)
                _AnalyticGroup2 = value
            End Set
        End Property


        ''' <summary>
        ''' Comment is copied to the document's Comment as received. Its validator uses
        ''' TrimMode.All, as every string member in this class does.
        ''' </summary>
        Private _Comment As String
        <DataMember(IsRequired:=False, Order:=9), StringValidator(255, False, TrimMode.All)>
        Public Property Comment() As String
            Get
                Return _Comment
            End Get
            Set(ByVal value As String)
                _Comment = value
            End Set
        End Property


        ''' <summary>
        ''' SupplierName, SupplierLegalAddress and SupplierTaxCode are serialized with the rest, but
        ''' InitializeDocument does not copy them to the business document. On the supplier side,
        ''' only the settlement account, the business address and the manager and chief accountant
        ''' details are copied.
        ''' </summary>
        Private _SupplierName As String
        <DataMember(IsRequired:=False, Order:=10), StringValidator(100, False, TrimMode.All)>
        Public Property SupplierName() As String
            Get
                Return _SupplierName
            End Get
            Set(ByVal value As String)
                _SupplierName = value
            End Set
        End Property


        Private _SupplierLegalAddress As String
        <DataMember(IsRequired:=False, Order:=11), StringValidator(255, False, TrimMode.All)>
        Public Property SupplierLegalAddress() As String
            Get
                Return _SupplierLegalAddress
            End Get
            Set(ByVal value As String)
                _SupplierLegalAddress = value
            End Set
        End Property


        Private _SupplierBusinessAddress As String
        <DataMember(IsRequired:=False, Order:=12), StringValidator(255, False, TrimMode.All)>
        Public Property SupplierBusinessAddress() As String
            Get
                Return _SupplierBusinessAddress
            End Get
            Set(ByVal value As String)
                _SupplierBusinessAddress = value
            End Set
        End Property


        ''' <summary>
        ''' This value goes to SupplierSettlAcc. This member, BuyerSettlementAccount and
        ''' BankAcquiringAccount all use 22 as their first StringValidator argument.
        ''' </summary>
        Private _SupplierSettlementAccount As String
        <DataMember(IsRequired:=False, Order:=13), StringValidator(22, False, TrimMode.All)>
        Public Property SupplierSettlementAccount() As String
            Get
                Return _SupplierSettlementAccount
            End Get
            Set(ByVal value As String)
                _SupplierSettlementAccount = value
            End Set
        End Property


        Private _SupplierTaxCode As String
        <DataMember(IsRequired:=False, Order:=14), StringValidator(20, False, TrimMode.All)>
        Public Property SupplierTaxCode() As String
            Get
                Return _SupplierTaxCode
            End Get
            Set(ByVal value As String)
                _SupplierTaxCode = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to SupplierMngPost. The manager name goes to SupplierMngName, and
        ''' the chief accountant pair goes to SupplierChiefAccPost and SupplierChiefAccName. Post
        ''' members use 32 as their first validator argument, and name members use 50.
        ''' </summary>
        Private _SupplierManagerPost As String
        <DataMember(IsRequired:=False, Order:=15), StringValidator(32, False, TrimMode.All)>
        Public Property SupplierManagerPost() As String
            Get
                Return _SupplierManagerPost
            End Get
            Set(ByVal value As String)
                _SupplierManagerPost = value
            End Set
        End Property


        Private _SupplierManagerName As String
        <DataMember(IsRequired:=False, Order:=16), StringValidator(50, False, TrimMode.All)>
        Public Property SupplierManagerName() As String
            Get
                Return _SupplierManagerName
            End Get
            Set(ByVal value As String)
                _SupplierManagerName = value
            End Set
        End Property


        Private _SupplierChiefAccountantPost As String
        <DataMember(IsRequired:=False, Order:=17), StringValidator(32, False, TrimMode.All)>
        Public Property SupplierChiefAccountantPost() As String
            Get
                Return _SupplierChiefAccountantPost
            End Get
            Set(ByVal value As String)
                _SupplierChiefAccountantPost = value
            End Set
        End Property


        Private _SupplierChiefAccountantName As String
        <DataMember(IsRequired:=False, Order:=18), StringValidator(50, False, TrimMode.All)>
        Public Property SupplierChiefAccountantName() As String
            Get
                Return _SupplierChiefAccountantName
            End Get
            Set(ByVal value As String)
                _SupplierChiefAccountantName = value
            End Set
        End Property


        ''' <summary>
        ''' Unlike SupplierName, BuyerName is copied to the document's BuyerName. The buyer's legal
        ''' address and tax code are copied too.
        ''' </summary>
        Private _BuyerName As String
        <DataMember(IsRequired:=False, Order:=19), StringValidator(50, False, TrimMode.All)>
        Public Property BuyerName() As String
            Get
                Return _BuyerName
            End Get
            Set(ByVal value As String)
                _BuyerName = value
            End Set
        End Property


        ''' <summary>
        ''' The buyer has both a legal and a business address. Each is copied to a document member
        ''' of the same name.
        ''' </summary>
        Private _BuyerLegalAddress As String
        <DataMember(IsRequired:=False, Order:=20), StringValidator(255, False, TrimMode.All)>
        Public Property BuyerLegalAddress() As String
            Get
                Return _BuyerLegalAddress
            End Get
            Set(ByVal value As String)
                _BuyerLegalAddress = value
            End Set
        End Property


        Private _BuyerBusinessAddress As String
        <DataMember(IsRequired:=False, Order:=21), StringValidator(255, False, TrimMode.All)>
        Public Property BuyerBusinessAddress() As String
            Get
                Return _BuyerBusinessAddress
            End Get
            Set(ByVal value As String)
                _BuyerBusinessAddress = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to the document's BuyerSettlAcc.
        ''' </summary>
        Private _BuyerSettlementAccount As String
        <DataMember(IsRequired:=False, Order:=22), StringValidator(22, False, TrimMode.All)>
        Public Property BuyerSettlementAccount() As String
            Get
                Return _BuyerSettlementAccount
            End Get
            Set(ByVal value As String)
                _BuyerSettlementAccount = value
            End Set
        End Property


        Private _BuyerTaxCode As String
        <DataMember(IsRequired:=False, Order:=23), StringValidator(20, False, TrimMode.All)>
        Public Property BuyerTaxCode() As String
            Get
                Return _BuyerTaxCode
            End Get
            Set(ByVal value As String)
                _BuyerTaxCode = value
            End Set
        End Property


        ''' <summary>
        ''' The buyer manager and chief accountant members map to BuyerMngPost, BuyerMngName,
        ''' BuyerChiefAccPost and BuyerChiefAccName, mirroring the supplier side.
        ''' </summary>
        Private _BuyerManagerPost As String
        <DataMember(IsRequired:=False, Order:=24), StringValidator(32, False, TrimMode.All)>
        Public Property BuyerManagerPost() As String
            Get
                Return _BuyerManagerPost
            End Get
            Set(ByVal value As String)
                _BuyerManagerPost = value
            End Set
        End Property


        Private _BuyerManagerName As String
        <DataMember(IsRequired:=False, Order:=25), StringValidator(50, False, TrimMode.All)>
        Public Property BuyerManagerName() As String
            Get
                Return _BuyerManagerName
            End Get
            Set(ByVal value As String)
                _BuyerManagerName = value
            End Set
        End Property


        Private _BuyerChiefAccountantPost As String
        <DataMember(IsRequired:=False, Order:=26), StringValidator(32, False, TrimMode.All)>
        Public Property BuyerChiefAccountantPost() As String
            Get
                Return _BuyerChiefAccountantPost
            End Get
            Set(ByVal value As String)
                _BuyerChiefAccountantPost = value
            End Set
        End Property


        Private _BuyerChiefAccountantName As String
        <DataMember(IsRequired:=False, Order:=27), StringValidator(50, False, TrimMode.All)>
        Public Property BuyerChiefAccountantName() As String
            Get
                Return _BuyerChiefAccountantName
            End Get
            Set(ByVal value As String)
                _BuyerChiefAccountantName = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to BuyerStateRegNum. The class has no matching supplier member.
        ''' </summary>
        Private _BuyerStateRegisterNumber As String
        <DataMember(IsRequired:=False, Order:=28), StringValidator(50, False, TrimMode.All)>
        Public Property BuyerStateRegisterNumber() As String
            Get
                Return _BuyerStateRegisterNumber
            End Get
            Set(ByVal value As String)
                _BuyerStateRegisterNumber = value
            End Set
        End Property


        Private _BankAcquiringAccount As String
        <DataMember(IsRequired:=False, Order:=29), StringValidator(22, False, TrimMode.All)>
        Public Property BankAcquiringAccount() As String
            Get
                Return _BankAcquiringAccount
            End Get
            Set(ByVal value As String)
                _BankAcquiringAccount = value
            End Set
        End Property


        Private _VATType As String
        ''' <summary>
        ''' VATType shares Order 29 with BankAcquiringAccount. DataContractSerializer sorts members
        ''' of equal Order alphabetically, so BankAcquiringAccount is written first. Renaming either
        ''' member can change the serialized order.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=29), StringValidator(1, True, TrimMode.All)>
        Public Property VATType() As String
            Get
                Return _VATType
            End Get
            Set(ByVal value As String)
                _VATType = value
            End Set
        End Property


        ''' <summary>
        ''' This is the header Storage, copied to the document's Storage. Each specification row
        ''' carries its own Storage, copied row by row, so this header value is not pushed onto the
        ''' rows.
        ''' </summary>
        Private _Storage As String
        <DataMember(IsRequired:=False, Order:=30), StringValidator(3, False, TrimMode.All)>
        Public Property Storage() As String
            Get
                Return _Storage
            End Get
            Set(ByVal value As String)
                _Storage = value
            End Set
        End Property


        ''' <summary>
        ''' This value goes to the document's Summ and is assigned after the rows are added. Of the
        ''' Decimal amounts, only this one passes True as the third NumberValidator argument, which
        ''' lines up with its IsRequired flag.
        ''' </summary>
        Private _TotalAmount As Decimal
        <DataMember(IsRequired:=True, Order:=31), NumberValidator(16, 2, True, False)>
        Public Property TotalAmount() As Decimal
            Get
                Return _TotalAmount
            End Get
            Set(ByVal value As Decimal)
                _TotalAmount = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to SummVAT as received and is not recomputed from the row VAT
        ''' values.
        ''' </summary>
        Private _AmountVAT As Decimal
        <DataMember(IsRequired:=False, Order:=32), NumberValidator(16, 2, False, False)>
        Public Property AmountVAT() As Decimal
            Get
                Return _AmountVAT
            End Get
            Set(ByVal value As Decimal)
                _AmountVAT = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to SummPlCard as an independent figure. Nothing in this class
        ''' compares it with TotalAmount.
        ''' </summary>
        Private _PlasticCardAmount As Decimal
        <DataMember(IsRequired:=False, Order:=33), NumberValidator(16, 2, False, False)>
        Public Property PlasticCardAmount() As Decimal
            Get
                Return _PlasticCardAmount
            End Get
            Set(ByVal value As Decimal)
                _PlasticCardAmount = value
            End Set
        End Property


        Private _ShippingType As String
        ''' <summary>
        ''' ShippingType shares Order 33 with PlasticCardAmount. Members of equal Order are sorted
        ''' alphabetically, so PlasticCardAmount comes first on the wire, and renaming either member
        ''' can reorder them.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=33), StringValidator(1, False, TrimMode.All)>
        Public Property ShippingType() As String
            Get
                Return _ShippingType
            End Get
            Set(ByVal value As String)
                _ShippingType = value
            End Set
        End Property


        ''' <summary>
        ''' The start and end addresses are copied unchanged to ShippingAddressStart and
        ''' ShippingAddressEnd on the document.
        ''' </summary>
        Private _ShippingAddressStart As String
        <DataMember(IsRequired:=False, Order:=34), StringValidator(255, False, TrimMode.All)>
        Public Property ShippingAddressStart() As String
            Get
                Return _ShippingAddressStart
            End Get
            Set(ByVal value As String)
                _ShippingAddressStart = value
            End Set
        End Property


        Private _ShippingAddressEnd As String
        <DataMember(IsRequired:=False, Order:=35), StringValidator(255, False, TrimMode.All)>
        Public Property ShippingAddressEnd() As String
            Get
                Return _ShippingAddressEnd
            End Get
            Set(ByVal value As String)
                _ShippingAddressEnd = value
            End Set
        End Property


        ''' <summary>
        ''' ShippingType, TransportType and ShippingCostsType use 1 as their first StringValidator
        ''' argument, as the four RS codes do. Unlike the RS codes, these three are copied to the
        ''' document without any conversion.
        ''' </summary>
        Private _TransportType As String
        <DataMember(IsRequired:=False, Order:=36), StringValidator(1, False, TrimMode.All)>
        Public Property TransportType() As String
            Get
                Return _TransportType
            End Get
            Set(ByVal value As String)
                _TransportType = value
            End Set
        End Property


        ''' <summary>
        ''' DriverForeign is a Boolean with no validator attribute. It stays False when built with
        ''' New, or when the element is absent from incoming data, and InitializeDocument copies
        ''' that False to the document.
        ''' </summary>
        Private _DriverForeign As Boolean
        <DataMember(IsRequired:=False, Order:=37)>
        Public Property DriverForeign() As Boolean
            Get
                Return _DriverForeign
            End Get
            Set(ByVal value As Boolean)
                _DriverForeign = value
            End Set
        End Property


        ''' <summary>
        ''' DriverID, DriverPerson, CarNumber and ShippingTrailer are copied straight through. None
        ''' of them is checked against DriverForeign here.
        ''' </summary>
        Private _DriverID As String
        <DataMember(IsRequired:=False, Order:=38), StringValidator(11, False, TrimMode.All)>
        Public Property DriverID() As String
            Get
                Return _DriverID
            End Get
            Set(ByVal value As String)
                _DriverID = value
            End Set
        End Property


        Private _DriverPerson As String
        <DataMember(IsRequired:=False, Order:=39), StringValidator(50, False, TrimMode.All)>
        Public Property DriverPerson() As String
            Get
                Return _DriverPerson
            End Get
            Set(ByVal value As String)
                _DriverPerson = value
            End Set
        End Property


        Private _CarNumber As String
        <DataMember(IsRequired:=False, Order:=40), StringValidator(12, False, TrimMode.All)>
        Public Property CarNumber() As String
            Get
                Return _CarNumber
            End Get
            Set(ByVal value As String)
                _CarNumber = value
            End Set
        End Property


        Private _ShippingTrailer As String
        <DataMember(IsRequired:=False, Order:=41), StringValidator(50, False, TrimMode.All)>
        Public Property ShippingTrailer() As String
            Get
                Return _ShippingTrailer
            End Get
            Set(ByVal value As String)
                _ShippingTrailer = value
            End Set
        End Property


        Private _ShippingCostsType As String
        <DataMember(IsRequired:=False, Order:=42), StringValidator(1, False, TrimMode.All)>
        Public Property ShippingCostsType() As String
            Get
                Return _ShippingCostsType
            End Get
            Set(ByVal value As String)
                _ShippingCostsType = value
            End Set
        End Property


        ''' <summary>
        ''' This value is copied to the document's ShippingCostsSumm as received, and it does not
        ''' depend on ShippingCostsType in this class.
        ''' </summary>
        Private _ShippingCostsSumm As Decimal
        <DataMember(IsRequired:=False, Order:=43), NumberValidator(16, 2, False, False)>
        Public Property ShippingCostsSumm() As Decimal
            Get
                Return _ShippingCostsSumm
            End Get
            Set(ByVal value As Decimal)
                _ShippingCostsSumm = value
            End Set
        End Property


        Private _ShippingStartDate As System.Nullable(Of DateTime)
        <DataMember(IsRequired:=False, Order:=44), DateValidator(True)>
        Public Property ShippingStartDate() As System.Nullable(Of DateTime)
            Get
                Return _ShippingStartDate
            End Get
            Set(ByVal value As System.Nullable(Of DateTime))
                _ShippingStartDate = value
            End Set
        End Property


        ''' <summary>
        ''' SubmittPerson and ReceiverPerson keep the same names on the document side and are copied
        ''' unchanged.
        ''' </summary>
        Private _SubmittPerson As String
        <DataMember(IsRequired:=False, Order:=45), StringValidator(50, False, TrimMode.All)>
        Public Property SubmittPerson() As String
            Get
                Return _SubmittPerson
            End Get
            Set(ByVal value As String)
                _SubmittPerson = value
            End Set
        End Property


        Private _ReceiverPerson As String
        <DataMember(IsRequired:=False, Order:=46), StringValidator(50, False, TrimMode.All)>
        Public Property ReceiverPerson() As String
            Get
                Return _ReceiverPerson
            End Get
            Set(ByVal value As String)
                _ReceiverPerson = value
            End Set
        End Property


        ''' <summary>
        ''' WayBillN and InvoiceN use 13 as their first validator argument, while WayBillID and
        ''' InvoiceID use 10. All four are copied unchanged to document members of the same names.
        ''' </summary>
        Private _WayBillN As String
        <DataMember(IsRequired:=False, Order:=47), StringValidator(13, False, TrimMode.All)>
        Public Property WayBillN() As String
            Get
                Return _WayBillN
            End Get
            Set(ByVal value As String)
                _WayBillN = value
            End Set
        End Property


        Private _WayBillID As String
        <DataMember(IsRequired:=False, Order:=48), StringValidator(10, False, TrimMode.All)>
        Public Property WayBillID() As String
            Get
                Return _WayBillID
            End Get
            Set(ByVal value As String)
                _WayBillID = value
            End Set
        End Property


        Private _InvoiceN As String
        <DataMember(IsRequired:=False, Order:=49), StringValidator(13, False, TrimMode.All)>
        Public Property InvoiceN() As String
            Get
                Return _InvoiceN
            End Get
            Set(ByVal value As String)
                _InvoiceN = value
            End Set
        End Property


        Private _InvoiceID As String
        <DataMember(IsRequired:=False, Order:=50), StringValidator(10, False, TrimMode.All)>
        Public Property InvoiceID() As String
            Get
                Return _InvoiceID
            End Get
            Set(ByVal value As String)
                _InvoiceID = value
            End Set
        End Property

        Private _ECRCheckNumber As String
        <DataMember(IsRequired:=False, Order:=51), StringValidator(13, False, TrimMode.All)>
        Public Property ECRCheckNumber() As String
            Get
                Return _ECRCheckNumber
            End Get
            Set(ByVal value As String)
                _ECRCheckNumber = value
            End Set
        End Property

        Private _CashDesk As String
        <DataMember(IsRequired:=False, Order:=52), StringValidator(8, False, TrimMode.All)>
        Public Property CashDesk() As String
            Get
                Return _CashDesk
            End Get
            Set(ByVal value As String)
                _CashDesk = value
            End Set
        End Property

        ''' <summary>
        ''' ISN is used in both directions. On input, a non-blank value is carried over to the
        ''' stored document. After Import, it holds the stored document's ISN as text.
        ''' </summary>
        Private _ISN As String
        ''' <summary>
        ''' Nothing in this property checks the GUID format. A value that is not a GUID fails only
        ''' at the New Guid call in InitializeDocument, after DoAttributeValidations has already
        ''' run.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=53), StringValidator(38, False, TrimMode.All)>
        Public Property ISN() As String
            Get
                Return _ISN
            End Get
            Set(ByVal value As String)
                _ISN = value
            End Set
        End Property

        Private _DiscountPercent As Decimal
        ''' <summary>
        ''' DiscountPercent uses NumberValidator(6, 2, ...) rather than the 16, 2 of the amounts,
        ''' and it is the only member passing True as the fourth argument. The header value goes to
        ''' Discount, and each row carries its own Discount.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=54), NumberValidator(6, 2, False, True)>
        Public Property DiscountPercent() As Decimal
            Get
                Return _DiscountPercent
            End Get
            Set(ByVal value As Decimal)
                _DiscountPercent = value
            End Set
        End Property

#End Region

#Region "Табличная часть"

        ''' <summary>
        ''' Each element becomes one document row, in list order. The order of this list therefore
        ''' sets the RowID values on the stored document.
        ''' </summary>
        Private _Specification As List(Of MTInvoiceSpecificationRow)
        ''' <summary>
        ''' Generic List types cannot be exposed to COM, so this member is hidden there. COM callers
        ''' build rows through AddRow instead.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False), DataMember(IsRequired:=False, Order:=55)>
        Public Property Specification() As List(Of MTInvoiceSpecificationRow)
            Get
                ' The getter hands out the list itself. Anything a caller adds to it becomes a
                ' document row on the next Import.
                Return _Specification
            End Get
            Set(ByVal value As List(Of MTInvoiceSpecificationRow))
                ' The setter replaces the whole list. Rows added earlier through AddRow to the
                ' previous list are no longer part of Specification after this assignment.
                _Specification = value
            End Set
        End Property

#End Region

#Region "Էɿ"
        ''' <summary>
        ''' The waybill and invoice State and Status codes take Orders 56 to 59, after Specification
        ''' at 55. They are therefore the last elements of this class's own members on the wire.
        ''' </summary>
        Private _RSWayBillState As String
        <DataMember(IsRequired:=False, Order:=56), StringValidator(1, False, TrimMode.All)>
        Public Property RSWayBillState() As String
            Get
                Return _RSWayBillState
            End Get
            Set(ByVal value As String)
                _RSWayBillState = value
            End Set
        End Property

        Private _RSWayBillStatus As String
        <DataMember(IsRequired:=False, Order:=57), StringValidator(1, False, TrimMode.All)>
        Public Property RSWayBillStatus() As String
            Get
                Return _RSWayBillStatus
            End Get
            Set(ByVal value As String)
                _RSWayBillStatus = value
            End Set
        End Property

        Private _RSInvoiceState As String
        <DataMember(IsRequired:=False, Order:=58), StringValidator(1, False, TrimMode.All)>
        Public Property RSInvoiceState() As String
            Get
                Return _RSInvoiceState
            End Get
            Set(ByVal value As String)
                _RSInvoiceState = value
            End Set
        End Property

        Private _RSInvoiceStatus As String
        <DataMember(IsRequired:=False, Order:=59), StringValidator(1, False, TrimMode.All)>
        Public Property RSInvoiceStatus() As String
            Get
                Return _RSInvoiceStatus
            End Get
            Set(ByVal value As String)
                _RSInvoiceStatus = value
            End Set
        End Property
#End Region

#Region "Методы"

        ''' <summary>
        ''' Импорт экспортируемого объекта
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(False)>
        Public Overrides Sub Import(bosBase As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            ' CreateStoreRequest is given the import mode. The request it returns drives the
            ' validation flag on the next call and is later passed unchanged to StoreDocument.
            Dim sreq As Core.StoreRequest = CreateStoreRequest(mode)
            ' The flag is True when the store request makes a draft or this object is flagged
            ' deleted, and False otherwise. This is why the store request is built first.
            ' Validation runs before the business document is created and filled.
            DoAttributeValidations((sreq.MakeDraft OrElse Me.IsDeleted) = True)
            ' DirectCast throws InvalidCastException when bosBase is not a BusinessObjectsServer;
            ' no conversion is attempted.
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            ' Each call builds a new business document from this object's current values.
            Dim Doc As New BusinessObjects.MTInvoiceRetailGE(bos)
            ' InitializeDocument reads Me.ISN before Import overwrites it with the stored
            ' document's ISN. Swapping these steps would lose the carried-over identifier.
            InitializeDocument(bos, Doc)
            ' StoreDocument receives the same request and the filled document. Doc.ISN is read
            ' only after this call returns, so the value written back to Me.ISN is whatever the
            ' document holds after storing.
            StoreDocument(bos, Doc, sreq, True)
            'For the needs of convertor setting ISN on main class
            Me.ISN = Doc.ISN.ToString
        End Sub

        ''' <summary>
        ''' Copies the header fields first, then the rows, then the total, the extension and the
        ''' carried-over ISN. Several targets have different names: DiscountPercent goes to
        ''' Discount, AmountVAT to SummVAT, PlasticCardAmount to SummPlCard, CashDesk to Cash and
        ''' ECRCheckNumber to ECRCheckNum.
        ''' </summary>
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As BusinessObjects.MTInvoiceRetailGE)
            ' Every assignment inside this With block writes to doc, reading one value from Me.
            ' Values pass through unchanged except for the RS codes, which go through converters,
            ' the ISN, which is parsed as a GUID, and the rows, which are rebuilt as document
            ' rows.
            With doc
                ' For an object made with New whose number was never assigned, DocNum receives
                ' String.Empty here.
                .DocNum = Me.DocumentNumber
                .DocDate = Me.DocumentDate
                .ECRCheckNum = Me.ECRCheckNumber
                .Cash = Me.CashDesk
                .Storage = Me.Storage
                .Discount = Me.DiscountPercent
                .Comment = Me.Comment
                .Contract = Me.ContractNumber
                .ContractDate = Me.ContractDate
                .VATSyntAcc = Me.VATSyntAccount
                .AnalyticGroup1 = Me.AnalyticGroup1
                .AnalyticGroup2 = Me.AnalyticGroup2
                .SupplierSettlAcc = Me.SupplierSettlementAccount
                .SupplierBusinessAddress = Me.SupplierBusinessAddress
                .SupplierMngPost = Me.SupplierManagerPost
                .SupplierMngName = Me.SupplierManagerName
                .SupplierChiefAccPost = Me.SupplierChiefAccountantPost
                .SupplierChiefAccName = Me.SupplierChiefAccountantName
                .BuyerCode = Me.BuyerCode
                .BuyerSyntAcc = Me.BuyerSyntAccount
                .BuyerBusinessAddress = Me.BuyerBusinessAddress
                .BuyerName = Me.BuyerName
                .BuyerLegalAddress = Me.BuyerLegalAddress
                .BuyerSettlAcc = Me.BuyerSettlementAccount
                .BuyerTaxCode = Me.BuyerTaxCode
                .BuyerMngPost = Me.BuyerManagerPost
                .BuyerMngName = Me.BuyerManagerName
                .BuyerChiefAccPost = Me.BuyerChiefAccountantPost
                .BuyerChiefAccName = Me.BuyerChiefAccountantName
                .BuyerStateRegNum = Me.BuyerStateRegisterNumber
                .BankAcquiringAccount = Me.BankAcquiringAccount
                ' VATType reaches the document as the caller's code, with no conversion step,
                ' unlike the RS codes further down.
                .VATType = Me.VATType
                .SummVAT = Me.AmountVAT
                .SummPlCard = Me.PlasticCardAmount
                .ShippingType = Me.ShippingType
                .ShippingAddressStart = Me.ShippingAddressStart
                .ShippingAddressEnd = Me.ShippingAddressEnd
                .TransportType = Me.TransportType
                .DriverForeign = Me.DriverForeign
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
                ' The four one-character state and status codes pass through GECommon converters
                ' rather than being copied, so the document gets the converted values.
                .RSWayBillState = Core.GE.Common.GECommon.SetRSWayBillState(Me.RSWayBillState)
                ' Each converter receives only its own code. An object made with New passes
                ' String.Empty, and the document gets whatever the converter returns for it.
                .RSWayBillStatus = Core.GE.Common.GECommon.SetRSWayBillStatus(Me.RSWayBillStatus)
                .RSInvoiceState = Core.GE.Common.GECommon.SetRSInvoiceState(Me.RSInvoiceState)
                .RSInvoiceStatus = Core.GE.Common.GECommon.SetRSInvoiceStatus(Me.RSInvoiceStatus)

                ' Rows get RowID 0, 1, 2 and so on in list order. MaxRowId ends as the row count,
                ' one past the last ID: three rows get 0, 1 and 2, and MaxRowId becomes 3. An
                ' empty list sets MaxRowId to 0. A Specification of Nothing adds no rows and
                ' leaves MaxRowId as this method found it.
                Dim RowID As Integer = 0
                ' The Nothing check must come before the loop, because For Each over Nothing would
                ' throw NullReferenceException.
                If Me.Specification IsNot Nothing Then
                    ' A For Each over a List throws InvalidOperationException if the list changes
                    ' while the loop runs, so Specification must not be modified during this pass.
                    ' Several row members are renamed on the way: InitialPrice becomes InitPrice,
                    ' Amount becomes Summa, and ExpenseSyntAccount and IncomeSyntAccount become
                    ' ExpenseSyntAcc and IncomeSyntAcc.
                    For Each sp As MTInvoiceSpecificationRow In Me.Specification
                        ' A Nothing entry in Specification throws NullReferenceException when its
                        ' fields are read. PartyMethod is always AutoSelection for imported rows
                        ' and is not taken from the incoming row.
                        .MTList.Add(
                                New BusinessObjects.MTInvoiceRetail.MTInvoiceSpecificationRow(doc) With
                                {
                                    .ItemType = sp.ItemType,
                                    .Storage = sp.Storage,
                                    .ItemCode = sp.ItemCode,
                                    .Quantity = sp.Quantity,
                                    .InitPrice = sp.InitialPrice,
                                    .Discount = sp.Discount,
                                    .Price = sp.Price,
                                    .VAT = sp.VAT,
                                    .Summa = sp.Amount,
                                    .PartyMethod = Core.Resources.AutoSelection,
                                    .ExpenseSyntAcc = sp.ExpenseSyntAccount,
                                    .IncomeSyntAcc = sp.IncomeSyntAccount,
                                    .RowID = RowID
                                }
                                )
                        ' Incrementing after the row is built is what makes numbering start at 0.
                        ' If the increment came before the Add, two rows would get IDs 1 and 2,
                        ' and MaxRowId would end at 2, equal to the last ID instead of one past
                        ' it.
                        RowID += 1
                    Next
                    .MaxRowId = RowID
                End If
                ' The header total is copied as received, after the rows are added. It is not
                ' computed from the row Amount values here, so a TotalAmount that differs from
                ' their sum passes through unchanged.
                .Summ = Me.TotalAmount

                ' FromExchange is called only when the document reports an extension; otherwise
                ' Me.Extension is not used.
                If .HasExtension Then .Extension.FromExchange(Me.Extension, False)

                ' An object made with New starts with ISN as String.Empty, so this branch runs
                ' only when a caller or the incoming data supplied a value. A value made only of
                ' spaces also skips it.
                If Not String.IsNullOrWhiteSpace(Me.ISN) Then 'When converting the system passes ISN parameter for saving it
                    ' New Guid throws FormatException unless ISN holds a GUID in one of its text
                    ' formats. The 38-character limit on ISN fits the braced form: 32 hex digits,
                    ' 4 hyphens and 2 braces. An empty or whitespace-only ISN skips this line, so
                    ' OverWriteISN_OnlyForConvert is left unset.
                    .OverWriteISN_OnlyForConvert = New Guid(Me.ISN)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Добавляет новую строку в коллекцию Specification
        ''' </summary>
        Public Function AddRow() As MTInvoiceSpecificationRow
            ' The list is created on first use, so AddRow works while Specification is still
            ' Nothing. The row is appended before it is returned, so it stays in the specification
            ' even if the caller sets none of its fields.
            If Me.Specification Is Nothing Then
                ' Only the first call creates the list. Later calls reuse it, so rows already in
                ' an assigned Specification keep their place, and new rows go after them.
                Me.Specification = New List(Of MTInvoiceSpecificationRow)
            End If
            ' Each call creates a separate row through the parameterless constructor. No values
            ' are carried over from earlier rows.
            Dim row As New MTInvoiceSpecificationRow
            ' Appending at the end keeps rows in call order. For example, the row returned by the
            ' third AddRow call on an empty specification is the one InitializeDocument numbers
            ' RowID 2.
            Me.Specification.Add(row)
            Return row
        End Function

#End Region

    End Class

#End Region
End Namespace
