' Defines the data contracts that carry partner, service and cash-document records through data
' contract serialization. Each class keeps plain backing fields behind pass-through properties, so
' values are stored exactly as assigned, with no validation or conversion. PartnerInfo holds two
' lists of the small row classes. The two cash document classes share the draft, system-entry and
' deletion flags through the abstract BaseDocInfo. The DataMember attributes fix the element order
' and which elements must be present when reading. The constructors only set defaults for objects
' built in code, because the serializer does not run constructors when it reads an instance back.
Imports QuataVik.GeneralExecutors.Core.BusinessObjects
Imports System.Runtime.Serialization

''' <summary>
''' Row type for PartnerInfo.SettlementAccounts. Account is required, so reading XML that lacks an
''' Account element throws a SerializationException. Name may be absent, and then stays Nothing.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class PartnerSettlementAccountRow
    Inherits SerializationBase

    Private _Account As String
    Private _Name As String

    ''' <summary>
    ''' Order only ranks members within one contract. The serializer writes lower Order values first
    ''' and sorts equal values by name, so renumbering changes the element sequence that existing
    ''' readers expect.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public Property Account As String
        Get
            Return _Account
        End Get
        Set(value As String)
            _Account = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=1)>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

End Class

''' <summary>
''' Row type for PartnerInfo.BusinessAddresses, with a single required Name. IsRequired checks only
''' that the element exists, so a Nothing Name is still written as a nil element and is read back as
''' Nothing.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class PartnerBusinessAddressRow
    Inherits SerializationBase

    Private _Name As String

    <DataMember(IsRequired:=True, Order:=0)>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

End Class

''' <summary>
''' Partner record in which only Code and Name are required on read. No constructor sets defaults
''' here, so any absent element leaves strings and lists as Nothing, the two Booleans as False and
''' PartnerID as 0.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class PartnerInfo
    Inherits SerializationBase

    Private _Code As String
    Private _Name As String
    Private _LongName As String
    Private _Type As String
    Private _TaxCode As String
    ''' <summary>
    ''' VATPayer and Foreign are plain Booleans, so an absent element cannot be told apart from an
    ''' explicit False.
    ''' </summary>
    Private _VATPayer As Boolean
    Private _Address As String
    Private _BusinessAddress As String
    Private _ManagerName As String
    Private _ManagerPosition As String
    Private _ChiefAccountantName As String
    Private _ChiefAccountantPosition As String
    Private _MainAim As String
    Private _Phone As String
    Private _Email As String
    Private _Foreign As Boolean
    Private _Contract As String
    ''' <summary>
    ''' Nullable, so an absent or nil ContractDate stays Nothing instead of taking the default
    ''' DateTime value.
    ''' </summary>
    Private _ContractDate As DateTime?
    ''' <summary>
    ''' Both list fields hold whatever list reference the setter receives, and the getters return
    ''' that same list. Adding rows through a getter therefore changes this object, and nothing
    ''' creates a list when none was assigned.
    ''' </summary>
    Private _SettlementAccounts As List(Of PartnerSettlementAccountRow)
    Private _BusinessAddresses As List(Of PartnerBusinessAddressRow)
    Private _PartnerID As Integer

    <DataMember(IsRequired:=True, Order:=0)>
    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=1)>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=2)>
    Public Property LongName As String
        Get
            Return _LongName
        End Get
        Set(value As String)
            _LongName = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=3)>
    Public Property Type As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=4)>
    Public Property TaxCode As String
        Get
            Return _TaxCode
        End Get
        Set(value As String)
            _TaxCode = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=5)>
    Public Property VATPayer As Boolean
        Get
            Return _VATPayer
        End Get
        Set(value As Boolean)
            _VATPayer = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=6)>
    Public Property Address As String
        Get
            Return _Address
        End Get
        Set(value As String)
            _Address = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=7)>
    Public Property BusinessAddress As String
        Get
            Return _BusinessAddress
        End Get
        Set(value As String)
            _BusinessAddress = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=8)>
    Public Property ManagerName As String
        Get
            Return _ManagerName
        End Get
        Set(value As String)
            _ManagerName = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=9)>
    Public Property ManagerPosition As String
        Get
            Return _ManagerPosition
        End Get
        Set(value As String)
            _ManagerPosition = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=10)>
    Public Property ChiefAccountantName As String
        Get
            Return _ChiefAccountantName
        End Get
        Set(value As String)
            _ChiefAccountantName = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=11)>
    Public Property ChiefAccountantPosition As String
        Get
            Return _ChiefAccountantPosition
        End Get
        Set(value As String)
            _ChiefAccountantPosition = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=12)>
    Public Property MainAim As String
        Get
            Return _MainAim
        End Get
        Set(value As String)
            _MainAim = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=13)>
    Public Property Phone As String
        Get
            Return _Phone
        End Get
        Set(value As String)
            _Phone = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=14)>
    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=15)>
    Public Property Foreign As Boolean
        Get
            Return _Foreign
        End Get
        Set(value As Boolean)
            _Foreign = value
        End Set
    End Property

    ''' <summary>
    ''' Order steps from 15 to 17 here. Only the relative ranking matters, so Contract still follows
    ''' Foreign directly in the written sequence.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=17)>
    Public Property Contract As String
        Get
            Return _Contract
        End Get
        Set(value As String)
            _Contract = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=18)>
    Public Property ContractDate As DateTime?
        Get
            Return _ContractDate
        End Get
        Set(value As DateTime?)
            _ContractDate = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a collection of PartnerSettlementAccountRow elements. A Nothing list becomes a
    ''' nil element and reads back as Nothing, while an empty list reads back as an empty list.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=19)>
    Public Property SettlementAccounts As List(Of PartnerSettlementAccountRow)
        Get
            Return _SettlementAccounts
        End Get
        Set(value As List(Of PartnerSettlementAccountRow))
            _SettlementAccounts = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=20)>
    Public Property BusinessAddresses As List(Of PartnerBusinessAddressRow)
        Get
            Return _BusinessAddresses
        End Get
        Set(value As List(Of PartnerBusinessAddressRow))
            _BusinessAddresses = value
        End Set
    End Property

    ''' <summary>
    ''' PartnerID is the last element written. Because it is an optional Integer, a document lacking
    ''' it yields 0, which callers cannot distinguish from a real 0.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=22)>
    Public Property PartnerID As Integer
        Get
            Return _PartnerID
        End Get
        Set
            _PartnerID = Value
        End Set
    End Property

End Class

''' <summary>
''' Service record. Code, Name, Unit and VAT are required when reading; Acc, BarCode, the three
''' prices and CurrencyCode may be absent.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class ServiceInfo
    Inherits SerializationBase

    Private _Code As String
    Private _Name As String
    Private _LongName As String
    Private _Unit As String
    Private _Acc As String
    Private _BarCode As String
    Private _Price As Decimal
    Private _RetailPrice As Decimal
    Private _CurrencyCode As String
    Private _CurrencyPrice As Decimal
    Private _VAT As Boolean

    ''' <summary>
    ''' Sets defaults only for instances created in code. BarCode starts as an empty string rather
    ''' than Nothing, and VAT starts as True; the three prices are set to 0, which a Decimal already
    ''' holds. An instance read from XML skips this constructor, so there an absent BarCode stays
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        BarCode = ""
        Price = 0
        RetailPrice = 0
        CurrencyPrice = 0
        VAT = True
    End Sub

    <DataMember(IsRequired:=True, Order:=0)>
    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=1)>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=2)>
    Public Property LongName As String
        Get
            Return _LongName
        End Get
        Set(value As String)
            _LongName = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=3)>
    Public Property Unit As String
        Get
            Return _Unit
        End Get
        Set(value As String)
            _Unit = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=5)>
    Public Property Acc As String
        Get
            Return _Acc
        End Get
        Set(value As String)
            _Acc = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=6)>
    Public Property BarCode As String
        Get
            Return _BarCode
        End Get
        Set(value As String)
            _BarCode = value
        End Set
    End Property

    ''' <summary>
    ''' Price, RetailPrice and CurrencyPrice are independent Decimal values. Nothing here converts
    ''' between them or ties CurrencyPrice to CurrencyCode.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=7)>
    Public Property Price As Decimal
        Get
            Return _Price
        End Get
        Set(value As Decimal)
            _Price = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=8)>
    Public Property RetailPrice As Decimal
        Get
            Return _RetailPrice
        End Get
        Set(value As Decimal)
            _RetailPrice = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=9)>
    Public Property CurrencyCode As String
        Get
            Return _CurrencyCode
        End Get
        Set(value As String)
            _CurrencyCode = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=10)>
    Public Property CurrencyPrice As Decimal
        Get
            Return _CurrencyPrice
        End Get
        Set(value As Decimal)
            _CurrencyPrice = value
        End Set
    End Property

    ''' <summary>
    ''' VAT is required on read even though the constructor defaults it to True, so incoming XML
    ''' must state it explicitly. The default only matters for objects built in code and then
    ''' serialized.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=11)>
    Public Property VAT As Boolean
        Get
            Return _VAT
        End Get
        Set(value As Boolean)
            _VAT = value
        End Set
    End Property

End Class

''' <summary>
''' Abstract base of the cash document contracts. Data members of a base type are always serialized
''' before those of the derived type. These three flags therefore appear ahead of CashDesk in both
''' cash document types, and their high Order values only rank them among themselves.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public MustInherit Class BaseDocInfo
    Inherits SerializationBase

    Private _IsDraft As Boolean
    Private _DocHasSystemEntries As Boolean
    Private _IsDeleted As Boolean


    ''' <summary>
    ''' All three flags are optional. A document lacking them reads back as not draft, without
    ''' system entries and not deleted.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=100)>
    Public Property IsDraft As Boolean
        Get
            Return _IsDraft
        End Get
        Set(value As Boolean)
            _IsDraft = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=102)>
    Public Property DocHasSystemEntries As Boolean
        Get
            Return _DocHasSystemEntries
        End Get
        Set(value As Boolean)
            _DocHasSystemEntries = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=104)>
    Public Property IsDeleted As Boolean
        Get
            Return _IsDeleted
        End Get
        Set(value As Boolean)
            _IsDeleted = value
        End Set
    End Property

