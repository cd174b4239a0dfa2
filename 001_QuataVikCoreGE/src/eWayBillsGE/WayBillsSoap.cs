using System;
using System.CodeDom.Compiler;
using System.Xml.Serialization;
using System.ServiceModel;

namespace QuataVik.Core.GE.eWayBillsGE
{
	[GeneratedCode("System.ServiceModel", "4.0.0.0")]
	[ServiceContract(ConfigurationName = "eWayBillsGE.WayBillsSoap")]
	public interface WayBillsSoap
	{
		[OperationContract(Action = "http://tempuri.org/what_is_my_ip", ReplyAction = "*")]
		what_is_my_ipResponse what_is_my_ip(what_is_my_ipRequest request);
		[OperationContract(Action = "http://tempuri.org/get_server_time", ReplyAction = "*")]
		get_server_timeResponse get_server_time(get_server_timeRequest request);
		[OperationContract(Action = "http://tempuri.org/create_service_user", ReplyAction = "*")]
		create_service_userResponse create_service_user(create_service_userRequest request);
		[OperationContract(Action = "http://tempuri.org/update_service_user", ReplyAction = "*")]
		update_service_userResponse update_service_user(update_service_userRequest request);
		[OperationContract(Action = "http://tempuri.org/get_service_users", ReplyAction = "*")]
		get_service_usersResponse get_service_users(get_service_usersRequest request);
		[OperationContract(Action = "http://tempuri.org/chek_service_user", ReplyAction = "*")]
		chek_service_userResponse chek_service_user(chek_service_userRequest request);
		[OperationContract(Action = "http://tempuri.org/get_akciz_codes", ReplyAction = "*")]
		get_akciz_codesResponse get_akciz_codes(get_akciz_codesRequest request);
		[OperationContract(Action = "http://tempuri.org/get_waybill_types", ReplyAction = "*")]
		get_waybill_typesResponse get_waybill_types(get_waybill_typesRequest request);
		[OperationContract(Action = "http://tempuri.org/get_waybill_units", ReplyAction = "*")]
		get_waybill_unitsResponse get_waybill_units(get_waybill_unitsRequest request);
		[OperationContract(Action = "http://tempuri.org/get_trans_types", ReplyAction = "*")]
		get_trans_typesResponse get_trans_types(get_trans_typesRequest request);
		[OperationContract(Action = "http://tempuri.org/get_wood_types", ReplyAction = "*")]
		get_wood_typesResponse get_wood_types(get_wood_typesRequest request);
        [OperationContract(Action = "http://tempuri.org/save_waybill", ReplyAction = "*")]
        save_waybillResponse save_waybill(save_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/get_waybill", ReplyAction = "*")]
        get_waybillResponse get_waybill(get_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/get_waybill_by_number", ReplyAction = "*")]
		get_waybill_by_numberResponse get_waybill_by_number(get_waybill_by_numberRequest request);
        [OperationContract(Action = "http://tempuri.org/get_waybills", ReplyAction = "*")]
        get_waybillsResponse get_waybills(get_waybillsRequest request);
        [OperationContract(Action = "http://tempuri.org/get_buyer_waybills", ReplyAction = "*")]
        get_buyer_waybillsResponse get_buyer_waybills(get_buyer_waybillsRequest request);
        [OperationContract(Action = "http://tempuri.org/get_waybills_ex", ReplyAction = "*")]
        get_waybills_exResponse get_waybills_ex(get_waybills_exRequest request);
        [OperationContract(Action = "http://tempuri.org/get_buyer_waybills_ex", ReplyAction = "*")]
        get_buyer_waybills_exResponse get_buyer_waybills_ex(get_buyer_waybills_exRequest request);
        [OperationContract(Action = "http://tempuri.org/get_transporter_waybills", ReplyAction = "*")]
		get_transporter_waybillsResponse get_transporter_waybills(get_transporter_waybillsRequest request);
        [OperationContract(Action = "http://tempuri.org/send_waybill", ReplyAction = "*")]
        send_waybillResponse send_waybill(send_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/send_waybil_vd", ReplyAction = "*")]
        send_waybil_vdResponse send_waybil_vd(send_waybil_vdRequest request);
        [OperationContract(Action = "http://tempuri.org/close_waybill", ReplyAction = "*")]
        close_waybillResponse close_waybill(close_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/close_waybill_vd", ReplyAction = "*")]
        close_waybill_vdResponse close_waybill_vd(close_waybill_vdRequest request);
        [OperationContract(Action = "http://tempuri.org/ref_waybill", ReplyAction = "*")]
        ref_waybillResponse ref_waybill(ref_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/ref_waybill_vd", ReplyAction = "*")]
        ref_waybill_vdResponse ref_waybill_vd(ref_waybill_vdRequest request);
        [OperationContract(Action = "http://tempuri.org/del_waybill", ReplyAction = "*")]
        del_waybillResponse del_waybill(del_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/confirm_waybill", ReplyAction = "*")]
        confirm_waybillResponse confirm_waybill(confirm_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/reject_waybill", ReplyAction = "*")]
        reject_waybillResponse reject_waybill(reject_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/save_waybill_transporter", ReplyAction = "*")]
        save_waybill_transporterResponse save_waybill_transporter(save_waybill_transporterRequest request);
        [OperationContract(Action = "http://tempuri.org/send_waybill_transporter", ReplyAction = "*")]
        send_waybill_transporterResponse send_waybill_transporter(send_waybill_transporterRequest request);
        [OperationContract(Action = "http://tempuri.org/close_waybill_transporter", ReplyAction = "*")]
        close_waybill_transporterResponse close_waybill_transporter(close_waybill_transporterRequest request);
        [OperationContract(Action = "http://tempuri.org/save_invoice", ReplyAction = "*")]
        save_invoiceResponse save_invoice(save_invoiceRequest request);
        [OperationContract(Action = "http://tempuri.org/save_waybill_tamplate", ReplyAction = "*")]
        save_waybill_tamplateResponse save_waybill_tamplate(save_waybill_tamplateRequest request);
        [OperationContract(Action = "http://tempuri.org/get_waybill_tamplates", ReplyAction = "*")]
        get_waybill_tamplatesResponse get_waybill_tamplates(get_waybill_tamplatesRequest request);
        [OperationContract(Action = "http://tempuri.org/get_c_waybill", ReplyAction = "*")]
        get_c_waybillResponse get_c_waybill(get_c_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/get_waybill_tamplate", ReplyAction = "*")]
        get_waybill_tamplateResponse get_waybill_tamplate(get_waybill_tamplateRequest request);
        [OperationContract(Action = "http://tempuri.org/delete_waybill_tamplate", ReplyAction = "*")]
        delete_waybill_tamplateResponse delete_waybill_tamplate(delete_waybill_tamplateRequest request);
        [OperationContract(Action = "http://tempuri.org/save_bar_code", ReplyAction = "*")]
        save_bar_codeResponse save_bar_code(save_bar_codeRequest request);
        [OperationContract(Action = "http://tempuri.org/delete_bar_code", ReplyAction = "*")]
        delete_bar_codeResponse delete_bar_code(delete_bar_codeRequest request);
        [OperationContract(Action = "http://tempuri.org/get_bar_codes", ReplyAction = "*")]
        get_bar_codesResponse get_bar_codes(get_bar_codesRequest request);
        [OperationContract(Action = "http://tempuri.org/save_car_numbers", ReplyAction = "*")]
        save_car_numbersResponse save_car_numbers(save_car_numbersRequest request);
        [OperationContract(Action = "http://tempuri.org/delete_car_numbers", ReplyAction = "*")]
        delete_car_numbersResponse delete_car_numbers(delete_car_numbersRequest request);
        [OperationContract(Action = "http://tempuri.org/get_car_numbers", ReplyAction = "*")]
        get_car_numbersResponse get_car_numbers(get_car_numbersRequest request);
        [OperationContract(Action = "http://tempuri.org/get_name_from_tin", ReplyAction = "*")]
        get_name_from_tinResponse get_name_from_tin(get_name_from_tinRequest request);
        [OperationContract(Action = "http://tempuri.org/get_error_codes", ReplyAction = "*")]
        get_error_codesResponse get_error_codes(get_error_codesRequest request);
        [OperationContract(Action = "http://tempuri.org/get_tin_from_un_id", ReplyAction = "*")]
        get_tin_from_un_idResponse get_tin_from_un_id(get_tin_from_un_idRequest request);
        [OperationContract(Action = "http://tempuri.org/get_payer_type_from_un_id", ReplyAction = "*")]
        get_payer_type_from_un_idResponse get_payer_type_from_un_id(get_payer_type_from_un_idRequest request);
        [OperationContract(Action = "http://tempuri.org/is_vat_payer", ReplyAction = "*")]
        is_vat_payerResponse is_vat_payer(is_vat_payerRequest request);
        [OperationContract(Action = "http://tempuri.org/is_vat_payer_tin", ReplyAction = "*")]
        is_vat_payer_tinResponse is_vat_payer_tin(is_vat_payer_tinRequest request);
        [OperationContract(Action = "http://tempuri.org/get_adjusted_waybills", ReplyAction = "*")]
        get_adjusted_waybillsResponse get_adjusted_waybills(get_adjusted_waybillsRequest request);
        [OperationContract(Action = "http://tempuri.org/get_adjusted_waybill", ReplyAction = "*")]
        get_adjusted_waybillResponse get_adjusted_waybill(get_adjusted_waybillRequest request);
        [OperationContract(Action = "http://tempuri.org/get_print_pdf", ReplyAction = "*")]
        get_print_pdfResponse get_print_pdf(get_print_pdfRequest request);
        [OperationContract(Action = "http://tempuri.org/get_waybill_goods_list", ReplyAction = "*")]
        get_waybill_goods_listResponse get_waybill_goods_list(get_waybill_goods_listRequest request);
        [OperationContract(Action = "http://tempuri.org/get_buyer_waybilll_goods_list", ReplyAction = "*")]
        get_buyer_waybilll_goods_listResponse get_buyer_waybilll_goods_list(get_buyer_waybilll_goods_listRequest request);
    }
}
