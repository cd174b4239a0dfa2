' Defines the data contracts that DataContractSerializer reads and writes: per-type document
' statistics and their result wrapper, a chunked product list with a subclass that adds a Guid,
' and products with their units. Every member sits in a private backing field behind a Friend
' property. Each setter stores a new value and raises PropertyChanged only when the value differs,
' comparing value types with Equals and strings and lists with ReferenceEquals. Each root class
' keeps an ExtensionDataObject, so elements the contract does not know survive a read-then-write
' round trip. DataMember Order fixes the element order on the wire, and a payload that lacks an
' IsRequired member fails to deserialize.
Imports System.Runtime.Serialization

Namespace b2b
''' <summary>
''' Holds one statistics row: a DocumentType, an AppStateEnum and a Count. All three are required
''' and written in that order: Type has no explicit Order, so it comes before State at 1 and Count
''' at 2. The Serializable mark also lets formatter-based serializers persist the instance.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute(Name:="DocumentStatistics", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute()> _
Class DocumentStatistics
    Inherits System.Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Holds elements present in an incoming payload but unknown to this contract. NonSerialized
    ''' keeps it out of formatter-based serialization, so that extra data is carried only through
    ''' DataContractSerializer round trips.
    ''' </summary>
    <System.NonSerializedAttribute()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    Private TypeField As DocumentType
    
    ''' <summary>
    ''' Compared by enum value in the setter, so reassigning the current member raises nothing.
    ''' </summary>
    Private StateField As AppStateEnum
    
    Private CountField As Integer
    
    <Global.System.ComponentModel.BrowsableAttribute(false)> _
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            ' Assigned with no change check and no notification, unlike the data members; the
            ' serializer fills it while reading when extra elements arrive.
            Me.extensionDataField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Friend Property Type() As DocumentType
        Get
            Return Me.TypeField
        End Get
        Set
            ' Equals on the enum compares by value. Setting the value it already holds does
            ' nothing, while switching to a different member raises exactly one PropertyChanged
            ' named Type.
            If (Me.TypeField.Equals(value) <> true) Then
                Me.TypeField = value
                ' This literal must match the property name exactly, because listeners look the
                ' property up by this string. Renaming the property without updating the literal
                ' silently breaks notifications.
                Me.RaisePropertyChanged("Type")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Friend Property State() As AppStateEnum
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
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
    Friend Property Count() As Integer
        Get
            Return Me.CountField
        End Get
        Set
            ' Integer Equals: setting Count from 5 to 5 raises nothing, while setting it from 5 to
            ' 6 raises one Count notification.
            If (Me.CountField.Equals(value) <> true) Then
                Me.CountField = value
                Me.RaisePropertyChanged("Count")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Raised synchronously on the setting thread, after the backing field is updated, so handlers
    ''' already read the new value.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' RaiseEvent does nothing when no handler is attached, so the setters need no null check.
        ' Each call allocates fresh event args that carry only the property name.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

 _
<System.Runtime.Serialization.DataContractAttribute(Name:="DocumentStatisticsResult", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute()> _
Class DocumentStatisticsResult
    Inherits System.Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Wraps an Integer SourceQuench and a list of DocumentStatistics rows. Both are required, and
    ''' SourceQuench is written before Data.
    ''' </summary>
    <System.NonSerializedAttribute()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    Private SourceQuenchField As Integer
    
    ''' <summary>
    ''' May be Nothing or empty; IsRequired only demands that the element appear in the payload, not
    ''' that it hold any rows.
    ''' </summary>
    Private DataField As System.Collections.Generic.List(Of DocumentStatistics)
    
    <Global.System.ComponentModel.BrowsableAttribute(false)> _
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Friend Property SourceQuench() As Integer
        Get
            Return Me.SourceQuenchField
        End Get
        Set
            ' Value comparison on the Integer; an unchanged value raises no SourceQuench
            ' notification.
            If (Me.SourceQuenchField.Equals(value) <> true) Then
                Me.SourceQuenchField = value
                Me.RaisePropertyChanged("SourceQuench")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Friend Property Data() As System.Collections.Generic.List(Of DocumentStatistics)
        Get
            Return Me.DataField
        End Get
        Set
            ' Compares references. Adding or removing rows in the existing list raises nothing;
            ' only assigning a different list instance notifies Data, even when its contents are
            ' equal.
            If (Object.ReferenceEquals(Me.DataField, value) <> true) Then
                Me.DataField = value
                Me.RaisePropertyChanged("Data")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

 _
<System.Runtime.Serialization.DataContractAttribute(Name:="ChunkedResultOfProductVhJ2pvVQ", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute(), _
 System.Runtime.Serialization.KnownTypeAttribute(GetType(ChunkedResultExtOfProduct))> _
Class ChunkedResultOfProductVhJ2pvVQ
    Inherits System.Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Holds one slice of products as Total, Offset and Rows, all required and in that order. The
    ''' KnownType entry on this class registers ChunkedResultExtOfProduct, so a payload carrying
    ''' that derived type can be read where this base type is declared. Without that entry, reading
    ''' the subclass would fail.
    ''' </summary>
    <System.NonSerializedAttribute()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Nothing here ties Total, Offset and the Rows count together; whoever fills the object
    ''' decides how they relate.
    ''' </summary>
    Private TotalField As Integer
    
    Private OffsetField As Integer
    
    Private RowsField As System.Collections.Generic.List(Of Product)
    
    <Global.System.ComponentModel.BrowsableAttribute(false)> _
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Friend Property Total() As Integer
        Get
            Return Me.TotalField
        End Get
        Set
            ' Setting Total to the value it already holds, for example 40 to 40, raises no
            ' notification.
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
            ' Same rule for Offset: a notification is raised only when the new Integer differs
            ' from the stored one.
            If (Me.OffsetField.Equals(value) <> true) Then
                Me.OffsetField = value
                Me.RaisePropertyChanged("Offset")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
    Friend Property Rows() As System.Collections.Generic.List(Of Product)
        Get
            Return Me.RowsField
        End Get
        Set
            ' Reference check: changing items inside the current list raises nothing, and
            ' assigning a new list notifies Rows even when its items are the same.
            If (Object.ReferenceEquals(Me.RowsField, value) <> true) Then
                Me.RowsField = value
                Me.RaisePropertyChanged("Rows")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' Protected, so ChunkedResultExtOfProduct raises its Id notification through this same
        ' method and event.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

 _
<System.Runtime.Serialization.DataContractAttribute(Name:="ChunkedResultExtOfProduct", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Public/"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute()> _
Class ChunkedResultExtOfProduct
    Inherits ChunkedResultOfProductVhJ2pvVQ
    
    ''' <summary>
    ''' Adds a required Guid Id to the base slice. As a derived data contract, its Id element is
    ''' written after all base members (Total, Offset, Rows). It is declared in a different XML
    ''' namespace from its base, and its element carries that namespace.
    ''' </summary>
    Private IdField As System.Guid
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Friend Property Id() As System.Guid
        Get
            Return Me.IdField
        End Get
        Set
            ' Guid Equals compares the full value, so assigning a Guid equal to the current one
            ' raises no Id notification.
            If (Me.IdField.Equals(value) <> true) Then
                Me.IdField = value
                Me.RaisePropertyChanged("Id")
            End If
        End Set
    End Property
End Class

 _
<System.Runtime.Serialization.DataContractAttribute(Name:="Product", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute()> _
Class Product
    Inherits System.Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Describes a product. Id, ActorId, CPA, Code, Name, IsService and WebAccess are required;
    ''' FullName, Category, State, TS, the three Has flags, Guid and Units are optional, with Order
    ''' running 0 through 15. OptionalField on a backing field lets a formatter stream that lacks
    ''' that field still deserialize, leaving the field's default value.
    ''' </summary>
    <System.NonSerializedAttribute()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    Private IdField As Integer
    
    Private ActorIdField As Integer
    
    Private CPAField As String
    
    Private CodeField As String
    
    Private NameField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FullNameField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CategoryField As String
    
    ''' <summary>
    ''' IsService and WebAccess are required members and carry no OptionalField mark, so a payload
    ''' must supply both.
    ''' </summary>
    Private IsServiceField As Boolean
    
    Private WebAccessField As Boolean
    
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private StateField As StateEnum
    
    ''' <summary>
    ''' Unsigned 64-bit, so values above Long.MaxValue are valid here and overflow if converted to
    ''' Long elsewhere; an absent element leaves 0.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private TSField As ULong
    
    ''' <summary>
    ''' The three Has flags are Nullable Booleans with three states. When the element is absent they
    ''' keep Nothing, which is distinct from an explicit False.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private HasImageField As System.Nullable(Of Boolean)
    
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private HasDescriptionField As System.Nullable(Of Boolean)
    
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private HasAttachmentField As System.Nullable(Of Boolean)
    
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private GuidField As System.Guid
    
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private UnitsField As System.Collections.Generic.List(Of ProductUnit)
    
    <Global.System.ComponentModel.BrowsableAttribute(false)> _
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
            ' The Integer Id uses value comparison, unlike the Guid member further down, which is
            ' a separate field with its own notification name.
            If (Me.IdField.Equals(value) <> true) Then
                Me.IdField = value
                Me.RaisePropertyChanged("Id")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Friend Property ActorId() As Integer
        Get
            Return Me.ActorIdField
        End Get
        Set
            If (Me.ActorIdField.Equals(value) <> true) Then
                Me.ActorIdField = value
                Me.RaisePropertyChanged("ActorId")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
    Friend Property CPA() As String
        Get
            Return Me.CPAField
        End Get
        Set
            ' String setters compare references, not text. Assigning a new string with the same
            ' characters still raises CPA, while reassigning the same instance does not.
            If (Object.ReferenceEquals(Me.CPAField, value) <> true) Then
                Me.CPAField = value
                Me.RaisePropertyChanged("CPA")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
    Friend Property Code() As String
        Get
            Return Me.CodeField
        End Get
        Set
            If (Object.ReferenceEquals(Me.CodeField, value) <> true) Then
                Me.CodeField = value
                Me.RaisePropertyChanged("Code")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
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
    ''' Optional because IsRequired is absent, so a payload without FullName leaves the field
    ''' Nothing.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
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
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
    Friend Property Category() As String
        Get
            Return Me.CategoryField
        End Get
        Set
            If (Object.ReferenceEquals(Me.CategoryField, value) <> true) Then
                Me.CategoryField = value
                Me.RaisePropertyChanged("Category")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Friend Property IsService() As Boolean
        Get
            Return Me.IsServiceField
        End Get
        Set
            ' Boolean Equals: a change from False to True raises IsService once, and setting True
            ' again raises nothing.
            If (Me.IsServiceField.Equals(value) <> true) Then
                Me.IsServiceField = value
                Me.RaisePropertyChanged("IsService")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
    Friend Property WebAccess() As Boolean
        Get
            Return Me.WebAccessField
        End Get
        Set
            If (Me.WebAccessField.Equals(value) <> true) Then
                Me.WebAccessField = value
                Me.RaisePropertyChanged("WebAccess")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Optional enum: when absent, State keeps its default, the enum's zero-valued member.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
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
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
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
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
    Friend Property HasImage() As System.Nullable(Of Boolean)
        Get
            Return Me.HasImageField
        End Get
        Set
            ' Nullable Equals treats Nothing as equal to Nothing and a value as equal to the same
            ' value, but Nothing and False differ. Going from Nothing to False therefore raises
            ' HasImage.
            If (Me.HasImageField.Equals(value) <> true) Then
                Me.HasImageField = value
                Me.RaisePropertyChanged("HasImage")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
    Friend Property HasDescription() As System.Nullable(Of Boolean)
        Get
            Return Me.HasDescriptionField
        End Get
        Set
            If (Me.HasDescriptionField.Equals(value) <> true) Then
                Me.HasDescriptionField = value
                Me.RaisePropertyChanged("HasDescription")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
    Friend Property HasAttachment() As System.Nullable(Of Boolean)
        Get
            Return Me.HasAttachmentField
        End Get
        Set
            If (Me.HasAttachmentField.Equals(value) <> true) Then
                Me.HasAttachmentField = value
                Me.RaisePropertyChanged("HasAttachment")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=14)>  _
    Friend Property Guid() As System.Guid
        Get
            Return Me.GuidField
        End Get
        Set
            ' Separate from the Integer Id; both exist on Product and notify under different
            ' names, Id and Guid.
            If (Me.GuidField.Equals(value) <> true) Then
                Me.GuidField = value
                Me.RaisePropertyChanged("Guid")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=15)>  _
    Friend Property Units() As System.Collections.Generic.List(Of ProductUnit)
        Get
            Return Me.UnitsField
        End Get
        Set
            ' Reference check on the list: editing Units in place raises nothing, so listeners see
            ' a change only when a new list is assigned.
            If (Object.ReferenceEquals(Me.UnitsField, value) <> true) Then
                Me.UnitsField = value
                Me.RaisePropertyChanged("Units")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

 _