End Class

''' <summary>
''' Cash receipt document. CashDesk, DocumentDate, DocumentNumber, CurrencyCode, Amount, AmountNCC
''' and PayerName must be present on read; the rest may be absent.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class CashInDocInfo
    Inherits BaseDocInfo

    Private _CashDesk As String
    Private _DocumentDate As Date
    Private _DocumentNumber As String
    Private _CorrSyntAcc As String
    Private _AnalyticGroup1 As String
    Private _AnalyticGroup2 As String
    Private _CurrencyCode As String
    Private _Amount As Decimal
    Private _AmountNCC As Decimal
    Private _PartnerCode As String
    Private _PayerName As String
    Private _Base As String
    Private _Attached As String
    Private _ISN As String

    ''' <summary>
    ''' Sets every string member except ISN to an empty string. A document built in code therefore
    ''' writes those members as empty elements rather than nil, while ISN stays Nothing until
    ''' assigned. Deserialized instances bypass this constructor.
    ''' </summary>
    Public Sub New()
        CashDesk = ""
        DocumentNumber = ""
        CorrSyntAcc = ""
        AnalyticGroup1 = ""
        AnalyticGroup2 = ""
        CurrencyCode = ""
        PartnerCode = ""
        PayerName = ""
        Base = ""
        Attached = ""
    End Sub

    <DataMember(IsRequired:=True, Order:=0)>
    Public Property CashDesk As String
        Get
            Return _CashDesk
        End Get
        Set(ByVal value As String)
            _CashDesk = value
        End Set
    End Property

    ''' <summary>
    ''' DocumentDate is a non-nullable Date. A new document that never sets it carries the default
    ''' Date value, and the element is still written, so the required check on read passes.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1)>
    Public Property DocumentDate As Date
        Get
            Return _DocumentDate
        End Get
        Set
            _DocumentDate = Value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=2)>
    Public Property DocumentNumber As String
        Get
            Return _DocumentNumber
        End Get
        Set
            _DocumentNumber = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=3)>
    Public Property CorrSyntAcc As String
        Get
            Return _CorrSyntAcc
        End Get
        Set
            _CorrSyntAcc = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=4)>
    Public Property AnalyticGroup1 As String
        Get
            Return _AnalyticGroup1
        End Get
        Set(value As String)
            _AnalyticGroup1 = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=5)>
    Public Property AnalyticGroup2 As String
        Get
            Return _AnalyticGroup2
        End Get
        Set(value As String)
            _AnalyticGroup2 = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=6)>
    Public Property CurrencyCode As String
        Get
            Return _CurrencyCode
        End Get
        Set(value As String)
            _CurrencyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Amount and AmountNCC are stored separately with no link between them; setting one leaves the
    ''' other unchanged.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=7)>
    Public Property Amount As Decimal
        Get
            Return _Amount
        End Get
        Set(value As Decimal)
            _Amount = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=8)>
    Public Property AmountNCC As Decimal
        Get
            Return _AmountNCC
        End Get
        Set(value As Decimal)
            _AmountNCC = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=9)>
    Public Property PartnerCode As String
        Get
            Return _PartnerCode
        End Get
        Set(ByVal value As String)
            _PartnerCode = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=10)>
    Public Property PayerName As String
        Get
            Return _PayerName
        End Get
        Set(ByVal value As String)
            _PayerName = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=11)>
    Public Property Base As String
        Get
            Return _Base
        End Get
        Set(value As String)
            _Base = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=12)>
    Public Property Attached As String
        Get
            Return _Attached
        End Get
        Set(value As String)
            _Attached = value
        End Set
    End Property

    ''' <summary>
    ''' ISN is optional and the last member of this type. The constructor leaves it Nothing, so it
    ''' is written as nil unless it is set.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=13)>
    Public Property ISN As String
        Get
            Return _ISN
        End Get
        Set
            _ISN = Value
        End Set
    End Property

End Class

''' <summary>
''' Cash payment document. Its first nine members match CashInDocInfo in name and order.
''' ReceiverName takes the place of PayerName, Aim precedes Base, and Appendix and PassportNumber
''' follow before ISN, where CashInDocInfo has Attached.
''' </summary>
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class CashOutDocInfo
    Inherits BaseDocInfo

    Private _CashDesk As String
    Private _DocumentDate As Date
    Private _DocumentNumber As String
    Private _CorrSyntAcc As String
    Private _AnalyticGroup1 As String
    Private _AnalyticGroup2 As String
    Private _CurrencyCode As String
    Private _Amount As Decimal
    Private _AmountNCC As Decimal
    Private _PartnerCode As String
    Private _ReceiverName As String
    Private _Aim As String
    Private _Base As String
    Private _Appendix As String
    Private _PassportNumber As String
    Private _ISN As String

    ''' <summary>
    ''' Blanks every string member except ISN, including PassportNumber, for instances created in
    ''' code; the serializer does not call this constructor.
    ''' </summary>
    Public Sub New()
        CashDesk = ""
        DocumentNumber = ""
        CorrSyntAcc = ""
        AnalyticGroup1 = ""
        AnalyticGroup2 = ""
        CurrencyCode = ""
        PartnerCode = ""
        ReceiverName = ""
        Aim = ""
        Base = ""
        Appendix = ""
        PassportNumber = ""
    End Sub

    <DataMember(IsRequired:=True, Order:=0)>
    Public Property CashDesk As String
        Get
            Return _CashDesk
        End Get
        Set(ByVal value As String)
            _CashDesk = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=1)>
    Public Property DocumentDate As Date
        Get
            Return _DocumentDate
        End Get
        Set
            _DocumentDate = Value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=2)>
    Public Property DocumentNumber As String
        Get
            Return _DocumentNumber
        End Get
        Set
            _DocumentNumber = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=3)>
    Public Property CorrSyntAcc As String
        Get
            Return _CorrSyntAcc
        End Get
        Set
            _CorrSyntAcc = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=4)>
    Public Property AnalyticGroup1 As String
        Get
            Return _AnalyticGroup1
        End Get
        Set(value As String)
            _AnalyticGroup1 = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=5)>
    Public Property AnalyticGroup2 As String
        Get
            Return _AnalyticGroup2
        End Get
        Set(value As String)
            _AnalyticGroup2 = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=6)>
    Public Property CurrencyCode As String
        Get
            Return _CurrencyCode
        End Get
        Set(value As String)
            _CurrencyCode = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=7)>
    Public Property Amount As Decimal
        Get
            Return _Amount
        End Get
        Set(value As Decimal)
            _Amount = value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=8)>
    Public Property AmountNCC As Decimal
        Get
            Return _AmountNCC
        End Get
        Set(value As Decimal)
            _AmountNCC = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=9)>
    Public Property PartnerCode As String
        Get
            Return _PartnerCode
        End Get
        Set(ByVal value As String)
            _PartnerCode = value
        End Set
    End Property

    ''' <summary>
    ''' ReceiverName is required on read, like PayerName in the receipt type, while the Aim, Base,
    ''' Appendix and PassportNumber that follow are optional.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=10)>
    Public Property ReceiverName As String
        Get
            Return _ReceiverName
        End Get
        Set(ByVal value As String)
            _ReceiverName = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=11)>
    Public Property Aim As String
        Get
            Return _Aim
        End Get
        Set(value As String)
            _Aim = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=12)>
    Public Property Base As String
        Get
            Return _Base
        End Get
        Set(value As String)
            _Base = value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=13)>
    Public Property Appendix As String
        Get
            Return _Appendix
        End Get
        Set(value As String)
            _Appendix = value
        End Set
    End Property

    ''' <summary>
    ''' PassportNumber is kept as free text; no format or length is enforced here.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=14)>
    Public Property PassportNumber As String
        Get
            Return _PassportNumber
        End Get
        Set(value As String)
            _PassportNumber = value
        End Set
    End Property

    ''' <summary>
    ''' ISN closes the element sequence at Order 15. The constructor leaves it Nothing, so callers
    ''' that need a value must assign it before serializing.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=15)>
    Public Property ISN As String
        Get
            Return _ISN
        End Get
        Set
            _ISN = Value
        End Set
    End Property

End Class
