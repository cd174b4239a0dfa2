' Holds the subscriber service's attachment data contract and a WCF client whose every operation
' passes its arguments unchanged to the ClientBase channel and returns the channel's result, with
' no checks, retries or conversions. StartSession returns a Guid, and most operations take a
' session Guid first, then a caller-supplied UInteger SeqNum and usually an actor id. Large reads
' are chunked: a first call carries the filters, and NextChunk calls then pass only the session
' and sequence number. Uploads pair a first call with NextChunk calls that repeat the target ids.
' Exceptions and service errors from the channel propagate straight to the caller.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Runtime.Serialization

Namespace b2bSubscriber
    
    ''' <summary>
    ''' Data contract for an attachment as the service expects it. The Name and Namespace must match
    ''' the service exactly, or the serializer will not recognize the element. It is Friend; the
    ''' public QuataVik.b2b.Attachment reaches it through the constructor at the end of the class.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Attachment", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Class Attachment
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps binary serialization of this Serializable type from writing the
        ''' unknown data kept for data-contract round trips.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private IdField As Integer
        
        Private PertainIdField As System.Guid
        
        Private FileNameField As String
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept data lacking this field; the three
        ''' fields above without it must be present.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ContentLenghtField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SignaturesField As System.Collections.Generic.List(Of Signature)
        
        ''' <summary>
        ''' Keeps data members the service sent that this contract does not declare, so they are
        ''' written back when the same object is sent again; Browsable(false) hides it from property
        ''' grids.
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
        ''' Id and PertainId carry no Order, so the serializer writes them first, alphabetically.
        ''' FileName, ContentLenght, Description and Signatures follow by Order 2 to 5. IsRequired
        ''' makes deserialization fail when the element is absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                ' Notification fires only on a real change: setting Id to 7 when it already holds
                ' 7 raises nothing.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Friend Property PertainId() As System.Guid
            Get
                Return Me.PertainIdField
            End Get
            Set
                ' Guid comparison is by value, so assigning an equal Guid obtained elsewhere
                ' raises no event.
                If (Me.PertainIdField.Equals(value) <> true) Then
                    Me.PertainIdField = value
                    Me.RaisePropertyChanged("PertainId")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
        Friend Property FileName() As String
            Get
                Return Me.FileNameField
            End Get
            Set
                ' String setters compare references, not text: an equal but separately built
                ' string still raises PropertyChanged, while the same instance, or Nothing over
                ' Nothing, does not.
                If (Object.ReferenceEquals(Me.FileNameField, value) <> true) Then
                    Me.FileNameField = value
                    Me.RaisePropertyChanged("FileName")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Not required, so a message without it leaves the Integer default of zero.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Friend Property ContentLenght() As Integer
            Get
                Return Me.ContentLenghtField
            End Get
            Set
                If (Me.ContentLenghtField.Equals(value) <> true) Then
                    Me.ContentLenghtField = value
                    Me.RaisePropertyChanged("ContentLenght")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Friend Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                ' Optional as well; when absent from a message the description stays Nothing.
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The list is kept by reference, and notification fires only when a different list object
        ''' is assigned, not when items are added to or removed from the current one.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Friend Property Signatures() As System.Collections.Generic.List(Of Signature)
            Get
                Return Me.SignaturesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SignaturesField, value) <> true) Then
                    Me.SignaturesField = value
                    Me.RaisePropertyChanged("Signatures")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' With no handler attached RaiseEvent does nothing, so the setters work before anyone
        ''' subscribes, including during the constructor below.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
        
        ''' <summary>
        ''' Copies Id, Description and FileName from the public attachment, which must not be
        ''' Nothing; ContentLenght and Signatures keep their defaults. DataContractSerializer does
        ''' not run constructors, so instances arriving from the service never pass through here.
        ''' </summary>
        Friend Sub New(ByVal p As QuataVik.b2b.Attachment, ByVal documentId As System.Guid)
            Id = p.Id
            Description = p.Description
            FileName = p.FileName
            ' PertainId comes from the argument rather than from p, so the caller decides which
            ' document the copy is tied to.
            PertainId = documentId
        End Sub
    End Class
    
    ''' <summary>
    ''' Implements the service contract by delegation: each member calls the same-named operation on
    ''' MyBase.Channel, which ClientBase builds from the endpoint chosen at construction.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Friend Class SubscriberServiceClient
        Inherits System.ServiceModel.ClientBase(Of QuataVik.b2b.b2bSubscriber.ISubscriberService)
        Implements QuataVik.b2b.b2bSubscriber.ISubscriberService
        
        ''' <summary>
        ''' Uses the single endpoint for this contract in the hosting process's configuration file;
        ''' construction fails if that file defines none or several for the contract.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks the named endpoint element from configuration and takes both binding and address
        ''' from it.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the named endpoint's binding but sends to remoteAddress instead of the configured
        ''' address.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, with the address already parsed into an EndpointAddress.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file at all, since the caller supplies both binding and address.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' A Sub, so the outcome reaches the caller only as an exception from the channel; digipass
        ''' travels as given beside the user name and password.
        ''' </summary>
        Public Sub Authenticate(ByVal UserName As String, ByVal Password As String, ByVal digipass As String) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.Authenticate
            MyBase.Channel.Authenticate(UserName, Password, digipass)
        End Sub
        
        ''' <summary>
        ''' Returns a Guid; most operations below take a session Guid as their first argument, and
        ''' StopSession takes one to end it.
        ''' </summary>
        Public Function StartSession(ByVal UserName As String, ByVal Password As String) As System.Guid Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.StartSession
            Return MyBase.Channel.StartSession(UserName, Password)
        End Function
        
        ''' <summary>
        ''' Ends only the session named by the Guid; this client and its channel are not closed
        ''' here.
        ''' </summary>
        Public Sub StopSession(ByVal sessionId As System.Guid) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.StopSession
            MyBase.Channel.StopSession(sessionId)
        End Sub
        
        ''' <summary>
        ''' Takes no session or sequence number, unlike the data operations further down.
        ''' </summary>
        Public Function GetVersion() As String Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetVersion
            Return MyBase.Channel.GetVersion
        End Function
        
        ''' <summary>
        ''' Returns the service's string unchanged; nothing here parses it into an address type.
        ''' </summary>
        Public Function GetIPAddress() As String Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetIPAddress
            Return MyBase.Channel.GetIPAddress
        End Function
        
        ''' <summary>
        ''' SeqNum is forwarded untouched here and in every call below; this client neither
        ''' generates nor checks it, so its value is wholly up to the caller.
        ''' </summary>
        Public Function IsRobot(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As Boolean Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.IsRobot
            Return MyBase.Channel.IsRobot(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Returns the service's Boolean for this actor and session on each call; nothing is cached
        ''' on the client side.
        ''' </summary>
        Public Function AccessToActor(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer) As Boolean Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AccessToActor
            Return MyBase.Channel.AccessToActor(SessionId, SeqNum, actorId)
        End Function
        
        ''' <summary>
        ''' Returns an ActorCombined of the same type EditActorCombined accepts, so a read, modify
        ''' and write round trip uses one object.
        ''' </summary>
        Public Function GetActorCombined(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer) As QuataVik.b2b.b2bSubscriber.ActorCombined Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetActorCombined
            Return MyBase.Channel.GetActorCombined(sessionId, SeqNum, actorId)
        End Function
        
        ''' <summary>
        ''' The object is serialized whole, so every data member it holds is sent, not just the
        ''' changed ones.
        ''' </summary>
        Public Sub EditActorCombined(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorCombined As QuataVik.b2b.b2bSubscriber.ActorCombined) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.EditActorCombined
            MyBase.Channel.EditActorCombined(SessionId, SeqNum, actorCombined)
        End Sub
        
        ''' <summary>
        ''' No date argument is passed, so any timestamp recorded comes from the service side.
        ''' </summary>
        Public Sub SetActorLastUpdateDate(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.SetActorLastUpdateDate
            MyBase.Channel.SetActorLastUpdateDate(SessionId, SeqNum, actorId)
        End Sub
        
        ''' <summary>
        ''' Starts a chunked query: the filters go only in this call, Spheres travels as a plain
        ''' Integer, and string filters are sent as given, Nothing included.
        ''' </summary>
        Public Function GetSalesPoints(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger, ByVal TaxCode As String, ByVal Name As String, ByVal Spheres As Integer, ByVal ShowClosed As Boolean, ByVal Region As String, ByVal City As String, ByVal District As String, ByVal Street As String, ByVal ShowAddresses As Boolean) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfSalesPointVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetSalesPoints
            Return MyBase.Channel.GetSalesPoints(sessionId, SeqNum, TaxCode, Name, Spheres, ShowClosed, Region, City, District, Street, ShowAddresses)
        End Function
        
        ''' <summary>
        ''' Has no filter arguments, so the query it continues can be known only from the session on
        ''' the service side; it returns the same chunked type as GetSalesPoints.
        ''' </summary>
        Public Function GetSalesPointsNextChunk(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfSalesPointVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetSalesPointsNextChunk
            Return MyBase.Channel.GetSalesPointsNextChunk(sessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Fetches a single sales point by Integer id, without chunking.
        ''' </summary>
        Public Function GetSalesPoint(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger, ByVal salesPointId As Integer) As QuataVik.b2b.b2bSubscriber.SalesPoint Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetSalesPoint
            Return MyBase.Channel.GetSalesPoint(sessionId, SeqNum, salesPointId)
        End Function
        
        ''' <summary>
        ''' The whole list of tax codes is serialized into this one call as it stands at call time.
        ''' </summary>
        Public Function GetOrganizations(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger, ByVal TaxCodes As System.Collections.Generic.List(Of String)) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfOrganizationVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetOrganizations
            Return MyBase.Channel.GetOrganizations(sessionId, SeqNum, TaxCodes)
        End Function
        
        ''' <summary>
        ''' Continues GetOrganizations with only session and sequence number, returning the same
        ''' chunked type.
        ''' </summary>
        Public Function GetOrganizationsNextChunk(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfOrganizationVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetOrganizationsNextChunk
            Return MyBase.Channel.GetOrganizationsNextChunk(sessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Returns a Short, the type DeleteUnit takes as unitId; no separate actorId is passed
        ''' here, unlike DeleteUnit.
        ''' </summary>
        Public Function AddUnit(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal unit As QuataVik.b2b.b2bSubscriber.Unit) As Short Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AddUnit
            Return MyBase.Channel.AddUnit(SessionId, SeqNum, unit)
        End Function
        
        ''' <summary>
        ''' Same signature and Short result as AddUnit; the operation name is the only difference
        ''' visible on the client.
        ''' </summary>
        Public Function AddOrEditUnit(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal unit As QuataVik.b2b.b2bSubscriber.Unit) As Short Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AddOrEditUnit
            Return MyBase.Channel.AddOrEditUnit(SessionId, SeqNum, unit)
        End Function
        
        ''' <summary>
        ''' Identifies the unit by actorId together with its Short id.
        ''' </summary>
        Public Sub DeleteUnit(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal unitId As Short) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DeleteUnit
            MyBase.Channel.DeleteUnit(SessionId, SeqNum, actorId, unitId)
        End Sub
        
        ''' <summary>
        ''' Starts a chunked product query for one actor; name, code and showClosed are filters sent
        ''' only in this first call.
        ''' </summary>
        Public Function GetProducts(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal name As String, ByVal code As String, ByVal showClosed As Boolean) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfProductVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetProducts
            Return MyBase.Channel.GetProducts(SessionId, SeqNum, actorId, name, code, showClosed)
        End Function
        
        ''' <summary>
        ''' Continues GetProducts with only session and sequence number, returning the same chunked
        ''' type.
        ''' </summary>
        Public Function GetProductsNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfProductVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetProductsNextChunk
            Return MyBase.Channel.GetProductsNextChunk(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Returns an Integer, the type DeleteProduct and ChangeProductState take as id and the
        ''' image, description and price calls take as productId.
        ''' </summary>
        Public Function AddProduct(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal product As QuataVik.b2b.b2bSubscriber.Product) As Integer Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AddProduct
            Return MyBase.Channel.AddProduct(SessionId, SeqNum, product)
        End Function
        
        ''' <summary>
        ''' Same signature and Integer result as AddProduct.
        ''' </summary>
        Public Function AddOrEditProduct(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal product As QuataVik.b2b.b2bSubscriber.Product) As Integer Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AddOrEditProduct
            Return MyBase.Channel.AddOrEditProduct(SessionId, SeqNum, product)
        End Function
        
        ''' <summary>
        ''' Identifies the product by actorId and its Integer id.
        ''' </summary>
        Public Sub DeleteProduct(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DeleteProduct
            MyBase.Channel.DeleteProduct(SessionId, SeqNum, actorId, id)
        End Sub
        
        ''' <summary>
        ''' Takes a StateEnum, a different enum from the AppStateEnum used for orders and documents.
        ''' </summary>
        Public Sub ChangeProductState(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer, ByVal state As QuataVik.b2b.b2bSubscriber.StateEnum) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.ChangeProductState
            MyBase.Channel.ChangeProductState(SessionId, SeqNum, actorId, id, state)
        End Sub
        
        ''' <summary>
        ''' AdditionalInfo is read here and written by EditProductAdditionalInfo, apart from the
        ''' Product object itself.
        ''' </summary>
        Public Function GetProductAdditionalInfo(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer) As QuataVik.b2b.b2bSubscriber.AdditionalInfo Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetProductAdditionalInfo
            Return MyBase.Channel.GetProductAdditionalInfo(SessionId, SeqNum, actorId, productId)
        End Function
        
        ''' <summary>
        ''' No productId argument is passed here, unlike GetProductAdditionalInfo, so info is the
        ''' only other input.
        ''' </summary>
        Public Sub EditProductAdditionalInfo(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal info As QuataVik.b2b.b2bSubscriber.AdditionalInfo) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.EditProductAdditionalInfo
            MyBase.Channel.EditProductAdditionalInfo(SessionId, SeqNum, actorId, info)
        End Sub
        
        ''' <summary>
        ''' The description travels as one String in both directions, unlike the product image,
        ''' which is chunked.
        ''' </summary>
        Public Function GetProductDescription(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer) As String Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetProductDescription
            Return MyBase.Channel.GetProductDescription(SessionId, SeqNum, actorId, productId)
        End Function
        
        Public Sub UploadProductDescription(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer, ByVal description As String) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UploadProductDescription
            MyBase.Channel.UploadProductDescription(SessionId, SeqNum, actorId, productId, description)
        End Sub
        
        ''' <summary>
        ''' Sends the first ChunkedBytes of an image; later pieces go through
        ''' UploadProductImageNextChunk.
        ''' </summary>
        Public Sub UploadProductImage(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer, ByVal content As QuataVik.b2b.b2bSubscriber.ChunkedBytes) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UploadProductImage
            MyBase.Channel.UploadProductImage(SessionId, SeqNum, actorId, productId, content)
        End Sub
        
        ''' <summary>
        ''' Repeats productId but drops actorId, so later pieces are tied to the upload only by
        ''' session and product.
        ''' </summary>
        Public Sub UploadProductImageNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal productId As Integer, ByVal content As QuataVik.b2b.b2bSubscriber.ChunkedBytes) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UploadProductImageNextChunk
            MyBase.Channel.UploadProductImageNextChunk(SessionId, SeqNum, productId, content)
        End Sub
        
        ''' <summary>
        ''' Returns the first ChunkedBytes; the rest come from DownloadProductImageNextChunk, which
        ''' takes no product id.
        ''' </summary>
        Public Function DownloadProductImage(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer) As QuataVik.b2b.b2bSubscriber.ChunkedBytes Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DownloadProductImage
            Return MyBase.Channel.DownloadProductImage(SessionId, SeqNum, actorId, productId)
        End Function
        
        ''' <summary>
        ''' Continues the image download with only session and sequence number.
        ''' </summary>
        Public Function DownloadProductImageNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedBytes Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DownloadProductImageNextChunk
            Return MyBase.Channel.DownloadProductImageNextChunk(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Returns every price for the product as one List, with no chunking.
        ''' </summary>
        Public Function GetPrices(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer) As System.Collections.Generic.List(Of QuataVik.b2b.b2bSubscriber.Price) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetPrices
            Return MyBase.Channel.GetPrices(SessionId, SeqNum, actorId, productId)
        End Function
        
        ''' <summary>
        ''' Returns an Integer, the type DeletePrice takes as id; no actorId is passed here, unlike
        ''' DeletePrice.
        ''' </summary>
        Public Function AddPrice(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal price As QuataVik.b2b.b2bSubscriber.Price) As Integer Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AddPrice
            Return MyBase.Channel.AddPrice(SessionId, SeqNum, price)
        End Function
        
        ''' <summary>
        ''' Same signature and Integer result as AddPrice.
        ''' </summary>
        Public Function AddOrEditPrice(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal price As QuataVik.b2b.b2bSubscriber.Price) As Integer Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AddOrEditPrice
            Return MyBase.Channel.AddOrEditPrice(SessionId, SeqNum, price)
        End Function
        
        Public Sub DeletePrice(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DeletePrice
            MyBase.Channel.DeletePrice(SessionId, SeqNum, actorId, id)
        End Sub
        
        ''' <summary>
        ''' Both dates are Nullable; passing Nothing sends no value for that bound instead of a
        ''' default date.
        ''' </summary>
        Public Function GetIncomingOrders(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal dateFrom As System.Nullable(Of Date), ByVal dateTo As System.Nullable(Of Date)) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfOrderVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetIncomingOrders
            Return MyBase.Channel.GetIncomingOrders(SessionId, SeqNum, actorId, dateFrom, dateTo)
        End Function
        
        ''' <summary>
        ''' Continues GetIncomingOrders with only session and sequence number.
        ''' </summary>
        Public Function GetIncomingOrdersNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfOrderVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetIncomingOrdersNextChunk
            Return MyBase.Channel.GetIncomingOrdersNextChunk(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Has no date range, unlike GetIncomingOrders, yet returns the same chunked order type and
        ''' has its own NextChunk call.
        ''' </summary>
        Public Function GetIncomingPendingOrders(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfOrderVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetIncomingPendingOrders
            Return MyBase.Channel.GetIncomingPendingOrders(SessionId, SeqNum, actorId)
        End Function
        
        Public Function GetIncomingPendingOrdersNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfOrderVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetIncomingPendingOrdersNextChunk
            Return MyBase.Channel.GetIncomingPendingOrdersNextChunk(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Mirrors GetIncomingOrders, with the same Nullable date bounds.
        ''' </summary>
        Public Function GetOutgoingOrders(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal dateFrom As System.Nullable(Of Date), ByVal dateTo As System.Nullable(Of Date)) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfOrderVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetOutgoingOrders
            Return MyBase.Channel.GetOutgoingOrders(SessionId, SeqNum, actorId, dateFrom, dateTo)
        End Function
        
        Public Function GetOutgoingOrdersNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfOrderVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetOutgoingOrdersNextChunk
            Return MyBase.Channel.GetOutgoingOrdersNextChunk(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Looks up an order by its Guid without an actorId, while DeleteOrder and ChangeOrderState
        ''' require one.
        ''' </summary>
        Public Function GetOrder(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal id As System.Guid) As QuataVik.b2b.b2bSubscriber.Order Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetOrder
            Return MyBase.Channel.GetOrder(SessionId, SeqNum, id)
        End Function
        
        ''' <summary>
        ''' Sends the whole Order and returns nothing, so no id assigned by the service comes back
        ''' from this call.
        ''' </summary>
        Public Sub SendOrder(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal order As QuataVik.b2b.b2bSubscriber.Order) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.SendOrder
            MyBase.Channel.SendOrder(SessionId, SeqNum, order)
        End Sub
        
        Public Sub UpdateOrder(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal order As QuataVik.b2b.b2bSubscriber.Order) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UpdateOrder
            MyBase.Channel.UpdateOrder(SessionId, SeqNum, order)
        End Sub
        
        ''' <summary>
        ''' Identifies the order by actorId and its Guid.
        ''' </summary>
        Public Sub DeleteOrder(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As System.Guid) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DeleteOrder
            MyBase.Channel.DeleteOrder(SessionId, SeqNum, actorId, id)
        End Sub
        
        ''' <summary>
        ''' The comment string is forwarded as given alongside the new AppStateEnum value.
        ''' </summary>
        Public Sub ChangeOrderState(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As System.Guid, ByVal state As QuataVik.b2b.b2bSubscriber.AppStateEnum, ByVal comment As String) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.ChangeOrderState
            MyBase.Channel.ChangeOrderState(SessionId, SeqNum, actorId, id, state, comment)
        End Sub
        
        ''' <summary>
        ''' states is a single AppStateEnum value forwarded as given; documentType and the Nullable
        ''' dates are filters sent only in this first call.
        ''' </summary>
        Public Function GetIncomingDocuments(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentType As QuataVik.b2b.b2bSubscriber.DocumentType, ByVal dateFrom As System.Nullable(Of Date), ByVal dateTo As System.Nullable(Of Date), ByVal states As QuataVik.b2b.b2bSubscriber.AppStateEnum) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfDocumentVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetIncomingDocuments
            Return MyBase.Channel.GetIncomingDocuments(SessionId, SeqNum, actorId, documentType, dateFrom, dateTo, states)
        End Function
        
        ''' <summary>
        ''' Continues GetIncomingDocuments with only session and sequence number.
        ''' </summary>
        Public Function GetIncomingDocumentsNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfDocumentVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetIncomingDocumentsNextChunk
            Return MyBase.Channel.GetIncomingDocumentsNextChunk(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Mirrors GetIncomingDocuments with the same filter arguments.
        ''' </summary>
        Public Function GetOutgoingDocuments(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentType As QuataVik.b2b.b2bSubscriber.DocumentType, ByVal dateFrom As System.Nullable(Of Date), ByVal dateTo As System.Nullable(Of Date), ByVal states As QuataVik.b2b.b2bSubscriber.AppStateEnum) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfDocumentVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetOutgoingDocuments
            Return MyBase.Channel.GetOutgoingDocuments(SessionId, SeqNum, actorId, documentType, dateFrom, dateTo, states)
        End Function
        
        ''' <summary>
        ''' Continues GetOutgoingDocuments with only session and sequence number.
        ''' </summary>
        Public Function GetOutgoingDocumentsNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedResultOfDocumentVhJ2pvVQ Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetOutgoingDocumentsNextChunk
            Return MyBase.Channel.GetOutgoingDocumentsNextChunk(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Looks up a document by its Guid with no actorId, like GetOrder.
        ''' </summary>
        Public Function GetDocument(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal id As System.Guid) As QuataVik.b2b.b2bSubscriber.Document Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetDocument
            Return MyBase.Channel.GetDocument(SessionId, SeqNum, id)
        End Function
        
        Public Sub SendDocument(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal document As QuataVik.b2b.b2bSubscriber.Document) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.SendDocument
            MyBase.Channel.SendDocument(SessionId, SeqNum, document)
        End Sub
        
        Public Sub UpdateDocument(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal document As QuataVik.b2b.b2bSubscriber.Document) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UpdateDocument
            MyBase.Channel.UpdateDocument(SessionId, SeqNum, document)
        End Sub
        
        ''' <summary>
        ''' Identifies the document by actorId and its Guid, as DeleteOrder does for orders.
        ''' </summary>
        Public Sub DeleteDocument(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As System.Guid) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DeleteDocument
            MyBase.Channel.DeleteDocument(SessionId, SeqNum, actorId, id)
        End Sub
        
        ''' <summary>
        ''' Same shape as ChangeOrderState, applied to documents.
        ''' </summary>
        Public Sub ChangeDocumentState(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As System.Guid, ByVal state As QuataVik.b2b.b2bSubscriber.AppStateEnum, ByVal comment As String) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.ChangeDocumentState
            MyBase.Channel.ChangeDocumentState(SessionId, SeqNum, actorId, id, state, comment)
        End Sub
        
        ''' <summary>
        ''' Returns an Integer, the type UploadDocumentAttachment and DownloadDocumentAttachment
        ''' take as attachmentId and DeleteDocumentAttachment takes as id.
        ''' </summary>
        Public Function AddDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal attachment As QuataVik.b2b.b2bSubscriber.Attachment) As Integer Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AddDocumentAttachment
            Return MyBase.Channel.AddDocumentAttachment(SessionId, SeqNum, actorId, attachment)
        End Function
        
        ''' <summary>
        ''' Sends the whole attachment object and returns nothing.
        ''' </summary>
        Public Sub EditDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal attachment As QuataVik.b2b.b2bSubscriber.Attachment) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.EditDocumentAttachment
            MyBase.Channel.EditDocumentAttachment(SessionId, SeqNum, actorId, attachment)
        End Sub
        
        ''' <summary>
        ''' Returns the document's attachments as one List, keyed by the document Guid, without
        ''' chunking.
        ''' </summary>
        Public Function GetDocumentAttachments(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentId As System.Guid) As System.Collections.Generic.List(Of QuataVik.b2b.b2bSubscriber.Attachment) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetDocumentAttachments
            Return MyBase.Channel.GetDocumentAttachments(SessionId, SeqNum, actorId, documentId)
        End Function
        
        Public Sub DeleteDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DeleteDocumentAttachment
            MyBase.Channel.DeleteDocumentAttachment(SessionId, SeqNum, actorId, id)
        End Sub
        
        ''' <summary>
        ''' The first upload call names actor, document and attachment; the pieces after it go to
        ''' UploadDocumentAttachmentNextChunk.
        ''' </summary>
        Public Sub UploadDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentId As System.Guid, ByVal attachmentId As Integer, ByVal content As QuataVik.b2b.b2bSubscriber.ChunkedBytes) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UploadDocumentAttachment
            MyBase.Channel.UploadDocumentAttachment(SessionId, SeqNum, actorId, documentId, attachmentId, content)
        End Sub
        
        ''' <summary>
        ''' Repeats documentId and attachmentId but not actorId.
        ''' </summary>
        Public Sub UploadDocumentAttachmentNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal documentId As System.Guid, ByVal attachmentId As Integer, ByVal content As QuataVik.b2b.b2bSubscriber.ChunkedBytes) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UploadDocumentAttachmentNextChunk
            MyBase.Channel.UploadDocumentAttachmentNextChunk(SessionId, SeqNum, documentId, attachmentId, content)
        End Sub
        
        ''' <summary>
        ''' Returns the first piece; DownloadDocumentAttachmentNextChunk continues with only session
        ''' and sequence number.
        ''' </summary>
        Public Function DownloadDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentId As System.Guid, ByVal attachmentId As Integer) As QuataVik.b2b.b2bSubscriber.ChunkedBytes Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DownloadDocumentAttachment
            Return MyBase.Channel.DownloadDocumentAttachment(SessionId, SeqNum, actorId, documentId, attachmentId)
        End Function
        
        Public Function DownloadDocumentAttachmentNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedBytes Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DownloadDocumentAttachmentNextChunk
            Return MyBase.Channel.DownloadDocumentAttachmentNextChunk(SessionId, SeqNum)
        End Function
        
        ''' <summary>
        ''' Mirrors AddDocumentAttachment for products, returning an Integer attachment id.
        ''' </summary>
        Public Function AddProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal attachment As QuataVik.b2b.b2bSubscriber.Attachment) As Integer Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.AddProductAttachment
            Return MyBase.Channel.AddProductAttachment(SessionId, SeqNum, actorId, attachment)
        End Function
        
        Public Sub EditProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal attachment As QuataVik.b2b.b2bSubscriber.Attachment) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.EditProductAttachment
            MyBase.Channel.EditProductAttachment(SessionId, SeqNum, actorId, attachment)
        End Sub
        
        ''' <summary>
        ''' productId is a Guid here and in the other product attachment calls, while the product,
        ''' image, description and price calls use Integer product ids.
        ''' </summary>
        Public Function GetProductAttachments(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As System.Guid) As System.Collections.Generic.List(Of QuataVik.b2b.b2bSubscriber.Attachment) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.GetProductAttachments
            Return MyBase.Channel.GetProductAttachments(SessionId, SeqNum, actorId, productId)
        End Function
        
        Public Sub DeleteProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DeleteProductAttachment
            MyBase.Channel.DeleteProductAttachment(SessionId, SeqNum, actorId, id)
        End Sub
        
        ''' <summary>
        ''' First call of a product attachment upload, naming actor, product and attachment.
        ''' </summary>
        Public Sub UploadProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As System.Guid, ByVal attachmentId As Integer, ByVal content As QuataVik.b2b.b2bSubscriber.ChunkedBytes) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UploadProductAttachment
            MyBase.Channel.UploadProductAttachment(SessionId, SeqNum, actorId, productId, attachmentId, content)
        End Sub
        
        ''' <summary>
        ''' Like the document variant, repeats productId and attachmentId but drops actorId.
        ''' </summary>
        Public Sub UploadProductAttachmentNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal productId As System.Guid, ByVal attachmentId As Integer, ByVal content As QuataVik.b2b.b2bSubscriber.ChunkedBytes) Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.UploadProductAttachmentNextChunk
            MyBase.Channel.UploadProductAttachmentNextChunk(SessionId, SeqNum, productId, attachmentId, content)
        End Sub
        
        ''' <summary>
        ''' Returns the first ChunkedBytes of the product attachment.
        ''' </summary>
        Public Function DownloadProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As System.Guid, ByVal attachmentId As Integer) As QuataVik.b2b.b2bSubscriber.ChunkedBytes Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DownloadProductAttachment
            Return MyBase.Channel.DownloadProductAttachment(SessionId, SeqNum, actorId, productId, attachmentId)
        End Function
        
        ''' <summary>
        ''' Continues the download started by DownloadProductAttachment with only session and
        ''' sequence number.
        ''' </summary>
        Public Function DownloadProductAttachmentNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As QuataVik.b2b.b2bSubscriber.ChunkedBytes Implements QuataVik.b2b.b2bSubscriber.ISubscriberService.DownloadProductAttachmentNextChunk
            Return MyBase.Channel.DownloadProductAttachmentNextChunk(SessionId, SeqNum)
        End Function
    End Class
End Namespace
