' Defines the XML message types and a SOAP client for a web service that imports payment orders,
' reports their status and serves postbox messages. The Io classes are plain property bags that
' XmlSerializer turns into and out of request and response XML. Their array properties are written
' as repeated elements. PostboxService sends two operations, each callable synchronously, through
' a Begin/End pair, or through an event-based Async method whose outcome reaches the caller as a
' CompletedEventArgs object. Each event args class keeps the raw result array from the call and
' unwraps its first item only when Result is read, after rethrowing any stored error.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.mygemini.com/schemas/mygemini")>  _
Partial Public Class ImportBatchPaymentOrderRequestIo
    Inherits AbstractIo
    
    ''' <summary>
    ''' Request body for importing several orders against one debit account. It inherits AbstractIo,
    ''' so the XML also carries any members that base type declares. The anonymous-type mapping
    ''' makes it the inline type of its element rather than a named schema type.
    ''' </summary>
    Private debitAccountIdentificationField As AccountIdentificationIo
    
    Private batchNameField As String
    
    ''' <summary>
    ''' Each item is written as its own paymentOrder element directly under the request, with no
    ''' wrapping array element; an array left as Nothing writes no paymentOrder elements.
    ''' </summary>
    Private paymentOrderField() As PaymentOrderIo
    
    Public Property debitAccountIdentification() As AccountIdentificationIo
        Get
            Return Me.debitAccountIdentificationField
        End Get
        Set
            Me.debitAccountIdentificationField = value
        End Set
    End Property
    
    Public Property batchName() As String
        Get
            Return Me.batchNameField
        End Get
        Set
            Me.batchNameField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute("paymentOrder")>  _
    Public Property paymentOrder() As PaymentOrderIo()
        Get
            Return Me.paymentOrderField
        End Get
        Set
            Me.paymentOrderField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.mygemini.com/schemas/mygemini")>  _
Partial Public Class GetPaymentOrderStatusResponseIo
    
    ''' <summary>
    ''' Reply to a status query; status is kept as free text, and the single-order and batch results
    ''' sit in separate members that this class reads and sets independently of each other.
    ''' </summary>
    Private statusField As String
    
    Private singlePaymentDataField As PaymentStatusDataIo
    
    ''' <summary>
    ''' Filled from repeated batchPaymentData elements with no wrapper; test for Nothing before
    ''' looping when a reply may carry none.
    ''' </summary>
    Private batchPaymentDataField() As PaymentStatusDataIo
    
    Public Property status() As String
        Get
            Return Me.statusField
        End Get
        Set
            Me.statusField = value
        End Set
    End Property
    
    Public Property singlePaymentData() As PaymentStatusDataIo
        Get
            Return Me.singlePaymentDataField
        End Get
        Set
            Me.singlePaymentDataField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute("batchPaymentData")>  _
    Public Property batchPaymentData() As PaymentStatusDataIo()
        Get
            Return Me.batchPaymentDataField
        End Get
        Set
            Me.batchPaymentDataField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class ImportSinglePaymentOrdersCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Object array produced by the service call; the operation's return value sits at index 0.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend, so only code in this assembly builds these args, handing the call's error, cancel
    ''' flag and caller state to the base class.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As ImportSinglePaymentOrdersResponseIo
        Get
            ' Throws before the cast when the call failed (the stored error wrapped in a
            ' TargetInvocationException) or was cancelled (InvalidOperationException). A failure
            ' therefore surfaces when Result is read, not when the event fires.
            Me.RaiseExceptionIfNecessary
            ' Throws InvalidCastException if the first item is not this response type.
            Return CType(Me.results(0),ImportSinglePaymentOrdersResponseIo)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class ImportBatchPaymentOrderCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the batch import call's results; Result below unwraps index 0 the same way as for
    ''' single imports.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As ImportBatchPaymentOrderResponseIo
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),ImportBatchPaymentOrderResponseIo)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class GetPaymentOrderStatusCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the status query's results; index 0 is the GetPaymentOrderStatusResponseIo.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As GetPaymentOrderStatusResponseIo
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),GetPaymentOrderStatusResponseIo)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="PostboxServiceBinding", [Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AbstractIo))>  _
Partial Public Class PostboxService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion callback for event-based GetMessagesFromPostbox calls, created on first use and
    ''' reused by every later call from this instance.
    ''' </summary>
    Private GetMessagesFromPostboxOperationCompleted As System.Threading.SendOrPostCallback
    
    Private AcknowledgePostboxMessagesOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' After construction the instance is ready for calls; set Url first to reach a server other
    ''' than the default.
    ''' </summary>
    Public Sub New()
        MyBase.New
        ' ServicePointManager is process-wide, so creating any PostboxService limits every HTTPS
        ' connection the application opens afterwards to TLS 1.2.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Me.Url = "http://localhost:8080/dbi/dbiService"
    End Sub
    
    ''' <summary>
    ''' Raised once per GetMessagesFromPostboxAsync call when it finishes, and only if a handler is
    ''' attached at that moment.
    ''' </summary>
    Public Event GetMessagesFromPostboxCompleted As GetMessagesFromPostboxCompletedEventHandler
    
    Public Event AcknowledgePostboxMessagesCompleted As AcknowledgePostboxMessagesCompletedEventHandler
    
    ''' <summary>
    ''' Wrapped literal style: messageType travels as a child of GetPostboxMessagesRequestIo, and
    ''' the repeated messages elements inside GetPostboxMessagesResponseIo become the returned
    ''' array.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mygemini.com/schemas/mygemini/GetMessagesFromPostbox", RequestElementName:="GetPostboxMessagesRequestIo", RequestNamespace:="http://www.mygemini.com/schemas/mygemini", ResponseElementName:="GetPostboxMessagesResponseIo", ResponseNamespace:="http://www.mygemini.com/schemas/mygemini", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetMessagesFromPostbox(ByVal messageType As String) As <System.Xml.Serialization.XmlElementAttribute("messages")> PostboxMessageIo()
        ' Invoke finds the SOAP settings through the method name given, so it must stay equal to
        ' this method's name; the Object array lists the arguments in signature order.
        Dim results() As Object = Me.Invoke("GetMessagesFromPostbox", New Object() {messageType})
        ' Invoke returns the return value first, followed by any out values.
        Return CType(results(0),PostboxMessageIo())
    End Function
    
    ''' <summary>
    ''' Returns at once; callback runs when the reply arrives, and EndGetMessagesFromPostbox must
    ''' then be called to get the messages.
    ''' </summary>
    Public Function BeginGetMessagesFromPostbox(ByVal messageType As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("GetMessagesFromPostbox", New Object() {messageType}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Takes the IAsyncResult from BeginGetMessagesFromPostbox on this instance; any error from the
    ''' call is thrown here.
    ''' </summary>
    Public Function EndGetMessagesFromPostbox(ByVal asyncResult As System.IAsyncResult) As PostboxMessageIo()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),PostboxMessageIo())
    End Function
    
    ''' <summary>
    ''' Passes Nothing as userState; use the two-argument overload to tag the call.
    ''' </summary>
    Public Overloads Sub GetMessagesFromPostboxAsync(ByVal messageType As String)
        Me.GetMessagesFromPostboxAsync(messageType, Nothing)
    End Sub
    
    ''' <summary>
    ''' userState comes back in the completed event args and names this call to CancelAsync, so give
    ''' each concurrent call its own value.
    ''' </summary>
    Public Overloads Sub GetMessagesFromPostboxAsync(ByVal messageType As String, ByVal userState As Object)
        If (Me.GetMessagesFromPostboxOperationCompleted Is Nothing) Then
            Me.GetMessagesFromPostboxOperationCompleted = AddressOf Me.OnGetMessagesFromPostboxOperationCompleted
        End If
        ' Returns immediately. OnGetMessagesFromPostboxOperationCompleted receives the completion,
        ' posted through the synchronization context that was current when this was called.
        Me.InvokeAsync("GetMessagesFromPostbox", New Object() {messageType}, Me.GetMessagesFromPostboxOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Rewraps the untyped InvokeCompletedEventArgs into the typed args the event declares.
    ''' </summary>
    Private Sub OnGetMessagesFromPostboxOperationCompleted(ByVal arg As Object)
        ' GetMessagesFromPostboxCompletedEvent is the delegate field Visual Basic declares for the
        ' event; testing it skips building args when nobody listens.
        If (Not (Me.GetMessagesFromPostboxCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetMessagesFromPostboxCompleted(Me, New GetMessagesFromPostboxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' messageIds go out as repeated messageIds elements of type Long, the same type as
    ''' PostboxMessageIo.messageId; the reply's responseText element is returned as a plain string.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mygemini.com/schemas/mygemini/AcknowledgePostboxMessages", RequestElementName:="PostboxAcknowledgementRequestIo", RequestNamespace:="http://www.mygemini.com/schemas/mygemini", ResponseElementName:="PostboxAcknowledgementResponseIo", ResponseNamespace:="http://www.mygemini.com/schemas/mygemini", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function AcknowledgePostboxMessages(<System.Xml.Serialization.XmlElementAttribute("messageIds")> ByVal messageIds() As Long) As <System.Xml.Serialization.XmlElementAttribute("responseText")> String
        ' Same dispatch as GetMessagesFromPostbox: the name must match this method and results(0)
        ' is the reply.
        Dim results() As Object = Me.Invoke("AcknowledgePostboxMessages", New Object() {messageIds})
        Return CType(results(0),String)
    End Function
    
    ''' <summary>
    ''' Starts the acknowledgement without blocking; pair it with EndAcknowledgePostboxMessages.
    ''' </summary>
    Public Function BeginAcknowledgePostboxMessages(ByVal messageIds() As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("AcknowledgePostboxMessages", New Object() {messageIds}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Any error from the call is thrown here rather than in Begin.
    ''' </summary>
    Public Function EndAcknowledgePostboxMessages(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    ''' <summary>
    ''' Delegates with a userState of Nothing.
    ''' </summary>
    Public Overloads Sub AcknowledgePostboxMessagesAsync(ByVal messageIds() As Long)
        Me.AcknowledgePostboxMessagesAsync(messageIds, Nothing)
    End Sub
    
    ''' <summary>
    ''' The callback is bound once per instance and shared by all acknowledgement calls.
    ''' </summary>
    Public Overloads Sub AcknowledgePostboxMessagesAsync(ByVal messageIds() As Long, ByVal userState As Object)
        If (Me.AcknowledgePostboxMessagesOperationCompleted Is Nothing) Then
            Me.AcknowledgePostboxMessagesOperationCompleted = AddressOf Me.OnAcknowledgePostboxMessagesOperationCompleted
        End If
        Me.InvokeAsync("AcknowledgePostboxMessages", New Object() {messageIds}, Me.AcknowledgePostboxMessagesOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises AcknowledgePostboxMessagesCompleted only when a handler is attached.
    ''' </summary>
    Private Sub OnAcknowledgePostboxMessagesOperationCompleted(ByVal arg As Object)
        If (Not (Me.AcknowledgePostboxMessagesCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent AcknowledgePostboxMessagesCompleted(Me, New AcknowledgePostboxMessagesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Shadows exposes the base class's protected CancelAsync publicly; the cancelled call's event
    ''' still fires with Cancelled set, and reading Result then throws.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini")>  _
Partial Public Class PostboxMessageIo
    Inherits AbstractIo
    
    ''' <summary>
    ''' Message as returned by GetMessagesFromPostbox. messageId is a Long value type, so a message
    ''' lacking that element reads as 0 rather than Nothing.
    ''' </summary>
    Private messageIdField As Long
    
    Private messageTextField As String
    
    Private messageTypeField As String
    
    Private messageStatusField As String
    
    ''' <summary>
    ''' Filled from repeated additionalAttributes elements with no wrapper element.
    ''' </summary>
    Private additionalAttributesField() As AdditionalAttributeIo
    
    Public Property messageId() As Long
        Get
            Return Me.messageIdField
        End Get
        Set
            Me.messageIdField = value
        End Set
    End Property
    
    Public Property messageText() As String
        Get
            Return Me.messageTextField
        End Get
        Set
            Me.messageTextField = value
        End Set
    End Property
    
    Public Property messageType() As String
        Get
            Return Me.messageTypeField
        End Get
        Set
            Me.messageTypeField = value
        End Set
    End Property
    
    Public Property messageStatus() As String
        Get
            Return Me.messageStatusField
        End Get
        Set
            Me.messageStatusField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute("additionalAttributes")>  _
    Public Property additionalAttributes() As AdditionalAttributeIo()
        Get
            Return Me.additionalAttributesField
        End Get
        Set
            Me.additionalAttributesField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class GetMessagesFromPostboxCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Results of the message fetch; index 0 holds the PostboxMessageIo array.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As PostboxMessageIo()
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),PostboxMessageIo())
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class AcknowledgePostboxMessagesCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' Returns the acknowledgement's responseText after the same error and cancel checks as the
    ''' other Result properties.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class
