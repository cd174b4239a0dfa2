' Defines waybill data objects that are written as XML in one shared namespace and exposed to COM
' clients through generated dual interfaces. A waybill is made of party records, delivery details
' that may nest a mediating party, and item lines, and WayBillLinesComWrapper lets COM code edit a
' line list held elsewhere. Optional elements follow the XmlSerializer rule that a public Boolean
' named after a member plus "Specified" decides whether that member is written. Constructors set
' the same empty strings and zeros that these flags treat as absent, so an omitted element reads
' back as its default.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

''' <summary>Information about waybill actor</summary>
<XmlRootAttribute([Namespace]:="http://www.quatavik.am/b2b/", IsNullable:=False), _
    XmlTypeAttribute([Namespace]:="http://www.quatavik.am/b2b/"), _
    ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Guid("96F9EACF-EBE0-4856-8C44-299FBDBFCE28")>
Public Class WayBillActorInfo
	''' <summary>
	''' Every string starts as empty text, not Nothing, so a fresh object writes only the elements
	''' that later get non-blank values.
	''' </summary>
	Public Sub New()
		ActorId = 0
		TIN = ""
		Passport = ""
		StateRegNum = ""
		LegalName = ""
		LegalAddress = ""
		BusinessAddress = ""
		BankName = ""
		BankAccount = ""
		AdditionalData = ""
		ManagerName = ""
		ManagerPosition = ""
		AccountantName = ""
		AccountantPosition = ""
	End Sub
    ''' <summary>
    ''' Fills the record from an Organization without running the parameterless constructor, so any
    ''' field not assigned below stays Nothing. If o is Nothing, only ActorId is set and every
    ''' string is Nothing, which the Specified flags treat as absent. Fields with no source in the
    ''' Organization are set to empty text.
    ''' </summary>
    Friend Sub New(ByVal id As Integer, ByVal o As b2b.Organization)
        Me.ActorId = id
		
		If o IsNot Nothing Then
			TIN = o.TaxCode
			Passport = ""
			StateRegNum = ""
			LegalName   = o.FullName
			' Each address is copied only when present, in its form without district. Otherwise
			' LegalAddress or BusinessAddress stays Nothing and is not written.
			If o.LegalAddress IsNot Nothing Then LegalAddress = o.LegalAddress.AsStringWithoutDistrict
			If o.BusinessAddress IsNot Nothing Then BusinessAddress = o.BusinessAddress.AsStringWithoutDistrict
			BankName       =  ""
			BankAccount    =  ""
			AdditionalData =  ""
			' Manager and Accountant are optional, and a missing one leaves both its name and its
			' position Nothing.
			If o.Manager IsNot Nothing Then
				ManagerName = o.Manager.Name
				ManagerPosition = o.Manager.Position
			End If
			
			If o.Accountant IsNot Nothing Then
				AccountantName = o.Accountant.Name
				AccountantPosition = o.Accountant.Position
			End If
		End If
	End Sub
	
	<XmlElementAttribute()>
	Public Property ActorId As Integer
	
	''' <summary>
	''' Zero counts as no actor id, so ActorId 0 is never written, and reading such a document back
	''' leaves ActorId at the constructor's 0.
	''' </summary>
	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property ActorIdSpecified As Boolean
		Get
			Return ActorId <> 0
		End Get
	End Property
    
	<XmlElementAttribute()>
	Public Property TIN As String
	
	''' <summary>
	''' Blank means Nothing, empty or whitespace only: a TIN of three spaces is not written, and
	''' deserializing gives back "" from the constructor rather than the spaces. The same rule holds
	''' for every string flag below.
	''' </summary>
	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property TINSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(TIN)
		End Get
	End Property
	
	<XmlElementAttribute()>
	Public Property Passport As String
	
	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property PassportSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(Passport)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property StateRegNum As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property StateRegNumSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(StateRegNum)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property LegalName As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property LegalNameSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(LegalName)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property LegalAddress As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property LegalAddressSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(LegalAddress)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property BusinessAddress As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property BusinessAddressSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(BusinessAddress)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property BankName As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property BankNameSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(BankName)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property BankAccount As String
	
	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property BankAccountSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(BankAccount)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property AdditionalData As String
	
	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property AdditionalDataSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(AdditionalData)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property ManagerName As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property ManagerNameSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(ManagerName)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property ManagerPosition As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property ManagerPositionSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(ManagerPosition)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property AccountantName As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property AccountantNameSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(AccountantName)
		End Get
	End Property

	<XmlElementAttribute()>
	Public Property AccountantPosition As String

	<XmlIgnoreAttribute(), ComVisible(False)>
	Public ReadOnly Property AccountantPositionSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(AccountantPosition)
		End Get
	End Property
	
End Class

