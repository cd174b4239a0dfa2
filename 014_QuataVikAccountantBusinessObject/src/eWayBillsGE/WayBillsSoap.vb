' Declares, as a WCF service contract, the SOAP operations of a waybill web service. These cover
' service-user setup and checks, reference lists, and saving, fetching, sending, closing and
' deleting waybills. They also cover templates, bar codes, car numbers, taxpayer lookups, adjusted
' waybills, and PDF and goods-list queries. Most results come back as raw System.Xml.XmlNode
' values that callers must walk themselves, and many operations report their outcome as an
' Integer. Five operations instead exchange a single request object for a single response object.
' The su and sp strings appear in most other operations.
Option Strict On
Option Explicit On


Namespace eWayBillsGE
    
    ''' <summary>
    ''' ConfigurationName must match the contract named on the client endpoint in configuration.
    ''' what_is_my_ip, get_tin_from_un_id and save_invoice share their Action strings with the
    ''' invoicing contract, but get_tin_from_un_id and save_invoice have different parameter lists
    ''' there. Signatures cannot be copied between the two interfaces.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="eWayBillsGE.WayBillsSoap")>  _
    Friend Interface WayBillsSoap
        
        ''' <summary>
        ''' what_is_my_ip and get_server_time take no arguments and return plain strings. Nothing
        ''' here parses the time, so its format is whatever the reply carries.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/what_is_my_ip", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function what_is_my_ip() As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_server_time", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_server_time() As String
        
        ''' <summary>
        ''' create_service_user and update_service_user send the same six strings, with name where
        ''' the invoicing contract has notes. Success is reported only as a Boolean.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/create_service_user", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function create_service_user(ByVal user_name As String, ByVal user_password As String, ByVal ip As String, ByVal name As String, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/update_service_user", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function update_service_user(ByVal user_name As String, ByVal user_password As String, ByVal ip As String, ByVal name As String, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' An XmlNode return keeps the reply content as untyped XML, so XmlSerializer maps no
        ''' fields and callers read child elements by name. A renamed element on the server side
        ''' surfaces only at run time, not when compiling.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_service_users", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_service_users(ByVal user_name As String, ByVal user_password As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' Both un_id and s_user_id are out-only, written from the reply and never sent. They sit
        ''' before su and sp in the parameter list.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/chek_service_user", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function chek_service_user(<System.Runtime.InteropServices.OutAttribute()> ByRef un_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef s_user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' get_akciz_codes puts the s_text search string after su and sp, whereas the invoicing
        ''' get_akciz puts s_text first.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_akciz_codes", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_akciz_codes(ByVal su As String, ByVal sp As String, ByVal s_text As String) As System.Xml.XmlNode
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_waybill_types", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_waybill_types(ByVal su As String, ByVal sp As String) As System.Xml.XmlNode
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_waybill_units", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_waybill_units(ByVal su As String, ByVal sp As String) As System.Xml.XmlNode
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_trans_types", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_trans_types(ByVal su As String, ByVal sp As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' The waybill goes out as an arbitrary XmlNode and another XmlNode comes back. The client
        ''' checks nothing about its structure, so only the service's reply shows whether the
        ''' content was taken.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_waybill", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_waybill(ByVal su As String, ByVal sp As String, ByVal waybill As System.Xml.XmlNode) As System.Xml.XmlNode
        
        ''' <summary>
        ''' get_waybill looks a waybill up by integer id, while get_waybill_by_number uses a string
        ''' number.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_waybill", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As System.Xml.XmlNode
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_waybill_by_number", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_waybill_by_number(ByVal su As String, ByVal sp As String, ByVal waybill_number As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This operation takes one request object and returns one response object instead of loose
        ''' parameters. The request's members make up the message body, so callers fill the request
        ''' and read the results from the response.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_waybills", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_waybills(ByVal request As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_waybillsRequest) As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_waybillsResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_buyer_waybills", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_buyer_waybills(ByVal request As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_buyer_waybillsRequest) As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_buyer_waybillsResponse
        
        ''' <summary>
        ''' send_waybill returns a String rather than the Integer used by close, ref and del.
        ''' send_waybil_vd adds begin_date ahead of waybill_id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/send_waybill", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function send_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/send_waybil_vd", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function send_waybil_vd(ByVal su As String, ByVal sp As String, ByVal begin_date As Date, ByVal waybill_id As Integer) As String
        
        ''' <summary>
        ''' close_waybill, ref_waybill and del_waybill return bare Integers, and this interface
        ''' fixes no meaning for them. Callers must interpret the value themselves.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/close_waybill", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function close_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Integer
        
        ''' <summary>
        ''' The _vd variants add a Date ahead of waybill_id. ref_waybill_vd instead adds a comment
        ''' string after it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/close_waybill_vd", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function close_waybill_vd(ByVal su As String, ByVal sp As String, ByVal delivery_date As Date, ByVal waybill_id As Integer) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ref_waybill", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ref_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ref_waybill_vd", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ref_waybill_vd(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer, ByVal comment As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/del_waybill", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function del_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Integer
        
        ''' <summary>
        ''' confirm_waybill answers with a Boolean, unlike its Integer-returning neighbours.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/confirm_waybill", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function confirm_waybill(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As Boolean
        
        ''' <summary>
        ''' Unlike the invoicing save_invoice, which has one in-out identifier, this one splits it
        ''' in two. in_inv_id is sent, and out_inv_id is out-only and filled from the reply. A
        ''' separate Integer comes back as the result, so callers read both the result and
        ''' out_inv_id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_invoice", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_invoice(<System.Runtime.InteropServices.OutAttribute()> ByRef out_inv_id As Integer, ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer, ByVal in_inv_id As Integer) As Integer
        
        ''' <summary>
        ''' save_waybill_tamplate stores an XmlNode under the v_name string and returns an Integer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_waybill_tamplate", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_waybill_tamplate(ByVal su As String, ByVal sp As String, ByVal v_name As String, ByVal waybill As System.Xml.XmlNode) As Integer
        
        ''' <summary>
        ''' get_waybill_tamplates, get_waybill_tamplate, get_bar_codes and get_car_numbers deliver
        ''' their XML through an out-only XmlNode parameter beside an Integer result. The variable
        ''' is assigned from the reply, so whatever it held before the call is discarded.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_waybill_tamplates", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_waybill_tamplates(<System.Runtime.InteropServices.OutAttribute()> ByRef waybill_tamplates As System.Xml.XmlNode, ByVal su As String, ByVal sp As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_waybill_tamplate", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_waybill_tamplate(<System.Runtime.InteropServices.OutAttribute()> ByRef waybill_tamplate As System.Xml.XmlNode, ByVal su As String, ByVal sp As String, ByVal id As Integer) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/delete_waybill_tamplate", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function delete_waybill_tamplate(ByVal su As String, ByVal sp As String, ByVal id As Integer) As Integer
        
        ''' <summary>
        ''' save_bar_code sends a unit_id and a unit_txt side by side. delete_bar_code and
        ''' get_bar_codes identify entries by the bar_code string alone.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_bar_code", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_bar_code(ByVal su As String, ByVal sp As String, ByVal bar_code As String, ByVal goods_name As String, ByVal unit_id As Integer, ByVal unit_txt As String, ByVal a_id As Integer) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/delete_bar_code", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function delete_bar_code(ByVal su As String, ByVal sp As String, ByVal bar_code As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_bar_codes", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_bar_codes(<System.Runtime.InteropServices.OutAttribute()> ByRef bar_codes As System.Xml.XmlNode, ByVal su As String, ByVal sp As String, ByVal bar_code As String) As Integer
        
        ''' <summary>
        ''' Car numbers are plain strings, and save_car_numbers and delete_car_numbers take the same
        ''' single string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_car_numbers", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_car_numbers(ByVal su As String, ByVal sp As String, ByVal car_number As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/delete_car_numbers", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function delete_car_numbers(ByVal su As String, ByVal sp As String, ByVal car_number As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_car_numbers", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_car_numbers(<System.Runtime.InteropServices.OutAttribute()> ByRef car_numbers As System.Xml.XmlNode, ByVal su As String, ByVal sp As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_name_from_tin", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_name_from_tin(ByVal su As String, ByVal sp As String, ByVal tin As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_error_codes", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_error_codes(ByVal su As String, ByVal sp As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This get_tin_from_un_id sends su and sp before un_id and has no user_id. name is
        ''' out-only, and the TIN is the String result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_tin_from_un_id", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_tin_from_un_id(<System.Runtime.InteropServices.OutAttribute()> ByRef name As String, ByVal su As String, ByVal sp As String, ByVal un_id As Integer) As String
        
        ''' <summary>
        ''' get_payer_type_from_un_id returns an Integer whose values this interface does not
        ''' define, while is_vat_payer returns a Boolean for the same un_id input.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_payer_type_from_un_id", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_payer_type_from_un_id(ByVal su As String, ByVal sp As String, ByVal un_id As Integer) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/is_vat_payer", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function is_vat_payer(ByVal su As String, ByVal sp As String, ByVal un_id As Integer) As Boolean
        
        ''' <summary>
        ''' get_adjusted_waybills is keyed by waybill_id, while get_adjusted_waybill takes a
        ''' separate id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_adjusted_waybills", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_adjusted_waybills(ByVal su As String, ByVal sp As String, ByVal waybill_id As Integer) As System.Xml.XmlNode
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_adjusted_waybill", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_adjusted_waybill(ByVal su As String, ByVal sp As String, ByVal id As Integer) As System.Xml.XmlNode
        
        ''' <summary>
        ''' get_print_pdf, get_waybill_goods_list and get_buyer_waybilll_goods_list use the same
        ''' request and response object shape as get_waybills. What goes on the wire is set by those
        ''' types, not by this interface.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_print_pdf", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_print_pdf(ByVal request As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_print_pdfRequest) As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_print_pdfResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_waybill_goods_list", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_waybill_goods_list(ByVal request As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_waybill_goods_listRequest) As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_waybill_goods_listResponse
        
        ''' <summary>
        ''' The Action string names the operation in the SOAP header. Its spelling, including the
        ''' triple l, must stay as the service defines it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_buyer_waybilll_goods_list", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_buyer_waybilll_goods_list(ByVal request As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_buyer_waybilll_goods_listRequest) As Global.QuataVik.Accountant.BusinessObjects.eWayBillsGE.get_buyer_waybilll_goods_listResponse
        
    End Interface
    
End Namespace
