Namespace b2b
    ''' <summary>
    ''' Name and Namespace must match the service's contract exactly, or the serializer will not
    ''' match members. Serializable lets the binary formatter handle this type too.
    ''' </summary>
    <Global.System.SerializableAttribute(),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     Global.System.Runtime.Serialization.DataContractAttribute(Name:="ChangeRequest", [Namespace]:="http://www.vendor.example/IntrenetTrade/Admin/")>  _
    Friend Class ChangeRequest
        Implements Global.System.Runtime.Serialization.IExtensibleDataObject, Global.System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Members the service sends that this class does not declare are kept here, so they go
        ''' back out unchanged on the next send. NonSerialized keeps them out of binary
        ''' serialization.
        ''' </summary>
        <Global.System.NonSerializedAttribute()>  _
        Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Id, Date, PertainType and Description are the only fields here without OptionalField,
        ''' and they are exactly the four members marked IsRequired. A binary stream missing any of
        ''' them fails to load, just as a message missing the element is rejected.
        ''' </summary>
        Private IdField As Integer
        
        ''' <summary>
        ''' OptionalField lets the binary formatter read streams written without this field instead
        ''' of failing.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProductField As ProductType
        
        ''' <summary>
        ''' Version, Environment, LoginName, Source and ContactInfo start as Nothing. When their
        ''' elements are absent from a received message they are simply not set, so they stay
        ''' Nothing rather than becoming text.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VersionField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EnvironmentField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LoginNameField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SourceField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ContactInfoField As String
        
        Private DateField As Date
        
        Private PertainTypeField As PertainType
        
        Private DescriptionField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CommentField As String
        
        ''' <summary>
        ''' State and System are optional value members, so an absent element leaves each at its
        ''' type's default value instead of failing the read.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As AppStateEnum
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SystemField As SystemType
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PertainIdField As Integer
        
        ''' <summary>
        ''' On read, the data contract serializer fills this with every element it cannot map to a
        ''' declared member. It writes those elements back out when this object is serialized again.
        ''' </summary>
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Assigning Nothing discards the captured elements, so the next send carries only
                ' the declared members. After a binary round trip this field is also Nothing,
                ' because it is excluded on that path.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Members without Order are written first, sorted by name, so the wire order is Id,
        ''' Product, Version, then Order 3 to 13. Reading fails if a required element such as Id is
        ''' absent.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Id() As Integer
            Get
                ' Returns the stored number with no check. Id is 0 until assigned, and 0 is what a
                ' newly built request sends for this required element.
                Return Me.IdField
            End Get
            Set
                ' The event is raised only when the stored value actually changes. Assigning the
                ' same number again stays silent.
                If (Me.IdField.Equals(value) <> true) Then
                    ' The field is stored before the event is raised, so a handler that reads Id
                    ' back sees the new number. Every setter in this file keeps this order.
                    Me.IdField = value
                    ' The name is a literal string that listeners match against. Renaming the
                    ' property without changing this text leaves listeners on the new name
                    ' unnotified.
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Not required, so an absent Product element leaves the field at its default. Writing
        ''' still emits the element when it holds the default, because EmitDefaultValue is left at
        ''' true on every member in this file.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Friend Property Product() As ProductType
            Get
                Return Me.ProductField
            End Get
            Set
                ' Equals compares values, so assigning the product already stored is silent.
                ' Setting a different product and then setting the old one back raises two events.
                If (Me.ProductField.Equals(value) <> true) Then
                    Me.ProductField = value
                    Me.RaisePropertyChanged("Product")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Friend Property Version() As String
            Get
                Return Me.VersionField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning "1.0" from a
                ' different string instance over an equal "1.0" still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.VersionField, value) <> true) Then
                    Me.VersionField = value
                    Me.RaisePropertyChanged("Version")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Order 3 places this right after the three unordered members. Keep new numbers above 13
        ''' so the existing element order does not shift.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Friend Property Environment() As String
            Get
                Return Me.EnvironmentField
            End Get
            Set
                ' ReferenceEquals(Nothing, Nothing) is True, so clearing an Environment that is
                ' already Nothing raises nothing. Setting any string over Nothing raises, because
                ' the references differ.
                If (Object.ReferenceEquals(Me.EnvironmentField, value) <> true) Then
                    Me.EnvironmentField = value
                    Me.RaisePropertyChanged("Environment")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' On read, elements must arrive in this order. One that appears out of place is not bound
        ''' to its property and is kept in ExtensionData instead, leaving the property at its
        ''' default.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Friend Property LoginName() As String
            Get
                Return Me.LoginNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LoginNameField, value) <> true) Then
                    ' The value is stored exactly as given. No trimming, case change or length
                    ' check happens before it is kept or sent.
                    Me.LoginNameField = value
                    Me.RaisePropertyChanged("LoginName")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Source and ContactInfo follow the same pattern as LoginName: optional, Nothing until
        ''' set, and notified whenever a different string instance is assigned.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Friend Property Source() As String
            Get
                Return Me.SourceField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SourceField, value) <> true) Then
                    Me.SourceField = value
                    Me.RaisePropertyChanged("Source")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Friend Property ContactInfo() As String
            Get
                Return Me.ContactInfoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ContactInfoField, value) <> true) Then
                    Me.ContactInfoField = value
                    Me.RaisePropertyChanged("ContactInfo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required but a value type, so an unset Date is still written as Date.MinValue rather
        ''' than being omitted.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
        Friend Property [Date]() As Date
            Get
                ' Returns the stored value unchanged, Kind included. Nothing here converts between
                ' local and universal time before the value is sent.
                Return Me.DateField
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. Assigning a value with the
                ' same ticks but a different Kind is therefore skipped, the stored Kind stays as
                ' it was, and no event is raised.
                If (Me.DateField.Equals(value) <> true) Then
                    Me.DateField = value
                    Me.RaisePropertyChanged("Date")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required, so an unset PertainType goes out as its type's default value, and a message
        ''' without this element cannot be read.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
        Friend Property PertainType() As PertainType
            Get
                Return Me.PertainTypeField
            End Get
            Set
                ' Value comparison as for Id: a second assignment of the same PertainType raises
                ' nothing.
                If (Me.PertainTypeField.Equals(value) <> true) Then
                    Me.PertainTypeField = value
                    Me.RaisePropertyChanged("PertainType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required, yet Nothing is allowed. The element is then written as nil, which still counts
        ''' as present.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
        Friend Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                ' The setter does not check for Nothing, so the required flag places no limit on
                ' what code may assign here.
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Optional: an absent Comment stays Nothing after reading, and a Nothing Comment is sent
        ''' as a nil element.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Friend Property Comment() As String
            Get
                Return Me.CommentField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CommentField, value) <> true) Then
                    Me.CommentField = value
                    Me.RaisePropertyChanged("Comment")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
        Friend Property State() As AppStateEnum
            Get
                Return Me.StateField
            End Get
            Set
                ' Re-assigning the State already stored raises nothing. Only a different value
                ' stores and notifies.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A member named System hides the System namespace inside this class. That is why every
        ''' framework type in this file is written with Global.System.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
        Friend Property System() As SystemType
            Get
                Return Me.SystemField
            End Get
            Set
                If (Me.SystemField.Equals(value) <> true) Then
                    Me.SystemField = value
                    Me.RaisePropertyChanged("System")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' PertainId is optional. When the element is absent, it reads as 0.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
        Friend Property PertainId() As Integer
            Get
                Return Me.PertainIdField
            End Get
            Set
                ' A new request already holds 0, so assigning 0 to it is silent. The first event
                ' comes only with a non-zero number, such as 5.
                If (Me.PertainIdField.Equals(value) <> true) Then
                    Me.PertainIdField = value
                    Me.RaisePropertyChanged("PertainId")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only from the property setters. Serialization assigns fields directly, so reading
        ''' a message raises nothing.
        ''' </summary>
        Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Handlers run synchronously before the calling setter returns. If one throws, the
            ' exception leaves the setter with the field already changed.
            RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Same contract rules as ChangeRequest. System has no Order, so it is written first, followed
    ''' by Order 1 to 19.
    ''' </summary>
    <Global.System.SerializableAttribute(),  _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     Global.System.Runtime.Serialization.DataContractAttribute(Name:="AppUpdateRequest", [Namespace]:="http://www.vendor.example/IntrenetTrade/Admin/")>  _
    Friend Class AppUpdateRequest
        Implements Global.System.Runtime.Serialization.IExtensibleDataObject, Global.System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds unknown members so they are echoed back. NonSerialized keeps them out of binary
        ''' serialization.
        ''' </summary>
        <Global.System.NonSerializedAttribute()>  _
        Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' The fifteen fields here without OptionalField are exactly the fifteen members marked
        ''' IsRequired. A binary stream and a message must therefore both contain the same set.
        ''' </summary>
        Private SystemField As SystemType
        
        Private CultureField As CultureEnum
        
        ''' <summary>
        ''' KeyCode and KeyInfo start as Nothing. As required strings they are then sent as nil
        ''' elements rather than left out.
        ''' </summary>
        Private KeyCodeField As String
        
        Private KeyInfoField As String
        
        ''' <summary>
        ''' A required Guid is always written. An unset value goes out as Guid.Empty, not as a
        ''' missing element.
        ''' </summary>
        Private ComputerGuidField As Global.System.Guid
        
        ''' <summary>
        ''' ComputerName, CompanyName, ActorId, Fingerprint and SqlObjectVersion are the optional
        ''' members. The binary formatter also tolerates their absence.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ComputerNameField As String
        
        ''' <summary>
        ''' The string fields from BaseDirectory through DatabaseName are required. Any left as
        ''' Nothing is sent as a nil element, which satisfies IsRequired on the receiving side.
        ''' </summary>
        Private BaseDirectoryField As String
        
        Private AppVersionField As String
        
        Private OSVersionField As String
        
        Private NetVersionField As String
        
        Private SqlServerNameField As String
        
        Private SqlServerEditionField As String
        
        Private SqlServerVersionField As String
        
        Private DatabaseIdField As Global.System.Guid
        
        Private DatabaseNameField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompanyNameField As String
        
        Private TaxCodeField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActorIdField As Integer
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FingerprintField As String
        
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SqlObjectVersionField As String
        
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Replacing the object swaps the whole set of unknown elements at once. Nothing is
                ' merged with what was held before.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Required and unordered, so it is the first element on the wire.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property System() As SystemType
            Get
                Return Me.SystemField
            End Get
            Set
                If (Me.SystemField.Equals(value) <> true) Then
                    Me.SystemField = value
                    Me.RaisePropertyChanged("System")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required at Order 1, so it directly follows System. An unset Culture is written as its
        ''' type's default value and never omitted.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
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
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property KeyCode() As String
            Get
                Return Me.KeyCodeField
            End Get
            Set
                ' Strings are compared by reference, so an equal string from another instance
                ' still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.KeyCodeField, value) <> true) Then
                    Me.KeyCodeField = value
                    Me.RaisePropertyChanged("KeyCode")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
        Friend Property KeyInfo() As String
            Get
                Return Me.KeyInfoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.KeyInfoField, value) <> true) Then
                    Me.KeyInfoField = value
                    Me.RaisePropertyChanged("KeyInfo")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
        Friend Property ComputerGuid() As Global.System.Guid
            Get
                Return Me.ComputerGuidField
            End Get
            Set
                ' Guid.Equals compares the value, so assigning the same Guid raises no event.
                If (Me.ComputerGuidField.Equals(value) <> true) Then
                    Me.ComputerGuidField = value
                    Me.RaisePropertyChanged("ComputerGuid")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Optional, so a received message may leave ComputerName out and it stays Nothing. A
        ''' request built without one still sends a nil element, since defaults are emitted.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Friend Property ComputerName() As String
            Get
                Return Me.ComputerNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ComputerNameField, value) <> true) Then
                    Me.ComputerNameField = value
                    Me.RaisePropertyChanged("ComputerName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
        Friend Property BaseDirectory() As String
            Get
                Return Me.BaseDirectoryField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BaseDirectoryField, value) <> true) Then
                    Me.BaseDirectoryField = value
                    Me.RaisePropertyChanged("BaseDirectory")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
        Friend Property AppVersion() As String
            Get
                Return Me.AppVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AppVersionField, value) <> true) Then
                    Me.AppVersionField = value
                    Me.RaisePropertyChanged("AppVersion")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
        Friend Property OSVersion() As String
            Get
                Return Me.OSVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OSVersionField, value) <> true) Then
                    Me.OSVersionField = value
                    Me.RaisePropertyChanged("OSVersion")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
        Friend Property NetVersion() As String
            Get
                Return Me.NetVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NetVersionField, value) <> true) Then
                    Me.NetVersionField = value
                    Me.RaisePropertyChanged("NetVersion")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' SqlServerName, SqlServerEdition and SqlServerVersion sit at Orders 10 to 12. Changing
        ''' any of these numbers changes the element sequence a reader expects, and out-of-place
        ''' elements end up unbound.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=10)>  _
        Friend Property SqlServerName() As String
            Get
                Return Me.SqlServerNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SqlServerNameField, value) <> true) Then
                    Me.SqlServerNameField = value
                    Me.RaisePropertyChanged("SqlServerName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=11)>  _
        Friend Property SqlServerEdition() As String
            Get
                Return Me.SqlServerEditionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SqlServerEditionField, value) <> true) Then
                    Me.SqlServerEditionField = value
                    Me.RaisePropertyChanged("SqlServerEdition")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=12)>  _
        Friend Property SqlServerVersion() As String
            Get
                Return Me.SqlServerVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SqlServerVersionField, value) <> true) Then
                    Me.SqlServerVersionField = value
                    Me.RaisePropertyChanged("SqlServerVersion")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=13)>  _
        Friend Property DatabaseId() As Global.System.Guid
            Get
                Return Me.DatabaseIdField
            End Get
            Set
                ' Guid.Equals compares by value, so assigning Guid.Empty to a new request raises
                ' nothing, because that is already the stored value.
                If (Me.DatabaseIdField.Equals(value) <> true) Then
                    Me.DatabaseIdField = value
                    Me.RaisePropertyChanged("DatabaseId")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=14)>  _
        Friend Property DatabaseName() As String
            Get
                Return Me.DatabaseNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DatabaseNameField, value) <> true) Then
                    Me.DatabaseNameField = value
                    Me.RaisePropertyChanged("DatabaseName")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' CompanyName is optional, while TaxCode right after it is required, so the two differ in
        ''' how a missing element is treated on read.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=15)>  _
        Friend Property CompanyName() As String
            Get
                Return Me.CompanyNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CompanyNameField, value) <> true) Then
                    Me.CompanyNameField = value
                    Me.RaisePropertyChanged("CompanyName")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=16)>  _
        Friend Property TaxCode() As String
            Get
                Return Me.TaxCodeField
            End Get
            Set
                ' Same reference test as the other strings: Nothing over Nothing is silent, and
                ' any string over Nothing raises TaxCode.
                If (Object.ReferenceEquals(Me.TaxCodeField, value) <> true) Then
                    Me.TaxCodeField = value
                    Me.RaisePropertyChanged("TaxCode")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Optional. An absent ActorId reads as 0.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=17)>  _
        Friend Property ActorId() As Integer
            Get
                Return Me.ActorIdField
            End Get
            Set
                ' A new request already holds 0, so assigning 0 is silent. Only a different number
                ' stores and raises ActorId.
                If (Me.ActorIdField.Equals(value) <> true) Then
                    Me.ActorIdField = value
                    Me.RaisePropertyChanged("ActorId")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=18)>  _
        Friend Property Fingerprint() As String
            Get
                Return Me.FingerprintField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FingerprintField, value) <> true) Then
                    Me.FingerprintField = value
                    Me.RaisePropertyChanged("Fingerprint")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Members that share an Order value are sorted by name among themselves. A new member
        ''' given Order 19 and named Alpha would come before SqlObjectVersion, while Order 20 or
        ''' higher places it after.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=19)>  _
        Friend Property SqlObjectVersion() As String
            Get
                Return Me.SqlObjectVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SqlObjectVersionField, value) <> true) Then
                    Me.SqlObjectVersionField = value
                    Me.RaisePropertyChanged("SqlObjectVersion")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only from the property setters, never while a message is being read.
        ''' </summary>
        Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Does nothing when no handler is attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Because this is Protected, a derived class can raise PropertyChanged for its own
            ' members. It gets the same sender and the same argument shape as the setters above.
            RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