<XmlRootAttribute([Namespace]:="http://www.quatavik.am/b2b/", IsNullable:=False), _
    XmlTypeAttribute([Namespace]:="http://www.quatavik.am/b2b/"), _
    ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Guid("93EB0C98-1CC1-4B2E-9A0E-0897C7BF6195")>
Public Class WayBillDeliveryInfo
    ''' <summary>
    ''' Delivery details start with empty strings, a zero Amount and no mediator, which matches what
    ''' the Specified flags omit.
    ''' </summary>
    Public Sub New()
        Method = ""
        SupplyLocation = ""
        DeliveryLocation = ""
        CarrierName = ""
        CarrierPassport = ""
        CarNumber = ""
        Amount = 0
        Mediator = Nothing
    End Sub

    ''' <summary>
    ''' Method has no Specified flag, so it is always written, as an empty element when it has not
    ''' been set.
    ''' </summary>
    <XmlElementAttribute()>
    Public Property Method As String

    ''' <summary>
    ''' SupplyLocation has no XmlElement attribute but is still written as an element, because
    ''' XmlSerializer serializes public read/write properties by default.
    ''' </summary>
    Public Property SupplyLocation As String


    <XmlIgnoreAttribute(), ComVisible(False)>
    Public ReadOnly Property SupplyLocationSpecified As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(SupplyLocation)
        End Get
    End Property

    <XmlElementAttribute()>
    Public Property DeliveryLocation As String

    <XmlIgnoreAttribute(), ComVisible(False)>
    Public ReadOnly Property DeliveryLocationSpecified As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(DeliveryLocation)
        End Get
    End Property


    <XmlElementAttribute()>
    Public Property CarrierName As String

    <XmlIgnoreAttribute(), ComVisible(False)>
    Public ReadOnly Property CarrierNameSpecified As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(CarrierName)
        End Get
    End Property

    <XmlElementAttribute()>
    Public Property CarrierPassport As String

    <XmlIgnoreAttribute(), ComVisible(False)>
    Public ReadOnly Property CarrierPassportSpecified As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(CarrierPassport)
        End Get
    End Property

    <XmlElementAttribute()>
    Public Property CarNumber As String

    <XmlIgnoreAttribute(), ComVisible(False)>
    Public ReadOnly Property CarNumberSpecified As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(CarNumber)
        End Get
    End Property

    ''' <summary>
    ''' The amount is marshalled to COM as CURRENCY, a 64-bit integer scaled by 10000, so COM
    ''' clients see it with four decimal places.
    ''' </summary>
    <XmlElementAttribute()>
	Public Property Amount As <MarshalAs(UnmanagedType.Currency)> Decimal

	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property AmountSpecified() As Boolean
		Get
			Return Amount <> 0
		End Get
	End Property
	
	<XmlElementAttribute()>
	Public Property Mediator As WayBillActorInfo

	''' <summary>
	''' Mediator is written as a nested WayBillActorInfo element only when an object is assigned. An
	''' assigned actor whose fields are all blank still produces an element, which is then empty.
	''' </summary>
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property MediatorSpecified() As Boolean
		Get
			Return Mediator IsNot Nothing
		End Get
	End Property
	
End Class

<XmlRootAttribute([Namespace]:="http://www.quatavik.am/b2b/", IsNullable:=False), _
    XmlTypeAttribute([Namespace]:="http://www.quatavik.am/b2b/"), _
    ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Guid("E866C72D-1A1A-4D91-8035-AABF5C68D5CE")> _
