' Defines the data contracts for two paged results, one of sales points and one of organizations,
' plus the Image and Contact records that each sales point nests in its own lists. Each page holds
' a Total, an Offset and a Rows list. Every class pairs a private field with a property whose
' setter stores the value and raises PropertyChanged only when the new value differs. Each class
' also has an ExtensionData slot that keeps unknown XML elements, so reading and rewriting an
' object does not drop them. The classes share no state and need no call order; the data contract
' serializer fills them through the same setters.
Option Strict On
Option Explicit On


Namespace b2bSubscriber
    
    ''' <summary>
    ''' Page wrapper for sales points. The DataContract Name and Namespace set the XML element name
    ''' and namespace on the wire, so renaming the Visual Basic class changes nothing in the XML.
    ''' Changing either attribute value does, and then the other side's required elements stop
    ''' matching. DebuggerStepThrough makes the debugger step over these accessors.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ChunkedResultOfSalesPointVhJ2pvVQ", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class ChunkedResultOfSalesPointVhJ2pvVQ
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps this field out of Serializable-based (formatter) serialization, so
        ''' unknown elements survive only through the data contract path. Under a binary formatter,
        ''' ExtensionData comes back as Nothing.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Total, Offset and Rows have no OptionalField mark because all three are required
        ''' members; a binary stream without them is not accepted. On a new instance all three start
        ''' at their defaults (0, 0 and Nothing).
        ''' </summary>
        Private TotalField As Integer
        
        Private OffsetField As Integer
        
        ''' <summary>
        ''' Starts as Nothing, so code reading a freshly constructed page must check Rows before
        ''' iterating it. The class never relates Rows.Count to Total or Offset.
        ''' </summary>
        Private RowsField As System.Collections.Generic.List(Of SalesPoint)
        
        ''' <summary>
        ''' The serializer stores elements it does not recognise here and writes them back out when
        ''' the object is serialized again. The setter raises no PropertyChanged, unlike the data
        ''' properties.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' IsRequired makes deserialization throw SerializationException when the Total element is
        ''' absent. On serialization the element is written even when its value is 0. With no Order
        ''' set, Total sorts ahead of Offset (Order 1) and Rows (Order 2).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Total() As Integer
            Get
                Return Me.TotalField
            End Get
            Set
                ' The comparison suppresses redundant notifications: setting Total to 40 when it
                ' already holds 40 stores nothing and raises nothing, while setting it to 41
                ' stores the value and then raises the event once.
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
                If (Me.OffsetField.Equals(value) <> true) Then
                    Me.OffsetField = value
                    Me.RaisePropertyChanged("Offset")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Rows comes last in the XML because its Order of 2 is the highest in the class. It must
        ''' be present on read, but a nil element still counts as present and leaves Rows as
        ''' Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Rows() As System.Collections.Generic.List(Of SalesPoint)
            Get
                Return Me.RowsField
            End Get
            Set
                ' This is an identity check, not a content check. Calling Rows.Add changes the
                ' list without passing through the setter, so no event is raised. Assigning a
                ' different list with identical contents does raise it.
                If (Object.ReferenceEquals(Me.RowsField, value) <> true) Then
                    Me.RowsField = value
                    Me.RaisePropertyChanged("Rows")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers run synchronously inside the setter that raises them, on the caller's thread.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so only this class or a subclass can raise the event. The caller passes the
        ''' property name, and it must match the property exactly for bindings that listen by name.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Reading the hidden event field into a local first means a handler removed on another
            ' thread between the check and the call cannot leave a Nothing delegate to invoke.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' With no subscribers the delegate is Nothing and the method returns without doing
            ' anything, which is the usual case while the serializer is filling a new object.
            If (Not (propertyChanged) Is Nothing) Then
                ' Every setter assigns its field before calling this, so a handler that reads the
                ' property back sees the new value.
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Sales point record. Its Images and Contacts properties hold the Image and Contact classes
    ''' defined below. Only Id, Name, TaxCode, Sphere and InnerGuid are required on the wire; every
    ''' other member may be missing from incoming XML and then keeps its field default.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="SalesPoint", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class SalesPoint
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private IdField As Integer
        
        ''' <summary>
        ''' OptionalField lets a binary formatter accept a stream without this field. Each field
        ''' marked this way corresponds to a DataMember without IsRequired, while fields left
        ''' unmarked (Id, Name, TaxCode, Sphere, InnerGuid) are the required ones.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CreationDateField As Date
        
        Private NameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FullNameField As String
        
        Private TaxCodeField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RealAddressField As Address
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MailAddressField As String
        
        Private SphereField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SpaceField As DimensionType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ImagesField As System.Collections.Generic.List(Of Image)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ContactsField As System.Collections.Generic.List(Of Contact)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' A Byte holds 0 to 255. With Option Strict On, an Integer must be converted explicitly
        ''' before assignment, and CByte(300) throws OverflowException instead of wrapping.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MapPriorityField As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MapIconTypeField As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MapMarkerTypeField As MarkerType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsHeadOfficeField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SourceField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As StateEnum
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsUserConnectedField As Boolean
        
        ''' <summary>
        ''' Defaults to Guid.Empty. The member is required on read, but an all-zero value still
        ''' passes that check.
        ''' </summary>
        Private InnerGuidField As System.Guid
        
        ''' <summary>
        ''' ULong covers 0 to 18446744073709551615 and cannot be negative, so a signed source value
        ''' needs a checked conversion first.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TSField As ULong
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OrganizationStateField As OrganizationStateEnum
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Id carries no Order, so it is written before every other member of this class. It is
        ''' required, and when left unset it goes out as 0.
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
        
        ''' <summary>
        ''' Not required: an incoming document without CreationDate leaves #1/1/0001 12:00:00 AM.
        ''' Because EmitDefaultValue is left at its default, that minimum date is still written out
        ''' on serialization.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
        Friend Property CreationDate() As Date
            Get
                Return Me.CreationDateField
            End Get
            Set
                ' Date.Equals compares ticks and ignores Kind. Assigning the same instant marked
                ' Utc over one marked Local therefore raises nothing and keeps the old Kind.
                If (Me.CreationDateField.Equals(value) <> true) Then
                    Me.CreationDateField = value
                    Me.RaisePropertyChanged("CreationDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                ' Strings are compared by reference. An equal string built at run time as a
                ' separate instance still triggers the store and the event, while the same
                ' instance does not.
                If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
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
        ''' Required on read, but a nil element satisfies that and leaves TaxCode as Nothing, so
        ''' callers cannot assume a non-empty value.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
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
        
        ''' <summary>
        ''' Only replacing the RealAddress instance raises the event here; changing members inside
        ''' the existing object goes unnoticed by this class.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Friend Property RealAddress() As Address
            Get
                Return Me.RealAddressField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RealAddressField, value) <> true) Then
                    Me.RealAddressField = value
                    Me.RaisePropertyChanged("RealAddress")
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
        
        ''' <summary>
        ''' Sphere is required and, as an Integer, is written as 0 when never assigned. Its Order of
        ''' 7 places it after MailAddress and before Space.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
        Friend Property Sphere() As Integer
            Get
                Return Me.SphereField
            End Get
            Set
                If (Me.SphereField.Equals(value) <> true) Then
                    Me.SphereField = value
                    Me.RaisePropertyChanged("Sphere")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>  _
        Friend Property Space() As DimensionType
            Get
                Return Me.SpaceField
            End Get
            Set
                If (Me.SpaceField.Equals(value) <> true) Then
                    Me.SpaceField = value
                    Me.RaisePropertyChanged("Space")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Same identity rule as the page Rows: adding or removing an Image in place bypasses the
        ''' setter and raises no event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Friend Property Images() As System.Collections.Generic.List(Of Image)
            Get
                Return Me.ImagesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ImagesField, value) <> true) Then
                    Me.ImagesField = value
                    Me.RaisePropertyChanged("Images")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Contacts behaves like Images; only assigning a different list instance raises the event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Friend Property Contacts() As System.Collections.Generic.List(Of Contact)
            Get
                Return Me.ContactsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ContactsField, value) <> true) Then
                    Me.ContactsField = value
                    Me.RaisePropertyChanged("Contacts")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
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
        ''' Byte members serialize as unsigned bytes, so XML values outside 0 to 255 fail to
        ''' deserialize.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
        Friend Property MapPriority() As Byte
            Get
                Return Me.MapPriorityField
            End Get
            Set
                If (Me.MapPriorityField.Equals(value) <> true) Then
                    Me.MapPriorityField = value
                    Me.RaisePropertyChanged("MapPriority")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
        Friend Property MapIconType() As Byte
            Get
                Return Me.MapIconTypeField
            End Get
            Set
                If (Me.MapIconTypeField.Equals(value) <> true) Then
                    Me.MapIconTypeField = value
                    Me.RaisePropertyChanged("MapIconType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Equals on an enum boxes both values and compares them including their type, which is how
        ''' these enum-typed members detect a change.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=14)>  _
        Friend Property MapMarkerType() As MarkerType
            Get
                Return Me.MapMarkerTypeField
            End Get
            Set
                If (Me.MapMarkerTypeField.Equals(value) <> true) Then
                    Me.MapMarkerTypeField = value
                    Me.RaisePropertyChanged("MapMarkerType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=15)>  _
        Friend Property IsHeadOffice() As Boolean
            Get
                Return Me.IsHeadOfficeField
            End Get
            Set
                If (Me.IsHeadOfficeField.Equals(value) <> true) Then
                    Me.IsHeadOfficeField = value
                    Me.RaisePropertyChanged("IsHeadOffice")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=16)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=17)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=18)>  _
        Friend Property IsUserConnected() As Boolean
            Get
                Return Me.IsUserConnectedField
            End Get
            Set
                If (Me.IsUserConnectedField.Equals(value) <> true) Then
                    Me.IsUserConnectedField = value
                    Me.RaisePropertyChanged("IsUserConnected")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Guid.Equals compares all 16 bytes, so any differing byte raises the event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=19)>  _
        Friend Property InnerGuid() As System.Guid
            Get
                Return Me.InnerGuidField
            End Get
            Set
                If (Me.InnerGuidField.Equals(value) <> true) Then
                    Me.InnerGuidField = value
                    Me.RaisePropertyChanged("InnerGuid")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' TS is optional, with Order 20. When never set it is written out as 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=20)>  _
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
        
        ''' <summary>
        ''' With Order 21, OrganizationState is the last element written for a sales point.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=21)>  _
        Friend Property OrganizationState() As OrganizationStateEnum
            Get
                Return Me.OrganizationStateField
            End Get
            Set
                If (Me.OrganizationStateField.Equals(value) <> true) Then
                    Me.OrganizationStateField = value
                    Me.RaisePropertyChanged("OrganizationState")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same guarded raise as in the page wrapper: copy the delegate, skip when Nothing,
        ''' otherwise invoke it synchronously with this instance as sender.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Image record held in SalesPoint.Images. Id, PertainId and Content are required; Description
    ''' and Url may be missing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Image", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Image
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private IdField As Integer
        
        Private PertainIdField As Integer
        
        ''' <summary>
        ''' The byte array is stored as given, not copied; the caller and this object share the same
        ''' array.
        ''' </summary>
        Private ContentField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UrlField As String
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Id and PertainId both have no Order, so they share the default position and sort by
        ''' name. The XML order is Id, PertainId, then Content (2), Description (3) and Url (4).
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
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property PertainId() As Integer
            Get
                Return Me.PertainIdField
            End Get
            Set
                If (Me.PertainIdField.Equals(value) <> true) Then
                    Me.PertainIdField = value
                    Me.RaisePropertyChanged("PertainId")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required on read. A nil element still passes and leaves Content as Nothing, so check for
        ''' Nothing before reading its Length.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Content() As Byte()
            Get
                Return Me.ContentField
            End Get
            Set
                ' Writing into the existing array's elements bypasses the setter, so no event is
                ' raised; only assigning a different array does.
                If (Object.ReferenceEquals(Me.ContentField, value) <> true) Then
                    Me.ContentField = value
                    Me.RaisePropertyChanged("Content")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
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
        ''' Optional with Order 4; a document without Url leaves the field Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Friend Property Url() As String
            Get
                Return Me.UrlField
            End Get
            Set
                If (Object.ReferenceEquals(Me.UrlField, value) <> true) Then
                    Me.UrlField = value
                    Me.RaisePropertyChanged("Url")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Contact record held in SalesPoint.Contacts. Id is its only required member.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Contact", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Contact
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' The only field without OptionalField, in step with Id being the only required member.
        ''' </summary>
        Private IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PhoneNumberField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PositionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AccessLevelField As AccessLevel
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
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
        
        ''' <summary>
        ''' Name, PhoneNumber and Position have no Order, like Id, so the four sort alphabetically
        ''' (Id, Name, PhoneNumber, Position) and AccessLevel, at Order 4, follows them.
        ''' </summary>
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Friend Property PhoneNumber() As String
            Get
                Return Me.PhoneNumberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PhoneNumberField, value) <> true) Then
                    Me.PhoneNumberField = value
                    Me.RaisePropertyChanged("PhoneNumber")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Friend Property Position() As String
            Get
                Return Me.PositionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PositionField, value) <> true) Then
                    Me.PositionField = value
                    Me.RaisePropertyChanged("Position")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Optional: an incoming contact without AccessLevel keeps the enum's zero value in the
        ''' field.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Friend Property AccessLevel() As AccessLevel
            Get
                Return Me.AccessLevelField
            End Get
            Set
                If (Me.AccessLevelField.Equals(value) <> true) Then
                    Me.AccessLevelField = value
                    Me.RaisePropertyChanged("AccessLevel")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Page wrapper for Organization items, built exactly like the sales-point page. It differs
    ''' only in its wire name and in the element type of Rows.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ChunkedResultOfOrganizationVhJ2pvVQ", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class ChunkedResultOfOrganizationVhJ2pvVQ
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private TotalField As Integer
        
        Private OffsetField As Integer
        
        ''' <summary>
        ''' Nothing until assigned. As in the sales-point page, nothing here ties the list's length
        ''' to Total or Offset.
        ''' </summary>
        Private RowsField As System.Collections.Generic.List(Of Organization)
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Required on read and always written, even at 0. Having no Order, it precedes Offset and
        ''' Rows in the XML.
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
                If (Me.OffsetField.Equals(value) <> true) Then
                    Me.OffsetField = value
                    Me.RaisePropertyChanged("Offset")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Rows() As System.Collections.Generic.List(Of Organization)
            Get
                Return Me.RowsField
            End Get
            Set
                ' Reference comparison again: in-place changes to the Organization list raise no
                ' event, while a new list instance does.
                If (Object.ReferenceEquals(Me.RowsField, value) <> true) Then
                    Me.RowsField = value
                    Me.RaisePropertyChanged("Rows")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Guarded raise: a local copy of the handler, a skip when nobody is subscribed, then a
        ''' synchronous call after the field has been updated.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
End Namespace
