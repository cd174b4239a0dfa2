' Declares, as a WCF service contract, the SOAP operations a client can call on an invoicing web
' service. The operations cover service users, invoices and their line items, overhead numbers,
' taxpayer lookups, status changes, seller and buyer invoice searches, declarations and invoice
' requests. Nothing here runs by itself. WCF builds a channel or proxy from the interface, turns
' each call into a request message serialized with XmlSerializer, and maps the reply back onto the
' return value and the ByRef arguments. Every operation except what_is_my_ip, get_ser_users and
' get_ser_users_notes also takes the su and sp strings. Most also take a user_id integer like the
' one chek hands back.
Option Strict On
Option Explicit On


Namespace eInvoicingGE
    
    ''' <summary>
    ''' A client endpoint's contract setting in configuration must equal the ConfigurationName
    ''' string for WCF to find its address and binding, so renaming one without the other breaks
    ''' endpoint lookup. The interface is Friend, so only code in the same assembly can build a
    ''' channel over it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="eInvoicingGE.NtosServiceSoap")>  _
    Friend Interface NtosServiceSoap
        
        ''' <summary>
        ''' Action becomes the SOAP action header of the request, and a ReplyAction of "*" means no
        ''' particular action is expected on the reply. XmlSerializerFormat swaps the DataContract
        ''' serializer for XmlSerializer, and SupportFaults makes fault details go through it as
        ''' well. Under this format the request wrapper element takes the method's name and its
        ''' children take the parameter names, in declaration order. Renaming a method or parameter,
        ''' or reordering parameters, therefore changes the message the server receives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/what_is_my_ip", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function what_is_my_ip() As String
        
        ''' <summary>
        ''' create_ser_user and update_ser_user take the same six strings in the same order. They
        ''' report success only through the Boolean result. A SOAP fault from the service surfaces
        ''' as an exception at the call site rather than as False.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/create_ser_user", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function create_ser_user(ByVal user_name As String, ByVal user_password As String, ByVal ip As String, ByVal notes As String, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/update_ser_user", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function update_ser_user(ByVal user_name As String, ByVal user_password As String, ByVal ip As String, ByVal notes As String, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' Because user_id is ByRef with OutAttribute, WCF leaves it out of the request and
        ''' overwrites the caller's variable from the reply. The DataTable is read through the
        ''' table's own schema-and-data XML, so its columns are known only at run time and callers
        ''' must look them up by name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_ser_users", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_ser_users(<System.Runtime.InteropServices.OutAttribute()> ByRef user_id As Integer, ByVal user_name As String, ByVal user_password As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_ser_users_notes", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_ser_users_notes(ByVal tin As String) As System.Data.DataTable
        
        ''' <summary>
        ''' chek is the only operation where user_id is ByRef without OutAttribute. The caller's
        ''' value goes into the request, and the reply's value then replaces it. sua, by contrast,
        ''' is out-only and is never sent. The Boolean result plus these two integers are the whole
        ''' answer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/chek", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function chek(ByVal su As String, ByVal sp As String, ByRef user_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef sua As Integer) As Boolean
        
        ''' <summary>
        ''' invois_id is in-out like user_id in chek, so a caller reads the variable again after the
        ''' call to get the identifier the reply carried. Dates travel as XML date-time values.
        ''' Because Date is a value type, an unset Date still goes out as its default value instead
        ''' of being omitted.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_invoice", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_invoice(ByVal user_id As Integer, ByRef invois_id As Integer, ByVal operation_date As Date, ByVal seller_un_id As Integer, ByVal buyer_un_id As Integer, ByVal overhead_no As String, ByVal overhead_dt As Date, ByVal b_s_user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' The sixteen out-only parameters come ahead of the four inputs, and only user_id,
        ''' invois_id, su and sp are written into the request. The Boolean result arrives in the
        ''' same reply as the sixteen values. Each call site must supply sixteen variables of
        ''' matching types. Any change to the fields the service returns means changing this
        ''' signature and every caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_invoice", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_invoice(<System.Runtime.InteropServices.OutAttribute()> ByRef f_series As String, <System.Runtime.InteropServices.OutAttribute()> ByRef f_number As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef operation_dt As Date, <System.Runtime.InteropServices.OutAttribute()> ByRef reg_dt As Date, <System.Runtime.InteropServices.OutAttribute()> ByRef seller_un_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef buyer_un_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef overhead_no As String, <System.Runtime.InteropServices.OutAttribute()> ByRef overhead_dt As Date, <System.Runtime.InteropServices.OutAttribute()> ByRef status As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef seq_num_s As String, <System.Runtime.InteropServices.OutAttribute()> ByRef seq_num_b As String, <System.Runtime.InteropServices.OutAttribute()> ByRef k_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef r_un_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef k_type As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef b_s_user_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef dec_status As Integer, ByVal user_id As Integer, ByVal invois_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_invoice_desc", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_invoice_desc(ByVal user_id As Integer, ByVal invois_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        ''' <summary>
        ''' id is in-out here, the same as invois_id in save_invoice. g_number and the three amounts
        ''' are Decimal, which XmlSerializer writes as exact decimal text, so no floating-point
        ''' rounding is added on the way. akciz_id is a plain integer and is not checked on the
        ''' client.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_invoice_desc", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_invoice_desc(ByVal user_id As Integer, ByRef id As Integer, ByVal su As String, ByVal sp As String, ByVal invois_id As Integer, ByVal goods As String, ByVal g_unit As String, ByVal g_number As Decimal, ByVal full_amount As Decimal, ByVal drg_amount As Decimal, ByVal aqcizi_amount As Decimal, ByVal akciz_id As Integer) As Boolean
        
        ''' <summary>
        ''' delete_invoice_desc and delete_ntos_invoices_inv_nos take the same five parameters in
        ''' the same order: user_id, id, inv_id, su, sp. A call site can therefore point at the
        ''' wrong one without any type error.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/delete_invoice_desc", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function delete_invoice_desc(ByVal user_id As Integer, ByVal id As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_ntos_invoices_inv_nos", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_ntos_invoices_inv_nos(ByVal user_id As Integer, ByVal invois_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        ''' <summary>
        ''' save_ntos_invoices_inv_nos puts invois_id before user_id, the reverse of the
        ''' neighbouring get and delete operations. Positional calls must follow this order, because
        ''' two swapped Integers still compile.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_ntos_invoices_inv_nos", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_ntos_invoices_inv_nos(ByVal invois_id As Integer, ByVal user_id As Integer, ByVal overhead_no As String, ByVal overhead_dt As Date, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/delete_ntos_invoices_inv_nos", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function delete_ntos_invoices_inv_nos(ByVal user_id As Integer, ByVal id As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' get_un_id_from_tin and get_tin_from_un_id mirror each other. Each sends one identifier
        ''' and returns the other as its result. The name comes back through an out-only parameter
        ''' whose incoming value is ignored.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_un_id_from_tin", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_un_id_from_tin(<System.Runtime.InteropServices.OutAttribute()> ByRef name As String, ByVal user_id As Integer, ByVal tin As String, ByVal su As String, ByVal sp As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_tin_from_un_id", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_tin_from_un_id(<System.Runtime.InteropServices.OutAttribute()> ByRef name As String, ByVal user_id As Integer, ByVal un_id As Integer, ByVal su As String, ByVal sp As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_org_name_from_un_id", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_org_name_from_un_id(ByVal user_id As Integer, ByVal un_id As Integer, ByVal su As String, ByVal sp As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_un_id_from_user_id", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_un_id_from_user_id(ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As Integer
        
        ''' <summary>
        ''' change_invoice_status and acsept_invoice_status have identical parameter lists. status
        ''' is a bare Integer, so the interface places no range on it, and only the Boolean result
        ''' shows whether the service accepted the value. ref_invoice_status sends free text in
        ''' ref_text instead of a status.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/change_invoice_status", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function change_invoice_status(ByVal user_id As Integer, ByVal inv_id As Integer, ByVal status As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/acsept_invoice_status", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function acsept_invoice_status(ByVal user_id As Integer, ByVal inv_id As Integer, ByVal status As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ref_invoice_status", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ref_invoice_status(ByVal user_id As Integer, ByVal inv_id As Integer, ByVal ref_text As String, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' k_invoice and get_makoreqtirebeli both return k_id out-only beside their Boolean result.
        ''' Only k_invoice also sends a k_type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/k_invoice", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function k_invoice(<System.Runtime.InteropServices.OutAttribute()> ByRef k_id As Integer, ByVal user_id As Integer, ByVal inv_id As Integer, ByVal k_type As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_makoreqtirebeli", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_makoreqtirebeli(<System.Runtime.InteropServices.OutAttribute()> ByRef k_id As Integer, ByVal user_id As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' get_seller_invoices and get_buyer_invoices share one twelve-parameter signature: two
        ''' date ranges, s_dt to e_dt and op_s_dt to op_e_dt, followed by four text filters. Date
        ''' cannot be Nothing, so all four range bounds are sent on every call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_seller_invoices", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_seller_invoices(ByVal user_id As Integer, ByVal un_id As Integer, ByVal s_dt As Date, ByVal e_dt As Date, ByVal op_s_dt As Date, ByVal op_e_dt As Date, ByVal invoice_no As String, ByVal sa_ident_no As String, ByVal desc As String, ByVal doc_mos_nom As String, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_buyer_invoices", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_buyer_invoices(ByVal user_id As Integer, ByVal un_id As Integer, ByVal s_dt As Date, ByVal e_dt As Date, ByVal op_s_dt As Date, ByVal op_e_dt As Date, ByVal invoice_no As String, ByVal sa_ident_no As String, ByVal desc As String, ByVal doc_mos_nom As String, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        ''' <summary>
        ''' get_invoice_numbers, get_invoice_tins and get_invoice_d have the same shape: user_id,
        ''' un_id, one search string, v_count, su and sp, returning a DataTable. They differ only in
        ''' Action and in the name of the search string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_invoice_numbers", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_invoice_numbers(ByVal user_id As Integer, ByVal un_id As Integer, ByVal v_invoice_n As String, ByVal v_count As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_invoice_tins", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_invoice_tins(ByVal user_id As Integer, ByVal un_id As Integer, ByVal v_invoice_t As String, ByVal v_count As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_invoice_d", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_invoice_d(ByVal user_id As Integer, ByVal un_id As Integer, ByVal v_invoice_d As String, ByVal v_count As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        ''' <summary>
        ''' get_seller_invoices_r and get_buyer_invoices_r replace the search filters with a single
        ''' status integer, passed through unchecked.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_seller_invoices_r", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_seller_invoices_r(ByVal user_id As Integer, ByVal un_id As Integer, ByVal status As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_buyer_invoices_r", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_buyer_invoices_r(ByVal user_id As Integer, ByVal un_id As Integer, ByVal status As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/print_invoices", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function print_invoices(ByVal user_id As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_akciz", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_akciz(ByVal s_text As String, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        ''' <summary>
        ''' get_invoice returns seq_num_s and seq_num_b as strings, but add_inv_to_decl takes
        ''' seq_num as an Integer. Under Option Strict a string read from the former must be
        ''' converted explicitly before it can be passed here.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_seq_nums", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_seq_nums(ByVal sag_periodi As String, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/add_inv_to_decl", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function add_inv_to_decl(ByVal user_id As Integer, ByVal seq_num As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' The request operations put inv_id before user_id, unlike most invoice calls, which start
        ''' with user_id. The buyer parameter is spelled bayer_un_id, and that spelling is also its
        ''' element name in the message.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/save_invoice_request", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function save_invoice_request(ByVal inv_id As Integer, ByVal user_id As Integer, ByVal bayer_un_id As Integer, ByVal seller_un_id As Integer, ByVal overhead_no As String, ByVal dt As Date, ByVal notes As String, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/del_invoice_request", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function del_invoice_request(ByVal inv_id As Integer, ByVal user_id As Integer, ByVal bayer_un_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' get_invoice_request returns its five details out-only and sends only inv_id, user_id, su
        ''' and sp.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_invoice_request", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_invoice_request(<System.Runtime.InteropServices.OutAttribute()> ByRef bayer_un_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef seller_un_id As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef overhead_no As String, <System.Runtime.InteropServices.OutAttribute()> ByRef dt As Date, <System.Runtime.InteropServices.OutAttribute()> ByRef notes As String, ByVal inv_id As Integer, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' acsept_invoice_request_status identifies the request by id paired with seller_un_id.
        ''' get_invoice_requests lists by bayer_un_id and get_requested_invoices by seller_un_id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/acsept_invoice_request_status", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function acsept_invoice_request_status(ByVal id As Integer, ByVal user_id As Integer, ByVal seller_un_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_requested_invoices", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_requested_invoices(ByVal user_id As Integer, ByVal seller_un_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_invoice_requests", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_invoice_requests(ByVal bayer_un_id As Integer, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
        ''' <summary>
        ''' The nine out-only counts are declared in the order st_0, st_1, st_4, st_5, st_6, st_2,
        ''' st_3, st_7, st_8, not numerically. Positional call sites must follow exactly this order,
        ''' or the counts land in the wrong variables.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_seller_filter_count", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_seller_filter_count(<System.Runtime.InteropServices.OutAttribute()> ByRef st_0 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_1 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_4 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_5 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_6 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_2 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_3 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_7 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_8 As Integer, ByVal un_id As Integer, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' get_buyer_filter_count returns seven counts with no st_0 or st_4, in the order st_1,
        ''' st_5, st_6, st_2, st_3, st_7, st_8. Seller-side variable lists cannot be reused here as
        ''' they are.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_buyer_filter_count", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_buyer_filter_count(<System.Runtime.InteropServices.OutAttribute()> ByRef st_1 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_5 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_6 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_2 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_3 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_7 As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef st_8 As Integer, ByVal un_id As Integer, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean
        
        ''' <summary>
        ''' get_invoice_changes filters by a st_date to end_date range and takes no un_id, unlike
        ''' the seller and buyer listing operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/get_invoice_changes", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function get_invoice_changes(ByVal user_id As Integer, ByVal st_date As Date, ByVal end_date As Date, ByVal su As String, ByVal sp As String) As System.Data.DataTable
        
    End Interface
    
End Namespace