Public Class WayBillLine
	''' <summary>
	''' Backing fields let each money property put the CURRENCY marshalling attribute on its setter
	''' parameter as well as on its return value. No property derives one figure from another: each
	''' is stored exactly as assigned, so QTY 2 at Price 10 does not set Amount to 20, and nothing
	''' in this class keeps the figures consistent.
	''' </summary>
	Private mQTY As Decimal
	Private mPrice As Decimal
	Private mDiscount As Decimal
	Private mDiscountPrice As Decimal
	Private mDiscountAmount As Decimal
	Private mAmountWithoutDiscount As Decimal
	Private mAmount As Decimal
	Private mVAT As Decimal

	''' <summary>
	''' Unit is not set here and starts as Nothing, and XmlSerializer omits a Nothing string element
	''' unless it is marked nullable. Name has no Specified flag, so it is written even when empty.
	''' </summary>
	Public Sub New()
		Name = ""
		Code = ""
		IsService = False
		mQTY = 0
		mPrice = 0
		mDiscount = 0
		mDiscountPrice = 0
		mDiscountAmount = 0
		mAmountWithoutDiscount = 0
		mAmount = 0
		mVAT = 0
	End Sub
	
	<XmlElementAttribute()>
	Public Property Name As String

	<XmlElementAttribute()>
    Public Property Code As String
	
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property CodeSpecified As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(Me.Code)
		End Get
	End Property
	
	<XmlElementAttribute()>
	Public Property IsService As Boolean
	
	''' <summary>
	''' The flag equals the value itself, so IsService is written only when True. A False value is
	''' omitted and reads back as the constructor's False.
	''' </summary>
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property IsServiceSpecified As Boolean
		Get
			Return Me.IsService
		End Get
	End Property
	
	<XmlElementAttribute()>
	Public Property Unit As String
	
	<XmlElementAttribute()>
    Public Property QTY As <MarshalAs(UnmanagedType.Currency)> Decimal
		Get
			Return mQTY
		End Get
		Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
			mQTY = value
		End Set
	End Property
	
	<XmlElementAttribute()>
    Public Property Price As <MarshalAs(UnmanagedType.Currency)> Decimal
		Get
			Return mPrice
		End Get
		Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
			mPrice = value
		End Set
	End Property
	
	''' <summary>
	''' Zero means absent for this and every money figure below: a line with Price 0 writes no Price
	''' element and deserializes to 0 again.
	''' </summary>
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property PriceSpecified As Boolean
		Get
			Return Me.Price <> 0
		End Get
	End Property
	
	<XmlElementAttribute()>
    Public Property Discount As <MarshalAs(UnmanagedType.Currency)> Decimal
		Get
			Return mDiscount
		End Get
		Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
			mDiscount = value
		End Set
	End Property
	
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property DiscountSpecified As Boolean
		Get
			Return Me.Discount <> 0
		End Get
	End Property
	
	<XmlElementAttribute()>
    Public Property DiscountPrice As <MarshalAs(UnmanagedType.Currency)> Decimal
		Get
			Return mDiscountPrice
		End Get
		Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
			mDiscountPrice = value
		End Set
	End Property
	
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property DiscountPriceSpecified As Boolean
		Get
			Return Me.DiscountPrice <> 0
		End Get
	End Property
	
	<XmlElementAttribute()>
    Public Property AmountWithoutDiscount As <MarshalAs(UnmanagedType.Currency)> Decimal
		Get
			Return mAmountWithoutDiscount
		End Get
		Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
			mAmountWithoutDiscount = value
		End Set
	End Property

	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property AmountWithoutDiscountSpecified As Boolean
		Get
			Return Me.AmountWithoutDiscount <> 0
		End Get
	End Property
	
	<XmlElementAttribute()>
    Public Property DiscountAmount As <MarshalAs(UnmanagedType.Currency)> Decimal
		Get
			Return mDiscountAmount
		End Get
		Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
			mDiscountAmount = value
		End Set
	End Property
	
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property DiscountAmountSpecified As Boolean
		Get
			Return Me.DiscountAmount <> 0
		End Get
	End Property
	
	<XmlElementAttribute()>
    Public Property Amount As <MarshalAs(UnmanagedType.Currency)> Decimal
		Get
			Return mAmount
		End Get
		Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
			mAmount = value
		End Set
	End Property
	
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property AmountSpecified As Boolean
		Get
			Return Me.Amount <> 0
		End Get
	End Property
	
	<XmlElementAttribute()>
    Public Property VAT As <MarshalAs(UnmanagedType.Currency)> Decimal
		Get
			Return mVAT
		End Get
		Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
			mVAT = value
		End Set
	End Property
	
	<ComVisible(False), XmlIgnoreAttribute()> _
	Public ReadOnly Property VATSpecified As Boolean
		Get
			Return Me.VAT <> 0
		End Get
	End Property
	
End Class

''' <summary>
''' Exposes a line list to COM through indexable members. It holds the List that was passed in, not
''' a copy, so Add, Clear, RemoveAt and Item assignments change that same list.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Guid("5F635466-D08E-4AB2-9066-9B2BE6BEADBC")> _
Public Class WayBillLinesComWrapper

	Friend Sub New(ByVal lines As List(Of WayBillLine))
		' A Nothing list is rejected at construction, so the later members never work with a
		' Nothing list.
		If lines Is Nothing Then Throw New NullReferenceException
		Me.lines = lines
	End Sub

    Public Function Count() As Integer
        Return lines.Count
    End Function

    Public Sub Clear()
        lines.Clear()
    End Sub

    Public Sub Add(ByVal line As WayBillLine)
        lines.Add(line)
    End Sub

    ''' <summary>
    ''' Indexes are zero-based as in List. An index outside 0 to Count-1 raises the List's
    ''' ArgumentOutOfRangeException to the caller, here and in Item.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer)
        lines.RemoveAt(index)
    End Sub

    Default Public Property Item(ByVal index As Integer) As WayBillLine
        Get
            Return lines.Item(index)
        End Get
        Set(ByVal value As WayBillLine)
            lines.Item(index) = value
        End Set
    End Property

    Private lines As List(Of WayBillLine)
End Class
