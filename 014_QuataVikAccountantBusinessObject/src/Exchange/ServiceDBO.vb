' Data-contract records are filled from exchange input and written into the accountant data store,
' one record per call to its Import override. Each Import follows the same path: run the inherited
' DoAttributeValidations, cast the generic server to BusinessObjectsServer, get a data provider
' from its Data object, and pass the properties to that provider's Add in positional order. The
' three tax classes share one Import and differ only in the TableName they set before delegating
' to it. WFee, WHold and SysFeeHold all write through GetWFeesHoldsDataProvider and are told apart
' by a one-character kind code. Callers must pass a BusinessObjectsServer, or the casts fail.
Imports System.Runtime.Serialization
Imports QuataVik.Core.ExchangeAttributes
Imports QuataVik.Core
Imports QuataVik.Accountant.Resources
Imports QuataVik.Core.Entities

Namespace Exchange
    ''' <summary>
    ''' One price of one service on one date. The row is linked to the service by its internal
    ''' ServID, looked up from ServiceCode at import time, so the service must already be resolvable
    ''' when the price arrives.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class ServicePriceList : Inherits QuataVik.Core.Exchange.ExchangeBase

#Region " Props "
        ''' <summary>
        ''' Backing fields for the data members below; nothing else in the class writes them apart
        ''' from the property setters and the constructor.
        ''' </summary>
        Private _PriceDate As DateTime
        Private _ServiceCode As String
        Private _Type As String
        Private _CurrencyCode As String
        Private _Price As Decimal

        ''' <summary>
        ''' IsRequired makes DataContractSerializer reject input that lacks this element, and Order
        ''' fixes the element sequence it expects. The same pattern holds for every member in this
        ''' file, so renumbering Order changes the wire format.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <DateValidator()>
        Public Property PriceDate() As DateTime
            Get
                Return _PriceDate
            End Get
            Set(ByVal Value As DateTime)
                _PriceDate = Value
            End Set
        End Property

        ''' <summary>
        ''' ServiceCode serves twice in Import: it selects the Service object and it is also passed
        ''' to Add alongside the resolved ServID.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(20, True)>
        Public Property ServiceCode() As String
            Get
                Return _ServiceCode
            End Get
            Set(ByVal Value As String)
                _ServiceCode = Value
            End Set
        End Property

        ''' <summary>
        ''' Type and CurrencyCode are passed through to the provider unchanged; nothing here
        ''' interprets their values.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=2)>
        <StringValidator(1, True)>
        Public Property Type() As String
            Get
                Return _Type
            End Get
            Set(ByVal Value As String)
                _Type = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=3)>
        <StringValidator(3, True)>
        Public Property CurrencyCode() As String
            Get
                Return _CurrencyCode
            End Get
            Set(ByVal Value As String)
                _CurrencyCode = Value
            End Set
        End Property

        ''' <summary>
        ''' Price is a Decimal, so a value such as 1250.5 reaches the provider without binary
        ''' rounding.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=4)>
        <NumberValidatorAttribute(18, 4, True)>
        Public Property Price() As Decimal
            Get
                Return _Price
            End Get
            Set(ByVal Value As Decimal)
                _Price = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Empty strings replace Nothing for instances built in code. DataContractSerializer does
        ''' not run constructors when it deserializes, so in that path these defaults do not apply,
        ''' and members that are absent from the input keep Nothing.
        ''' </summary>
        Public Sub New()
            ServiceCode = ""
            Type = ""
            CurrencyCode = ""
        End Sub

        ''' <summary>
        ''' The mode argument is accepted to match the base signature, but this override does not
        ''' read it. The other overrides in this file ignore it too.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            ' Validation runs before any lookup or write, so a record that fails there never
            ' reaches the Service constructor or the provider.
            DoAttributeValidations()
            ' The False and True arguments are passed as given to the Service constructor. The
            ' object is used only for its ServID.
            Dim aServices As New Accountant.BusinessObjects.Service(CType(BOS, BusinessObjectsServer), ServiceCode, False, True)
            ' The provider is obtained for this ServID and then given the same ServID again in
            ' Add. Both values must come from the one Service instance, or the price is filed
            ' against a different service than the row says.
            CType(BOS, BusinessObjectsServer).Data.GetPriceListsDataProvider(True, aServices.ServID).Add(PriceDate, aServices.ServID, Type, CurrencyCode, Price, ServiceCode)
        End Sub
    End Class

    ''' <summary>
    ''' A storage record. Code and Name are required, while Response, Address and IsDefault may be
    ''' omitted from the input.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Storage : Inherits QuataVik.Core.Exchange.ExchangeBase

