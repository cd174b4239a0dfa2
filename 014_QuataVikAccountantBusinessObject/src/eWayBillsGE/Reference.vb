' Declares wrapped message contracts for three operations, get_waybills, get_buyer_waybills and
' get_print_pdf, each as a request class and a response class. WCF writes a request's public
' fields as child elements of the wrapper named in MessageContractAttribute, in the sequence set
' by each Order value. It reads the reply's single result field back the same way. The two waybill
' requests carry the same nineteen fields except at Order 3, which holds buyer_tin in one and
' seller_tin in the other. Their replies arrive as raw XmlNode trees, and the PDF reply arrives as
' base64 text decoded into bytes.
Option Strict On
Option Explicit On


Namespace eWayBillsGE
    
    ''' <summary>
    ''' IsWrapped puts all nineteen fields inside one get_waybills element. EditorBrowsable Advanced
    ''' hides the type from default IntelliSense lists.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_waybills", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_waybillsRequest
        
        ''' <summary>
        ''' Order values fix the element sequence. Renumbering, inserting or removing a field
        ''' changes the message layout the service receives.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public su As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public sp As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public itypes As String
        
        ''' <summary>
        ''' The String fields carry no IsNullable setting, so under XmlSerializer a Nothing string
        ''' is left out of the message. The Date? and Decimal? fields instead appear as nil
        ''' elements.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public buyer_tin As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public statuses As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public car_number As String
        
        ''' <summary>
        ''' Because this field is Date? with IsNullable true, a Nothing value is written under
        ''' XmlSerializer as an element marked xsi:nil rather than omitted. The same holds for the
        ''' begin, create, delivery and close pairs ending _s and _e.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public begin_date_s As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public begin_date_e As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public create_date_s As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=9),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public create_date_e As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=10)>  _
        Public driver_tin As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=11),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public delivery_date_s As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=12),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public delivery_date_e As Date?
        
        ''' <summary>
        ''' full_amount is Decimal? with IsNullable, so leaving it Nothing sends a nil element
        ''' instead of 0.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=13),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public full_amount As Decimal?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=14)>  _
        Public waybill_number As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=15),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public close_date_s As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=16),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public close_date_e As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=17)>  _
        Public s_user_ids As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=18)>  _
        Public comment As String
        
        ''' <summary>
        ''' Leaves every field Nothing. WCF needs a parameterless constructor to build message
        ''' objects.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies all nineteen arguments into the same-named fields. Me is required because each
        ''' parameter shadows its field.
        ''' </summary>
        Public Sub New(ByVal su As String, ByVal sp As String, ByVal itypes As String, ByVal buyer_tin As String, ByVal statuses As String, ByVal car_number As String, ByVal begin_date_s As Date?, ByVal begin_date_e As Date?, ByVal create_date_s As Date?, ByVal create_date_e As Date?, ByVal driver_tin As String, ByVal delivery_date_s As Date?, ByVal delivery_date_e As Date?, ByVal full_amount As Decimal?, ByVal waybill_number As String, ByVal close_date_s As Date?, ByVal close_date_e As Date?, ByVal s_user_ids As String, ByVal comment As String)
            MyBase.New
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
    ''' The wrapper get_waybillsResponse holds one body member. The reply content is kept as an
    ''' untyped XmlNode, so its structure is not checked against any type here and the caller
    ''' navigates the nodes itself.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_waybillsResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_waybillsResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public get_waybillsResult As System.Xml.XmlNode
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the node as given; no copy or parse is made.
        ''' </summary>
        Public Sub New(ByVal get_waybillsResult As System.Xml.XmlNode)
            MyBase.New
            Me.get_waybillsResult = get_waybillsResult
        End Sub
    End Class
    
    ''' <summary>
    ''' Same layout as get_waybillsRequest, except Order 3 carries seller_tin and the wrapper is
    ''' named get_buyer_waybills.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_buyer_waybills", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_buyer_waybillsRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public su As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public sp As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public itypes As String
        
        ''' <summary>
        ''' The only field that differs from get_waybillsRequest; it keeps the same Order 3
        ''' position.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public seller_tin As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public statuses As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public car_number As String
        
        ''' <summary>
        ''' Nullable like its counterpart above, so a Nothing bound is sent as a nil element under
        ''' XmlSerializer.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public begin_date_s As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public begin_date_e As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public create_date_s As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=9),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public create_date_e As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=10)>  _
        Public driver_tin As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=11),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public delivery_date_s As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=12),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public delivery_date_e As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=13),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public full_amount As Decimal?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=14)>  _
        Public waybill_number As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=15),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public close_date_s As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=16),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public close_date_e As Date?
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=17)>  _
        Public s_user_ids As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=18)>  _
        Public comment As String
        
        ''' <summary>
        ''' Leaves every field Nothing so WCF can create the message object.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Same parameter order as the get_waybillsRequest constructor, with seller_tin fourth
        ''' where buyer_tin sits there.
        ''' </summary>
        Public Sub New(ByVal su As String, ByVal sp As String, ByVal itypes As String, ByVal seller_tin As String, ByVal statuses As String, ByVal car_number As String, ByVal begin_date_s As Date?, ByVal begin_date_e As Date?, ByVal create_date_s As Date?, ByVal create_date_e As Date?, ByVal driver_tin As String, ByVal delivery_date_s As Date?, ByVal delivery_date_e As Date?, ByVal full_amount As Decimal?, ByVal waybill_number As String, ByVal close_date_s As Date?, ByVal close_date_e As Date?, ByVal s_user_ids As String, ByVal comment As String)
            MyBase.New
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
    ''' The reply body is again one untyped XmlNode, inside the get_buyer_waybillsResponse wrapper.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_buyer_waybillsResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_buyer_waybillsResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public get_buyer_waybillsResult As System.Xml.XmlNode
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal get_buyer_waybillsResult As System.Xml.XmlNode)
            MyBase.New
            Me.get_buyer_waybillsResult = get_buyer_waybillsResult
        End Sub
    End Class
    
    ''' <summary>
    ''' The wrapper get_print_pdf holds three members: su, sp and the waybill id.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_print_pdf", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_print_pdfRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public su As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public sp As String
        
        ''' <summary>
        ''' waybill_id is an Integer value type, so it is always sent; if never assigned, it goes
        ''' out as 0.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public waybill_id As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns the three arguments in Order sequence.
        ''' </summary>
        Public Sub New(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer)
            MyBase.New
            Me.su = su
            Me.sp = sp
            Me.waybill_id = waybill_id
        End Sub
    End Class
    
    ''' <summary>
    ''' The reply wrapper get_print_pdfResponse holds a single byte-array member.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="get_print_pdfResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Friend Class get_print_pdfResponse
        
        ''' <summary>
        ''' DataType base64Binary makes the serializer turn the element's base64 text into these
        ''' bytes. If the reply lacks the element, the field keeps its Nothing default from the
        ''' parameterless constructor.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
        Public get_print_pdfResult() As Byte
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Keeps a reference to the given array rather than a copy, so later changes through that
        ''' array show here.
        ''' </summary>
        Public Sub New(ByVal get_print_pdfResult() As Byte)
            MyBase.New
            Me.get_print_pdfResult = get_print_pdfResult
        End Sub
    End Class
End Namespace
