Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization

Namespace b2bSubscriber
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Product", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Partial Friend Class Product
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private IdField As Integer
        
        Private ActorIdField As Integer
        
        Private CPAField As String
        
        Private CodeField As String
        
        Private NameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FullNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CategoryField As String
        
        Private IsServiceField As Boolean
        
        Private WebAccessField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As QuataVik.b2b.b2bSubscriber.StateEnum
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TSField As ULong
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HasImageField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HasDescriptionField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HasAttachmentField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GuidField As System.Guid
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UnitsField As System.Collections.Generic.List(Of QuataVik.b2b.b2bSubscriber.ProductUnit)
        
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Friend Property State() As QuataVik.b2b.b2bSubscriber.StateEnum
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
                If (Me.GuidField.Equals(value) <> true) Then
                    Me.GuidField = value
                    Me.RaisePropertyChanged("Guid")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=15)>  _
        Friend Property Units() As System.Collections.Generic.List(Of QuataVik.b2b.b2bSubscriber.ProductUnit)
            Get
                Return Me.UnitsField
            End Get
            Set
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ProductUnit", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Partial Friend Class ProductUnit
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private UnitIdField As Short
        
        Private NameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HasFractionField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsDefaultField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BarCodesField As System.Collections.Generic.List(Of String)
        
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AdditionalInfo", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Partial Friend Class AdditionalInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ImageField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ImageUrlField As String
        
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Friend Property Image() As Byte()
            Get
                Return Me.ImageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ImageField, value) <> true) Then
                    Me.ImageField = value
                    Me.RaisePropertyChanged("Image")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Friend Property ImageUrl() As String
            Get
                Return Me.ImageUrlField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ImageUrlField, value) <> true) Then
                    Me.ImageUrlField = value
                    Me.RaisePropertyChanged("ImageUrl")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ChunkedBytes", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Partial Friend Class ChunkedBytes
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private TotalField As Integer
        
        Private OffsetField As Integer
        
        Private ContentField() As Byte
        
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
        Friend Property Content() As Byte()
            Get
                Return Me.ContentField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ContentField, value) <> true) Then
                    Me.ContentField = value
                    Me.RaisePropertyChanged("Content")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ChunkedResultOfOrderVhJ2pvVQ", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Partial Friend Class ChunkedResultOfOrderVhJ2pvVQ
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private TotalField As Integer
        
        Private OffsetField As Integer
        
        Private RowsField As System.Collections.Generic.List(Of QuataVik.b2b.b2bSubscriber.Order)
        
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
        Friend Property Rows() As System.Collections.Generic.List(Of QuataVik.b2b.b2bSubscriber.Order)
            Get
                Return Me.RowsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RowsField, value) <> true) Then
                    Me.RowsField = value
                    Me.RaisePropertyChanged("Rows")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