#Region " Props "
        Private _Code As String
        Private _Name As String
        Private _Response As String
        Private _Address As String
        Private _IsDefault As Boolean

        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(3, True)>
        Public Property Code() As String
            Get
                Return _Code
            End Get
            Set(ByVal Value As String)
                _Code = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(50, True)>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' Optional member: if the element is absent, deserialization leaves the field at whatever
        ''' it already holds rather than failing.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2)>
        <StringValidator(50, )>
        Public Property Response() As String
            Get
                Return _Response
            End Get
            Set(ByVal Value As String)
                _Response = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=3)>
        <StringValidator(255, )>
        Public Property Address() As String
            Get
                Return _Address
            End Get
            Set(ByVal Value As String)
                _Address = Value
            End Set
        End Property

        ''' <summary>
        ''' No validator is attached. When the element is omitted, the Boolean keeps its default
        ''' False.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=4)>
        Public Property IsDefault() As Boolean
            Get
                Return _IsDefault
            End Get
            Set(ByVal Value As Boolean)
                _IsDefault = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Gives the three optional strings an empty default for instances created in code, so Add
        ''' receives empty text instead of Nothing.
        ''' </summary>
        Public Sub New()
            Code = ""
            Name = ""
            Response = ""
            Address = ""
        End Sub

        ''' <summary>
        ''' A single Add call creates the row; there is no lookup of an existing storage with the
        ''' same Code here.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            DoAttributeValidations()
            ' The argument order matches the declaration order of the properties: Code, Name,
            ' Response, Address, IsDefault.
            CType(BOS, BusinessObjectsServer).Data.GetStoragesDataProvider().Add(Code, Name, Response, Address, IsDefault)
        End Sub
    End Class

    ''' <summary>
    ''' A named yearly record with a Hours figure and twelve integer month values, all required on
    ''' input.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class WTabel : Inherits QuataVik.Core.Exchange.ExchangeBase

