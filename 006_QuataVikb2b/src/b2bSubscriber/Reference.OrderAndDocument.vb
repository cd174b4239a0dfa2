' Declares the data contracts exchanged with a remote service under one XML namespace: an Order
' with its OrderDetail lines, a Document with its Signature entries, and
' ChunkedResultOfDocumentVhJ2pvVQ, which wraps a list of Document with two required integers. Each
' class keeps its values in private backing fields and exposes them through Friend properties
' marked as data members. Each class also keeps incoming elements it has no member for in
' ExtensionData, so they are written back on the next serialization. Every data-member setter
' compares the new value with the stored one and only on a difference stores it, then raises
' PropertyChanged with the property name. The wire order of elements comes from the Order values
' and member names in the attributes, not from source order.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

Namespace b2bSubscriber
    
    ''' <summary>
    ''' Contract for an order. DataContractSerializer reads only the DataContract and DataMember
    ''' attributes here; Serializable, OptionalField and NonSerialized matter only to the runtime
    ''' formatters. Members without Order come first, sorted by name, so the element sequence is Id,
    ''' SellerId, then BuyerId (2), CreationDate (3) and so on up to OrderDetails (12). Renaming a
    ''' property or changing Name or the namespace changes the XML the service has to accept.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Order", [Namespace]:="http://www.trade-vendor.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Order
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds elements the serializer read but had no member for, so extra fields sent by the
        ''' service survive a read, modify, write round trip. NonSerialized keeps it out of
        ''' runtime-formatter output, so captured elements are lost when the object travels that
        ''' way.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Fields without OptionalField must be present when a runtime formatter deserializes this
        ''' type. Fields marked OptionalField may be missing from such a stream and then keep their
        ''' type's default value, for example Nothing for strings.
        ''' </summary>
        Private IdField As System.Guid
        
        Private SellerIdField As Integer
        
        Private BuyerIdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CreationDateField As Date
        
        ''' <summary>
        ''' Nullable, so an order can carry no delivery date. EmitDefaultValue keeps its default, so
        ''' Nothing is written as a nil element rather than left out.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DeliveryDateField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModifiedDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalAmountField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CommentField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As AppStateEnum
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' Three states: True, False, or Nothing when the value was never set or arrived as nil.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HasAttachmentField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateChangeCommentField As String
        
        ''' <summary>
        ''' Unlike the fields before it, this one has no OptionalField. The list is never created in
        ''' this class, so it stays Nothing until it is assigned or deserialized, and callers must
        ''' allocate it before adding lines.
        ''' </summary>
        Private OrderDetailsField As System.Collections.Generic.List(Of OrderDetail)
        
        ''' <summary>
        ''' The setter raises no PropertyChanged, because assigning extension data is serializer
        ''' bookkeeping and not a data change. BrowsableAttribute(false) hides the member from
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
        ''' IsRequired makes DataContractSerializer throw a SerializationException when an incoming
        ''' message has no Id element, so a missing key fails at deserialization instead of leaving
        ''' the default Guid in place.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Id() As System.Guid
            Get
                Return Me.IdField
            End Get
            Set
                ' Guid.Equals compares by value, so assigning the same identifier again raises
                ' nothing. Every setter follows the same order of compare, store, then notify, so
                ' handlers already read the new value.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property SellerId() As Integer
            Get
                Return Me.SellerIdField
            End Get
            Set
                If (Me.SellerIdField.Equals(value) <> true) Then
                    Me.SellerIdField = value
                    Me.RaisePropertyChanged("SellerId")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Gaps in Order values are allowed because the serializer only sorts by them. Id and
        ''' SellerId have no Order and are therefore written before BuyerId.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property BuyerId() As Integer
            Get
                Return Me.BuyerIdField
            End Get
            Set
                If (Me.BuyerIdField.Equals(value) <> true) Then
                    Me.BuyerIdField = value
                    Me.RaisePropertyChanged("BuyerId")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Friend Property CreationDate() As Date
            Get
                Return Me.CreationDateField
            End Get
            Set
                ' DateTime.Equals compares ticks only and ignores Kind. Assigning a value with
                ' equal ticks but a different Kind (Utc versus Local) counts as no change, so the
                ' old Kind is kept and no event fires.
                If (Me.CreationDateField.Equals(value) <> true) Then
                    Me.CreationDateField = value
                    Me.RaisePropertyChanged("CreationDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Friend Property DeliveryDate() As System.Nullable(Of Date)
            Get
                Return Me.DeliveryDateField
            End Get
            Set
                ' Nullable Equals returns True when both sides are Nothing or both hold equal
                ' dates. Moving between Nothing and a date, in either direction, counts as a
                ' change and raises the event.
                If (Me.DeliveryDateField.Equals(value) <> true) Then
                    Me.DeliveryDateField = value
                    Me.RaisePropertyChanged("DeliveryDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Friend Property TotalAmount() As Decimal
            Get
                Return Me.TotalAmountField
            End Get
            Set
                ' Decimal.Equals compares numeric value, not scale. Replacing 10.5 with 10.50 is
                ' treated as equal, so the stored value keeps one decimal place and no event
                ' fires.
                If (Me.TotalAmountField.Equals(value) <> true) Then
                    Me.TotalAmountField = value
                    Me.RaisePropertyChanged("TotalAmount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Friend Property Comment() As String
            Get
                Return Me.CommentField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning a different String
                ' instance with the same text, such as one built at run time, stores it and raises
                ' Comment again. Assigning the very same instance, or Nothing over Nothing, does
                ' not.
                If (Object.ReferenceEquals(Me.CommentField, value) <> true) Then
                    Me.CommentField = value
                    Me.RaisePropertyChanged("Comment")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>  _
        Friend Property State() As AppStateEnum
            Get
                Return Me.StateField
            End Get
            Set
                ' Enum Equals compares type and underlying value, so only a different member or a
                ' different raw number counts as a change.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Friend Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                ' Same reference comparison as Comment, so an equal text held in a new string
                ' instance still notifies.
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Friend Property HasAttachment() As System.Nullable(Of Boolean)
            Get
                Return Me.HasAttachmentField
            End Get
            Set
                ' Moving between True, False and Nothing in any direction raises HasAttachment,
                ' while repeating the current state does not.
                If (Me.HasAttachmentField.Equals(value) <> true) Then
                    Me.HasAttachmentField = value
                    Me.RaisePropertyChanged("HasAttachment")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
        Friend Property StateChangeComment() As String
            Get
                Return Me.StateChangeCommentField
            End Get
            Set
                If (Object.ReferenceEquals(Me.StateChangeCommentField, value) <> true) Then
                    Me.StateChangeCommentField = value
                    Me.RaisePropertyChanged("StateChangeComment")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' IsRequired rejects an incoming order with no OrderDetails element. An empty list element
        ''' still passes, so callers can receive an order with zero lines.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=12)>  _
        Friend Property OrderDetails() As System.Collections.Generic.List(Of OrderDetail)
            Get
                Return Me.OrderDetailsField
            End Get
            Set
                ' Only replacing the list instance raises OrderDetails. Adding, removing or
                ' editing items inside the existing list raises nothing here, and changes to an
                ' OrderDetail's own properties are reported only through that item's event.
                If (Object.ReferenceEquals(Me.OrderDetailsField, value) <> true) Then
                    Me.OrderDetailsField = value
                    Me.RaisePropertyChanged("OrderDetails")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Public, unlike the Friend data properties, because it implements INotifyPropertyChanged,
        ''' and binding code reaches it through that interface.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so setters behave the same with or
        ''' without listeners. Handlers run synchronously on the setter's thread before the setter
        ''' returns. Protected lets a derived class raise notifications for members it adds.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' One line of an Order. The element sequence is ProductId and UnitId (no Order, sorted by
    ''' name), then Quantity (2), Price (3) and Amount (4). The first three are required on input,
    ''' while Price and Amount may be missing and then stay zero.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="OrderDetail", [Namespace]:="http://www.trade-vendor.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class OrderDetail
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private ProductIdField As Integer
        
        ''' <summary>
        ''' Short limits the unit identifier to -32768 through 32767. A wire value outside that
        ''' range fails deserialization instead of being truncated.
        ''' </summary>
        Private UnitIdField As Short
        
        ''' <summary>
        ''' Nothing in this class ties Amount to Quantity and Price; each is stored as set. For
        ''' example, Quantity 2 and Price 3.5 leave Amount at 0 until a caller assigns 7.
        ''' </summary>
        Private QuantityField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PriceField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AmountField As Decimal
        
        ''' <summary>
        ''' As in Order, this setter raises no event and the member is hidden from property grids.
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
        Friend Property ProductId() As Integer
            Get
                Return Me.ProductIdField
            End Get
            Set
                ' Integer Equals compares by value, so only a different product number raises
                ' ProductId.
                If (Me.ProductIdField.Equals(value) <> true) Then
                    Me.ProductIdField = value
                    Me.RaisePropertyChanged("ProductId")
                End If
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
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Quantity() As Decimal
            Get
                Return Me.QuantityField
            End Get
            Set
                ' Decimal comparison ignores scale, so 2 and 2.000 count as the same quantity and
                ' raise nothing.
                If (Me.QuantityField.Equals(value) <> true) Then
                    Me.QuantityField = value
                    Me.RaisePropertyChanged("Quantity")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Friend Property Price() As Decimal
            Get
                Return Me.PriceField
            End Get
            Set
                If (Me.PriceField.Equals(value) <> true) Then
                    Me.PriceField = value
                    Me.RaisePropertyChanged("Price")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Friend Property Amount() As Decimal
            Get
                Return Me.AmountField
            End Get
            Set
                ' Amount is only stored here, never recalculated, so callers that change Quantity
                ' or Price must set it themselves if they want it to match.
                If (Me.AmountField.Equals(value) <> true) Then
                    Me.AmountField = value
                    Me.RaisePropertyChanged("Amount")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raises on the caller's thread with the property name passed by the setter, which matches
        ''' the property name exactly, as binding needs.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Wraps one batch of Document rows together with two integers. The element order is Total (no
    ''' Order), Offset (1), then Rows (2), and all three are required, so a response missing any of
    ''' them fails deserialization. Nothing in this class relates Total or Offset to Rows.Count; all
    ''' three values are stored as received.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ChunkedResultOfDocumentVhJ2pvVQ", [Namespace]:="http://www.trade-vendor.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class ChunkedResultOfDocumentVhJ2pvVQ
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' None of the three fields is marked OptionalField, so a runtime-formatter stream must
        ''' contain all of them.
        ''' </summary>
        Private TotalField As Integer
        
        Private OffsetField As Integer
        
        ''' <summary>
        ''' Never allocated here. It is Nothing until assigned or deserialized, and an empty Rows
        ''' element yields an empty list, not Nothing.
        ''' </summary>
        Private RowsField As System.Collections.Generic.List(Of Document)
        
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
        Friend Property Total() As Integer
            Get
                Return Me.TotalField
            End Get
            Set
                ' Integer comparison, so setting the same Total again raises nothing.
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
        Friend Property Rows() As System.Collections.Generic.List(Of Document)
            Get
                Return Me.RowsField
            End Get
            Set
                ' Only replacing the list instance notifies. Appending Documents to the existing
                ' list changes Rows silently.
                If (Object.ReferenceEquals(Me.RowsField, value) <> true) Then
                    Me.RowsField = value
                    Me.RaisePropertyChanged("Rows")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The same notification helper as the other contracts. It is per instance, so each wrapper
        ''' has its own subscribers.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Contract for a document. Id and SenderId come first (no Order, sorted by name), then
    ''' ReceiverId (2), Type (3), Number (4), TotalAmount (5), and so on up to Signatures (13).
    ''' Unlike Order, Description and TotalAmount are required here, so input missing either fails
    ''' deserialization.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Document", [Namespace]:="http://www.trade-vendor.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Document
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private IdField As System.Guid
        
        Private SenderIdField As Integer
        
        Private ReceiverIdField As Integer
        
        Private TypeField As DocumentType
        
        ''' <summary>
        ''' No OptionalField here or on DescriptionField, matching their required data members. A
        ''' runtime-formatter stream without them fails as well.
        ''' </summary>
        Private NumberField As String
        
        Private TotalAmountField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CreationDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModifiedDateField As Date
        
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CommentField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As AppStateEnum
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HasAttachmentField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateChangeCommentField As String
        
        ''' <summary>
        ''' Optional, so a document without signatures may come back with this list still Nothing,
        ''' and callers have to check before iterating.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SignaturesField As System.Collections.Generic.List(Of Signature)
        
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
        Friend Property Id() As System.Guid
            Get
                Return Me.IdField
            End Get
            Set
                ' Value comparison, so the same Guid assigned twice raises Id once at most.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property SenderId() As Integer
            Get
                Return Me.SenderIdField
            End Get
            Set
                If (Me.SenderIdField.Equals(value) <> true) Then
                    Me.SenderIdField = value
                    Me.RaisePropertyChanged("SenderId")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property ReceiverId() As Integer
            Get
                Return Me.ReceiverIdField
            End Get
            Set
                If (Me.ReceiverIdField.Equals(value) <> true) Then
                    Me.ReceiverIdField = value
                    Me.RaisePropertyChanged("ReceiverId")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required, so every incoming document must name its type, and a value the enum contract
        ''' cannot map fails deserialization.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
        Friend Property Type() As DocumentType
            Get
                Return Me.TypeField
            End Get
            Set
                If (Me.TypeField.Equals(value) <> true) Then
                    Me.TypeField = value
                    Me.RaisePropertyChanged("Type")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' IsRequired checks that the element is present, not that it holds text. A nil Number
        ''' element passes and leaves Number as Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
        Friend Property TotalAmount() As Decimal
            Get
                Return Me.TotalAmountField
            End Get
            Set
                ' Decimal comparison ignores scale, as in Order, so 100 and 100.00 count as equal.
                If (Me.TotalAmountField.Equals(value) <> true) Then
                    Me.TotalAmountField = value
                    Me.RaisePropertyChanged("TotalAmount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Friend Property ModifiedDate() As Date
            Get
                Return Me.ModifiedDateField
            End Get
            Set
                ' DateTime comparison ignores Kind, so only a tick difference raises ModifiedDate.
                If (Me.ModifiedDateField.Equals(value) <> true) Then
                    Me.ModifiedDateField = value
                    Me.RaisePropertyChanged("ModifiedDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required here, although the same member is optional on Order. A document without a
        ''' Description element is rejected.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Friend Property State() As AppStateEnum
            Get
                Return Me.StateField
            End Get
            Set
                ' The same enum comparison as Order.State; only a different value raises State.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
        Friend Property StateChangeComment() As String
            Get
                Return Me.StateChangeCommentField
            End Get
            Set
                ' Reference comparison, so a new string instance with equal text still raises
                ' StateChangeComment.
                If (Object.ReferenceEquals(Me.StateChangeCommentField, value) <> true) Then
                    Me.StateChangeCommentField = value
                    Me.RaisePropertyChanged("StateChangeComment")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
        Friend Property Signatures() As System.Collections.Generic.List(Of Signature)
            Get
                Return Me.SignaturesField
            End Get
            Set
                ' Replacing the list raises Signatures, while adding a Signature to the existing
                ' list does not.
                If (Object.ReferenceEquals(Me.SignaturesField, value) <> true) Then
                    Me.SignaturesField = value
                    Me.RaisePropertyChanged("Signatures")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raises synchronously, and a handler that sets another property on this object re-enters
        ''' a setter before the first one returns.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' One signature entry on a Document. The element order is SignerCN (no Order), Date (1), then
    ''' Serial (2), and all three are required. SignerCN and Serial are kept as plain strings; this
    ''' class does not parse or check them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Signature", [Namespace]:="http://www.trade-vendor.example/IntrenetTrade/Admin/"),  _
     System.SerializableAttribute()>  _
    Friend Class Signature
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private SignerCNField As String
        
        Private DateField As Date
        
        Private SerialField As String
        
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
        ''' Required, yet a nil element still yields Nothing, so callers reading SignerCN should
        ''' allow for it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property SignerCN() As String
            Get
                Return Me.SignerCNField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SignerCNField, value) <> true) Then
                    Me.SignerCNField = value
                    Me.RaisePropertyChanged("SignerCN")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Date is a Visual Basic keyword, so the brackets only escape the identifier. The property
        ''' and its data member are still named Date, and the event argument is the plain string
        ''' Date.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
        Friend Property [Date]() As Date
            Get
                Return Me.DateField
            End Get
            Set
                ' DateTime comparison by ticks only, so changing just the Kind of the same instant
                ' neither stores it nor notifies.
                If (Me.DateField.Equals(value) <> true) Then
                    Me.DateField = value
                    Me.RaisePropertyChanged("Date")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property Serial() As String
            Get
                Return Me.SerialField
            End Get
            Set
                ' Reference comparison, so equal text in a new string instance raises Serial
                ' again.
                If (Object.ReferenceEquals(Me.SerialField, value) <> true) Then
                    Me.SerialField = value
                    Me.RaisePropertyChanged("Serial")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Each Signature has its own subscribers, so a handler on a Document sees none of its
        ''' signatures' changes unless it also subscribes to each Signature.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
