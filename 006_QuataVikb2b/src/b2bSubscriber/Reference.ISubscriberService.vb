' Declares the client-side contract for a request-reply SOAP service called through Windows
' Communication Foundation, along with one data-contract enum. A caller gets a Guid from
' StartSession and ends with StopSession. Every data operation in between takes that Guid plus a
' SeqNum value. The contract forbids transport sessions, so this Guid is the only thing tying
' calls together. Large listings and downloads come in pieces: an opening call fixes the filters
' and returns the first chunk, and its NextChunk partner, sending only the session and SeqNum,
' fetches the rest. Uploads run the other way, with an opening call naming the target and
' NextChunk calls sending further ChunkedBytes.
Namespace b2bSubscriber
    
    ''' <summary>
    ''' Friend keeps the contract inside this assembly. SessionMode.NotAllowed means no WCF session
    ''' is set up, so a binding configured to require one cannot be used with this contract.
    ''' ConfigurationName must match the contract attribute of a client endpoint in the application
    ''' configuration, or the channel cannot find its endpoint settings. Each Action and ReplyAction
    ''' string below must match the service's exactly, because the service routes a message by that
    ''' string, not by the method name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://www.quatavik.am/IntrenetTrade/Subscriber/", ConfigurationName:="b2bSubscriber.ISubscriberService", SessionMode:=System.ServiceModel.SessionMode.NotAllowed)>  _
    Friend Interface ISubscriberService
        
        ''' <summary>
        ''' None of the operations here is marked one-way, so a Sub like this one still blocks until
        ''' the reply arrives. Because it returns nothing, a rejected login can only reach the
        ''' caller as a fault exception. It takes a third credential that StartSession does not
        ''' take.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/Authenticate", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AuthenticateResponse")>  _
        Sub Authenticate(ByVal UserName As String, ByVal Password As String, ByVal digipass As String)
        
        ''' <summary>
        ''' Returns the Guid that every later SessionId or sessionId parameter expects. Keep it for
        ''' the life of the session, since no other state links calls on this contract.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/StartSession", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/StartSessionResponse")>  _
        Function StartSession(ByVal UserName As String, ByVal Password As String) As System.Guid
        
        ''' <summary>
        ''' Takes the session Guid but no SeqNum, unlike the data operations. The listing and
        ''' download NextChunk calls identify their stream only through this Guid and SeqNum.
        ''' Stopping the session before reading a stream to its end leaves the client nothing to
        ''' resume it with.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/StopSession", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/StopSessionResponse")>  _
        Sub StopSession(ByVal sessionId As System.Guid)
        
        ''' <summary>
        ''' Needs no session, so it can be called before StartSession, for example to compare the
        ''' service version with what the client expects.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetVersion", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetVersionResponse")>  _
        Function GetVersion() As String
        
        ''' <summary>
        ''' Also sessionless; it returns a plain String, and the client has no way to parse or check
        ''' its format.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIPAddress", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIPAddressResponse")>  _
        Function GetIPAddress() As String
        
        ''' <summary>
        ''' From here on, every operation takes the session Guid and a UInteger SeqNum. A False
        ''' result and a fault are separate outcomes the caller must handle apart.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/IsRobot", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/IsRobotResponse")>  _
        Function IsRobot(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As Boolean
        
        ''' <summary>
        ''' actorId is the same Integer key that the product, price, order and document operations
        ''' take. Passing an id here gives a yes-or-no answer for it before those calls are made.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AccessToActor", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AccessToActorResponse")>  _
        Function AccessToActor(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer) As Boolean
        
        ''' <summary>
        ''' Returns one ActorCombined in a single reply, not chunked; it is the read half of a round
        ''' trip with EditActorCombined.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetActorCombined", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetActorCombinedResponse")>  _
        Function GetActorCombined(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer) As ActorCombined
        
        ''' <summary>
        ''' Takes no actorId parameter, so the object sent must itself identify the actor. Sending
        ''' back an instance fetched with GetActorCombined keeps that identity intact.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/EditActorCombined", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/EditActorCombinedResponse")>  _
        Sub EditActorCombined(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorCombined As ActorCombined)
        
        ''' <summary>
        ''' Sends only the actor id and no date, so the value stored is chosen entirely on the
        ''' service side.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/SetActorLastUpdateDate", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/SetActorLastUpdateDateResponse")>  _
        Sub SetActorLastUpdateDate(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer)
        
        ''' <summary>
        ''' Opens a chunked listing, and all filters are fixed here because GetSalesPointsNextChunk
        ''' accepts none. String filters left as Nothing are sent without a value. How each filter,
        ''' including the Integer Spheres, narrows the result is decided by the service.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetSalesPoints", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetSalesPointsResponse")>  _
        Function GetSalesPoints(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger, ByVal TaxCode As String, ByVal Name As String, ByVal Spheres As Integer, ByVal ShowClosed As Boolean, ByVal Region As String, ByVal City As String, ByVal District As String, ByVal Street As String, ByVal ShowAddresses As Boolean) As ChunkedResultOfSalesPointVhJ2pvVQ
        
        ''' <summary>
        ''' Returns the same chunk type as the opening call, so one loop can handle both replies. No
        ''' filter or position is sent, so how far the listing has gone is tracked per session by
        ''' the service.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetSalesPointsNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetSalesPointsNextChunkResponse")>  _
        Function GetSalesPointsNextChunk(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedResultOfSalesPointVhJ2pvVQ
        
        ''' <summary>
        ''' Single lookup by the Integer sales point id. It is not chunked and needs no prior
        ''' listing call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetSalesPoint", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetSalesPointResponse")>  _
        Function GetSalesPoint(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger, ByVal salesPointId As Integer) As SalesPoint
        
        ''' <summary>
        ''' The tax codes go as a serialized list of strings. The reply is still chunked, so even a
        ''' request for known keys may need GetOrganizationsNextChunk to get every match.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOrganizations", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOrganizationsResponse")>  _
        Function GetOrganizations(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger, ByVal TaxCodes As System.Collections.Generic.List(Of String)) As ChunkedResultOfOrganizationVhJ2pvVQ
        
        ''' <summary>
        ''' Continues the listing opened by GetOrganizations for this session; only the session and
        ''' SeqNum are sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOrganizationsNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOrganizationsNextChunkResponse")>  _
        Function GetOrganizationsNextChunk(ByVal sessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedResultOfOrganizationVhJ2pvVQ
        
        ''' <summary>
        ''' Returns a Short, the same width as the unitId that DeleteUnit takes. Keeping the id as
        ''' Short avoids a narrowing conversion, which would overflow for any Integer above 32767.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddUnit", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddUnitResponse")>  _
        Function AddUnit(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal unit As Unit) As Short
        
        ''' <summary>
        ''' Same parameters and Short result as AddUnit. Whether the call adds or edits is decided
        ''' from the Unit object it receives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddOrEditUnit", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddOrEditUnitResponse")>  _
        Function AddOrEditUnit(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal unit As Unit) As Short
        
        ''' <summary>
        ''' The unit is named by its owning actorId plus the Short id returned by AddUnit or
        ''' AddOrEditUnit.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteUnit", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteUnitResponse")>  _
        Sub DeleteUnit(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal unitId As Short)
        
        ''' <summary>
        ''' Opens a chunked product listing for one actor, filtered by name, code and showClosed.
        ''' Those filters cannot be changed when fetching later chunks.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProducts", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductsResponse")>  _
        Function GetProducts(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal name As String, ByVal code As String, ByVal showClosed As Boolean) As ChunkedResultOfProductVhJ2pvVQ
        
        ''' <summary>
        ''' Continues the product listing opened by GetProducts in this session; it carries no actor
        ''' or filter.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductsNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductsNextChunkResponse")>  _
        Function GetProductsNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedResultOfProductVhJ2pvVQ
        
        ''' <summary>
        ''' Returns the Integer product id that DeleteProduct, ChangeProductState and the
        ''' description, image, price and info calls take as id or productId.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddProduct", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddProductResponse")>  _
        Function AddProduct(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal product As Product) As Integer
        
        ''' <summary>
        ''' Same shape as AddProduct. The Product object sent decides whether a new id is issued or
        ''' an existing record is changed.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddOrEditProduct", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddOrEditProductResponse")>  _
        Function AddOrEditProduct(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal product As Product) As Integer
        
        ''' <summary>
        ''' Needs both the actor and the Integer product id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteProduct", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteProductResponse")>  _
        Sub DeleteProduct(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer)
        
        ''' <summary>
        ''' Takes StateEnum, a different enum from the AppStateEnum used by the order and document
        ''' state changes. Unlike those calls, it has no comment parameter.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/ChangeProductState", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/ChangeProductStateResponse")>  _
        Sub ChangeProductState(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer, ByVal state As StateEnum)
        
        ''' <summary>
        ''' Read half of a round trip with EditProductAdditionalInfo, fetched by actor and product
        ''' id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductAdditionalInfo", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductAdditionalInfoResponse")>  _
        Function GetProductAdditionalInfo(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer) As AdditionalInfo
        
        ''' <summary>
        ''' Takes no productId, so the AdditionalInfo sent must carry the product it belongs to, as
        ''' one fetched with GetProductAdditionalInfo does.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/EditProductAdditionalInfo", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/EditProductAdditionalInfoResponse")>  _
        Sub EditProductAdditionalInfo(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal info As AdditionalInfo)
        
        ''' <summary>
        ''' The description comes back as one String in a single reply, unlike the product image,
        ''' which is chunked.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductDescription", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductDescriptionResponse")>  _
        Function GetProductDescription(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer) As String
        
        ''' <summary>
        ''' Sends the whole description text in one call. Its size is limited by the binding's
        ''' maximum received message size on the service side.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductDescription", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductDescriptionResponse")>  _
        Sub UploadProductDescription(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer, ByVal description As String)
        
        ''' <summary>
        ''' Starts a chunked image upload with the first ChunkedBytes piece, naming the actor and
        ''' product. Later pieces go through UploadProductImageNextChunk. Each call waits for its
        ''' reply, so pieces sent one after another on one thread arrive in order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductImage", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductImageResponse")>  _
        Sub UploadProductImage(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer, ByVal content As ChunkedBytes)
        
        ''' <summary>
        ''' Repeats the productId but not the actorId, so the actor comes only from the opening
        ''' UploadProductImage call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductImageNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductImageNextChunkResponse")>  _
        Sub UploadProductImageNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal productId As Integer, ByVal content As ChunkedBytes)
        
        ''' <summary>
        ''' Returns the first ChunkedBytes piece of the image; further pieces come from
        ''' DownloadProductImageNextChunk.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadProductImage", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadProductImageResponse")>  _
        Function DownloadProductImage(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer) As ChunkedBytes
        
        ''' <summary>
        ''' Only the session and SeqNum are sent. With two image downloads open in one session, the
        ''' service has nothing else to tell them apart.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadProductImageNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadProductImageNextChunkResponse")>  _
        Function DownloadProductImageNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedBytes
        
        ''' <summary>
        ''' Returns every price for the product as one List in a single reply, without chunking. A
        ''' long list must fit within the client binding's maximum received message size.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetPrices", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetPricesResponse")>  _
        Function GetPrices(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As Integer) As System.Collections.Generic.List(Of Price)
        
        ''' <summary>
        ''' Has no separate actor or product parameter, so the Price object must carry them. The
        ''' Integer it returns is the id that DeletePrice takes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddPrice", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddPriceResponse")>  _
        Function AddPrice(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal price As Price) As Integer
        
        ''' <summary>
        ''' Same shape as AddPrice. The Price object sent decides between adding and editing.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddOrEditPrice", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddOrEditPriceResponse")>  _
        Function AddOrEditPrice(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal price As Price) As Integer
        
        ''' <summary>
        ''' Removes a price by actor and the Integer id from AddPrice or AddOrEditPrice.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeletePrice", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeletePriceResponse")>  _
        Sub DeletePrice(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer)
        
        ''' <summary>
        ''' dateFrom and dateTo are nullable, so either can be passed as Nothing and sent without a
        ''' date. What an open bound includes is up to the service. The reply is the first chunk.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingOrders", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingOrdersResponse")>  _
        Function GetIncomingOrders(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal dateFrom As System.Nullable(Of Date), ByVal dateTo As System.Nullable(Of Date)) As ChunkedResultOfOrderVhJ2pvVQ
        
        ''' <summary>
        ''' Continues only the GetIncomingOrders listing. Each order listing has its own NextChunk
        ''' operation, so pair them exactly.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingOrdersNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingOrdersNextChunkResponse")>  _
        Function GetIncomingOrdersNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedResultOfOrderVhJ2pvVQ
        
        ''' <summary>
        ''' Takes no date range, only the actor. Its continuation is
        ''' GetIncomingPendingOrdersNextChunk, not GetIncomingOrdersNextChunk.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingPendingOrders", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingPendingOrdersResponse")>  _
        Function GetIncomingPendingOrders(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer) As ChunkedResultOfOrderVhJ2pvVQ
        
        ''' <summary>
        ''' Continues the pending-orders listing for this session with the same chunk type as the
        ''' other order listings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingPendingOrdersNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingPendingOrdersNextChunkResponse")>  _
        Function GetIncomingPendingOrdersNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedResultOfOrderVhJ2pvVQ
        
        ''' <summary>
        ''' Mirrors GetIncomingOrders with the same nullable date bounds, for the outgoing
        ''' direction.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOutgoingOrders", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOutgoingOrdersResponse")>  _
        Function GetOutgoingOrders(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal dateFrom As System.Nullable(Of Date), ByVal dateTo As System.Nullable(Of Date)) As ChunkedResultOfOrderVhJ2pvVQ
        
        ''' <summary>
        ''' Continues only the GetOutgoingOrders listing.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOutgoingOrdersNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOutgoingOrdersNextChunkResponse")>  _
        Function GetOutgoingOrdersNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedResultOfOrderVhJ2pvVQ
        
        ''' <summary>
        ''' Orders are keyed by Guid, unlike the Integer ids of products, prices and units, and this
        ''' lookup takes no actorId.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOrder", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOrderResponse")>  _
        Function GetOrder(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal id As System.Guid) As Order
        
        ''' <summary>
        ''' Sends a whole Order with no separate actor parameter, so the object carries everything
        ''' the service needs.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/SendOrder", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/SendOrderResponse")>  _
        Sub SendOrder(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal order As Order)
        
        ''' <summary>
        ''' Same shape as SendOrder. Which order is changed follows from the identity inside the
        ''' Order object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UpdateOrder", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UpdateOrderResponse")>  _
        Sub UpdateOrder(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal order As Order)
        
        ''' <summary>
        ''' Needs both the actor and the order's Guid.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteOrder", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteOrderResponse")>  _
        Sub DeleteOrder(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As System.Guid)
        
        ''' <summary>
        ''' Sets an AppStateEnum value together with a free-text comment. Nothing is returned, so a
        ''' refused transition can only surface as a fault.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/ChangeOrderState", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/ChangeOrderStateResponse")>  _
        Sub ChangeOrderState(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As System.Guid, ByVal state As AppStateEnum, ByVal comment As String)
        
        ''' <summary>
        ''' Opens a chunked document listing filtered by type, nullable date bounds and a single
        ''' AppStateEnum parameter named states.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingDocuments", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingDocumentsResponse")>  _
        Function GetIncomingDocuments(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentType As DocumentType, ByVal dateFrom As System.Nullable(Of Date), ByVal dateTo As System.Nullable(Of Date), ByVal states As AppStateEnum) As ChunkedResultOfDocumentVhJ2pvVQ
        
        ''' <summary>
        ''' Continues only the GetIncomingDocuments listing.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingDocumentsNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetIncomingDocumentsNextChunkResponse")>  _
        Function GetIncomingDocumentsNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedResultOfDocumentVhJ2pvVQ
        
        ''' <summary>
        ''' Same filters as GetIncomingDocuments, for the outgoing direction.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOutgoingDocuments", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOutgoingDocumentsResponse")>  _
        Function GetOutgoingDocuments(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentType As DocumentType, ByVal dateFrom As System.Nullable(Of Date), ByVal dateTo As System.Nullable(Of Date), ByVal states As AppStateEnum) As ChunkedResultOfDocumentVhJ2pvVQ
        
        ''' <summary>
        ''' Continues only the GetOutgoingDocuments listing.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOutgoingDocumentsNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetOutgoingDocumentsNextChunkResponse")>  _
        Function GetOutgoingDocumentsNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedResultOfDocumentVhJ2pvVQ
        
        ''' <summary>
        ''' Documents, like orders, are keyed by Guid; this lookup takes no actorId.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetDocument", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetDocumentResponse")>  _
        Function GetDocument(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal id As System.Guid) As Document
        
        ''' <summary>
        ''' The whole Document goes in one call with no separate actor parameter.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/SendDocument", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/SendDocumentResponse")>  _
        Sub SendDocument(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal document As Document)
        
        ''' <summary>
        ''' Same shape as SendDocument; the Document object identifies what is updated.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UpdateDocument", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UpdateDocumentResponse")>  _
        Sub UpdateDocument(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal document As Document)
        
        ''' <summary>
        ''' Needs the actor and the document Guid.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteDocument", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteDocumentResponse")>  _
        Sub DeleteDocument(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As System.Guid)
        
        ''' <summary>
        ''' Same pattern as ChangeOrderState: an AppStateEnum value plus a comment, with no result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/ChangeDocumentState", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/ChangeDocumentStateResponse")>  _
        Sub ChangeDocumentState(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As System.Guid, ByVal state As AppStateEnum, ByVal comment As String)
        
        ''' <summary>
        ''' Returns an Integer of the kind that the document upload and download calls take as
        ''' attachmentId. Content can therefore only be uploaded once this call has produced an id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddDocumentAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddDocumentAttachmentResponse")>  _
        Function AddDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal attachment As Attachment) As Integer
        
        ''' <summary>
        ''' Changes the attachment's own data; content bytes go through UploadDocumentAttachment
        ''' instead.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/EditDocumentAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/EditDocumentAttachmentResponse")>  _
        Sub EditDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal attachment As Attachment)
        
        ''' <summary>
        ''' Returns all attachment records of one document in a single List, not chunked.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetDocumentAttachments", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetDocumentAttachmentsResponse")>  _
        Function GetDocumentAttachments(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentId As System.Guid) As System.Collections.Generic.List(Of Attachment)
        
        ''' <summary>
        ''' Names the attachment by its Integer id and actor only, with no document Guid.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteDocumentAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteDocumentAttachmentResponse")>  _
        Sub DeleteDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer)
        
        ''' <summary>
        ''' Starts a chunked content upload for an attachment that already exists, identified by
        ''' document Guid and attachment id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadDocumentAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadDocumentAttachmentResponse")>  _
        Sub UploadDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentId As System.Guid, ByVal attachmentId As Integer, ByVal content As ChunkedBytes)
        
        ''' <summary>
        ''' Repeats documentId and attachmentId but drops actorId, which comes only from the opening
        ''' call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadDocumentAttachmentNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadDocumentAttachmentNextChunkResponse")>  _
        Sub UploadDocumentAttachmentNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal documentId As System.Guid, ByVal attachmentId As Integer, ByVal content As ChunkedBytes)
        
        ''' <summary>
        ''' Returns the first piece of the attachment content; the rest comes from
        ''' DownloadDocumentAttachmentNextChunk.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadDocumentAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadDocumentAttachmentResponse")>  _
        Function DownloadDocumentAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal documentId As System.Guid, ByVal attachmentId As Integer) As ChunkedBytes
        
        ''' <summary>
        ''' Only the session and SeqNum are sent, so one download should be read to its end before
        ''' another is started in the same session.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadDocumentAttachmentNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadDocumentAttachmentNextChunkResponse")>  _
        Function DownloadDocumentAttachmentNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedBytes
        
        ''' <summary>
        ''' Product counterpart of AddDocumentAttachment. The Integer returned is the attachmentId
        ''' that the product upload and download calls need.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddProductAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/AddProductAttachmentResponse")>  _
        Function AddProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal attachment As Attachment) As Integer
        
        ''' <summary>
        ''' Edits the attachment's data; its content is uploaded separately.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/EditProductAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/EditProductAttachmentResponse")>  _
        Sub EditProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal attachment As Attachment)
        
        ''' <summary>
        ''' Here productId is a Guid, while the product operations above use an Integer id. The
        ''' reply is one List of attachments, not chunked.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductAttachments", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/GetProductAttachmentsResponse")>  _
        Function GetProductAttachments(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As System.Guid) As System.Collections.Generic.List(Of Attachment)
        
        ''' <summary>
        ''' Removes a product attachment by actor and Integer id alone.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteProductAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DeleteProductAttachmentResponse")>  _
        Sub DeleteProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal id As Integer)
        
        ''' <summary>
        ''' Opens a chunked upload for an existing product attachment, naming the product by Guid.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductAttachmentResponse")>  _
        Sub UploadProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As System.Guid, ByVal attachmentId As Integer, ByVal content As ChunkedBytes)
        
        ''' <summary>
        ''' Repeats the product Guid and attachment id without the actorId.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductAttachmentNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/UploadProductAttachmentNextChunkResponse")>  _
        Sub UploadProductAttachmentNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal productId As System.Guid, ByVal attachmentId As Integer, ByVal content As ChunkedBytes)
        
        ''' <summary>
        ''' Returns the first content piece of a product attachment; further pieces come from
        ''' DownloadProductAttachmentNextChunk.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadProductAttachment", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadProductAttachmentResponse")>  _
        Function DownloadProductAttachment(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger, ByVal actorId As Integer, ByVal productId As System.Guid, ByVal attachmentId As Integer) As ChunkedBytes
        
        ''' <summary>
        ''' Carries only the session and SeqNum, like the other download continuations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadProductAttachmentNextChunk", ReplyAction:="http://www.quatavik.am/IntrenetTrade/Subscriber/ISubscriberService/DownloadProductAttachmentNextChunkResponse")>  _
        Function DownloadProductAttachmentNextChunk(ByVal SessionId As System.Guid, ByVal SeqNum As UInteger) As ChunkedBytes
    End Interface
    
    ''' <summary>
    ''' The contract name and namespace set here must match the service's schema, or incoming values
    ''' of this enum will not deserialize. Its namespace differs from the one used by the service
    ''' contract above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MarkerType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum MarkerType As Integer
        
        ''' <summary>
        ''' Brackets are needed because Default is a Visual Basic keyword. Zero is the value an
        ''' unset MarkerType field holds.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Default] = 0
        
        ''' <summary>
        ''' EnumMember makes the value travel as its member name, so Blue is sent as the text Blue,
        ''' not the number 1.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Blue = 1
        
        ''' <summary>
        ''' Because names go on the wire, renumbering Green would not change what is sent, but
        ''' renaming it would.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Green = 2
        
        ''' <summary>
        ''' A name the other side does not list, such as one added later on only one side, fails
        ''' deserialization there.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Yellow = 3
        
        ''' <summary>
        ''' The Integer values still matter inside the client, for example when a MarkerType is
        ''' stored or cast from a number.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Grey = 4
        
        ''' <summary>
        ''' An Integer with no member, such as 9 cast to MarkerType, has no name to send and fails
        ''' when serialized.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Black = 5
        
        ''' <summary>
        ''' Members are listed with explicit values so their numbers stay fixed if the order of
        ''' lines changes.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        White = 6
        
        ''' <summary>
        ''' Like the others, Purple must be matched by name in the service's schema for round trips
        ''' to succeed.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Purple = 7
        
        ''' <summary>
        ''' Orange, at 8, is the largest value; any new member must also exist on the service side
        ''' before it is sent.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Orange = 8
    End Enum
    
End Namespace