#Region " Props "
        ''' <summary>
        ''' One backing field per month keeps the serialized shape flat: twelve separate elements
        ''' instead of a collection.
        ''' </summary>
        Private _Code As String
        Private _Name As String
        Private _Year As Integer
        Private _Hours As Decimal
        Private _Month1 As Integer
        Private _Month2 As Integer
        Private _Month3 As Integer
        Private _Month4 As Integer
        Private _Month5 As Integer
        Private _Month6 As Integer
        Private _Month7 As Integer
        Private _Month8 As Integer
        Private _Month9 As Integer
        Private _Month10 As Integer
        Private _Month11 As Integer
        Private _Month12 As Integer

        ''' <summary>
        ''' Code is limited by its validator in the same way as the other codes in this file; only
        ''' Code and Name carry string validators in this class.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(2, True)>
        Public Property Code() As String
            Get
                Return _Code
            End Get
            Set(ByVal Value As String)
                _Code = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(50, True)>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' Year has no validator, so any Integer passes validation and reaches the provider.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=2)>
        Public Property Year() As Integer
            Get
                Return _Year
            End Get
            Set(ByVal Value As Integer)
                _Year = Value
            End Set
        End Property

        ''' <summary>
        ''' Hours is the only numeric member here with a validator; its third argument is False,
        ''' where most validators in this file pass True.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=3)>
        <NumberValidatorAttribute(5, 2, False)>
        Public Property Hours() As Decimal
            Get
                Return _Hours
            End Get
            Set(ByVal Value As Decimal)
                _Hours = Value
            End Set
        End Property

        ''' <summary>
        ''' Month1 to Month12 carry Order 4 to 15 in sequence, so the input must list them in month
        ''' order after Hours.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=4)>
        Public Property Month1() As Integer
            Get
                Return _Month1
            End Get
            Set(ByVal Value As Integer)
                _Month1 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=5)>
        Public Property Month2() As Integer
            Get
                Return _Month2
            End Get
            Set(ByVal Value As Integer)
                _Month2 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=6)>
        Public Property Month3() As Integer
            Get
                Return _Month3
            End Get
            Set(ByVal Value As Integer)
                _Month3 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=7)>
        Public Property Month4() As Integer
            Get
                Return _Month4
            End Get
            Set(ByVal Value As Integer)
                _Month4 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=8)>
        Public Property Month5() As Integer
            Get
                Return _Month5
            End Get
            Set(ByVal Value As Integer)
                _Month5 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=9)>
        Public Property Month6() As Integer
            Get
                Return _Month6
            End Get
            Set(ByVal Value As Integer)
                _Month6 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=10)>
        Public Property Month7() As Integer
            Get
                Return _Month7
            End Get
            Set(ByVal Value As Integer)
                _Month7 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=11)>
        Public Property Month8() As Integer
            Get
                Return _Month8
            End Get
            Set(ByVal Value As Integer)
                _Month8 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=12)>
        Public Property Month9() As Integer
            Get
                Return _Month9
            End Get
            Set(ByVal Value As Integer)
                _Month9 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=13)>
        Public Property Month10() As Integer
            Get
                Return _Month10
            End Get
            Set(ByVal Value As Integer)
                _Month10 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=14)>
        Public Property Month11() As Integer
            Get
                Return _Month11
            End Get
            Set(ByVal Value As Integer)
                _Month11 = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=15)>
        Public Property Month12() As Integer
            Get
                Return _Month12
            End Get
            Set(ByVal Value As Integer)
                _Month12 = Value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Only the two strings get defaults; the numeric members start at zero.
        ''' </summary>
        Public Sub New()
            Code = ""
            Name = ""
        End Sub

        ''' <summary>
        ''' Reads every property and none of the mode argument.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            DoAttributeValidations()
            ' The month values go to Add in order from 1 to 12, followed by the constant arguments
            ' False and 1. Those constants are the same on every import, so no input field can
            ' change them.
            CType(BOS, BusinessObjectsServer).Data.GetWTabelsDataProvider(True).Add(Code, Name, Year, Hours, Month1, Month2, Month3, Month4, Month5, Month6, Month7, Month8, Month9,
                                                  Month10, Month11, Month12, False, 1)
        End Sub
    End Class

    ''' <summary>
    ''' A scale row made of an ID, an Amount and a Percent, with an optional ScaleDate. The storage
    ''' table is not part of the contract: subclasses pick it by setting TableName before calling
    ''' this Import.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class TaxDeductionScale : Inherits QuataVik.Core.Exchange.ExchangeBase

#Region " Props "
        ''' <summary>
        ''' ID is a Short, so values outside -32768 to 32767 cannot be represented and fail during
        ''' deserialization.
        ''' </summary>
        Private _ID As Short
        Private _Amount As Decimal
        Private _Percent As Decimal
        Private _ScaleDate As DateTime
        ''' <summary>
        ''' Not a DataMember, so it is never read from input. It holds whatever the running Import
        ''' override assigned, and it is Nothing until an override sets it.
        ''' </summary>
        Protected TableName As String

        <DataMember(IsRequired:=True, Order:=0)>
        Public Property ID() As Short
            Get
                Return _ID
            End Get
            Set(ByVal Value As Short)
                _ID = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=1)>
        <NumberValidatorAttribute(13, 0, True)>
        Public Property Amount() As Decimal
            Get
                Return _Amount
            End Get
            Set(ByVal Value As Decimal)
                _Amount = Value
            End Set
        End Property

        ''' <summary>
        ''' Amount and Percent are both required and both validated, but with different validator
        ''' arguments: 13, 0 for Amount and 6, 2 for Percent.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=2)>
        <NumberValidatorAttribute(6, 2, True)>
        Public Property Percent() As Decimal
            Get
                Return _Percent
            End Get
            Set(ByVal Value As Decimal)
                _Percent = Value
            End Set
        End Property

        ''' <summary>
        ''' Optional. When the element is absent, the field keeps the default DateTime value, and
        ''' that value is what Add receives.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=3)>
        Public Property ScaleDate() As DateTime
            Get
                Return _ScaleDate
            End Get
            Set(ByVal Value As DateTime)
                _ScaleDate = Value
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Leaves TableName unset; only the Import overrides of the subclasses assign it.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Validation and the write both happen here. The subclasses only prepare TableName and
        ''' then delegate.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            DoAttributeValidations()
            ' TableName chooses the provider, so the same ID, Amount, Percent and ScaleDate go to
            ' a different table depending on which subclass was deserialized.
            CType(BOS, BusinessObjectsServer).Data.GetTaxDeductionScaleDataProvider(TableName).Add(ID, Amount, Percent, ScaleDate)
        End Sub
    End Class

    ''' <summary>
    ''' Adds no members of its own. The data contract inherits all four members of
    ''' TaxDeductionScale.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class IncomeTax : Inherits TaxDeductionScale

