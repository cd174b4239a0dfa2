using System;
using System.CodeDom.Compiler;
using System.Data;
using System.Xml.Serialization;
using System.ServiceModel;

namespace QuataVik.Core.GE.eInvoicingGE
{
	[GeneratedCode("System.ServiceModel", "4.0.0.0")]
    [ServiceContract(ConfigurationName="eInvoicingGE.NtosServiceSoap")]
    public interface NtosServiceSoap
    {
        
        [OperationContract(Action="http://tempuri.org/what_is_my_ip", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        string what_is_my_ip();
        
        [OperationContract(Action="http://tempuri.org/create_ser_user", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool create_ser_user(string user_name, string user_password, string ip, string notes, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/update_ser_user", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool update_ser_user(string user_name, string user_password, string ip, string notes, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_ser_users", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_ser_users(out int user_id, string user_name, string user_password);        
        
        [OperationContract(Action="http://tempuri.org/get_ser_users_notes", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_ser_users_notes(string tin);

        [OperationContract(Action="http://tempuri.org/chek", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool chek(string su, string sp, ref int user_id, out int sua);        
        
        [OperationContract(Action="http://tempuri.org/save_invoice", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool save_invoice(int user_id, ref int invois_id, System.DateTime operation_date, int seller_un_id, int buyer_un_id, string overhead_no, System.DateTime overhead_dt, int b_s_user_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/save_invoice_a", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool save_invoice_a(int user_id, ref int invois_id, System.DateTime operation_date, int seller_un_id, int buyer_un_id, string overhead_no, System.DateTime overhead_dt, int b_s_user_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_invoice", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool get_invoice(out string f_series, out int f_number, out System.DateTime operation_dt, out System.DateTime reg_dt, out int seller_un_id, out int buyer_un_id, out string overhead_no, out System.DateTime overhead_dt, out int status, out string seq_num_s, out string seq_num_b, out int k_id, out int r_un_id, out int k_type, out int b_s_user_id, out int dec_status, int user_id, int invois_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_invoice_desc", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_invoice_desc(int user_id, int invois_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/save_invoice_desc", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool save_invoice_desc(int user_id, ref long id, string su, string sp, int invois_id, string goods, string g_unit, decimal g_number, decimal full_amount, decimal drg_amount, decimal aqcizi_amount, int akciz_id);
        
        [OperationContract(Action="http://tempuri.org/delete_invoice_desc", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool delete_invoice_desc(int user_id, int id, int inv_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_ntos_invoices_inv_nos", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_ntos_invoices_inv_nos(int user_id, int invois_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/save_ntos_invoices_inv_nos", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool save_ntos_invoices_inv_nos(int invois_id, int user_id, string overhead_no, System.DateTime overhead_dt, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/delete_ntos_invoices_inv_nos", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool delete_ntos_invoices_inv_nos(int user_id, int id, int inv_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_un_id_from_tin", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        int get_un_id_from_tin(out string name, int user_id, string tin, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_tin_from_un_id", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        string get_tin_from_un_id(out string name, int user_id, int un_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_org_name_from_un_id", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        string get_org_name_from_un_id(int user_id, int un_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_un_id_from_user_id", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        int get_un_id_from_user_id(int user_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/change_invoice_status", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool change_invoice_status(int user_id, int inv_id, int status, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/acsept_invoice_status", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool acsept_invoice_status(int user_id, int inv_id, int status, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/ref_invoice_status", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool ref_invoice_status(int user_id, int inv_id, string ref_text, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/k_invoice", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool k_invoice(out int k_id, int user_id, int inv_id, int k_type, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/g_invoice", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool g_invoice(out int k_id, int user_id, int inv_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_makoreqtirebeli", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool get_makoreqtirebeli(out int k_id, int user_id, int inv_id, string su, string sp);

        [OperationContract(Action="http://tempuri.org/get_seller_invoices", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_seller_invoices(int user_id, int un_id, System.DateTime s_dt, System.DateTime e_dt, System.DateTime op_s_dt, System.DateTime op_e_dt, string invoice_no, string sa_ident_no, string desc, string doc_mos_nom, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_buyer_invoices", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_buyer_invoices(int user_id, int un_id, System.DateTime s_dt, System.DateTime e_dt, System.DateTime op_s_dt, System.DateTime op_e_dt, string invoice_no, string sa_ident_no, string desc, string doc_mos_nom, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_invoice_numbers", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_invoice_numbers(int user_id, int un_id, string v_invoice_n, int v_count, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_invoice_tins", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_invoice_tins(int user_id, int un_id, string v_invoice_t, int v_count, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_invoice_d", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_invoice_d(int user_id, int un_id, string v_invoice_d, int v_count, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_seller_invoices_r", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_seller_invoices_r(int user_id, int un_id, int status, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_buyer_invoices_r", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_buyer_invoices_r(int user_id, int un_id, int status, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/print_invoices", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable print_invoices(int user_id, int inv_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_akciz", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_akciz(string s_text, int user_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_seq_nums", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_seq_nums(string sag_periodi, int user_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/add_inv_to_decl", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool add_inv_to_decl(int user_id, int seq_num, int inv_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/save_invoice_request", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool save_invoice_request(int inv_id, int user_id, int bayer_un_id, int seller_un_id, string overhead_no, System.DateTime dt, string notes, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/del_invoice_request", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool del_invoice_request(int inv_id, int user_id, int bayer_un_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_invoice_request", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool get_invoice_request(out int bayer_un_id, out int seller_un_id, out string overhead_no, out System.DateTime dt, out string notes, int inv_id, int user_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/acsept_invoice_request_status", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool acsept_invoice_request_status(int id, int user_id, int seller_un_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_requested_invoices", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_requested_invoices(int user_id, int seller_un_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_invoice_requests", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        DataTable get_invoice_requests(int bayer_un_id, int user_id, string su, string sp);        

        [OperationContract(Action="http://tempuri.org/get_seller_filter_count", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool get_seller_filter_count(out int st_0, out int st_1, out int st_4, out int st_5, out int st_6, out int st_2, out int st_3, out int st_7, out int st_8, int un_id, int user_id, string su, string sp);
        
        [OperationContract(Action="http://tempuri.org/get_buyer_filter_count", ReplyAction="*")]
        [XmlSerializerFormat(SupportFaults=true)]
        bool get_buyer_filter_count(out int st_1, out int st_5, out int st_6, out int st_2, out int st_3, out int st_7, out int st_8, int un_id, int user_id, string su, string sp);

        [OperationContract(Action = "http://tempuri.org/get_invoice_changes", ReplyAction = "*")]
        [XmlSerializerFormat(SupportFaults = true)]
        DataTable get_invoice_changes(int user_id, DateTime st_date, DateTime end_date, string su, string sp);

        [OperationContract(Action = "http://tempuri.org/get_invoice_id", ReplyAction = "*")]
        [XmlSerializerFormat(SupportFaults = true)]
        int get_invoice_id(string f_series, string f_number, string su, string sp);        
    }
}

namespace eInvoicing
{
	public enum InvoiceStatus
	{
		Deleted = -1,

		Draft = 0,

		Forwarded = 1,

		Confirmed = 2,

		Proposed = 3,

		Rejected = 4,

		Sent = 5,

		Canceled = 6,

		Revoked = 7,

		ConfirmedPlus = 8,

		Replaced = 9
	}
	
	public enum InvoiceStoreStatus
	{
		Failed = 0,

		GoodsFailed = 1,

		Successed = 2,
	}
}
