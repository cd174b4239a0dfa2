' Defines four serializable data contracts that DataContractSerializer reads and writes as XML:
' Organization with its list of Account entries, Unit, and a container pairing two integers with a
' List of Product. Every class keeps incoming elements it cannot map in ExtensionData, so a round
' trip does not drop them. Every class raises PropertyChanged from its setters whenever a stored
' value or reference changes. On the wire, members without an Order come first in alphabetical
' order, then ordered members ascend by Order. No setter validates its input; the only checks are
' the IsRequired presence checks made during deserialization.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace b2bSubscriber
    
    ''' <summary>
    ''' The DataContract Name fixes the XML element name, so renaming the class leaves the wire
    ''' format alone, but the contract namespace must match the peer's exactly or the element is not
    ''' recognised. DebuggerStepThrough makes the debugger step over these accessors instead of into
    ''' them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Organization", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Organization
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps the preserved unknown elements out of formatter-based serialization
        ''' under SerializableAttribute, so they survive DataContractSerializer round trips only.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Id, FullName, TaxCode and LegalStatus have no OptionalField mark, so a formatter stream
        ''' lacking any of them fails to deserialize; fields marked optional may be absent and keep
        ''' their type defaults.
        ''' </summary>
        Private IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NameField As String
        
        Private FullNameField As String
        
        Private TaxCodeField As String
        
        ''' <summary>
        ''' The Address and Contact references may be Nothing; nothing in this class creates default
        ''' instances or guards against a missing value.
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
        ''' Only the list reference is tracked: adding or removing Account entries in place raises
        ''' no PropertyChanged for Accounts.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AccountsField As System.Collections.Generic.List(Of Account)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As StateEnum
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsVATPayerField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogoField() As Byte
        
        ''' <summary>
        ''' Date members left unset, or missing from incoming XML because they are not IsRequired,
        ''' hold Date.MinValue; callers cannot tell "absent" from that value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FoundationDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastValidDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TSField As ULong
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CreationDateField As Date
        
        Private LegalStatusField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateExtendedField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModifiedDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WebsiteField As String
        
        ''' <summary>
        ''' The serializer fills this with elements it could not map to a member and writes them
        ''' back out on serialization. Unlike the data members, setting it raises no
        ''' PropertyChanged.
        ''' </summary>
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' IsRequired makes DataContractSerializer throw a SerializationException when the Id
        ''' element is missing; a present element holding 0 is accepted. Having no Order, Id and
        ''' Name are written ahead of every ordered member, alphabetically, so the sequence starts
        ''' Id, Name, FullName.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                ' Value comparison: assigning the value already held does nothing, so setting Id
                ' to 5 twice raises the event once.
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
                ' Reference comparison: a different String instance with the same text counts as a
                ' change and raises the event. Assigning the same instance, or Nothing over
                ' Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Order begins at 2 here and ascends through the class. Because DataMember sets no Name,
        ''' renaming this property would also rename its XML element and break peers expecting
        ''' FullName.
        ''' </summary>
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
        
        ''' <summary>
        ''' Required on the wire, yet the setter stores Nothing or empty text without complaint;
        ''' only element presence is checked while deserializing.
        ''' </summary>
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
                ' Replacing the Address with another instance raises the event even if both hold
                ' the same data; changing members inside the current instance raises nothing here.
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
                ' A new List instance raises the event even when its items equal the old list's;
                ' the same instance reassigned raises nothing.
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
        
        ''' <summary>
        ''' StateEnum is compared by value and stored exactly as given, including an underlying
        ''' number that StateEnum does not name.
        ''' </summary>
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
        
        ''' <summary>
        ''' DataContractSerializer writes the byte array as a base64 string. Editing bytes inside
        ''' the current array raises no PropertyChanged, because only the array reference is
        ''' compared.
        ''' </summary>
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
                ' Date.Equals compares ticks only. The same instant with a different Kind
                ' therefore counts as unchanged, and Kind is not updated.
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
        
        ''' <summary>
        ''' Unsigned 64-bit, compared by value; no arithmetic or conversion is applied to it in this
        ''' class.
        ''' </summary>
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
        ''' LegalStatus is the last required member of Organization; its absence fails
        ''' deserialization even when every optional member before it is also absent. Any Integer is
        ''' accepted.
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
        ''' Held separately from State; no rule here ties StateExtended to the State value.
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=21)>  _
        Friend Property Website() As String
            Get
                Return Me.WebsiteField
            End Get
            Set
                ' Like the other string members, a new String instance with identical text still
                ' raises PropertyChanged("Website").
                If (Object.ReferenceEquals(Me.WebsiteField, value) <> true) Then
                    Me.WebsiteField = value
                    Me.RaisePropertyChanged("Website")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers run synchronously on the thread that runs the setter and finish before the
        ''' setter returns.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every data setter funnels through here after storing its new value, so handlers already
        ''' see the updated property. A name matching no property is passed on unchanged. RaiseEvent
        ''' does nothing when no handler is attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Account contract: Number has no Order, so it is written first, then Name at Order 1,
    ''' IsDefault at 2 and IsClosed at 3.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Account", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Account
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' As in Organization, unknown elements kept here are lost under formatter-based
        ''' serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Number and Name lack OptionalField, so a formatter stream missing either fails.
        ''' IsDefault and IsClosed may be absent and then read as False.
        ''' </summary>
        Private NumberField As String
        
        Private NameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsDefaultField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsClosedField As Boolean
        
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Both Number and Name are IsRequired; a missing element throws during deserialization,
        ''' while an empty string passes.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Number() As String
            Get
                Return Me.NumberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NumberField, value) <> true) Then
                    Me.NumberField = value
                    Me.RaisePropertyChanged("Number")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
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
        
        ''' <summary>
        ''' Nothing here keeps a single default among an Organization's Accounts; two entries may
        ''' both hold True.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Friend Property IsDefault() As Boolean
            Get
                Return Me.IsDefaultField
            End Get
            Set
                If (Me.IsDefaultField.Equals(value) <> true) Then
                    Me.IsDefaultField = value
                    Me.RaisePropertyChanged("IsDefault")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' IsClosed is independent of IsDefault; an account may be closed and default at once, as
        ''' no setter checks the other.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Friend Property IsClosed() As Boolean
            Get
                Return Me.IsClosedField
            End Get
            Set
                If (Me.IsClosedField.Equals(value) <> true) Then
                    Me.IsClosedField = value
                    Me.RaisePropertyChanged("IsClosed")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only by RaisePropertyChanged below, with Me as sender.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Each Account raises its own events, so a listener on Organization is not told when an
        ''' item inside Accounts changes.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Unit contract: Id and Name both lack Order and are written alphabetically, Id then Name,
    ''' followed by ActorId at Order 2. All three are IsRequired, so a missing element fails
    ''' deserialization.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Unit", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Unit
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds unmapped incoming elements for the round trip, as in the other contracts.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Short holds -32768 to 32767. Converting a larger Integer from calling code throws
        ''' OverflowException before the setter runs.
        ''' </summary>
        Private IdField As Short
        
        Private NameField As String
        
        ''' <summary>
        ''' None of Unit's fields carry OptionalField, so a formatter stream must contain all three.
        ''' </summary>
        Private ActorIdField As Integer
        
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Id() As Short
            Get
                Return Me.IdField
            End Get
            Set
                ' Compared by value; reassigning the same Short raises nothing.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                ' Compared by reference, so a fresh String with equal text still raises
                ' PropertyChanged("Name").
                If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property ActorId() As Integer
            Get
                Return Me.ActorIdField
            End Get
            Set
                ' Any Integer, including 0 or negatives, is stored; no lookup checks ActorId here.
                If (Me.ActorIdField.Equals(value) <> true) Then
                    Me.ActorIdField = value
                    Me.RaisePropertyChanged("ActorId")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same pattern as the other contracts; handlers receive the property name exactly as
        ''' passed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' The DataContract Name must match the peer's contract name character for character; the class
    ''' name could change without affecting the wire.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ChunkedResultOfProductVhJ2pvVQ", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class ChunkedResultOfProductVhJ2pvVQ
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Unmapped elements from the peer are kept here for the round trip.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Total, Offset and Rows are independent values. Nothing checks that Offset plus
        ''' Rows.Count stays within Total, so Total 10, Offset 8 and five rows are stored as given.
        ''' </summary>
        Private TotalField As Integer
        
        Private OffsetField As Integer
        
        Private RowsField As System.Collections.Generic.List(Of Product)
        
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Total has no Order, so it is written first, then Offset at Order 1 and Rows at Order 2.
        ''' All three must be present when deserializing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Total() As Integer
            Get
                Return Me.TotalField
            End Get
            Set
                If (Me.TotalField.Equals(value) <> true) Then
                    Me.TotalField = value
                    Me.RaisePropertyChanged("Total")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
        Friend Property Offset() As Integer
            Get
                Return Me.OffsetField
            End Get
            Set
                ' Value comparison: reassigning the same Offset raises nothing, and negative
                ' values are accepted.
                If (Me.OffsetField.Equals(value) <> true) Then
                    Me.OffsetField = value
                    Me.RaisePropertyChanged("Offset")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' DataContractSerializer writes an empty list as an empty element and a Nothing list as a
        ''' nil element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Rows() As System.Collections.Generic.List(Of Product)
            Get
                Return Me.RowsField
            End Get
            Set
                ' Only a new List reference raises the event; adding Product rows to the current
                ' list raises nothing.
                If (Object.ReferenceEquals(Me.RowsField, value) <> true) Then
                    Me.RowsField = value
                    Me.RaisePropertyChanged("Rows")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Subscribers get one notification per changed member, raised from the setters above.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Sends the property name as the event argument, so listeners must match it against the
        ''' names passed in each setter.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
