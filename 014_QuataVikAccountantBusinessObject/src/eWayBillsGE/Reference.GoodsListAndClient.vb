' Defines the SOAP message objects and the client proxy for the waybill web service. The request
' classes carry a fixed, ordered set of filter elements. The response classes return the service's
' answer as a raw XmlNode. WayBillsSoapClient builds on WCF's ClientBase, which opens a channel to
' a configured or supplied endpoint, and most of its methods pass their arguments straight to that
' channel. For the list queries, a public method with flat parameters fills a request object,
' calls the matching interface member on itself to send that object over the channel, and returns
' only the single result field. The client stores no su or sp of its own, so most calls take them
' as explicit arguments.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace eWayBillsGE
    
    ''' <summary>
    ''' Request message for the get_waybill_goods_list operation. IsWrapped places every body member
    ''' inside one element named by WrapperName, in the wrapper namespace, so the service receives a
    ''' single operation element whose children are the fields below. Friend limits the type to this
    ''' assembly; callers normally reach it through WayBillsSoapClient.get_waybill_goods_list.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_waybill_goods_list", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_waybill_goods_listRequest
        
        ''' <summary>
        ''' Order values 0 to 18 set the sequence of child elements inside the wrapper, regardless
        ''' of declaration order. Changing a number moves that element to a different position in
        ''' the message on the wire.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public su As String
        
        ''' <summary>
        ''' Like every String member here, sp has no IsNullable flag. When XmlSerializer writes the
        ''' message, a Nothing value therefore leaves the element out rather than sending it as nil.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public sp As String
        
        ''' <summary>
        ''' itypes is one String that the client neither splits, checks nor trims. Any list format
        ''' the service expects must already be built by the caller.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public itypes As String
        
        ''' <summary>
        ''' Position 3 is the only place where this class differs from
        ''' get_buyer_waybilll_goods_listRequest, which puts seller_tin in the same slot.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public buyer_tin As String
        
        ''' <summary>
        ''' Passed through as given. Nothing and an empty string differ on the wire: Nothing drops
        ''' the element, while an empty string writes an empty element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public statuses As String
        
        ''' <summary>
        ''' A plain String that goes out unchecked, with the same omit-when-Nothing rule as the
        ''' other strings.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public car_number As String
        
        ''' <summary>
        ''' IsNullable on a Nullable(Of Date) makes XmlSerializer write an element marked xsi:nil
        ''' when the value is Nothing, so the element is always present. For example, leaving
        ''' begin_date_s unset and setting begin_date_e sends a nil begin element followed by a
        ''' dated end element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public begin_date_s As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Paired with begin_date_s only by name. The client never compares the two, so a start
        ''' later than its end reaches the service unchanged.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public begin_date_e As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Same nil handling as the begin pair. Each of the four date pairs in this class is
        ''' written as two independent elements.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public create_date_s As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Sent as nil when Nothing, the same as create_date_s; the client does no range check
        ''' between the two.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=9),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public create_date_e As System.Nullable(Of Date)
        
        ''' <summary>
        ''' A String between two date pairs, so it is omitted when Nothing rather than sent as nil
        ''' like its neighbours.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=10)>  _
        Public driver_tin As String
        
        ''' <summary>
        ''' Nullable date with nil on Nothing, the same as the other date pairs.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=11),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public delivery_date_s As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=12),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public delivery_date_e As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Nullable Decimal, so 0 is sent as a real amount of zero while Nothing is sent as nil. A
        ''' caller who wants no amount filter must pass Nothing, not 0.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=13),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public full_amount As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' A String, so it is left out entirely when Nothing, even though it sits between nullable
        ''' numeric and date members.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=14)>  _
        Public waybill_number As String
        
        ''' <summary>
        ''' The last date pair; it follows the same nil rule and has no ordering check against
        ''' close_date_e.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=15),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public close_date_s As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=16),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public close_date_e As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Another single String; any id list is passed as text, with its contents unchecked.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=17)>  _
        Public s_user_ids As String
        
        ''' <summary>
        ''' The final element at Order 18; it is omitted when Nothing.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=18)>  _
        Public comment As String
        
        ''' <summary>
        ''' Leaves every field at its default (Nothing for strings and Nullable values), giving an
        ''' empty instance to fill field by field. The client methods below build requests this way.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Takes the nineteen values in the same sequence as the Order attributes and stores each
        ''' one unchecked. Many neighbouring parameters share a type, so swapping two String or two
        ''' Date arguments compiles silently and sends the wrong filter.
        ''' </summary>
        Public Sub New(ByVal su As String, ByVal sp As String, ByVal itypes As String, ByVal buyer_tin As String, ByVal statuses As String, ByVal car_number As String, ByVal begin_date_s As System.Nullable(Of Date), ByVal begin_date_e As System.Nullable(Of Date), ByVal create_date_s As System.Nullable(Of Date), ByVal create_date_e As System.Nullable(Of Date), ByVal driver_tin As String, ByVal delivery_date_s As System.Nullable(Of Date), ByVal delivery_date_e As System.Nullable(Of Date), ByVal full_amount As System.Nullable(Of Decimal), ByVal waybill_number As String, ByVal close_date_s As System.Nullable(Of Date), ByVal close_date_e As System.Nullable(Of Date), ByVal s_user_ids As String, ByVal comment As String)
            MyBase.New
            ' Me. is required because each parameter shadows the field of the same name. Without
            ' it the line would assign the parameter to itself and leave the field Nothing.
            Me.su = su
            Me.sp = sp
            Me.itypes = itypes
            Me.buyer_tin = buyer_tin
            Me.statuses = statuses
            Me.car_number = car_number
            Me.begin_date_s = begin_date_s
            Me.begin_date_e = begin_date_e
            Me.create_date_s = create_date_s
            Me.create_date_e = create_date_e
            Me.driver_tin = driver_tin
            Me.delivery_date_s = delivery_date_s
            Me.delivery_date_e = delivery_date_e
            Me.full_amount = full_amount
            Me.waybill_number = waybill_number
            Me.close_date_s = close_date_s
            Me.close_date_e = close_date_e
            Me.s_user_ids = s_user_ids
            Me.comment = comment
        End Sub
    End Class
    
    ''' <summary>
    ''' Response message for the same operation. Its wrapper name is the operation name with
    ''' Response appended, and its one body member holds the reply as an untyped XmlNode that the
    ''' caller must navigate itself.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_waybill_goods_listResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_waybill_goods_listResponse
        
        ''' <summary>
        ''' The only body member. If the reply carries no result element, this field keeps its
        ''' default of Nothing.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public get_waybill_goods_listResult As System.Xml.XmlNode
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the given node as is; the node is not parsed or checked here.
        ''' </summary>
        Public Sub New(ByVal get_waybill_goods_listResult As System.Xml.XmlNode)
            MyBase.New
            Me.get_waybill_goods_listResult = get_waybill_goods_listResult
        End Sub
    End Class
    
    ''' <summary>
    ''' Mirrors get_waybill_goods_listRequest member for member and in the same Order, except that
    ''' position 3 is seller_tin. WrapperName must match the operation element exactly as the
    ''' service names it, so it is used as it stands.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_buyer_waybilll_goods_list", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_buyer_waybilll_goods_listRequest
        
        ''' <summary>
        ''' Order 0, the same as in the other request class; both classes open with su and sp in
        ''' this sequence.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public su As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public sp As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public itypes As String
        
        ''' <summary>
        ''' The one member that differs from the other request. It occupies Order 3, where that
        ''' class has buyer_tin.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public seller_tin As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public statuses As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public car_number As String
        
        ''' <summary>
        ''' Nullable dates in this class are sent as nil when Nothing, the same as in
        ''' get_waybill_goods_listRequest.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public begin_date_s As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public begin_date_e As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public create_date_s As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=9),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public create_date_e As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=10)>  _
        Public driver_tin As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=11),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public delivery_date_s As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=12),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public delivery_date_e As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Zero and Nothing differ here as well: 0 is sent as an amount, and Nothing is sent as
        ''' nil.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=13),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public full_amount As System.Nullable(Of Decimal)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=14)>  _
        Public waybill_number As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=15),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public close_date_s As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=16),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public close_date_e As System.Nullable(Of Date)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=17)>  _
        Public s_user_ids As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=18)>  _
        Public comment As String
        
        ''' <summary>
        ''' Gives an empty instance for field-by-field filling, as get_buyer_waybilll_goods_list
        ''' does below.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Same positional copy as the other request's constructor, with seller_tin in the fourth
        ''' slot. Arguments of the same type can be swapped without a compile error.
        ''' </summary>
        Public Sub New(ByVal su As String, ByVal sp As String, ByVal itypes As String, ByVal seller_tin As String, ByVal statuses As String, ByVal car_number As String, ByVal begin_date_s As System.Nullable(Of Date), ByVal begin_date_e As System.Nullable(Of Date), ByVal create_date_s As System.Nullable(Of Date), ByVal create_date_e As System.Nullable(Of Date), ByVal driver_tin As String, ByVal delivery_date_s As System.Nullable(Of Date), ByVal delivery_date_e As System.Nullable(Of Date), ByVal full_amount As System.Nullable(Of Decimal), ByVal waybill_number As String, ByVal close_date_s As System.Nullable(Of Date), ByVal close_date_e As System.Nullable(Of Date), ByVal s_user_ids As String, ByVal comment As String)
            MyBase.New
            ' Me. avoids self-assignment of the shadowing parameters, as in the other constructor.
            Me.su = su
            Me.sp = sp
            Me.itypes = itypes
            Me.seller_tin = seller_tin
            Me.statuses = statuses
            Me.car_number = car_number
            Me.begin_date_s = begin_date_s
            Me.begin_date_e = begin_date_e
            Me.create_date_s = create_date_s
            Me.create_date_e = create_date_e
            Me.driver_tin = driver_tin
            Me.delivery_date_s = delivery_date_s
            Me.delivery_date_e = delivery_date_e
            Me.full_amount = full_amount
            Me.waybill_number = waybill_number
            Me.close_date_s = close_date_s
            Me.close_date_e = close_date_e
            Me.s_user_ids = s_user_ids
            Me.comment = comment
        End Sub
    End Class
    
    ''' <summary>
    ''' Response wrapper for the buyer-side goods list operation. It carries one untyped XmlNode.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_buyer_waybilll_goods_listResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_buyer_waybilll_goods_listResponse
        
        ''' <summary>
        ''' Stays Nothing if the reply has no result element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public get_buyer_waybilll_goods_listResult As System.Xml.XmlNode
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal get_buyer_waybilll_goods_listResult As System.Xml.XmlNode)
            MyBase.New
            Me.get_buyer_waybilll_goods_listResult = get_buyer_waybilll_goods_listResult
        End Sub
    End Class
    
    ''' <summary>
    ''' Proxy for the WayBillsSoap contract. ClientBase supplies Channel, which creates and opens
    ''' the underlying channel on first use. Each call blocks until a reply or a fault arrives.
    ''' Errors surface as exceptions, and once a communication error has faulted the channel, this
    ''' instance cannot be reused.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Friend Class WayBillsSoapClient
        Inherits System.ServiceModel.ClientBase(Of eWayBillsGE.WayBillsSoap)
        Implements eWayBillsGE.WayBillsSoap
        
        ''' <summary>
        ''' Uses the single endpoint configured for the WayBillsSoap contract. ClientBase throws if
        ''' there is no such endpoint or if more than one exists without a name being chosen.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the endpoint element whose name matches endpointConfigurationName.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Looks up the endpoint by name, but the given address string replaces the configured
        ''' address. Binding and behaviours still come from configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but takes a ready EndpointAddress, which can carry identity
        ''' or headers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file; the caller supplies both binding and address, so endpoints
        ''' can be set at run time.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Like every pass-through member below, it forwards to Channel and returns the reply
        ''' without checking arguments or results.
        ''' </summary>
        Public Function what_is_my_ip() As String Implements eWayBillsGE.WayBillsSoap.what_is_my_ip
            Return MyBase.Channel.what_is_my_ip
        End Function
        
        Public Function get_server_time() As String Implements eWayBillsGE.WayBillsSoap.get_server_time
            Return MyBase.Channel.get_server_time
        End Function
        
        ''' <summary>
        ''' Argument order differs from most members: user fields come first and su and sp come
        ''' last.
        ''' </summary>
        Public Function create_service_user(ByVal user_name As String, ByVal user_password As String, ByVal ip As String, ByVal name As String, ByVal su As String, ByVal sp As String) As Boolean Implements eWayBillsGE.WayBillsSoap.create_service_user
            Return MyBase.Channel.create_service_user(user_name, user_password, ip, name, su, sp)
        End Function
        
        Public Function update_service_user(ByVal user_name As String, ByVal user_password As String, ByVal ip As String, ByVal name As String, ByVal su As String, ByVal sp As String) As Boolean Implements eWayBillsGE.WayBillsSoap.update_service_user
            Return MyBase.Channel.update_service_user(user_name, user_password, ip, name, su, sp)
        End Function
        
        ''' <summary>
        ''' Takes only user_name and user_password, not su and sp, and returns the raw XML reply.
        ''' </summary>
        Public Function get_service_users(ByVal user_name As String, ByVal user_password As String) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_service_users
            Return MyBase.Channel.get_service_users(user_name, user_password)
        End Function
        
        ''' <summary>
        ''' un_id and s_user_id are passed ByRef to the channel, so the caller's variables receive
        ''' the values the service returns alongside the Boolean. Passing an expression instead of a
        ''' variable loses those values.
        ''' </summary>
        Public Function chek_service_user(ByRef un_id As Integer, ByRef s_user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements eWayBillsGE.WayBillsSoap.chek_service_user
            Return MyBase.Channel.chek_service_user(un_id, s_user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' s_text goes to the service as given; any filtering it implies happens on the service
        ''' side.
        ''' </summary>
        Public Function get_akciz_codes(ByVal su As String, ByVal sp As String, ByVal s_text As String) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_akciz_codes
            Return MyBase.Channel.get_akciz_codes(su, sp, s_text)
        End Function
        
        ''' <summary>
        ''' These lookups return raw XML lists with no caching or parsing here, so every call makes
        ''' a fresh round trip.
        ''' </summary>
        Public Function get_waybill_types(ByVal su As String, ByVal sp As String) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_waybill_types
            Return MyBase.Channel.get_waybill_types(su, sp)
        End Function
        
        Public Function get_waybill_units(ByVal su As String, ByVal sp As String) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_waybill_units
            Return MyBase.Channel.get_waybill_units(su, sp)
        End Function
        
        Public Function get_trans_types(ByVal su As String, ByVal sp As String) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_trans_types
            Return MyBase.Channel.get_trans_types(su, sp)
        End Function
        
        ''' <summary>
        ''' The waybill is an XmlNode built by the caller and is sent with no schema check. The
        ''' reply also comes back as XML.
        ''' </summary>
        Public Function save_waybill(ByVal su As String, ByVal sp As String, ByVal waybill As System.Xml.XmlNode) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.save_waybill
            Return MyBase.Channel.save_waybill(su, sp, waybill)
        End Function
        
        ''' <summary>
        ''' Fetches by Integer id; get_waybill_by_number below fetches by the String number instead.
        ''' </summary>
        Public Function get_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_waybill
            Return MyBase.Channel.get_waybill(su, sp, waybill_id)
        End Function
        
        Public Function get_waybill_by_number(ByVal su As String, ByVal sp As String, ByVal waybill_number As String) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_waybill_by_number
            Return MyBase.Channel.get_waybill_by_number(su, sp, waybill_number)
        End Function
        
        ''' <summary>
        ''' Implements the interface's get_waybills, which works on whole message objects. It
        ''' carries a different name and Advanced browsing, so the class's public surface offers the
        ''' flat-parameter get_waybills instead. The request object is forwarded untouched.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function eWayBillsGE_WayBillsSoap_get_waybills(ByVal request As eWayBillsGE.get_waybillsRequest) As eWayBillsGE.get_waybillsResponse Implements eWayBillsGE.WayBillsSoap.get_waybills
            Return MyBase.Channel.get_waybills(request)
        End Function
        
        ''' <summary>
        ''' Flat-parameter entry point. It builds a get_waybillsRequest, copies all nineteen
        ''' arguments into it, sends it through the interface member above, and returns only the
        ''' result node.
        ''' </summary>
        Public Function get_waybills(ByVal su As String, ByVal sp As String, ByVal itypes As String, ByVal buyer_tin As String, ByVal statuses As String, ByVal car_number As String, ByVal begin_date_s As System.Nullable(Of Date), ByVal begin_date_e As System.Nullable(Of Date), ByVal create_date_s As System.Nullable(Of Date), ByVal create_date_e As System.Nullable(Of Date), ByVal driver_tin As String, ByVal delivery_date_s As System.Nullable(Of Date), ByVal delivery_date_e As System.Nullable(Of Date), ByVal full_amount As System.Nullable(Of Decimal), ByVal waybill_number As String, ByVal close_date_s As System.Nullable(Of Date), ByVal close_date_e As System.Nullable(Of Date), ByVal s_user_ids As String, ByVal comment As String) As System.Xml.XmlNode
            ' Fields are assigned by name, so arguments cannot end up in the wrong slot here the
            ' way they can with a positional constructor.
            Dim inValue As eWayBillsGE.get_waybillsRequest = New eWayBillsGE.get_waybillsRequest()
            inValue.su = su
            inValue.sp = sp
            inValue.itypes = itypes
            inValue.buyer_tin = buyer_tin
            inValue.statuses = statuses
            inValue.car_number = car_number
            inValue.begin_date_s = begin_date_s
            inValue.begin_date_e = begin_date_e
            inValue.create_date_s = create_date_s
            inValue.create_date_e = create_date_e
            inValue.driver_tin = driver_tin
            inValue.delivery_date_s = delivery_date_s
            inValue.delivery_date_e = delivery_date_e
            inValue.full_amount = full_amount
            inValue.waybill_number = waybill_number
            inValue.close_date_s = close_date_s
            inValue.close_date_e = close_date_e
            inValue.s_user_ids = s_user_ids
            inValue.comment = comment
            ' The cast to WayBillsSoap reaches the interface implementation above. On the class
            ' itself, the name get_waybills resolves to this flat overload, which has no
            ' request-object signature.
            Dim retVal As eWayBillsGE.get_waybillsResponse = CType(Me,eWayBillsGE.WayBillsSoap).get_waybills(inValue)
            ' Only the result node is returned; the rest of the response object is dropped.
            Return retVal.get_waybillsResult
        End Function
        
        ''' <summary>
        ''' Message-object implementation of get_buyer_waybills; like the one above, it only
        ''' forwards to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function eWayBillsGE_WayBillsSoap_get_buyer_waybills(ByVal request As eWayBillsGE.get_buyer_waybillsRequest) As eWayBillsGE.get_buyer_waybillsResponse Implements eWayBillsGE.WayBillsSoap.get_buyer_waybills
            Return MyBase.Channel.get_buyer_waybills(request)
        End Function
        
        ''' <summary>
        ''' Same flow as get_waybills, but the fourth argument is seller_tin and the request and
        ''' response types are the buyer ones.
        ''' </summary>
        Public Function get_buyer_waybills(ByVal su As String, ByVal sp As String, ByVal itypes As String, ByVal seller_tin As String, ByVal statuses As String, ByVal car_number As String, ByVal begin_date_s As System.Nullable(Of Date), ByVal begin_date_e As System.Nullable(Of Date), ByVal create_date_s As System.Nullable(Of Date), ByVal create_date_e As System.Nullable(Of Date), ByVal driver_tin As String, ByVal delivery_date_s As System.Nullable(Of Date), ByVal delivery_date_e As System.Nullable(Of Date), ByVal full_amount As System.Nullable(Of Decimal), ByVal waybill_number As String, ByVal close_date_s As System.Nullable(Of Date), ByVal close_date_e As System.Nullable(Of Date), ByVal s_user_ids As String, ByVal comment As String) As System.Xml.XmlNode
            Dim inValue As eWayBillsGE.get_buyer_waybillsRequest = New eWayBillsGE.get_buyer_waybillsRequest()
            inValue.su = su
            inValue.sp = sp
            inValue.itypes = itypes
            inValue.seller_tin = seller_tin
            inValue.statuses = statuses
            inValue.car_number = car_number
            inValue.begin_date_s = begin_date_s
            inValue.begin_date_e = begin_date_e
            inValue.create_date_s = create_date_s
            inValue.create_date_e = create_date_e
            inValue.driver_tin = driver_tin
            inValue.delivery_date_s = delivery_date_s
            inValue.delivery_date_e = delivery_date_e
            inValue.full_amount = full_amount
            inValue.waybill_number = waybill_number
            inValue.close_date_s = close_date_s
            inValue.close_date_e = close_date_e
            inValue.s_user_ids = s_user_ids
            inValue.comment = comment
            ' Casting to the interface again selects the message-object member rather than this
            ' overload.
            Dim retVal As eWayBillsGE.get_buyer_waybillsResponse = CType(Me,eWayBillsGE.WayBillsSoap).get_buyer_waybills(inValue)
            Return retVal.get_buyer_waybillsResult
        End Function
        
        ''' <summary>
        ''' Returns the service's String reply unchanged; waybill_id is the same Integer id that
        ''' get_waybill takes.
        ''' </summary>
        Public Function send_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As String Implements eWayBillsGE.WayBillsSoap.send_waybill
            Return MyBase.Channel.send_waybill(su, sp, waybill_id)
        End Function
        
        ''' <summary>
        ''' Adds a non-nullable begin_date, so a date must always be supplied; otherwise it forwards
        ''' like send_waybill.
        ''' </summary>
        Public Function send_waybil_vd(ByVal su As String, ByVal sp As String, ByVal begin_date As Date, ByVal waybill_id As Integer) As String Implements eWayBillsGE.WayBillsSoap.send_waybil_vd
            Return MyBase.Channel.send_waybil_vd(su, sp, begin_date, waybill_id)
        End Function
        
        ''' <summary>
        ''' The Integer reply is returned as given; the client assigns no meaning to its value.
        ''' </summary>
        Public Function close_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.close_waybill
            Return MyBase.Channel.close_waybill(su, sp, waybill_id)
        End Function
        
        ''' <summary>
        ''' Like close_waybill, but with a required delivery_date placed before the id.
        ''' </summary>
        Public Function close_waybill_vd(ByVal su As String, ByVal sp As String, ByVal delivery_date As Date, ByVal waybill_id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.close_waybill_vd
            Return MyBase.Channel.close_waybill_vd(su, sp, delivery_date, waybill_id)
        End Function
        
        Public Function ref_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.ref_waybill
            Return MyBase.Channel.ref_waybill(su, sp, waybill_id)
        End Function
        
        ''' <summary>
        ''' Adds a free-text comment, which is sent unchecked.
        ''' </summary>
        Public Function ref_waybill_vd(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer, ByVal comment As String) As Integer Implements eWayBillsGE.WayBillsSoap.ref_waybill_vd
            Return MyBase.Channel.ref_waybill_vd(su, sp, waybill_id, comment)
        End Function
        
        Public Function del_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.del_waybill
            Return MyBase.Channel.del_waybill(su, sp, waybill_id)
        End Function
        
        Public Function confirm_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Boolean Implements eWayBillsGE.WayBillsSoap.confirm_waybill
            Return MyBase.Channel.confirm_waybill(su, sp, waybill_id)
        End Function
        
        ''' <summary>
        ''' out_inv_id is ByRef, so the service writes its value back to the caller's variable,
        ''' while in_inv_id only travels outward. The Integer return value is separate from both.
        ''' </summary>
        Public Function save_invoice(ByRef out_inv_id As Integer, ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer, ByVal in_inv_id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.save_invoice
            Return MyBase.Channel.save_invoice(out_inv_id, su, sp, waybill_id, in_inv_id)
        End Function
        
        Public Function save_waybill_tamplate(ByVal su As String, ByVal sp As String, ByVal v_name As String, ByVal waybill As System.Xml.XmlNode) As Integer Implements eWayBillsGE.WayBillsSoap.save_waybill_tamplate
            Return MyBase.Channel.save_waybill_tamplate(su, sp, v_name, waybill)
        End Function
        
        ''' <summary>
        ''' The list arrives through the ByRef waybill_tamplates node, not through the Integer
        ''' return value, so the caller needs both.
        ''' </summary>
        Public Function get_waybill_tamplates(ByRef waybill_tamplates As System.Xml.XmlNode, ByVal su As String, ByVal sp As String) As Integer Implements eWayBillsGE.WayBillsSoap.get_waybill_tamplates
            Return MyBase.Channel.get_waybill_tamplates(waybill_tamplates, su, sp)
        End Function
        
        ''' <summary>
        ''' Same ByRef pattern as the list call, for the single entry selected by id.
        ''' </summary>
        Public Function get_waybill_tamplate(ByRef waybill_tamplate As System.Xml.XmlNode, ByVal su As String, ByVal sp As String, ByVal id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.get_waybill_tamplate
            Return MyBase.Channel.get_waybill_tamplate(waybill_tamplate, su, sp, id)
        End Function
        
        Public Function delete_waybill_tamplate(ByVal su As String, ByVal sp As String, ByVal id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.delete_waybill_tamplate
            Return MyBase.Channel.delete_waybill_tamplate(su, sp, id)
        End Function
        
        ''' <summary>
        ''' All seven arguments go out in this order without validation; unit_id and unit_txt are
        ''' both sent as given.
        ''' </summary>
        Public Function save_bar_code(ByVal su As String, ByVal sp As String, ByVal bar_code As String, ByVal goods_name As String, ByVal unit_id As Integer, ByVal unit_txt As String, ByVal a_id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.save_bar_code
            Return MyBase.Channel.save_bar_code(su, sp, bar_code, goods_name, unit_id, unit_txt, a_id)
        End Function
        
        Public Function delete_bar_code(ByVal su As String, ByVal sp As String, ByVal bar_code As String) As Integer Implements eWayBillsGE.WayBillsSoap.delete_bar_code
            Return MyBase.Channel.delete_bar_code(su, sp, bar_code)
        End Function
        
        ''' <summary>
        ''' Results come back through the ByRef bar_codes node; the Integer return is a separate
        ''' value.
        ''' </summary>
        Public Function get_bar_codes(ByRef bar_codes As System.Xml.XmlNode, ByVal su As String, ByVal sp As String, ByVal bar_code As String) As Integer Implements eWayBillsGE.WayBillsSoap.get_bar_codes
            Return MyBase.Channel.get_bar_codes(bar_codes, su, sp, bar_code)
        End Function
        
        Public Function save_car_numbers(ByVal su As String, ByVal sp As String, ByVal car_number As String) As Integer Implements eWayBillsGE.WayBillsSoap.save_car_numbers
            Return MyBase.Channel.save_car_numbers(su, sp, car_number)
        End Function
        
        Public Function delete_car_numbers(ByVal su As String, ByVal sp As String, ByVal car_number As String) As Integer Implements eWayBillsGE.WayBillsSoap.delete_car_numbers
            Return MyBase.Channel.delete_car_numbers(su, sp, car_number)
        End Function
        
        ''' <summary>
        ''' Results come back through the ByRef car_numbers node, the same as the other ByRef list
        ''' calls.
        ''' </summary>
        Public Function get_car_numbers(ByRef car_numbers As System.Xml.XmlNode, ByVal su As String, ByVal sp As String) As Integer Implements eWayBillsGE.WayBillsSoap.get_car_numbers
            Return MyBase.Channel.get_car_numbers(car_numbers, su, sp)
        End Function
        
        Public Function get_name_from_tin(ByVal su As String, ByVal sp As String, ByVal tin As String) As String Implements eWayBillsGE.WayBillsSoap.get_name_from_tin
            Return MyBase.Channel.get_name_from_tin(su, sp, tin)
        End Function
        
        Public Function get_error_codes(ByVal su As String, ByVal sp As String) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_error_codes
            Return MyBase.Channel.get_error_codes(su, sp)
        End Function
        
        ''' <summary>
        ''' Returns the tin as the function value and fills the caller's name variable through the
        ''' ByRef parameter.
        ''' </summary>
        Public Function get_tin_from_un_id(ByRef name As String, ByVal su As String, ByVal sp As String, ByVal un_id As Integer) As String Implements eWayBillsGE.WayBillsSoap.get_tin_from_un_id
            Return MyBase.Channel.get_tin_from_un_id(name, su, sp, un_id)
        End Function
        
        Public Function get_payer_type_from_un_id(ByVal su As String, ByVal sp As String, ByVal un_id As Integer) As Integer Implements eWayBillsGE.WayBillsSoap.get_payer_type_from_un_id
            Return MyBase.Channel.get_payer_type_from_un_id(su, sp, un_id)
        End Function
        
        ''' <summary>
        ''' Boolean reply for the given un_id, passed through unchanged.
        ''' </summary>
        Public Function is_vat_payer(ByVal su As String, ByVal sp As String, ByVal un_id As Integer) As Boolean Implements eWayBillsGE.WayBillsSoap.is_vat_payer
            Return MyBase.Channel.is_vat_payer(su, sp, un_id)
        End Function
        
        ''' <summary>
        ''' Returns raw XML for the given waybill_id; get_adjusted_waybill below takes a separate id
        ''' instead.
        ''' </summary>
        Public Function get_adjusted_waybills(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_adjusted_waybills
            Return MyBase.Channel.get_adjusted_waybills(su, sp, waybill_id)
        End Function
        
        Public Function get_adjusted_waybill(ByVal su As String, ByVal sp As String, ByVal id As Integer) As System.Xml.XmlNode Implements eWayBillsGE.WayBillsSoap.get_adjusted_waybill
            Return MyBase.Channel.get_adjusted_waybill(su, sp, id)
        End Function
        
        ''' <summary>
        ''' Message-object implementation of get_print_pdf; it forwards the request unchanged.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function eWayBillsGE_WayBillsSoap_get_print_pdf(ByVal request As eWayBillsGE.get_print_pdfRequest) As eWayBillsGE.get_print_pdfResponse Implements eWayBillsGE.WayBillsSoap.get_print_pdf
            Return MyBase.Channel.get_print_pdf(request)
        End Function
        
        ''' <summary>
        ''' Wraps su, sp and waybill_id in a get_print_pdfRequest and returns the Byte array from
        ''' the response. The bytes can be written to a file or stream as they are.
        ''' </summary>
        Public Function get_print_pdf(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Byte()
            Dim inValue As eWayBillsGE.get_print_pdfRequest = New eWayBillsGE.get_print_pdfRequest()
            inValue.su = su
            inValue.sp = sp
            inValue.waybill_id = waybill_id
            ' The interface cast selects the message-object member, because this overload shares
            ' the name.
            Dim retVal As eWayBillsGE.get_print_pdfResponse = CType(Me,eWayBillsGE.WayBillsSoap).get_print_pdf(inValue)
            Return retVal.get_print_pdfResult
        End Function
        
        ''' <summary>
        ''' Sends a get_waybill_goods_listRequest as a whole over the channel and returns the whole
        ''' response.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function eWayBillsGE_WayBillsSoap_get_waybill_goods_list(ByVal request As eWayBillsGE.get_waybill_goods_listRequest) As eWayBillsGE.get_waybill_goods_listResponse Implements eWayBillsGE.WayBillsSoap.get_waybill_goods_list
            Return MyBase.Channel.get_waybill_goods_list(request)
        End Function
        
        ''' <summary>
        ''' For example, a call with su, sp, create_date_s and create_date_e set and every other
        ''' argument Nothing produces a request where the other Nullable dates and full_amount are
        ''' written as nil elements. In the same request, itypes, buyer_tin and the other Nothing
        ''' strings are left out entirely.
        ''' </summary>
        Public Function get_waybill_goods_list(ByVal su As String, ByVal sp As String, ByVal itypes As String, ByVal buyer_tin As String, ByVal statuses As String, ByVal car_number As String, ByVal begin_date_s As System.Nullable(Of Date), ByVal begin_date_e As System.Nullable(Of Date), ByVal create_date_s As System.Nullable(Of Date), ByVal create_date_e As System.Nullable(Of Date), ByVal driver_tin As String, ByVal delivery_date_s As System.Nullable(Of Date), ByVal delivery_date_e As System.Nullable(Of Date), ByVal full_amount As System.Nullable(Of Decimal), ByVal waybill_number As String, ByVal close_date_s As System.Nullable(Of Date), ByVal close_date_e As System.Nullable(Of Date), ByVal s_user_ids As String, ByVal comment As String) As System.Xml.XmlNode
            Dim inValue As eWayBillsGE.get_waybill_goods_listRequest = New eWayBillsGE.get_waybill_goods_listRequest()
            inValue.su = su
            inValue.sp = sp
            inValue.itypes = itypes
            inValue.buyer_tin = buyer_tin
            inValue.statuses = statuses
            inValue.car_number = car_number
            inValue.begin_date_s = begin_date_s
            inValue.begin_date_e = begin_date_e
            inValue.create_date_s = create_date_s
            inValue.create_date_e = create_date_e
            inValue.driver_tin = driver_tin
            inValue.delivery_date_s = delivery_date_s
            inValue.delivery_date_e = delivery_date_e
            inValue.full_amount = full_amount
            inValue.waybill_number = waybill_number
            inValue.close_date_s = close_date_s
            inValue.close_date_e = close_date_e
            inValue.s_user_ids = s_user_ids
            inValue.comment = comment
            ' Goes through the interface to reach the message-object member above, which talks to
            ' the channel.
            Dim retVal As eWayBillsGE.get_waybill_goods_listResponse = CType(Me,eWayBillsGE.WayBillsSoap).get_waybill_goods_list(inValue)
            ' Returns the XmlNode alone; it is Nothing if the reply had no result element.
            Return retVal.get_waybill_goods_listResult
        End Function
        
        ''' <summary>
        ''' Buyer-side counterpart of the member above, forwarding
        ''' get_buyer_waybilll_goods_listRequest as a whole.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function eWayBillsGE_WayBillsSoap_get_buyer_waybilll_goods_list(ByVal request As eWayBillsGE.get_buyer_waybilll_goods_listRequest) As eWayBillsGE.get_buyer_waybilll_goods_listResponse Implements eWayBillsGE.WayBillsSoap.get_buyer_waybilll_goods_list
            Return MyBase.Channel.get_buyer_waybilll_goods_list(request)
        End Function
        
        ''' <summary>
        ''' Same flow as get_waybill_goods_list, with seller_tin in the fourth position and the
        ''' buyer request and response types.
        ''' </summary>
        Public Function get_buyer_waybilll_goods_list(ByVal su As String, ByVal sp As String, ByVal itypes As String, ByVal seller_tin As String, ByVal statuses As String, ByVal car_number As String, ByVal begin_date_s As System.Nullable(Of Date), ByVal begin_date_e As System.Nullable(Of Date), ByVal create_date_s As System.Nullable(Of Date), ByVal create_date_e As System.Nullable(Of Date), ByVal driver_tin As String, ByVal delivery_date_s As System.Nullable(Of Date), ByVal delivery_date_e As System.Nullable(Of Date), ByVal full_amount As System.Nullable(Of Decimal), ByVal waybill_number As String, ByVal close_date_s As System.Nullable(Of Date), ByVal close_date_e As System.Nullable(Of Date), ByVal s_user_ids As String, ByVal comment As String) As System.Xml.XmlNode
            Dim inValue As eWayBillsGE.get_buyer_waybilll_goods_listRequest = New eWayBillsGE.get_buyer_waybilll_goods_listRequest()
            inValue.su = su
            inValue.sp = sp
            inValue.itypes = itypes
            inValue.seller_tin = seller_tin
            inValue.statuses = statuses
            inValue.car_number = car_number
            inValue.begin_date_s = begin_date_s
            inValue.begin_date_e = begin_date_e
            inValue.create_date_s = create_date_s
            inValue.create_date_e = create_date_e
            inValue.driver_tin = driver_tin
            inValue.delivery_date_s = delivery_date_s
            inValue.delivery_date_e = delivery_date_e
            inValue.full_amount = full_amount
            inValue.waybill_number = waybill_number
            inValue.close_date_s = close_date_s
            inValue.close_date_e = close_date_e
            inValue.s_user_ids = s_user_ids
            inValue.comment = comment
            ' The interface cast is again what routes this call to the channel-forwarding member.
            Dim retVal As eWayBillsGE.get_buyer_waybilll_goods_listResponse = CType(Me,eWayBillsGE.WayBillsSoap).get_buyer_waybilll_goods_list(inValue)
            ' Only the result node reaches the caller; the response wrapper is dropped here.
            Return retVal.get_buyer_waybilll_goods_listResult
        End Function
    End Class
End Namespace