#Region " Props "

#End Region

        Public Sub New()

        End Sub

        ''' <summary>
        ''' TableName must be assigned before MyBase.Import, because the base passes it straight to
        ''' GetTaxDeductionScaleDataProvider.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            TableName = "INCOMETAX"
            MyBase.Import(BOS, mode)
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as IncomeTax; only the table name it assigns differs.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class PensionTax : Inherits TaxDeductionScale

#Region " Props "

#End Region

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Sets the table and then runs the shared validation and Add in the base.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            TableName = "PENSIONTAX"
            MyBase.Import(BOS, mode)
        End Sub
    End Class

    ''' <summary>
    ''' A third scale kind with the same four members as its base.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class IndividualPensionTax : Inherits TaxDeductionScale

#Region " Props "

#End Region

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The assignment comes before the base call for the same reason as in IncomeTax.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            TableName = "INDIVIDUALPENSIONTAX"
            MyBase.Import(BOS, mode)
        End Sub
    End Class

    ''' <summary>
    ''' Payroll fee definition written with kind code "1". SysFeeHold inherits all of its members
    ''' and its constructor defaults.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class WFee : Inherits QuataVik.Core.Exchange.ExchangeBase
#Region " Props "
        Private _Code As String
        Private _Name As String
        Private _TabelCode As String
        Private _Coefficient As Decimal
        ''' <summary>
        ''' The Boolean flags below are optional members. Any flag missing from the input stays
        ''' False.
        ''' </summary>
        Private _ReverseCalc As Boolean
        Private _IncomeType As String
        Private _CalcIncomeTax As Boolean
        Private _ReducedIncome As Boolean
        Private _CalcTradeUnionDue As Boolean
        Private _OnlyForTaxCalc As Boolean
        Private _MandatoryPension As Boolean
        Private _EmployerPension As Boolean
        Private _EmployeeSocial As Boolean
        Private _EmployerSocial As Boolean
        Private _IncludeInAvarageWages As String
        Private _ExpAccount As String
        Private _IncludeInActualHoursCalc As Boolean

        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(3, True)>
        Public Property Code() As String
            Get
                Return _Code
            End Get
            Set(ByVal Value As String)
                _Code = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(50, True)>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' Optional code of at most the validator's length. Defaulting to an empty string keeps
        ''' Nothing out of Add for instances made in code.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2)>
        <StringValidator(2, )>
        Public Property TabelCode() As String
            Get
                Return _TabelCode
            End Get
            Set(ByVal Value As String)
                _TabelCode = Value
            End Set
        End Property

        ''' <summary>
        ''' The validator arguments here are 15, 4; WHold.Coefficient uses 15, 2, so the two classes
        ''' do not accept the same range of inputs.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=3)>
        <NumberValidatorAttribute(15, 4)>
        Public Property Coefficient() As Decimal
            Get
                Return _Coefficient
            End Get
            Set(ByVal Value As Decimal)
                _Coefficient = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=4)>
        Public Property ReverseCalc() As Boolean
            Get
                Return _ReverseCalc
            End Get
            Set(ByVal Value As Boolean)
                _ReverseCalc = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(1)>
        Public Property IncomeType() As String
            Get
                Return _IncomeType
            End Get
            Set(ByVal Value As String)
                _IncomeType = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=6)>
        Public Property CalcIncomeTax() As Boolean
            Get
                Return _CalcIncomeTax
            End Get
            Set(ByVal Value As Boolean)
                _CalcIncomeTax = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=7)>
        Public Property ReducedIncome() As Boolean
            Get
                Return _ReducedIncome
            End Get
            Set(ByVal Value As Boolean)
                _ReducedIncome = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=8)>
        Public Property CalcTradeUnionDue() As Boolean
            Get
                Return _CalcTradeUnionDue
            End Get
            Set(ByVal Value As Boolean)
                _CalcTradeUnionDue = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=9)>
        Public Property OnlyForTaxCalc() As Boolean
            Get
                Return _OnlyForTaxCalc
            End Get
            Set(ByVal Value As Boolean)
                _OnlyForTaxCalc = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=10)>
        Public Property MandatoryPension() As Boolean
            Get
                Return _MandatoryPension
            End Get
            Set(ByVal Value As Boolean)
                _MandatoryPension = Value
            End Set
        End Property

        ''' <summary>
        ''' Order values jump from 10 to 12. DataContractSerializer only needs increasing Order
        ''' values, so the gap does not change the element sequence.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=12)>
        Public Property EmployerPension() As Boolean
            Get
                Return _EmployerPension
            End Get
            Set(ByVal Value As Boolean)
                _EmployerPension = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=13)>
        Public Property EmployeeSocial() As Boolean
            Get
                Return _EmployeeSocial
            End Get
            Set(ByVal Value As Boolean)
                _EmployeeSocial = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=14)>
        Public Property EmployerSocial() As Boolean
            Get
                Return _EmployerSocial
            End Get
            Set(ByVal Value As Boolean)
                _EmployerSocial = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=15)>
        <StringValidator(1, )>
        Public Property IncludeInAvarageWages() As String
            Get
                Return _IncludeInAvarageWages
            End Get
            Set(ByVal Value As String)
                _IncludeInAvarageWages = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=16)>
        <StringValidator(12, )>
        Public Property ExpAccount() As String
            Get
                Return _ExpAccount
            End Get
            Set(ByVal Value As String)
                _ExpAccount = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=17)>
        Public Property IncludeInActualHoursCalc() As Boolean
            Get
                Return _IncludeInActualHoursCalc
            End Get
            Set(ByVal Value As Boolean)
                _IncludeInActualHoursCalc = Value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' The EmployeeSocial, EmployerSocial and IncludeInActualHoursCalc assignments repeat the
        ''' defaults for Boolean, so their effect is documentation only.
        ''' </summary>
        Public Sub New()
            Code = ""
            Name = ""
            TabelCode = ""
            IncomeType = String.Empty
            EmployeeSocial = False
            EmployerSocial = False
            IncludeInAvarageWages = String.Empty
            ExpAccount = String.Empty
            IncludeInActualHoursCalc = False
        End Sub
        ''' <summary>
        ''' Writes a kind "1" row; SysFeeHold overrides this method with its own kind and constant
        ''' overrides.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            DoAttributeValidations()
            ' The kind "1" appears twice, once for the provider and once as the third argument to
            ' Add, and both must agree. Add is positional: OnlyForTaxCalc comes before
            ' CalcTradeUnionDue here, which is the reverse of the property order, so match the
            ' provider's parameter list, not the declarations.
            CType(BOS, BusinessObjectsServer).Data.GetWFeesHoldsDataProvider("1", False, False).Add(
                                                    Code,
                                                    Name,
                                                    "1",
                                                    TabelCode,
                                                    Coefficient,
                                                    IncomeType,
                                                    ReverseCalc,
                                                    CalcIncomeTax,
                                                    ReducedIncome,
                                                    OnlyForTaxCalc,
                                                    CalcTradeUnionDue,
                                                    MandatoryPension,
                                                    EmployerPension,
                                                    EmployeeSocial,
                                                    EmployerSocial,
                                                    IncludeInAvarageWages,
                                                    ExpAccount, IncludeInActualHoursCalc)
        End Sub
    End Class
    ''' <summary>
    ''' Payroll hold definition with fewer members than WFee. It writes through the same provider
    ''' and Add with kind code "2", filling the missing positions with constants.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class WHold : Inherits QuataVik.Core.Exchange.ExchangeBase
#Region " Props "
        Private _Code As String
        Private _Name As String
        Private _Coefficient As Decimal
        Private _ReduceFromGrossIncome As Boolean
        Private _MandatoryPension As Boolean
        Private _IncludeInAvarageWages As String
        Private _Account As String

        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(3, True)>
        Public Property Code() As String
            Get
                Return _Code
            End Get
            Set(ByVal Value As String)
                _Code = Value
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(50, True)>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' Coefficient is optional, so when it is absent the row is stored with 0.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2)>
        <NumberValidatorAttribute(15, 2)>
        Public Property Coefficient() As Decimal
            Get
                Return _Coefficient
            End Get
            Set(ByVal Value As Decimal)
                _Coefficient = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=3)>
        Public Property ReduceFromGrossIncome() As Boolean
            Get
                Return _ReduceFromGrossIncome
            End Get
            Set(ByVal Value As Boolean)
                _ReduceFromGrossIncome = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=4)>
        Public Property MandatoryPension() As Boolean
            Get
                Return _MandatoryPension
            End Get
            Set(ByVal Value As Boolean)
                _MandatoryPension = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(1, )>
        Public Property IncludeInAvarageWages() As String
            Get
                Return _IncludeInAvarageWages
            End Get
            Set(ByVal Value As String)
                _IncludeInAvarageWages = Value
            End Set
        End Property

        <DataMember(IsRequired:=False, Order:=6)>
        <StringValidator(12, )>
        Public Property Account() As String
            Get
                Return _Account
            End Get
            Set(ByVal Value As String)
                _Account = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Unlike WFee, every string member here is given a default, including Account.
        ''' </summary>
        Public Sub New()
            Code = ""
            Name = ""
            IncludeInAvarageWages = ""
            Account = ""
        End Sub

        ''' <summary>
        ''' All eighteen Add arguments are supplied. Where WHold has no matching property, a
        ''' constant fills the slot.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            DoAttributeValidations()
            ' By position against WFee's call, the empty string fills TabelCode, "1" fills
            ' IncomeType, and ReduceFromGrossIncome lands in the eighth slot, the one WFee fills
            ' with CalcIncomeTax. Account goes where WFee passes ExpAccount, and the last False
            ' covers IncludeInActualHoursCalc.
            CType(BOS, BusinessObjectsServer).Data.GetWFeesHoldsDataProvider("2", False, False).Add(
                                                    Code,
                                                    Name,
                                                    "2",
                                                    "",
                                                    Coefficient,
                                                    "1",
                                                    False,
                                                    ReduceFromGrossIncome,
                                                    False, False, False,
                                                    MandatoryPension, False, False, False,
                                                    IncludeInAvarageWages,
                                                    Account, False)
        End Sub
    End Class

    ''' <summary>
    ''' Reuses WFee's members and data contract, but stores rows under kind code "9".
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class SysFeeHold : Inherits WFee

        ''' <summary>
        ''' The empty body still runs WFee's constructor implicitly, so the string defaults set
        ''' there apply here too.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Replaces WFee.Import outright rather than calling it, so changes to WFee's Add call are
        ''' not picked up here.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            DoAttributeValidations()
            ' Matches WFee's argument order except for three slots. EmployeeSocial and
            ' EmployerSocial are always sent as False, and so is the final
            ' IncludeInActualHoursCalc slot, so input values for those three members are accepted
            ' but ignored.
            CType(BOS, BusinessObjectsServer).Data.GetWFeesHoldsDataProvider("9", False, False).Add(
                                                    Code,
                                                    Name,
                                                    "9",
                                                    TabelCode,
                                                    Coefficient,
                                                    IncomeType,
                                                    ReverseCalc,
                                                    CalcIncomeTax,
                                                    ReducedIncome,
                                                    OnlyForTaxCalc,
                                                    CalcTradeUnionDue,
                                                    MandatoryPension,
                                                    EmployerPension,
                                                    False, False,
                                                    IncludeInAvarageWages,
                                                    ExpAccount, False)
        End Sub
    End Class
End Namespace
