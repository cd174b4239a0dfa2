' Describes one manual accounting entry carried inside an exchange document. It has a debit side
' and a credit side, each with a synthetic account code, optional partner and two analytic codes,
' and a currency code. It also holds the amount in currency, an AmountNCC amount, a comment, an OP
' code and a flag for system-generated rows. The class is exposed to COM through an automatically
' generated dual interface and serialized as a data contract, whose Order values fix the element
' sequence. ExchangeBaseDoc.GetEntriesList copies every property onto an engine entry row, so
' adding a property here means adding its mapping there.
Imports QuataVik.Core
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports QuataVik.Core.Exchange

Namespace Exchange
   <ComVisible(True)> _
   <Guid("9FC65CBD-D85D-44E6-8809-A5BECD4A5CA1")> _
   <ClassInterface(ClassInterfaceType.AutoDual)> _
   <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
   Public Class ManualEntryRow
      Inherits ExchangeBase

      ''' <summary>
      ''' Required in serialized input, so deserializing a row that lacks this element fails; the
      ''' field starts as an empty string rather than Nothing.
      ''' </summary>
      Private _SyntAccountCodeDb As String = ""
      <DataMember(IsRequired:=True, Order:=0)> _
      <StringValidator(12, True, TrimMode.All)> _
      Public Property SyntAccountCodeDb() As String
         Get
            Return _SyntAccountCodeDb
         End Get
         Set(ByVal value As String)
            _SyntAccountCodeDb = value
         End Set
      End Property

      ''' <summary>
      ''' Optional debit partner, copied to PartCodeDb of the engine row, which is the only debit
      ''' property renamed in that mapping.
      ''' </summary>
      Private _PartnerCodeDb As String = ""
      <DataMember(IsRequired:=False, Order:=1)> _
      <StringValidator(12, False, TrimMode.All)> _
      Public Property PartnerCodeDb() As String
         Get
            Return _PartnerCodeDb
         End Get
         Set(ByVal value As String)
            _PartnerCodeDb = value
         End Set
      End Property

      ''' <summary>
      ''' Both analytic codes are optional and stay empty strings when omitted from the input.
      ''' </summary>
      Private _Analytic1CodeDb As String = ""
      <DataMember(IsRequired:=False, Order:=2)> _
      <StringValidator(12, False, TrimMode.All)> _
      Public Property Analytic1CodeDb() As String
         Get
            Return _Analytic1CodeDb
         End Get
         Set(ByVal value As String)
            _Analytic1CodeDb = value
         End Set
      End Property

      Private _Analytic2CodeDb As String = ""
      <DataMember(IsRequired:=False, Order:=3)> _
      <StringValidator(12, False, TrimMode.All)> _
      Public Property Analytic2CodeDb() As String
         Get
            Return _Analytic2CodeDb
         End Get
         Set(ByVal value As String)
            _Analytic2CodeDb = value
         End Set
      End Property

      ''' <summary>
      ''' Debit currency code, required in serialized input; its validator is given 3 where the
      ''' account codes get 12.
      ''' </summary>
      Private _CurrCodeDb As String = ""
      <DataMember(IsRequired:=True, Order:=4)> _
      <StringValidator(3, True, TrimMode.All)> _
      Public Property CurrCodeDb() As String
         Get
            Return _CurrCodeDb
         End Get
         Set(ByVal value As String)
            _CurrCodeDb = value
         End Set
      End Property

      ''' <summary>
      ''' The credit-side members from here to CurrCodeCr mirror the debit side in requirement and
      ''' validator arguments, with Order continuing from 5.
      ''' </summary>
      Private _SyntAccountCodeCr As String = ""
      <DataMember(IsRequired:=True, Order:=5)> _
      <StringValidator(12, True, TrimMode.All)> _
      Public Property SyntAccountCodeCr() As String
         Get
            Return _SyntAccountCodeCr
         End Get
         Set(ByVal value As String)
            _SyntAccountCodeCr = value
         End Set
      End Property

      Private _PartnerCodeCr As String = ""
      <DataMember(IsRequired:=False, Order:=6)> _
      <StringValidator(12, False, TrimMode.All)> _
      Public Property PartnerCodeCr() As String
         Get
            Return _PartnerCodeCr
         End Get
         Set(ByVal value As String)
            _PartnerCodeCr = value
         End Set
      End Property

      Private _Analytic1CodeCr As String = ""
      <DataMember(IsRequired:=False, Order:=7)> _
      <StringValidator(12, False, TrimMode.All)> _
      Public Property Analytic1CodeCr() As String
         Get
            Return _Analytic1CodeCr
         End Get
         Set(ByVal value As String)
            _Analytic1CodeCr = value
         End Set
      End Property

      Private _Analytic2CodeCr As String = ""
      <DataMember(IsRequired:=False, Order:=8)> _
      <StringValidator(12, False, TrimMode.All)> _
      Public Property Analytic2CodeCr() As String
         Get
            Return _Analytic2CodeCr
         End Get
         Set(ByVal value As String)
            _Analytic2CodeCr = value
         End Set
      End Property

      Private _CurrCodeCr As String = ""
      <DataMember(IsRequired:=True, Order:=9)> _
      <StringValidator(3, True, TrimMode.All)> _
      Public Property CurrCodeCr() As String
         Get
            Return _CurrCodeCr
         End Get
         Set(ByVal value As String)
            _CurrCodeCr = value
         End Set
      End Property

      ''' <summary>
      ''' Both amounts are required Decimal members: an omitted amount makes deserialization fail
      ''' rather than default to zero, while a row built in code starts at zero.
      ''' </summary>
      Private _AmountInCurr As Decimal
      <DataMember(IsRequired:=True, Order:=10)> _
      <NumberValidator(16, 2, True, True)> _
      Public Property AmountInCurr() As Decimal
         Get
            Return _AmountInCurr
         End Get
         Set(ByVal value As Decimal)
            _AmountInCurr = value
         End Set
      End Property

      Private _AmountNCC As Decimal
      <DataMember(IsRequired:=True, Order:=11)> _
      <NumberValidator(16, 2, True, True)> _
      Public Property AmountNCC() As Decimal
         Get
            Return _AmountNCC
         End Get
         Set(ByVal value As Decimal)
            _AmountNCC = value
         End Set
      End Property

      ''' <summary>
      ''' Optional comment whose validator is given 255, far more than the codes.
      ''' </summary>
      Private _Comment As String = ""
      <DataMember(IsRequired:=False, Order:=12)> _
      <StringValidator(255, False, TrimMode.All)> _
      Public Property Comment() As String
         Get
            Return _Comment
         End Get
         Set(ByVal value As String)
            _Comment = value
         End Set
      End Property

      ''' <summary>
      ''' Optional and passed unchanged to the engine row's Op.
      ''' </summary>
      Private _OP As String = ""
      <DataMember(IsRequired:=False, Order:=13)> _
      <StringValidator(1, False, TrimMode.All)> _
      Public Property OP() As String
         Get
            Return _OP
         End Get
         Set(ByVal value As String)
            _OP = value
         End Set
      End Property

      ''' <summary>
      ''' Required per row and copied to the engine row, independently of the document-level
      ''' DocHasSystemEntries flag.
      ''' </summary>
      Private _IsSystemGenerated As Boolean
      <DataMember(IsRequired:=True, Order:=14)> _
      Public Property IsSystemGenerated() As Boolean
         Get
            Return _IsSystemGenerated
         End Get
         Set(ByVal value As Boolean)
            _IsSystemGenerated = value
         End Set
      End Property

      Public Overrides Sub Import(ByVal bos As BusinessObjectsServerBase, ByVal mode As ImportMode)

      End Sub
   End Class
End Namespace
