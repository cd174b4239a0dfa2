' Defines the message types exchanged with a remote service and a client proxy that forwards calls
' to it. CPA, ExchangeRate, Calendar and TimeSheet are data contracts. The serializer reads and
' writes them through their annotated properties and keeps elements it does not recognise in
' ExtensionData. Every data member setter stores the new value and raises PropertyChanged only
' when the stored value differs. PublicServiceClient gets its channel from endpoint configuration
' or from an explicit binding and address, and each service method passes its arguments unchanged
' to that channel and returns the reply, so results and errors come straight from the remote side.
' Option Strict Off lets this file use implicit narrowing conversions and late binding.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Xml.Serialization


Namespace b2b
    
    ''' <summary>
    ''' Code and Name must be present in incoming data or deserialization fails; IsService may be
    ''' absent and then stays False. On the wire, members without Order come first, sorted by name
    ''' (Code, then Name), followed by IsService with Order 2.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="CPA", [Namespace]:="http://www.quatavik.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Friend Class CPA
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Keeps elements that this contract does not know, so they are written back out when the
        ''' object is serialized again. NonSerialized leaves it out of runtime formatter
        ''' serialization, so those extra elements survive only a data contract round trip.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' The serializer reads and writes this field through the Code property; it stays Nothing
        ''' until it is assigned.
        ''' </summary>
        Private CodeField As String
        
        Private NameField As String
        
        ''' <summary>
        ''' OptionalField lets formatter deserialization accept older streams that lack this field,
        ''' leaving it False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsServiceField As Boolean
        
        ''' <summary>
        ''' Hidden from property grids; the data contract serializer fills and reads it through the
        ''' IExtensibleDataObject interface, not by its name.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Code() As String
            Get
                Return Me.CodeField
            End Get
            Set
                ' Strings are compared by reference. Assigning a different string instance with
                ' the same text still stores it and raises PropertyChanged. Assigning the same
                ' instance, or Nothing when the field already holds Nothing, does nothing.
                If (Object.ReferenceEquals(Me.CodeField, value) <> true) Then
                    Me.CodeField = value
                    Me.RaisePropertyChanged("Code")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Friend Property IsService() As Boolean
            Get
                Return Me.IsServiceField
            End Get
            Set
                ' Booleans are compared by value, so setting True twice raises the event only the
                ' first time.
                If (Me.IsServiceField.Equals(value) <> true) Then
                    Me.IsServiceField = value
                    Me.RaisePropertyChanged("IsService")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised by each data member setter after the new value is stored, so handlers read the
        ''' updated property.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so a derived class can raise the event for its own properties. The name is
        ''' passed through as given, and listeners match it against property names.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when no handler is attached, so setters work without
            ' subscribers. Handlers run synchronously on the setter's thread, and if one throws,
            ' the field has already changed.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<summary>
    '''Exchange rate object.
    '''</summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="ExchangeRate", [Namespace]:="http://www.quatavik.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Friend Class ExchangeRate
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Has the same round-trip role as in CPA: unknown elements are kept for the data contract
        ''' serializer and left out of formatter serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Id has no Order, so it is written first. Country through Base follow in Order 1 to 5,
        ''' and all six must be present when a message is read.
        ''' </summary>
        Private IdField As Integer
        
        ''' <summary>
        ''' The setter compares enum values by value; until the field is set, it holds the enum's
        ''' zero value.
        ''' </summary>
        Private CountryField As CountryEnum
        
        Private CurrencyField As String
        
        ''' <summary>
        ''' Defaults to Date.MinValue, so assigning that same value to a new object raises no event.
        ''' </summary>
        Private DateField As Date
        
        ''' <summary>
        ''' Rate and Base are Decimal, so they keep exact decimal digits. Decimal.Equals compares
        ''' numerically: if Rate holds 1.50, assigning 1.5 counts as equal, raises nothing and
        ''' leaves 1.50 stored.
        ''' </summary>
        Private RateField As Decimal
        
        Private BaseField As Decimal
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
        Friend Property Country() As CountryEnum
            Get
                Return Me.CountryField
            End Get
            Set
                If (Me.CountryField.Equals(value) <> true) Then
                    Me.CountryField = value
                    Me.RaisePropertyChanged("Country")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Currency() As String
            Get
                Return Me.CurrencyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CurrencyField, value) <> true) Then
                    Me.CurrencyField = value
                    Me.RaisePropertyChanged("Currency")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Brackets are needed because Date is a Visual Basic keyword; the data member and the
        ''' PropertyChanged name are still Date.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
        Friend Property [Date]() As Date
            Get
                Return Me.DateField
            End Get
            Set
                If (Me.DateField.Equals(value) <> true) Then
                    Me.DateField = value
                    Me.RaisePropertyChanged("Date")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
        Friend Property Rate() As Decimal
            Get
                Return Me.RateField
            End Get
            Set
                If (Me.RateField.Equals(value) <> true) Then
                    Me.RateField = value
                    Me.RaisePropertyChanged("Rate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
        Friend Property Base() As Decimal
            Get
                Return Me.BaseField
            End Get
            Set
                ' Base follows the same rule as Rate: numerically equal values with a different
                ' scale neither replace the stored value nor raise the event.
                If (Me.BaseField.Equals(value) <> true) Then
                    Me.BaseField = value
                    Me.RaisePropertyChanged("Base")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries two required collections. Neither has an Order, so they are written alphabetically,
    ''' SpecialDates before TimeSheet, and deserialization fails if either element is missing.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="Calendar", [Namespace]:="http://www.quatavik.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Friend Class Calendar
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Maps each date to a DayType. A Dictionary allows only one entry per key, so a date
        ''' cannot carry two types, and Date keys compare by their full ticks, so the same day at a
        ''' different time of day is a separate key.
        ''' </summary>
        Private SpecialDatesField As System.Collections.Generic.Dictionary(Of Date, DayType)
        
        ''' <summary>
        ''' The fully qualified name refers to the TimeSheet class below; it avoids confusion with
        ''' this class's own TimeSheet property.
        ''' </summary>
        Private TimeSheetField As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.TimeSheet)
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property SpecialDates() As System.Collections.Generic.Dictionary(Of Date, DayType)
            Get
                Return Me.SpecialDatesField
            End Get
            Set
                ' Compared by reference. Adding or removing entries in the current dictionary
                ' raises no PropertyChanged; only assigning a different instance does.
                If (Object.ReferenceEquals(Me.SpecialDatesField, value) <> true) Then
                    Me.SpecialDatesField = value
                    Me.RaisePropertyChanged("SpecialDates")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property TimeSheet() As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.TimeSheet)
            Get
                Return Me.TimeSheetField
            End Get
            Set
                ' The list follows the same reference rule: changes to its items go unreported,
                ' and only replacing the list raises the event.
                If (Object.ReferenceEquals(Me.TimeSheetField, value) <> true) Then
                    Me.TimeSheetField = value
                    Me.RaisePropertyChanged("TimeSheet")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Holds integer counts for one Year and Month. The class computes nothing and does not check
    ''' that the counts agree with each other, so their consistency depends on whoever fills them.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="TimeSheet", [Namespace]:="http://www.quatavik.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Friend Class TimeSheet
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Year is the only member without Order, so it is written first. Month through
        ''' WeekendsCount follow by Order 1 to 7.
        ''' </summary>
        Private YearField As Integer
        
        Private MonthField As Integer
        
        Private DaysCountField As Integer
        
        Private HolidaysCountField As Integer
        
        Private WorkdaysCountField As Integer
        
        ''' <summary>
        ''' PreHolidaysCount and WeekendsCount are the only members optional in both serializers:
        ''' they carry OptionalField for formatters and no IsRequired on the data member. Messages
        ''' without them deserialize with the value zero.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PreHolidaysCountField As Integer
        
        ''' <summary>
        ''' Week40HoursCount is required, unlike the two optional counts around it, so a message
        ''' missing it fails to deserialize.
        ''' </summary>
        Private Week40HoursCountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WeekendsCountField As Integer
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Year() As Integer
            Get
                Return Me.YearField
            End Get
            Set
                If (Me.YearField.Equals(value) <> true) Then
                    Me.YearField = value
                    Me.RaisePropertyChanged("Year")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
        Friend Property Month() As Integer
            Get
                Return Me.MonthField
            End Get
            Set
                ' Integers are compared by value. For example, on a new object Month is 0: setting
                ' Month = 3 stores it and raises "Month", and setting 3 again changes nothing and
                ' raises nothing.
                If (Me.MonthField.Equals(value) <> true) Then
                    Me.MonthField = value
                    Me.RaisePropertyChanged("Month")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property DaysCount() As Integer
            Get
                Return Me.DaysCountField
            End Get
            Set
                If (Me.DaysCountField.Equals(value) <> true) Then
                    Me.DaysCountField = value
                    Me.RaisePropertyChanged("DaysCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
        Friend Property HolidaysCount() As Integer
            Get
                Return Me.HolidaysCountField
            End Get
            Set
                If (Me.HolidaysCountField.Equals(value) <> true) Then
                    Me.HolidaysCountField = value
                    Me.RaisePropertyChanged("HolidaysCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
        Friend Property WorkdaysCount() As Integer
            Get
                Return Me.WorkdaysCountField
            End Get
            Set
                If (Me.WorkdaysCountField.Equals(value) <> true) Then
                    Me.WorkdaysCountField = value
                    Me.RaisePropertyChanged("WorkdaysCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Friend Property PreHolidaysCount() As Integer
            Get
                Return Me.PreHolidaysCountField
            End Get
            Set
                If (Me.PreHolidaysCountField.Equals(value) <> true) Then
                    Me.PreHolidaysCountField = value
                    Me.RaisePropertyChanged("PreHolidaysCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
        Friend Property Week40HoursCount() As Integer
            Get
                Return Me.Week40HoursCountField
            End Get
            Set
                If (Me.Week40HoursCountField.Equals(value) <> true) Then
                    Me.Week40HoursCountField = value
                    Me.RaisePropertyChanged("Week40HoursCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Friend Property WeekendsCount() As Integer
            Get
                Return Me.WeekendsCountField
            End Get
            Set
                If (Me.WeekendsCountField.Equals(value) <> true) Then
                    Me.WeekendsCountField = value
                    Me.RaisePropertyChanged("WeekendsCount")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A typed proxy for IPublicService. ClientBase builds the channel, and each method forwards to
    ''' MyBase.Channel. The channel opens on the first call if Open was not called. Once the channel
    ''' faults, further calls on this instance fail, so the instance must be aborted and replaced.
    ''' Close or Abort it when finished so the connection is released.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Friend Class PublicServiceClient
        Inherits System.ServiceModel.ClientBase(Of IPublicService)
        Implements IPublicService
        
        ''' <summary>
        ''' Uses the single client endpoint configured for IPublicService; construction throws if
        ''' none or more than one is configured.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects a named endpoint element from configuration, which is needed when several
        ''' endpoints exist for this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding settings from the named configuration element but replaces its address
        ''' with remoteAddress, given as a URI string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Configures the client entirely in code, with no configuration lookup.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Each method here blocks until the reply arrives or the binding's send timeout elapses.
        ''' Service faults surface as FaultException, transport failures as CommunicationException,
        ''' and expiry as TimeoutException.
        ''' </summary>
        Public Function GetVersion() As String Implements IPublicService.GetVersion
            Return MyBase.Channel.GetVersion
        End Function
        
        Public Sub CreateChangeRequest(ByVal changeRequest As Global.QuataVik.b2b.b2b.ChangeRequest) Implements IPublicService.CreateChangeRequest
            ' Sends changeRequest as given; the proxy does not check it before the call.
            MyBase.Channel.CreateChangeRequest(changeRequest)
        End Sub
        
        ''' <summary>
        ''' Returns a ULong, which can exceed Long.MaxValue. Under Option Strict Off, assigning the
        ''' result to an Integer compiles but overflows at run time once the value exceeds
        ''' Integer.MaxValue.
        ''' </summary>
        Public Function GetModificationsVersionNumber(ByVal owner As String) As ULong Implements IPublicService.GetModificationsVersionNumber
            Return MyBase.Channel.GetModificationsVersionNumber(owner)
        End Function
        
        Public Sub Register(ByVal userName As String, ByVal password As String, ByVal email As String, ByVal userRole As Global.QuataVik.b2b.b2b.UserRoleEnum, ByVal taxCode As String, ByVal comment As String) Implements IPublicService.Register
            ' All six arguments go out exactly as supplied; the proxy applies no checks, so any
            ' validation happens on the service.
            MyBase.Channel.Register(userName, password, email, userRole, taxCode, comment)
        End Sub
        
        Public Sub RegisterUser(ByVal userName As String, ByVal password As String, ByVal email As String, ByVal actorId As Integer) Implements IPublicService.RegisterUser
            ' Sends an actorId where Register sends a role, a tax code and a comment; the other
            ' three arguments are the same.
            MyBase.Channel.RegisterUser(userName, password, email, actorId)
        End Sub
        
        Public Function CheckForApplicationUpdate(ByVal updateRequest As Global.QuataVik.b2b.b2b.AppUpdateRequest) As Global.QuataVik.b2b.b2b.AppUpdateResponse Implements IPublicService.CheckForApplicationUpdate
            Return MyBase.Channel.CheckForApplicationUpdate(updateRequest)
        End Function
        
        Public Sub RegisterAppKey(ByVal appKey As Global.QuataVik.b2b.b2b.AppKeyBase) Implements IPublicService.RegisterAppKey
            MyBase.Channel.RegisterAppKey(appKey)
        End Sub
        
        Public Function GetAppKeyToken(ByVal keyCode As String) As String Implements IPublicService.GetAppKeyToken
            Return MyBase.Channel.GetAppKeyToken(keyCode)
        End Function
        
        Public Function GetBanks() As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.Bank) Implements IPublicService.GetBanks
            Return MyBase.Channel.GetBanks
        End Function
        
        Public Function GetOrganizationByTaxCode(ByVal TaxCode As String) As Global.QuataVik.b2b.b2b.Organization Implements IPublicService.GetOrganizationByTaxCode
            ' Lookup by tax code and by actor id each return a single Organization, while
            ' GetOrganizationsByName returns a list.
            Return MyBase.Channel.GetOrganizationByTaxCode(TaxCode)
        End Function
        
        Public Function GetOrganizationByActorId(ByVal actorId As Integer) As Global.QuataVik.b2b.b2b.Organization Implements IPublicService.GetOrganizationByActorId
            Return MyBase.Channel.GetOrganizationByActorId(actorId)
        End Function
        
        Public Function GetOrganizationsByName(ByVal Name As String) As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.Organization) Implements IPublicService.GetOrganizationsByName
            Return MyBase.Channel.GetOrganizationsByName(Name)
        End Function
        
        Public Function GetOrganizationAccounts(ByVal Id As Integer) As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.Account) Implements IPublicService.GetOrganizationAccounts
            Return MyBase.Channel.GetOrganizationAccounts(Id)
        End Function
        
        Public Function GetMarkersMapUrl(ByVal markers As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.Marker)) As String Implements IPublicService.GetMarkersMapUrl
            ' Both map methods return a string produced by the service. Markers are sent as full
            ' Marker objects, while GetPointsMapUrl sends only ids together with a PertainType.
            Return MyBase.Channel.GetMarkersMapUrl(markers)
        End Function
        
        Public Function GetPointsMapUrl(ByVal ids As System.Collections.Generic.List(Of Integer), ByVal pertainType As Global.QuataVik.b2b.b2b.PertainType) As String Implements IPublicService.GetPointsMapUrl
            Return MyBase.Channel.GetPointsMapUrl(ids, pertainType)
        End Function
        
        Public Function GetRegistrationUrl(ByVal actorId As Integer, ByVal appKeyCode As String) As String Implements IPublicService.GetRegistrationUrl
            Return MyBase.Channel.GetRegistrationUrl(actorId, appKeyCode)
        End Function
        
        Public Function GetCalendarUrl() As String Implements IPublicService.GetCalendarUrl
            Return MyBase.Channel.GetCalendarUrl
        End Function
        
        Public Function GetActorProductsUrl(ByVal actorId As Integer, ByVal isUrlInPatverQuatavik As Boolean) As String Implements IPublicService.GetActorProductsUrl
            Return MyBase.Channel.GetActorProductsUrl(actorId, isUrlInPatverQuatavik)
        End Function
        
        Public Function GetSpheres() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of Integer, String)) Implements IPublicService.GetSpheres
            Return MyBase.Channel.GetSpheres
        End Function
        
        Public Function GetDimensionTypes() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of Integer, String)) Implements IPublicService.GetDimensionTypes
            Return MyBase.Channel.GetDimensionTypes
        End Function
        
        Public Function GetCountries() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements IPublicService.GetCountries
            Return MyBase.Channel.GetCountries
        End Function
        
        Public Function GetRegions() As System.Collections.Generic.List(Of String) Implements IPublicService.GetRegions
            Return MyBase.Channel.GetRegions
        End Function
        
        Public Function GetCities(ByVal region As String) As System.Collections.Generic.List(Of String) Implements IPublicService.GetCities
            ' The place lookups narrow step by step: GetCities takes a region, and GetDistricts
            ' takes both a region and a city.
            Return MyBase.Channel.GetCities(region)
        End Function
        
        Public Function GetDistricts(ByVal region As String, ByVal city As String) As System.Collections.Generic.List(Of String) Implements IPublicService.GetDistricts
            Return MyBase.Channel.GetDistricts(region, city)
        End Function
        
        Public Function GetActors(ByVal name As String, ByVal taxcode As String, ByVal showClosed As Boolean, ByVal ids As System.Collections.Generic.List(Of Integer)) As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.Actor) Implements IPublicService.GetActors
            ' ids is serialized with the other arguments. Nothing goes out as a nil element and an
            ' empty list as an empty element, so the two are distinct on the wire.
            Return MyBase.Channel.GetActors(name, taxcode, showClosed, ids)
        End Function
        
        Public Function GetActor(ByVal actorId As Integer) As Global.QuataVik.b2b.b2b.Actor Implements IPublicService.GetActor
            Return MyBase.Channel.GetActor(actorId)
        End Function
        
        Public Function GetActorStatistics(ByVal startDate As Date, ByVal receiverActorId As Integer, ByVal receiverActorTaxCode As String) As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.DocumentStatistics) Implements IPublicService.GetActorStatistics
            ' This version takes both the receiver id and tax code and returns a list;
            ' GetActorStatisticsV2 takes only the id and returns a single
            ' DocumentStatisticsResult.
            Return MyBase.Channel.GetActorStatistics(startDate, receiverActorId, receiverActorTaxCode)
        End Function
        
        Public Function GetActorStatisticsV2(ByVal startDate As Date, ByVal receiverActorId As Integer) As Global.QuataVik.b2b.b2b.DocumentStatisticsResult Implements IPublicService.GetActorStatisticsV2
            Return MyBase.Channel.GetActorStatisticsV2(startDate, receiverActorId)
        End Function
        
        Public Function GetProducts(ByVal actorId As Integer, ByVal name As String, ByVal barCode As String, ByVal category As String, ByVal showUnits As Boolean, ByVal showClosed As Boolean) As Global.QuataVik.b2b.b2b.ChunkedResultExtOfProduct Implements IPublicService.GetProducts
            ' Returns a ChunkedResultExtOfProduct rather than a plain list. Unlike GetCPAs and
            ' GetCategories, GetProductsNextChunk is not paged by startIndex and count; it is
            ' called with a Guid.
            Return MyBase.Channel.GetProducts(actorId, name, barCode, category, showUnits, showClosed)
        End Function
        
        Public Function GetProductsNextChunk(ByVal id As System.Guid) As Global.QuataVik.b2b.b2b.ChunkedResultExtOfProduct Implements IPublicService.GetProductsNextChunk
            Return MyBase.Channel.GetProductsNextChunk(id)
        End Function
        
        Public Function GetProduct(ByVal id As Integer) As Global.QuataVik.b2b.b2b.Product Implements IPublicService.GetProduct
            Return MyBase.Channel.GetProduct(id)
        End Function
        
        Public Function GetProductByCode(ByVal actorId As Integer, ByVal code As String) As Global.QuataVik.b2b.b2b.Product Implements IPublicService.GetProductByCode
            Return MyBase.Channel.GetProductByCode(actorId, code)
        End Function
        
        Public Function GetUnits(ByVal actorId As Integer) As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.Unit) Implements IPublicService.GetUnits
            Return MyBase.Channel.GetUnits(actorId)
        End Function
        
        Public Function GetCPAs(ByVal startIndex As Integer, ByVal count As Integer) As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.CPA) Implements IPublicService.GetCPAs
            ' startIndex and count are forwarded unchecked, so a negative or oversized value
            ' reaches the service as is.
            Return MyBase.Channel.GetCPAs(startIndex, count)
        End Function
        
        Public Function GetCategories(ByVal startIndex As Integer, ByVal count As Integer) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements IPublicService.GetCategories
            Return MyBase.Channel.GetCategories(startIndex, count)
        End Function
        
        Public Function GetCategoryName(ByVal code As String) As String Implements IPublicService.GetCategoryName
            Return MyBase.Channel.GetCategoryName(code)
        End Function
        
        Public Function GetExchangeRates(ByVal country As Global.QuataVik.b2b.b2b.CountryEnum, ByVal currencyCodes As System.Collections.Generic.List(Of String), ByVal startDate As System.Nullable(Of Date), ByVal endDate As System.Nullable(Of Date), ByVal startIndex As Integer, ByVal count As Integer) As System.Collections.Generic.List(Of Global.QuataVik.b2b.b2b.ExchangeRate) Implements IPublicService.GetExchangeRates
            ' Nullable dates let either bound be omitted: Nothing is sent as a nil value, not as
            ' Date.MinValue. currencyCodes is forwarded as a list, so Nothing and an empty list
            ' differ on the wire.
            Return MyBase.Channel.GetExchangeRates(country, currencyCodes, startDate, endDate, startIndex, count)
        End Function
        
        Public Function GetCurrencies(ByVal country As Global.QuataVik.b2b.b2b.CountryEnum) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements IPublicService.GetCurrencies
            Return MyBase.Channel.GetCurrencies(country)
        End Function
        
        Public Function GetCalendar(ByVal country As Global.QuataVik.b2b.b2b.CountryEnum, ByVal year As UShort, ByVal month As Byte) As Global.QuataVik.b2b.b2b.Calendar Implements IPublicService.GetCalendar
            ' A UShort year and a Byte month accept 0 to 65535 and 0 to 255. Nothing here limits
            ' month to 1 to 12, so range checks fall to the service. Under Option Strict Off, an
            ' Integer argument narrows implicitly and overflows at run time when out of range.
            Return MyBase.Channel.GetCalendar(country, year, month)
        End Function
        
        Public Function GetCalendarForPeriod(ByVal country As Global.QuataVik.b2b.b2b.CountryEnum, ByVal startDate As Date, ByVal endDate As Date) As Global.QuataVik.b2b.b2b.Calendar Implements IPublicService.GetCalendarForPeriod
            ' Returns the same Calendar type as GetCalendar, but for an explicit start and end
            ' date instead of a single year and month.
            Return MyBase.Channel.GetCalendarForPeriod(country, startDate, endDate)
        End Function
        
        Public Function GetCalendarUpdates(ByVal country As Global.QuataVik.b2b.b2b.CountryEnum, ByVal version As UShort) As System.Collections.Generic.List(Of String) Implements IPublicService.GetCalendarUpdates
            ' version is a UShort, so values outside 0 to 65535 cannot be passed; the reply is a
            ' list of strings.
            Return MyBase.Channel.GetCalendarUpdates(country, version)
        End Function
        
        Public Function GetCalendarAnnualHolidays(ByVal country As Global.QuataVik.b2b.b2b.CountryEnum) As System.Collections.Generic.List(Of Date) Implements IPublicService.GetCalendarAnnualHolidays
            ' Returns only Date values, with no DayType attached, unlike the SpecialDates
            ' dictionary in Calendar.
            Return MyBase.Channel.GetCalendarAnnualHolidays(country)
        End Function
    End Class
End Namespace
