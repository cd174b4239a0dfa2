' Defines data-contract classes that the DataContractSerializer reads and writes under fixed
' contract names and a shared XML namespace. Each class keeps its state in private fields and
' exposes it through Friend properties carrying DataMember attributes. Each setter stores a new
' value and raises PropertyChanged only when the value differs from the stored one. Elements that
' match no member land in ExtensionData, so writing the same instance again sends them back out.
' The classes are also marked Serializable, so field-based formatters can store the same fields;
' there, NonSerialized and OptionalField control which fields are written and which may be absent.
' In every class shown, OptionalField sits on exactly the fields whose DataMember is not required.
Namespace b2b
    
    ''' <summary>
    ''' The serializer matches elements by the contract Name and Namespace given here, not by the VB
    ''' class name. Renaming the class leaves the wire format unchanged, but editing either
    ''' attribute value stops it matching the peer's XML. DebuggerStepThrough makes the debugger
    ''' step over these accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AppUpdateResponse", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class AppUpdateResponse
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps the extension bag out of field-based formatting. It takes part only
        ''' in data-contract reads and writes, through the ExtensionData property.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Field-based formatters store these backing fields by their field names. Renaming a field
        ''' therefore changes that stream format even when every DataMember name stays the same.
        ''' </summary>
        Private isAvailalbleField As Boolean
        
        Private isCriticalField As Boolean
        
        ''' <summary>
        ''' OptionalField lets a field-based deserializer accept a stream without this field and
        ''' leave it at Nothing. It lines up with the non-required DataMember on Message.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MessageField As String
        
        Private VersionField As String
        
        Private VersionURLField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UpdateStepsField As AppUpdateStepsEnum
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TokenField As String
        
        ''' <summary>
        ''' Nullable lets "not sent" (Nothing) be told apart from an explicit False. With
        ''' EmitDefaultValue left at True, a Nothing value is written as a nil element rather than
        ''' being skipped.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsOldUpdaterField As System.Nullable(Of Boolean)
        
        ''' <summary>
        ''' When a reply contains elements that map to no member here, such as ones added to the
        ''' contract later, the serializer stores them in this object. Serializing the same instance
        ''' writes them back. BrowsableAttribute(false) hides the property from designers and
        ''' property grids.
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
        
        ''' <summary>
        ''' Members with no Order come first, sorted by ordinal name comparison. That makes the
        ''' element sequence isAvailalble, isCritical, then Message at 2 through IsOldUpdater at 7.
        ''' Reading XML that lacks either required element throws a SerializationException.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property isAvailalble() As Boolean
            Get
                Return Me.isAvailalbleField
            End Get
            Set
                ' Booleans compare by value. Assigning the current value again raises nothing, so
                ' handlers run only on a real change, for example False to True.
                If (Me.isAvailalbleField.Equals(value) <> true) Then
                    Me.isAvailalbleField = value
                    ' The field is assigned before the event fires, so a handler that reads the
                    ' property sees the new value. Deserialization also calls this setter, but no
                    ' handler can be attached yet to an object the serializer is still building.
                    Me.RaisePropertyChanged("isAvailalble")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property isCritical() As Boolean
            Get
                Return Me.isCriticalField
            End Get
            Set
                If (Me.isCriticalField.Equals(value) <> true) Then
                    Me.isCriticalField = value
                    Me.RaisePropertyChanged("isCritical")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Message is optional. The serializer runs no constructor, so if the element is absent the
        ''' setter is never called and the value stays Nothing. Order values need not be
        ''' consecutive; only their relative order counts.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Friend Property Message() As String
            Get
                Return Me.MessageField
            End Get
            Set
                ' Strings compare by reference here, not by text. A different String instance with
                ' the same characters is still stored and still raises PropertyChanged. Assigning
                ' the same instance, or Nothing over Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.MessageField, value) <> true) Then
                    Me.MessageField = value
                    Me.RaisePropertyChanged("Message")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Version and VersionURL are required at Order 3 and 4, so they must follow Message in the
        ''' incoming sequence. An element read out of that sequence is not matched to its member,
        ''' and the missing-required check then fails.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
        Friend Property Version() As String
            Get
                Return Me.VersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.VersionField, value) <> true) Then
                    Me.VersionField = value
                    Me.RaisePropertyChanged("Version")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
        Friend Property VersionURL() As String
            Get
                Return Me.VersionURLField
            End Get
            Set
                If (Object.ReferenceEquals(Me.VersionURLField, value) <> true) Then
                    Me.VersionURLField = value
                    Me.RaisePropertyChanged("VersionURL")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' UpdateSteps is optional. When the element is missing, the field keeps the enum's
        ''' underlying value zero.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Friend Property UpdateSteps() As AppUpdateStepsEnum
            Get
                Return Me.UpdateStepsField
            End Get
            Set
                ' Enum values compare through Equals on the boxed value. Setting the same member
                ' again raises no event.
                If (Me.UpdateStepsField.Equals(value) <> true) Then
                    Me.UpdateStepsField = value
                    Me.RaisePropertyChanged("UpdateSteps")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Friend Property Token() As String
            Get
                Return Me.TokenField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TokenField, value) <> true) Then
                    Me.TokenField = value
                    Me.RaisePropertyChanged("Token")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Friend Property IsOldUpdater() As System.Nullable(Of Boolean)
            Get
                Return Me.IsOldUpdaterField
            End Get
            Set
                ' Nullable Equals treats Nothing as equal to Nothing and compares values
                ' otherwise. Nothing to False raises the event, while False to False or Nothing to
                ' Nothing does not.
                If (Me.IsOldUpdaterField.Equals(value) <> true) Then
                    Me.IsOldUpdaterField = value
                    Me.RaisePropertyChanged("IsOldUpdater")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so setters can call it
        ''' unconditionally. Handlers run synchronously on the thread that ran the setter. The
        ''' Protected scope lets a derived class raise the event for its own properties.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' This class declares a member named System. Inside the class, that name hides the System
    ''' namespace, so every type reference here is written with the Global prefix.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
     Global.System.Runtime.Serialization.DataContractAttribute(Name:="AppKeyBase", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     Global.System.SerializableAttribute()>  _
    Friend Class AppKeyBase
        Inherits Object
        Implements Global.System.Runtime.Serialization.IExtensibleDataObject, Global.System.ComponentModel.INotifyPropertyChanged
        
        <Global.System.NonSerializedAttribute()>  _
        Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Every member of this contract is required. Incoming XML missing any one of Id, Code,
        ''' Info, System or Culture fails to deserialize.
        ''' </summary>
        Private IdField As Integer
        
        Private CodeField As String
        
        Private InfoField As String
        
        Private SystemField As SystemType
        
        Private CultureField As CultureEnum
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Id has no Order, so it is written first, followed by Code at 1, Info at 2, System at 3
        ''' and Culture at 4.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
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
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
        Friend Property Code() As String
            Get
                Return Me.CodeField
            End Get
            Set
                ' Reference comparison applies as with the other strings. Replacing Code with an
                ' equal but separate string still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.CodeField, value) <> true) Then
                    Me.CodeField = value
                    Me.RaisePropertyChanged("Code")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Info() As String
            Get
                Return Me.InfoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.InfoField, value) <> true) Then
                    Me.InfoField = value
                    Me.RaisePropertyChanged("Info")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Any unqualified System.X added inside this class would resolve against this property
        ''' instead of the namespace. New type references here must keep the Global prefix.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
        Friend Property System() As SystemType
            Get
                Return Me.SystemField
            End Get
            Set
                ' SystemType and CultureEnum values compare by value, so reassigning the current
                ' value is silent.
                If (Me.SystemField.Equals(value) <> true) Then
                    Me.SystemField = value
                    Me.RaisePropertyChanged("System")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
        Friend Property Culture() As CultureEnum
            Get
                Return Me.CultureField
            End Get
            Set
                If (Me.CultureField.Equals(value) <> true) Then
                    Me.CultureField = value
                    Me.RaisePropertyChanged("Culture")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' No DataMember in this class sets Order, so the serializer sorts all five by ordinal name
    ''' comparison: Code, Name, SWIFTCode, State, TS. SWIFTCode comes before State because uppercase
    ''' W sorts ahead of lowercase t. Only Code and Name are required.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Bank", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Bank
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private CodeField As String
        
        Private NameField As String
        
        ''' <summary>
        ''' The three optional fields carry OptionalField for field-based formatters. Code and Name,
        ''' which are required, do not.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SWIFTCodeField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As StateEnum
        
        ''' <summary>
        ''' TS is an unsigned 64-bit value written as xs:unsignedLong. If it is absent from the XML,
        ''' it stays 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TSField As ULong
        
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
                ' Code is compared by reference. A reloaded bank record with the same code text
                ' still raises PropertyChanged when assigned.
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Friend Property SWIFTCode() As String
            Get
                Return Me.SWIFTCodeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SWIFTCodeField, value) <> true) Then
                    Me.SWIFTCodeField = value
                    Me.RaisePropertyChanged("SWIFTCode")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Friend Property State() As StateEnum
            Get
                Return Me.StateField
            End Get
            Set
                ' State compares by enum value, so re-applying an unchanged state raises nothing.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Friend Property TS() As ULong
            Get
                Return Me.TSField
            End Get
            Set
                ' ULong compares by value. Setting the same TS again neither reassigns the field
                ' nor notifies handlers.
                If (Me.TSField.Equals(value) <> true) Then
                    Me.TSField = value
                    Me.RaisePropertyChanged("TS")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Id and Name have no Order, so they lead the sequence as Id then Name. FullName at 2 through
    ''' Website at 21 follow. Required members are Id, FullName, TaxCode and LegalStatus; any other
    ''' member may be absent from incoming XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Organization", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Organization
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' IdField, FullNameField, TaxCodeField and LegalStatusField lack OptionalField because
        ''' their DataMembers are required. A field-based stream without them is not accepted as
        ''' version-tolerant.
        ''' </summary>
        Private IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NameField As String
        
        Private FullNameField As String
        
        Private TaxCodeField As String
        
        ''' <summary>
        ''' Both address members are optional references. When the element is absent they stay
        ''' Nothing, so readers must check for Nothing before using them.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LegalAddressField As Address
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BusinessAddressField As Address
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MailAddressField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ManagerField As Contact
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AccountantField As Contact
        
        ''' <summary>
        ''' The setter compares list references only. Add, Remove or Clear on the existing list
        ''' raise no PropertyChanged; only assigning a different list does.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AccountsField As System.Collections.Generic.List(Of Account)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As StateEnum
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsVATPayerField As Boolean
        
        ''' <summary>
        ''' The setter compares the array reference only, so editing bytes in place is silent. In
        ''' XML the serializer writes the array as base64 text.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogoField() As Byte
        
        ''' <summary>
        ''' The optional Date fields stay at Date.MinValue when their elements are absent. That is
        ''' indistinguishable from a date explicitly sent as that value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FoundationDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastValidDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TSField As ULong
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CreationDateField As Date
        
        ''' <summary>
        ''' LegalStatus is a plain Integer but required. A record missing it fails to deserialize
        ''' even though the members around it are optional.
        ''' </summary>
        Private LegalStatusField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateExtendedField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModifiedDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WebsiteField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Id is required and written first. An Integer cannot be Nothing, so a new record that was
        ''' never assigned an Id is sent as 0.
        ''' </summary>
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property FullName() As String
            Get
                Return Me.FullNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FullNameField, value) <> true) Then
                    Me.FullNameField = value
                    Me.RaisePropertyChanged("FullName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
        Friend Property TaxCode() As String
            Get
                Return Me.TaxCodeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TaxCodeField, value) <> true) Then
                    Me.TaxCodeField = value
                    Me.RaisePropertyChanged("TaxCode")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Friend Property LegalAddress() As Address
            Get
                Return Me.LegalAddressField
            End Get
            Set
                ' Assigning a new Address object with the same contents still raises
                ' PropertyChanged, because only references are compared.
                If (Object.ReferenceEquals(Me.LegalAddressField, value) <> true) Then
                    Me.LegalAddressField = value
                    Me.RaisePropertyChanged("LegalAddress")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Friend Property BusinessAddress() As Address
            Get
                Return Me.BusinessAddressField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BusinessAddressField, value) <> true) Then
                    Me.BusinessAddressField = value
                    Me.RaisePropertyChanged("BusinessAddress")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Friend Property MailAddress() As String
            Get
                Return Me.MailAddressField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MailAddressField, value) <> true) Then
                    Me.MailAddressField = value
                    Me.RaisePropertyChanged("MailAddress")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Friend Property Manager() As Contact
            Get
                Return Me.ManagerField
            End Get
            Set
                ' Manager and Accountant follow the same reference rule. Editing properties on the
                ' existing Contact does not raise this class's PropertyChanged.
                If (Object.ReferenceEquals(Me.ManagerField, value) <> true) Then
                    Me.ManagerField = value
                    Me.RaisePropertyChanged("Manager")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>  _
        Friend Property Accountant() As Contact
            Get
                Return Me.AccountantField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AccountantField, value) <> true) Then
                    Me.AccountantField = value
                    Me.RaisePropertyChanged("Accountant")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Friend Property Accounts() As System.Collections.Generic.List(Of Account)
            Get
                Return Me.AccountsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AccountsField, value) <> true) Then
                    Me.AccountsField = value
                    Me.RaisePropertyChanged("Accounts")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Friend Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
        Friend Property State() As StateEnum
            Get
                Return Me.StateField
            End Get
            Set
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' IsVATPayer is optional. A missing element leaves False, which is indistinguishable from
        ''' an explicit False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
        Friend Property IsVATPayer() As Boolean
            Get
                Return Me.IsVATPayerField
            End Get
            Set
                If (Me.IsVATPayerField.Equals(value) <> true) Then
                    Me.IsVATPayerField = value
                    Me.RaisePropertyChanged("IsVATPayer")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
        Friend Property Logo() As Byte()
            Get
                Return Me.LogoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogoField, value) <> true) Then
                    Me.LogoField = value
                    Me.RaisePropertyChanged("Logo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=14)>  _
        Friend Property FoundationDate() As Date
            Get
                Return Me.FoundationDateField
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. Setting the same instant with
                ' a different Kind neither stores it nor raises the event, so the old Kind is
                ' kept.
                If (Me.FoundationDateField.Equals(value) <> true) Then
                    Me.FoundationDateField = value
                    Me.RaisePropertyChanged("FoundationDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=15)>  _
        Friend Property LastValidDate() As Date
            Get
                Return Me.LastValidDateField
            End Get
            Set
                If (Me.LastValidDateField.Equals(value) <> true) Then
                    Me.LastValidDateField = value
                    Me.RaisePropertyChanged("LastValidDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=16)>  _
        Friend Property TS() As ULong
            Get
                Return Me.TSField
            End Get
            Set
                If (Me.TSField.Equals(value) <> true) Then
                    Me.TSField = value
                    Me.RaisePropertyChanged("TS")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=17)>  _
        Friend Property CreationDate() As Date
            Get
                Return Me.CreationDateField
            End Get
            Set
                If (Me.CreationDateField.Equals(value) <> true) Then
                    Me.CreationDateField = value
                    Me.RaisePropertyChanged("CreationDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Order 18 places LegalStatus between CreationDate and StateExtended. Because it is
        ''' required, the element must appear at that point in the sequence.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=18)>  _
        Friend Property LegalStatus() As Integer
            Get
                Return Me.LegalStatusField
            End Get
            Set
                If (Me.LegalStatusField.Equals(value) <> true) Then
                    Me.LegalStatusField = value
                    Me.RaisePropertyChanged("LegalStatus")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' StateExtended is an optional Integer. Unlike State, it is not an enum, and it stays 0
        ''' when absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=19)>  _
        Friend Property StateExtended() As Integer
            Get
                Return Me.StateExtendedField
            End Get
            Set
                If (Me.StateExtendedField.Equals(value) <> true) Then
                    Me.StateExtendedField = value
                    Me.RaisePropertyChanged("StateExtended")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=20)>  _
        Friend Property ModifiedDate() As Date
            Get
                Return Me.ModifiedDateField
            End Get
            Set
                If (Me.ModifiedDateField.Equals(value) <> true) Then
                    Me.ModifiedDateField = value
                    Me.RaisePropertyChanged("ModifiedDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Website is the last element at Order 21. A member added after it needs a higher Order to
        ''' keep the existing sequence unchanged.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=21)>  _
        Friend Property Website() As String
            Get
                Return Me.WebsiteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.WebsiteField, value) <> true) Then
                    Me.WebsiteField = value
                    Me.RaisePropertyChanged("Website")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same pattern as the other classes. The event fires only from a setter whose value
        ''' changed, and only after the field holds the new value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