<System.Runtime.Serialization.DataContractAttribute(Name:="ProductUnit", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute()> _
Class ProductUnit
    Inherits System.Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' A unit entry listed in Product.Units. UnitId and Name are required; HasFraction, IsDefault
    ''' and BarCodes are optional and follow in that order.
    ''' </summary>
    <System.NonSerializedAttribute()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    Private UnitIdField As Short
    
    Private NameField As String
    
    ''' <summary>
    ''' A plain Boolean rather than Nullable, so a missing element reads as False and cannot be told
    ''' apart from an explicit False. The same holds for IsDefault.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private HasFractionField As Boolean
    
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private IsDefaultField As Boolean
    
    ''' <summary>
    ''' Stays Nothing when the element is absent, so callers must handle a missing list as well as
    ''' an empty one.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private BarCodesField As System.Collections.Generic.List(Of String)
    
    <Global.System.ComponentModel.BrowsableAttribute(false)> _
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Friend Property UnitId() As Short
        Get
            Return Me.UnitIdField
        End Get
        Set
            ' Short comparison by value; setting the same UnitId again raises nothing.
            If (Me.UnitIdField.Equals(value) <> true) Then
                Me.UnitIdField = value
                Me.RaisePropertyChanged("UnitId")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Friend Property Name() As String
        Get
            Return Me.NameField
        End Get
        Set
            ' Reference comparison, as with the other string setters: an equal but distinct string
            ' instance still notifies Name.
            If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                Me.NameField = value
                Me.RaisePropertyChanged("Name")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
    Friend Property HasFraction() As Boolean
        Get
            Return Me.HasFractionField
        End Get
        Set
            If (Me.HasFractionField.Equals(value) <> true) Then
                Me.HasFractionField = value
                Me.RaisePropertyChanged("HasFraction")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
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
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
    Friend Property BarCodes() As System.Collections.Generic.List(Of String)
        Get
            Return Me.BarCodesField
        End Get
        Set
            ' Assigning a new list notifies BarCodes; adding codes to the current list does not.
            If (Object.ReferenceEquals(Me.BarCodesField, value) <> true) Then
                Me.BarCodesField = value
                Me.RaisePropertyChanged("BarCodes")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

 _
<System.Runtime.Serialization.DataContractAttribute(Name:="Unit", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute()> _
Class Unit
    Inherits System.Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' A standalone unit definition with Id, Name and ActorId, all required. Id and Name carry no
    ''' Order, so they come before ActorId at Order 2, and between themselves they are written
    ''' alphabetically, Id before Name.
    ''' </summary>
    <System.NonSerializedAttribute()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' A Short, the same type as ProductUnit.UnitId.
    ''' </summary>
    Private IdField As Short
    
    Private NameField As String
    
    Private ActorIdField As Integer
    
    <Global.System.ComponentModel.BrowsableAttribute(false)> _
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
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
            ' Value comparison on the Short; an unchanged Id raises nothing.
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
            ' Integer comparison; only a different ActorId raises a notification.
            If (Me.ActorIdField.Equals(value) <> true) Then
                Me.ActorIdField = value
                Me.RaisePropertyChanged("ActorId")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' Used by all three setters here, each passing its own property name.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
