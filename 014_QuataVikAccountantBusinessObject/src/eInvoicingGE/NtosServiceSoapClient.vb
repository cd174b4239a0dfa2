' Wraps the NtosServiceSoap contract in a WCF ClientBase, giving callers one synchronous method
' per remote operation. The operations cover users, invoices, invoice lines, invoice numbers,
' requests, declarations and status counts. Every method hands its arguments unchanged to
' MyBase.Channel and returns whatever the reply holds, with no checks, retries or conversions.
' ByRef parameters are sent and then overwritten from the reply. Parameters marked Out are only
' filled from the reply, so results such as ids, names and counters are read from the caller's
' variables after the call. The constructors only choose how binding and endpoint are found, and
' ClientBase opens the channel on first use.
Option Strict On
Option Explicit On


Namespace eInvoicingGE
    
    ''' <summary>
    ''' The class is Friend, so only this assembly can create it, and DebuggerStepThrough makes the
    ''' debugger step over these pass-through bodies. After a communication failure a ClientBase
    ''' instance is faulted and cannot be reused; it must be aborted and replaced.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Friend Class NtosServiceSoapClient
        Inherits System.ServiceModel.ClientBase(Of QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap)
        Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap
        
        ''' <summary>
        ''' Reads binding and address from the application's configuration. ClientBase throws if
        ''' that configuration has no endpoint for NtosServiceSoap, or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Uses the configured endpoint whose name equals endpointConfigurationName.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes the binding from the named configuration but sends to remoteAddress, given here as
        ''' a URI string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file, because binding and address are both supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' This is the only operation here that takes no arguments. It returns the service's string
        ''' as is.
        ''' </summary>
        Public Function what_is_my_ip() As String Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.what_is_my_ip
            Return MyBase.Channel.what_is_my_ip
        End Function
        
        ''' <summary>
        ''' All six parameters are String, in the order user_name, user_password, ip, notes, su, sp.
        ''' A swapped argument therefore compiles and reaches the service unnoticed.
        ''' </summary>
        Public Function create_ser_user(ByVal user_name As String, ByVal user_password As String, ByVal ip As String, ByVal notes As String, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.create_ser_user
            Return MyBase.Channel.create_ser_user(user_name, user_password, ip, notes, su, sp)
        End Function
        
        ''' <summary>
        ''' Same parameter list and order as create_ser_user, forwarded to the update_ser_user
        ''' operation instead.
        ''' </summary>
        Public Function update_ser_user(ByVal user_name As String, ByVal user_password As String, ByVal ip As String, ByVal notes As String, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.update_ser_user
            Return MyBase.Channel.update_ser_user(user_name, user_password, ip, notes, su, sp)
        End Function
        
        ''' <summary>
        ''' user_id is Out only: the caller's value is not sent, and after the call the variable
        ''' holds the value from the reply. The DataTable is the function's own result.
        ''' </summary>
        Public Function get_ser_users(<System.Runtime.InteropServices.Out()> ByRef user_id As Integer, ByVal user_name As String, ByVal user_password As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_ser_users
            Return MyBase.Channel.get_ser_users(user_id, user_name, user_password)
        End Function
        
        ''' <summary>
        ''' Takes only a tin string, with no su, sp or user_id.
        ''' </summary>
        Public Function get_ser_users_notes(ByVal tin As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_ser_users_notes
            Return MyBase.Channel.get_ser_users_notes(tin)
        End Function
        
        ''' <summary>
        ''' user_id is ByRef without Out, so its current value is sent and then replaced from the
        ''' reply; sua only receives a value. A caller must pass variables rather than expressions,
        ''' or VB passes a temporary and the returned values are lost.
        ''' </summary>
        Public Function chek(ByVal su As String, ByVal sp As String, ByRef user_id As Integer, <System.Runtime.InteropServices.Out()> ByRef sua As Integer) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.chek
            Return MyBase.Channel.chek(su, sp, user_id, sua)
        End Function
        
        ''' <summary>
        ''' invois_id is ByRef, so after the call the caller's variable holds the id from the reply,
        ''' which may differ from the one sent. Several Integer ids and two Date values sit side by
        ''' side, so a wrong argument order still compiles.
        ''' </summary>
        Public Function save_invoice(ByVal user_id As Integer, ByRef invois_id As Integer, ByVal operation_date As Date, ByVal seller_un_id As Integer, ByVal buyer_un_id As Integer, ByVal overhead_no As String, ByVal overhead_dt As Date, ByVal b_s_user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.save_invoice
            Return MyBase.Channel.save_invoice(user_id, invois_id, operation_date, seller_un_id, buyer_un_id, overhead_no, overhead_dt, b_s_user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' Sixteen Out parameters come first and the four inputs (user_id, invois_id, su, sp) last.
        ''' The reply is the Boolean result plus those sixteen variables. Out variables are not read
        ''' before the call, so they need no starting value.
        ''' </summary>
        Public Function get_invoice(<System.Runtime.InteropServices.Out()> ByRef f_series As String, <System.Runtime.InteropServices.Out()> ByRef f_number As Integer, <System.Runtime.InteropServices.Out()> ByRef operation_dt As Date, <System.Runtime.InteropServices.Out()> ByRef reg_dt As Date, <System.Runtime.InteropServices.Out()> ByRef seller_un_id As Integer, <System.Runtime.InteropServices.Out()> ByRef buyer_un_id As Integer, <System.Runtime.InteropServices.Out()> ByRef overhead_no As String, <System.Runtime.InteropServices.Out()> ByRef overhead_dt As Date, <System.Runtime.InteropServices.Out()> ByRef status As Integer, <System.Runtime.InteropServices.Out()> ByRef seq_num_s As String, <System.Runtime.InteropServices.Out()> ByRef seq_num_b As String, <System.Runtime.InteropServices.Out()> ByRef k_id As Integer, <System.Runtime.InteropServices.Out()> ByRef r_un_id As Integer, <System.Runtime.InteropServices.Out()> ByRef k_type As Integer, <System.Runtime.InteropServices.Out()> ByRef b_s_user_id As Integer, <System.Runtime.InteropServices.Out()> ByRef dec_status As Integer, ByVal user_id As Integer, ByVal invois_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_invoice
            Return MyBase.Channel.get_invoice(f_series, f_number, operation_dt, reg_dt, seller_un_id, buyer_un_id, overhead_no, overhead_dt, status, seq_num_s, seq_num_b, k_id, r_un_id, k_type, b_s_user_id, dec_status, user_id, invois_id, su, sp)
        End Function
        
        ''' <summary>
        ''' Returns the line table for one invois_id. Here the two ids precede su and sp.
        ''' </summary>
        Public Function get_invoice_desc(ByVal user_id As Integer, ByVal invois_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_invoice_desc
            Return MyBase.Channel.get_invoice_desc(user_id, invois_id, su, sp)
        End Function
        
        ''' <summary>
        ''' su and sp come second and third, ahead of invois_id, unlike most operations in this
        ''' class. id is ByRef and is overwritten from the reply. g_number and the three amounts are
        ''' Decimal and travel exactly as given, with no rounding.
        ''' </summary>
        Public Function save_invoice_desc(ByVal user_id As Integer, ByRef id As Integer, ByVal su As String, ByVal sp As String, ByVal invois_id As Integer, ByVal goods As String, ByVal g_unit As String, ByVal g_number As Decimal, ByVal full_amount As Decimal, ByVal drg_amount As Decimal, ByVal aqcizi_amount As Decimal, ByVal akciz_id As Integer) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.save_invoice_desc
            Return MyBase.Channel.save_invoice_desc(user_id, id, su, sp, invois_id, goods, g_unit, g_number, full_amount, drg_amount, aqcizi_amount, akciz_id)
        End Function
        
        ''' <summary>
        ''' user_id, id and inv_id are three adjacent Integers, so swapping the line id and the
        ''' invoice id compiles without warning.
        ''' </summary>
        Public Function delete_invoice_desc(ByVal user_id As Integer, ByVal id As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.delete_invoice_desc
            Return MyBase.Channel.delete_invoice_desc(user_id, id, inv_id, su, sp)
        End Function
        
        ''' <summary>
        ''' Returns the table of numbers attached to one invois_id. The id order is user_id then
        ''' invois_id.
        ''' </summary>
        Public Function get_ntos_invoices_inv_nos(ByVal user_id As Integer, ByVal invois_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_ntos_invoices_inv_nos
            Return MyBase.Channel.get_ntos_invoices_inv_nos(user_id, invois_id, su, sp)
        End Function
        
        ''' <summary>
        ''' invois_id comes before user_id here, the reverse of the get and delete calls beside it.
        ''' Both are Integer, so copying an argument list from those calls silently swaps them.
        ''' </summary>
        Public Function save_ntos_invoices_inv_nos(ByVal invois_id As Integer, ByVal user_id As Integer, ByVal overhead_no As String, ByVal overhead_dt As Date, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.save_ntos_invoices_inv_nos
            Return MyBase.Channel.save_ntos_invoices_inv_nos(invois_id, user_id, overhead_no, overhead_dt, su, sp)
        End Function
        
        ''' <summary>
        ''' user_id comes first again, then id and inv_id, matching delete_invoice_desc rather than
        ''' save_ntos_invoices_inv_nos.
        ''' </summary>
        Public Function delete_ntos_invoices_inv_nos(ByVal user_id As Integer, ByVal id As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.delete_ntos_invoices_inv_nos
            Return MyBase.Channel.delete_ntos_invoices_inv_nos(user_id, id, inv_id, su, sp)
        End Function
        
        ''' <summary>
        ''' One call yields two results: the Integer id as the return value and name through the Out
        ''' parameter.
        ''' </summary>
        Public Function get_un_id_from_tin(<System.Runtime.InteropServices.Out()> ByRef name As String, ByVal user_id As Integer, ByVal tin As String, ByVal su As String, ByVal sp As String) As Integer Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_un_id_from_tin
            Return MyBase.Channel.get_un_id_from_tin(name, user_id, tin, su, sp)
        End Function
        
        ''' <summary>
        ''' Mirrors get_un_id_from_tin: the tin string is the return value and name is filled as
        ''' Out.
        ''' </summary>
        Public Function get_tin_from_un_id(<System.Runtime.InteropServices.Out()> ByRef name As String, ByVal user_id As Integer, ByVal un_id As Integer, ByVal su As String, ByVal sp As String) As String Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_tin_from_un_id
            Return MyBase.Channel.get_tin_from_un_id(name, user_id, un_id, su, sp)
        End Function
        
        ''' <summary>
        ''' Returns only the name string, with no Out parameter.
        ''' </summary>
        Public Function get_org_name_from_un_id(ByVal user_id As Integer, ByVal un_id As Integer, ByVal su As String, ByVal sp As String) As String Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_org_name_from_un_id
            Return MyBase.Channel.get_org_name_from_un_id(user_id, un_id, su, sp)
        End Function
        
        ''' <summary>
        ''' Returns the Integer id linked to user_id, taken straight from the reply.
        ''' </summary>
        Public Function get_un_id_from_user_id(ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As Integer Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_un_id_from_user_id
            Return MyBase.Channel.get_un_id_from_user_id(user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' status is passed as a bare Integer. No status codes are defined or checked in this
        ''' class.
        ''' </summary>
        Public Function change_invoice_status(ByVal user_id As Integer, ByVal inv_id As Integer, ByVal status As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.change_invoice_status
            Return MyBase.Channel.change_invoice_status(user_id, inv_id, status, su, sp)
        End Function
        
        ''' <summary>
        ''' Same parameter list as change_invoice_status, sent to the acsept_invoice_status
        ''' operation.
        ''' </summary>
        Public Function acsept_invoice_status(ByVal user_id As Integer, ByVal inv_id As Integer, ByVal status As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.acsept_invoice_status
            Return MyBase.Channel.acsept_invoice_status(user_id, inv_id, status, su, sp)
        End Function
        
        ''' <summary>
        ''' Takes free text in ref_text where the two calls above take an Integer status.
        ''' </summary>
        Public Function ref_invoice_status(ByVal user_id As Integer, ByVal inv_id As Integer, ByVal ref_text As String, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.ref_invoice_status
            Return MyBase.Channel.ref_invoice_status(user_id, inv_id, ref_text, su, sp)
        End Function
        
        ''' <summary>
        ''' k_type goes out as input, and k_id comes back only through the Out parameter.
        ''' </summary>
        Public Function k_invoice(<System.Runtime.InteropServices.Out()> ByRef k_id As Integer, ByVal user_id As Integer, ByVal inv_id As Integer, ByVal k_type As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.k_invoice
            Return MyBase.Channel.k_invoice(k_id, user_id, inv_id, k_type, su, sp)
        End Function
        
        ''' <summary>
        ''' Same as k_invoice without k_type; k_id is filled as Out.
        ''' </summary>
        Public Function get_makoreqtirebeli(<System.Runtime.InteropServices.Out()> ByRef k_id As Integer, ByVal user_id As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_makoreqtirebeli
            Return MyBase.Channel.get_makoreqtirebeli(k_id, user_id, inv_id, su, sp)
        End Function
        
        ''' <summary>
        ''' The four dates form two ranges, s_dt to e_dt and op_s_dt to op_e_dt, followed by four
        ''' string filters. Every value is sent unchanged, so the meaning of empty strings or
        ''' default dates rests with the service.
        ''' </summary>
        Public Function get_seller_invoices(ByVal user_id As Integer, ByVal un_id As Integer, ByVal s_dt As Date, ByVal e_dt As Date, ByVal op_s_dt As Date, ByVal op_e_dt As Date, ByVal invoice_no As String, ByVal sa_ident_no As String, ByVal desc As String, ByVal doc_mos_nom As String, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_seller_invoices
            Return MyBase.Channel.get_seller_invoices(user_id, un_id, s_dt, e_dt, op_s_dt, op_e_dt, invoice_no, sa_ident_no, desc, doc_mos_nom, su, sp)
        End Function
        
        ''' <summary>
        ''' Identical parameter list to get_seller_invoices, sent to the buyer-side operation.
        ''' </summary>
        Public Function get_buyer_invoices(ByVal user_id As Integer, ByVal un_id As Integer, ByVal s_dt As Date, ByVal e_dt As Date, ByVal op_s_dt As Date, ByVal op_e_dt As Date, ByVal invoice_no As String, ByVal sa_ident_no As String, ByVal desc As String, ByVal doc_mos_nom As String, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_buyer_invoices
            Return MyBase.Channel.get_buyer_invoices(user_id, un_id, s_dt, e_dt, op_s_dt, op_e_dt, invoice_no, sa_ident_no, desc, doc_mos_nom, su, sp)
        End Function
        
        ''' <summary>
        ''' v_invoice_n is a string and v_count an Integer; both are passed through without limits
        ''' or checks.
        ''' </summary>
        Public Function get_invoice_numbers(ByVal user_id As Integer, ByVal un_id As Integer, ByVal v_invoice_n As String, ByVal v_count As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_invoice_numbers
            Return MyBase.Channel.get_invoice_numbers(user_id, un_id, v_invoice_n, v_count, su, sp)
        End Function
        
        ''' <summary>
        ''' Same shape as get_invoice_numbers, with v_invoice_t as the string argument.
        ''' </summary>
        Public Function get_invoice_tins(ByVal user_id As Integer, ByVal un_id As Integer, ByVal v_invoice_t As String, ByVal v_count As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_invoice_tins
            Return MyBase.Channel.get_invoice_tins(user_id, un_id, v_invoice_t, v_count, su, sp)
        End Function
        
        ''' <summary>
        ''' Same shape again, with v_invoice_d as the string argument.
        ''' </summary>
        Public Function get_invoice_d(ByVal user_id As Integer, ByVal un_id As Integer, ByVal v_invoice_d As String, ByVal v_count As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_invoice_d
            Return MyBase.Channel.get_invoice_d(user_id, un_id, v_invoice_d, v_count, su, sp)
        End Function
        
        ''' <summary>
        ''' Takes one Integer status with un_id instead of the date and text filters of
        ''' get_seller_invoices.
        ''' </summary>
        Public Function get_seller_invoices_r(ByVal user_id As Integer, ByVal un_id As Integer, ByVal status As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_seller_invoices_r
            Return MyBase.Channel.get_seller_invoices_r(user_id, un_id, status, su, sp)
        End Function
        
        ''' <summary>
        ''' Same list as get_seller_invoices_r for the buyer side.
        ''' </summary>
        Public Function get_buyer_invoices_r(ByVal user_id As Integer, ByVal un_id As Integer, ByVal status As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_buyer_invoices_r
            Return MyBase.Channel.get_buyer_invoices_r(user_id, un_id, status, su, sp)
        End Function
        
        ''' <summary>
        ''' Returns a DataTable, not a byte array, for the given inv_id.
        ''' </summary>
        Public Function print_invoices(ByVal user_id As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.print_invoices
            Return MyBase.Channel.print_invoices(user_id, inv_id, su, sp)
        End Function
        
        ''' <summary>
        ''' s_text comes first, ahead of user_id.
        ''' </summary>
        Public Function get_akciz(ByVal s_text As String, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_akciz
            Return MyBase.Channel.get_akciz(s_text, user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' sag_periodi is a String placed first; no parsing or format check happens here.
        ''' </summary>
        Public Function get_seq_nums(ByVal sag_periodi As String, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_seq_nums
            Return MyBase.Channel.get_seq_nums(sag_periodi, user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' seq_num and inv_id are adjacent Integers after user_id, so their order must be kept
        ''' exactly.
        ''' </summary>
        Public Function add_inv_to_decl(ByVal user_id As Integer, ByVal seq_num As Integer, ByVal inv_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.add_inv_to_decl
            Return MyBase.Channel.add_inv_to_decl(user_id, seq_num, inv_id, su, sp)
        End Function
        
        ''' <summary>
        ''' inv_id comes first, followed by four Integers in a row: user_id, bayer_un_id and
        ''' seller_un_id. Swapping any of them compiles and is sent as given.
        ''' </summary>
        Public Function save_invoice_request(ByVal inv_id As Integer, ByVal user_id As Integer, ByVal bayer_un_id As Integer, ByVal seller_un_id As Integer, ByVal overhead_no As String, ByVal dt As Date, ByVal notes As String, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.save_invoice_request
            Return MyBase.Channel.save_invoice_request(inv_id, user_id, bayer_un_id, seller_un_id, overhead_no, dt, notes, su, sp)
        End Function
        
        ''' <summary>
        ''' Again inv_id precedes user_id, then bayer_un_id.
        ''' </summary>
        Public Function del_invoice_request(ByVal inv_id As Integer, ByVal user_id As Integer, ByVal bayer_un_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.del_invoice_request
            Return MyBase.Channel.del_invoice_request(inv_id, user_id, bayer_un_id, su, sp)
        End Function
        
        ''' <summary>
        ''' Five Out parameters precede the inputs. The request's fields come back through them, and
        ''' the Boolean is the function result.
        ''' </summary>
        Public Function get_invoice_request(<System.Runtime.InteropServices.Out()> ByRef bayer_un_id As Integer, <System.Runtime.InteropServices.Out()> ByRef seller_un_id As Integer, <System.Runtime.InteropServices.Out()> ByRef overhead_no As String, <System.Runtime.InteropServices.Out()> ByRef dt As Date, <System.Runtime.InteropServices.Out()> ByRef notes As String, ByVal inv_id As Integer, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_invoice_request
            Return MyBase.Channel.get_invoice_request(bayer_un_id, seller_un_id, overhead_no, dt, notes, inv_id, user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' The first argument is named id, not inv_id, and seller_un_id follows user_id.
        ''' </summary>
        Public Function acsept_invoice_request_status(ByVal id As Integer, ByVal user_id As Integer, ByVal seller_un_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.acsept_invoice_request_status
            Return MyBase.Channel.acsept_invoice_request_status(id, user_id, seller_un_id, su, sp)
        End Function
        
        ''' <summary>
        ''' The ids go user_id then seller_un_id.
        ''' </summary>
        Public Function get_requested_invoices(ByVal user_id As Integer, ByVal seller_un_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_requested_invoices
            Return MyBase.Channel.get_requested_invoices(user_id, seller_un_id, su, sp)
        End Function
        
        ''' <summary>
        ''' bayer_un_id comes before user_id, the reverse of get_requested_invoices.
        ''' </summary>
        Public Function get_invoice_requests(ByVal bayer_un_id As Integer, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_invoice_requests
            Return MyBase.Channel.get_invoice_requests(bayer_un_id, user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' The nine Out counters are ordered st_0, st_1, st_4, st_5, st_6, st_2, st_3, st_7, st_8,
        ''' not numerically. Arguments bind by position, so a caller passing variables in numeric
        ''' order finds st_4's count in its st_2 variable, st_5's in st_3, and so on.
        ''' </summary>
        Public Function get_seller_filter_count(<System.Runtime.InteropServices.Out()> ByRef st_0 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_1 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_4 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_5 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_6 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_2 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_3 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_7 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_8 As Integer, ByVal un_id As Integer, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_seller_filter_count
            Return MyBase.Channel.get_seller_filter_count(st_0, st_1, st_4, st_5, st_6, st_2, st_3, st_7, st_8, un_id, user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' Seven counters in the order st_1, st_5, st_6, st_2, st_3, st_7, st_8; there is no st_0
        ''' or st_4, unlike the seller call. The same positional care applies.
        ''' </summary>
        Public Function get_buyer_filter_count(<System.Runtime.InteropServices.Out()> ByRef st_1 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_5 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_6 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_2 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_3 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_7 As Integer, <System.Runtime.InteropServices.Out()> ByRef st_8 As Integer, ByVal un_id As Integer, ByVal user_id As Integer, ByVal su As String, ByVal sp As String) As Boolean Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_buyer_filter_count
            Return MyBase.Channel.get_buyer_filter_count(st_1, st_5, st_6, st_2, st_3, st_7, st_8, un_id, user_id, su, sp)
        End Function
        
        ''' <summary>
        ''' st_date and end_date bound the range and are sent unchanged; nothing here checks that
        ''' the start precedes the end.
        ''' </summary>
        Public Function get_invoice_changes(ByVal user_id As Integer, ByVal st_date As Date, ByVal end_date As Date, ByVal su As String, ByVal sp As String) As System.Data.DataTable Implements QuataVik.Accountant.BusinessObjects.eInvoicingGE.NtosServiceSoap.get_invoice_changes
            Return MyBase.Channel.get_invoice_changes(user_id, st_date, end_date, su, sp)
        End Function
    End Class
End Namespace
