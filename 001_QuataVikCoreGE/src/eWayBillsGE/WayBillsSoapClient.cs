/*
 * Maps the waybill service's operations onto pairs of message contracts and exposes the needed
 * ones as plain methods. Every method follows one path: copy its arguments into a new request
 * object, send it through the channel that ClientBase builds from the constructor's binding and
 * endpoint, then copy the result member, and any extra out members, from the response. Nothing is
 * shared between calls except that channel, and this code enforces no call order. Results the
 * service sends as XML come back as untyped XmlElement nodes, which the caller must read.
 */
using System;
using System.ServiceModel;
using System.Xml;

namespace QuataVik.Core.GE.eWayBillsGE
{
	// Client of the rs.ge waybill service (WayBillsSoap, SOAP 1.1 over BasicHttpBinding), written from the
	// contract in WayBillsSoap.cs and the calls in eWayBillsClient.cs. The operations that eWayBillsClient calls
	// have their fields and an unwrapped method each; the other messages carry only their wrapper names.
	[MessageContract(WrapperName = "what_is_my_ip", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class what_is_my_ipRequest { }
	/// <summary>
	/// The result member is a child of the wrapper element and takes its element name from the
	/// field, so renaming the field changes the XML the client expects; the same holds for every
	/// body member in this file.
	/// </summary>
	[MessageContract(WrapperName = "what_is_my_ipResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class what_is_my_ipResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string what_is_my_ipResult;
	}

	/// <summary>
	/// Order fixes the child sequence inside the wrapper: user_name, user_password, ip, name, su,
	/// sp; update_service_user fills all six from its parameters in that same order.
	/// </summary>
	[MessageContract(WrapperName = "update_service_user", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class update_service_userRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string user_name;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string user_password;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public string ip;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 3)]
		public string name;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 4)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 5)]
		public string sp;
	}

	/// <summary>
	/// A single bool member at Order 0 is the whole reply.
	/// </summary>
	[MessageContract(WrapperName = "update_service_userResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class update_service_userResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public bool update_service_userResult;
	}

	/// <summary>
	/// Starts with user_name and user_password, where nearly every other request here starts with
	/// su and sp.
	/// </summary>
	[MessageContract(WrapperName = "get_service_users", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_service_usersRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string user_name;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string user_password;
	}

	/// <summary>
	/// Answered with XML, not a typed list; get_service_users returns the element as received.
	/// </summary>
	[MessageContract(WrapperName = "get_service_usersResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_service_usersResponse
	{
		/// <summary>
		/// Typed as XmlElement, so the service's XML is passed on without a fixed shape, and the
		/// caller has to read its structure itself.
		/// </summary>
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_service_usersResult;
	}

	/// <summary>
	/// Carries only su and sp; the response below returns three values, which chek_service_user
	/// splits into a bool result and two out ints.
	/// </summary>
	[MessageContract(WrapperName = "chek_service_user", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class chek_service_userRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
	}

	[MessageContract(WrapperName = "chek_service_userResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class chek_service_userResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public bool chek_service_userResult;
		/// <summary>
		/// un_id and s_user_id follow the bool at Order 1 and 2; they are copied out whatever the
		/// bool says.
		/// </summary>
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public int un_id;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public int s_user_id;
	}

	/// <summary>
	/// s_text is the third child after su and sp; this code does no check on it before sending.
	/// </summary>
	[MessageContract(WrapperName = "get_akciz_codes", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_akciz_codesRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public string s_text;
	}

	/// <summary>
	/// The result arrives as XmlElement, like the other list-style replies in this file.
	/// </summary>
	[MessageContract(WrapperName = "get_akciz_codesResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_akciz_codesResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_akciz_codesResult;
	}

	/// <summary>
	/// Same two-member shape as the requests for units, transport types, car numbers and error
	/// codes; only the wrapper name tells these operations apart on the wire.
	/// </summary>
	[MessageContract(WrapperName = "get_waybill_types", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_typesRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
	}

	[MessageContract(WrapperName = "get_waybill_typesResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_typesResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_waybill_typesResult;
	}

	[MessageContract(WrapperName = "get_waybill_units", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_unitsRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
	}

	[MessageContract(WrapperName = "get_waybill_unitsResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_unitsResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_waybill_unitsResult;
	}

	[MessageContract(WrapperName = "get_trans_types", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_trans_typesRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
	}

	[MessageContract(WrapperName = "get_trans_typesResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_trans_typesResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_trans_typesResult;
	}

	/// <summary>
	/// The caller builds the waybill as an XmlElement. It travels as the third member after su and
	/// sp, and the service's reply to it comes back as XML too.
	/// </summary>
	[MessageContract(WrapperName = "save_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_waybillRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public XmlElement waybill;
	}

	[MessageContract(WrapperName = "save_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_waybillResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement save_waybillResult;
	}

	/// <summary>
	/// waybill_id is a plain int, so it is always written; a default of 0 goes out as 0.
	/// </summary>
	[MessageContract(WrapperName = "get_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybillRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public int waybill_id;
	}

	/// <summary>
	/// The whole waybill comes back as one XmlElement, not as a typed object.
	/// </summary>
	[MessageContract(WrapperName = "get_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybillResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_waybillResult;
	}

	/// <summary>
	/// Takes a string waybill_number where get_waybillRequest takes an int waybill_id; both replies
	/// are XmlElement.
	/// </summary>
	[MessageContract(WrapperName = "get_waybill_by_number", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_by_numberRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public string waybill_number;
	}

	/// <summary>
	/// Same XmlElement reply shape as get_waybillResponse, so one reader can handle both answers.
	/// </summary>
	[MessageContract(WrapperName = "get_waybill_by_numberResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_by_numberResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_waybill_by_numberResult;
	}

	/// <summary>
	/// Nineteen members, Order 0 to 18, so su is the first child and comment the nineteenth. The
	/// dates and full_amount are nullable, so a caller can pass null for a filter it does not use.
	/// How an absent filter is read is up to the service.
	/// </summary>
	[MessageContract(WrapperName = "get_waybills", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybillsRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public string itypes;
		/// <summary>
		/// The one member that differs from get_buyer_waybillsRequest, which has seller_tin at this
		/// Order 3 place.
		/// </summary>
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 3)]
		public string buyer_tin;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 4)]
		public string statuses;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 5)]
		public string car_number;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 6)]
		public DateTime? begin_date_s;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 7)]
		public DateTime? begin_date_e;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 8)]
		public DateTime? create_date_s;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 9)]
		public DateTime? create_date_e;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 10)]
		public string driver_tin;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 11)]
		public DateTime? delivery_date_s;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 12)]
		public DateTime? delivery_date_e;
		/// <summary>
		/// decimal? rather than decimal, unlike the non-nullable ints in other requests, so it can
		/// be left null.
		/// </summary>
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 13)]
		public decimal? full_amount;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 14)]
		public string waybill_number;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 15)]
		public DateTime? close_date_s;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 16)]
		public DateTime? close_date_e;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 17)]
		public string s_user_ids;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 18)]
		public string comment;
	}

	/// <summary>
	/// The matching waybills arrive in one XmlElement; how many there are is known only by reading
	/// it.
	/// </summary>
	[MessageContract(WrapperName = "get_waybillsResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybillsResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_waybillsResult;
	}

	/// <summary>
	/// Copies get_waybillsRequest member for member except seller_tin at Order 3; the two lists are
	/// separate, so a change to one does not reach the other.
	/// </summary>
	[MessageContract(WrapperName = "get_buyer_waybills", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_buyer_waybillsRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public string itypes;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 3)]
		public string seller_tin;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 4)]
		public string statuses;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 5)]
		public string car_number;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 6)]
		public DateTime? begin_date_s;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 7)]
		public DateTime? begin_date_e;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 8)]
		public DateTime? create_date_s;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 9)]
		public DateTime? create_date_e;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 10)]
		public string driver_tin;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 11)]
		public DateTime? delivery_date_s;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 12)]
		public DateTime? delivery_date_e;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 13)]
		public decimal? full_amount;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 14)]
		public string waybill_number;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 15)]
		public DateTime? close_date_s;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 16)]
		public DateTime? close_date_e;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 17)]
		public string s_user_ids;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 18)]
		public string comment;
	}

	/// <summary>
	/// Same single-XmlElement shape as get_waybillsResponse.
	/// </summary>
	[MessageContract(WrapperName = "get_buyer_waybillsResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_buyer_waybillsResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_buyer_waybillsResult;
	}

	[MessageContract(WrapperName = "close_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class close_waybillRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public int waybill_id;
	}

	/// <summary>
	/// close_waybill hands the int result back unchanged; this code gives its values no meaning.
	/// </summary>
	[MessageContract(WrapperName = "close_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class close_waybillResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public int close_waybillResult;
	}

	[MessageContract(WrapperName = "close_waybill_vd", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class close_waybill_vdRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		/// <summary>
		/// delivery_date is a non-nullable DateTime, so a value is always sent; default(DateTime)
		/// would go out as DateTime.MinValue.
		/// </summary>
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public DateTime delivery_date;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 3)]
		public int waybill_id;
	}

	/// <summary>
	/// Like close_waybillResponse, a bare int result.
	/// </summary>
	[MessageContract(WrapperName = "close_waybill_vdResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class close_waybill_vdResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public int close_waybill_vdResult;
	}

	/// <summary>
	/// Two ints follow su and sp: waybill_id at Order 2 and in_inv_id at Order 3; both are always
	/// sent, even when 0.
	/// </summary>
	[MessageContract(WrapperName = "save_invoice", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_invoiceRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public int waybill_id;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 3)]
		public int in_inv_id;
	}

	/// <summary>
	/// Returns two ints: the result at Order 0 and out_inv_id at Order 1, which save_invoice hands
	/// to its out parameter.
	/// </summary>
	[MessageContract(WrapperName = "save_invoiceResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_invoiceResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public int save_invoiceResult;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public int out_inv_id;
	}

	[MessageContract(WrapperName = "get_bar_codes", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_bar_codesRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public string bar_code;
	}

	/// <summary>
	/// The codes come back in a member named bar_codes, not in the Result member, next to an int
	/// result; get_bar_codes splits them into its return value and an out parameter.
	/// </summary>
	[MessageContract(WrapperName = "get_bar_codesResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_bar_codesResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public int get_bar_codesResult;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public XmlElement bar_codes;
	}

	[MessageContract(WrapperName = "get_car_numbers", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_car_numbersRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
	}

	/// <summary>
	/// Same split as for bar codes: an int result plus the list as XmlElement in car_numbers.
	/// </summary>
	[MessageContract(WrapperName = "get_car_numbersResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_car_numbersResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public int get_car_numbersResult;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public XmlElement car_numbers;
	}

	[MessageContract(WrapperName = "get_name_from_tin", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_name_from_tinRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		/// <summary>
		/// tin is the third member, the same place it has in is_vat_payer_tinRequest.
		/// </summary>
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public string tin;
	}

	/// <summary>
	/// Only this reply and what_is_my_ip's are strings; get_name_from_tin returns it as is.
	/// </summary>
	[MessageContract(WrapperName = "get_name_from_tinResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_name_from_tinResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string get_name_from_tinResult;
	}

	[MessageContract(WrapperName = "get_error_codes", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_error_codesRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
	}

	/// <summary>
	/// The error code table arrives as an XmlElement like the other lookup lists.
	/// </summary>
	[MessageContract(WrapperName = "get_error_codesResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_error_codesResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public XmlElement get_error_codesResult;
	}

	[MessageContract(WrapperName = "is_vat_payer_tin", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class is_vat_payer_tinRequest
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public string su;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 1)]
		public string sp;
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 2)]
		public string tin;
	}

	/// <summary>
	/// A plain bool, which is_vat_payer_tin returns unchanged.
	/// </summary>
	[MessageContract(WrapperName = "is_vat_payer_tinResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class is_vat_payer_tinResponse
	{
		[MessageBodyMember(Namespace = "http://tempuri.org/", Order = 0)]
		public bool is_vat_payer_tinResult;
	}

	/// <summary>
	/// Empty message pair: the request goes out as a bare wrapper element with no children. Every
	/// message contract from here to the end of the list is empty in the same way, and none of them
	/// has a method on WayBillsSoapClient.
	/// </summary>
	[MessageContract(WrapperName = "get_server_time", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_server_timeRequest { }
	[MessageContract(WrapperName = "get_server_timeResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_server_timeResponse { }
	[MessageContract(WrapperName = "create_service_user", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class create_service_userRequest { }
	[MessageContract(WrapperName = "create_service_userResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class create_service_userResponse { }
	[MessageContract(WrapperName = "get_wood_types", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_wood_typesRequest { }
	[MessageContract(WrapperName = "get_wood_typesResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_wood_typesResponse { }
	[MessageContract(WrapperName = "get_waybills_ex", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybills_exRequest { }
	[MessageContract(WrapperName = "get_waybills_exResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybills_exResponse { }
	[MessageContract(WrapperName = "get_buyer_waybills_ex", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_buyer_waybills_exRequest { }
	[MessageContract(WrapperName = "get_buyer_waybills_exResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_buyer_waybills_exResponse { }
	[MessageContract(WrapperName = "get_transporter_waybills", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_transporter_waybillsRequest { }
	[MessageContract(WrapperName = "get_transporter_waybillsResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_transporter_waybillsResponse { }
	[MessageContract(WrapperName = "send_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class send_waybillRequest { }
	[MessageContract(WrapperName = "send_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class send_waybillResponse { }
	/// <summary>
	/// The wrapper name is the element name the service sees, so it must stay character for
	/// character as written, as with every wrapper name in this file.
	/// </summary>
	[MessageContract(WrapperName = "send_waybil_vd", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class send_waybil_vdRequest { }
	[MessageContract(WrapperName = "send_waybil_vdResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class send_waybil_vdResponse { }
	[MessageContract(WrapperName = "ref_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class ref_waybillRequest { }
	[MessageContract(WrapperName = "ref_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class ref_waybillResponse { }
	[MessageContract(WrapperName = "ref_waybill_vd", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class ref_waybill_vdRequest { }
	[MessageContract(WrapperName = "ref_waybill_vdResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class ref_waybill_vdResponse { }
	[MessageContract(WrapperName = "del_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class del_waybillRequest { }
	[MessageContract(WrapperName = "del_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class del_waybillResponse { }
	[MessageContract(WrapperName = "confirm_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class confirm_waybillRequest { }
	[MessageContract(WrapperName = "confirm_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class confirm_waybillResponse { }
	[MessageContract(WrapperName = "reject_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class reject_waybillRequest { }
	[MessageContract(WrapperName = "reject_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class reject_waybillResponse { }
	[MessageContract(WrapperName = "save_waybill_transporter", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_waybill_transporterRequest { }
	[MessageContract(WrapperName = "save_waybill_transporterResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_waybill_transporterResponse { }
	[MessageContract(WrapperName = "send_waybill_transporter", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class send_waybill_transporterRequest { }
	[MessageContract(WrapperName = "send_waybill_transporterResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class send_waybill_transporterResponse { }
	[MessageContract(WrapperName = "close_waybill_transporter", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class close_waybill_transporterRequest { }
	[MessageContract(WrapperName = "close_waybill_transporterResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class close_waybill_transporterResponse { }
	[MessageContract(WrapperName = "save_waybill_tamplate", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_waybill_tamplateRequest { }
	[MessageContract(WrapperName = "save_waybill_tamplateResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_waybill_tamplateResponse { }
	[MessageContract(WrapperName = "get_waybill_tamplates", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_tamplatesRequest { }
	[MessageContract(WrapperName = "get_waybill_tamplatesResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_tamplatesResponse { }
	[MessageContract(WrapperName = "get_c_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_c_waybillRequest { }
	[MessageContract(WrapperName = "get_c_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_c_waybillResponse { }
	[MessageContract(WrapperName = "get_waybill_tamplate", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_tamplateRequest { }
	[MessageContract(WrapperName = "get_waybill_tamplateResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_tamplateResponse { }
	[MessageContract(WrapperName = "delete_waybill_tamplate", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class delete_waybill_tamplateRequest { }
	[MessageContract(WrapperName = "delete_waybill_tamplateResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class delete_waybill_tamplateResponse { }
	/// <summary>
	/// Bar code writes and deletes have wrappers only; bar codes are read through get_bar_codes
	/// above, which has full members.
	/// </summary>
	[MessageContract(WrapperName = "save_bar_code", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_bar_codeRequest { }
	[MessageContract(WrapperName = "save_bar_codeResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_bar_codeResponse { }
	[MessageContract(WrapperName = "delete_bar_code", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class delete_bar_codeRequest { }
	[MessageContract(WrapperName = "delete_bar_codeResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class delete_bar_codeResponse { }
	[MessageContract(WrapperName = "save_car_numbers", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_car_numbersRequest { }
	[MessageContract(WrapperName = "save_car_numbersResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class save_car_numbersResponse { }
	[MessageContract(WrapperName = "delete_car_numbers", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class delete_car_numbersRequest { }
	[MessageContract(WrapperName = "delete_car_numbersResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class delete_car_numbersResponse { }
	[MessageContract(WrapperName = "get_tin_from_un_id", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_tin_from_un_idRequest { }
	[MessageContract(WrapperName = "get_tin_from_un_idResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_tin_from_un_idResponse { }
	[MessageContract(WrapperName = "get_payer_type_from_un_id", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_payer_type_from_un_idRequest { }
	[MessageContract(WrapperName = "get_payer_type_from_un_idResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_payer_type_from_un_idResponse { }
	/// <summary>
	/// A separate operation from is_vat_payer_tin above, which has its own fields and client
	/// method; the two wrapper names differ only by the _tin suffix.
	/// </summary>
	[MessageContract(WrapperName = "is_vat_payer", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class is_vat_payerRequest { }
	[MessageContract(WrapperName = "is_vat_payerResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class is_vat_payerResponse { }
	[MessageContract(WrapperName = "get_adjusted_waybills", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_adjusted_waybillsRequest { }
	[MessageContract(WrapperName = "get_adjusted_waybillsResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_adjusted_waybillsResponse { }
	[MessageContract(WrapperName = "get_adjusted_waybill", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_adjusted_waybillRequest { }
	[MessageContract(WrapperName = "get_adjusted_waybillResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_adjusted_waybillResponse { }
	[MessageContract(WrapperName = "get_print_pdf", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_print_pdfRequest { }
	[MessageContract(WrapperName = "get_print_pdfResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_print_pdfResponse { }
	[MessageContract(WrapperName = "get_waybill_goods_list", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_goods_listRequest { }
	[MessageContract(WrapperName = "get_waybill_goods_listResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_waybill_goods_listResponse { }
	[MessageContract(WrapperName = "get_buyer_waybilll_goods_list", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_buyer_waybilll_goods_listRequest { }
	[MessageContract(WrapperName = "get_buyer_waybilll_goods_listResponse", WrapperNamespace = "http://tempuri.org/", IsWrapped = true)]
	public class get_buyer_waybilll_goods_listResponse { }

	/// <summary>
	/// Each method creates a new request object per call, so calls share only the inherited
	/// channel; nothing in the class closes it, which is left to ClientBase's Close or Abort.
	/// </summary>
	public class WayBillsSoapClient : ClientBase<WayBillsSoap>
	{
		/// <summary>
		/// Takes binding and address directly, so no endpoint configuration is read; transport
		/// settings such as timeouts come only from the binding the caller passes.
		/// </summary>
		public WayBillsSoapClient(System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress)
			: base(binding, remoteAddress)
		{
		}

		/// <summary>
		/// Sends an empty request and returns the string member of the reply. Like every method
		/// below, it blocks until the service answers or the binding's timeout raises an exception.
		/// </summary>
		public string what_is_my_ip()
		{
			what_is_my_ipRequest request = new what_is_my_ipRequest();
			what_is_my_ipResponse response = Channel.what_is_my_ip(request);
			return response.what_is_my_ipResult;
		}

		/// <summary>
		/// Copies the six arguments into the request one to one and returns the service's bool; a
		/// failure of the call itself surfaces as an exception, not as false.
		/// </summary>
		public bool update_service_user(string user_name, string user_password, string ip, string name, string su, string sp)
		{
			update_service_userRequest request = new update_service_userRequest();
			request.user_name = user_name;
			request.user_password = user_password;
			request.ip = ip;
			request.name = name;
			request.su = su;
			request.sp = sp;
			update_service_userResponse response = Channel.update_service_user(request);
			return response.update_service_userResult;
		}

		/// <summary>
		/// Passes user_name and user_password instead of su and sp and returns the raw XML list.
		/// </summary>
		public XmlElement get_service_users(string user_name, string user_password)
		{
			get_service_usersRequest request = new get_service_usersRequest();
			request.user_name = user_name;
			request.user_password = user_password;
			get_service_usersResponse response = Channel.get_service_users(request);
			return response.get_service_usersResult;
		}

		/// <summary>
		/// Both out parameters are set from the response before the bool is returned, so the caller
		/// gets them even when the result is false.
		/// </summary>
		public bool chek_service_user(string su, string sp, out int un_id, out int s_user_id)
		{
			chek_service_userRequest request = new chek_service_userRequest();
			request.su = su;
			request.sp = sp;
			chek_service_userResponse response = Channel.chek_service_user(request);
			un_id = response.un_id;
			s_user_id = response.s_user_id;
			return response.chek_service_userResult;
		}

		/// <summary>
		/// Forwards the search text unchanged and returns the XML the service sends.
		/// </summary>
		public XmlElement get_akciz_codes(string su, string sp, string s_text)
		{
			get_akciz_codesRequest request = new get_akciz_codesRequest();
			request.su = su;
			request.sp = sp;
			request.s_text = s_text;
			get_akciz_codesResponse response = Channel.get_akciz_codes(request);
			return response.get_akciz_codesResult;
		}

		/// <summary>
		/// Lookup call with only su and sp; get_waybill_units, get_trans_types and get_error_codes
		/// below follow the same steps.
		/// </summary>
		public XmlElement get_waybill_types(string su, string sp)
		{
			get_waybill_typesRequest request = new get_waybill_typesRequest();
			request.su = su;
			request.sp = sp;
			get_waybill_typesResponse response = Channel.get_waybill_types(request);
			return response.get_waybill_typesResult;
		}

		/// <summary>
		/// Same steps as get_waybill_types under a different wrapper; each call returns its own
		/// XmlElement.
		/// </summary>
		public XmlElement get_waybill_units(string su, string sp)
		{
			get_waybill_unitsRequest request = new get_waybill_unitsRequest();
			request.su = su;
			request.sp = sp;
			get_waybill_unitsResponse response = Channel.get_waybill_units(request);
			return response.get_waybill_unitsResult;
		}

		public XmlElement get_trans_types(string su, string sp)
		{
			get_trans_typesRequest request = new get_trans_typesRequest();
			request.su = su;
			request.sp = sp;
			get_trans_typesResponse response = Channel.get_trans_types(request);
			return response.get_trans_typesResult;
		}

		/// <summary>
		/// The caller's XmlElement is placed in the request as given. The result comes back as XML,
		/// so the caller has to read whatever the service reports from it.
		/// </summary>
		public XmlElement save_waybill(string su, string sp, XmlElement waybill)
		{
			save_waybillRequest request = new save_waybillRequest();
			request.su = su;
			request.sp = sp;
			request.waybill = waybill;
			save_waybillResponse response = Channel.save_waybill(request);
			return response.save_waybillResult;
		}

		/// <summary>
		/// Takes an int id; get_waybill_by_number below does the same with a string number.
		/// </summary>
		public XmlElement get_waybill(string su, string sp, int waybill_id)
		{
			get_waybillRequest request = new get_waybillRequest();
			request.su = su;
			request.sp = sp;
			request.waybill_id = waybill_id;
			get_waybillResponse response = Channel.get_waybill(request);
			return response.get_waybillResult;
		}

		/// <summary>
		/// The number is passed as a string and not checked here, so null or empty goes to the
		/// service as given.
		/// </summary>
		public XmlElement get_waybill_by_number(string su, string sp, string waybill_number)
		{
			get_waybill_by_numberRequest request = new get_waybill_by_numberRequest();
			request.su = su;
			request.sp = sp;
			request.waybill_number = waybill_number;
			get_waybill_by_numberResponse response = Channel.get_waybill_by_number(request);
			return response.get_waybill_by_numberResult;
		}

		/// <summary>
		/// Copies all nineteen filter arguments into the request in parameter order, which matches
		/// Order 0 to 18. Swapping two arguments of the same type still compiles but sends the
		/// values under the wrong element names.
		/// </summary>
		public XmlElement get_waybills(string su, string sp, string itypes, string buyer_tin, string statuses, string car_number, DateTime? begin_date_s, DateTime? begin_date_e, DateTime? create_date_s, DateTime? create_date_e, string driver_tin, DateTime? delivery_date_s, DateTime? delivery_date_e, decimal? full_amount, string waybill_number, DateTime? close_date_s, DateTime? close_date_e, string s_user_ids, string comment)
		{
			get_waybillsRequest request = new get_waybillsRequest();
			request.su = su;
			request.sp = sp;
			request.itypes = itypes;
			request.buyer_tin = buyer_tin;
			request.statuses = statuses;
			request.car_number = car_number;
			request.begin_date_s = begin_date_s;
			request.begin_date_e = begin_date_e;
			request.create_date_s = create_date_s;
			request.create_date_e = create_date_e;
			request.driver_tin = driver_tin;
			request.delivery_date_s = delivery_date_s;
			request.delivery_date_e = delivery_date_e;
			request.full_amount = full_amount;
			request.waybill_number = waybill_number;
			request.close_date_s = close_date_s;
			request.close_date_e = close_date_e;
			request.s_user_ids = s_user_ids;
			request.comment = comment;
			get_waybillsResponse response = Channel.get_waybills(request);
			return response.get_waybillsResult;
		}

		/// <summary>
		/// Same nineteen-step copy as get_waybills, except the fourth argument is seller_tin.
		/// </summary>
		public XmlElement get_buyer_waybills(string su, string sp, string itypes, string seller_tin, string statuses, string car_number, DateTime? begin_date_s, DateTime? begin_date_e, DateTime? create_date_s, DateTime? create_date_e, string driver_tin, DateTime? delivery_date_s, DateTime? delivery_date_e, decimal? full_amount, string waybill_number, DateTime? close_date_s, DateTime? close_date_e, string s_user_ids, string comment)
		{
			get_buyer_waybillsRequest request = new get_buyer_waybillsRequest();
			request.su = su;
			request.sp = sp;
			request.itypes = itypes;
			request.seller_tin = seller_tin;
			request.statuses = statuses;
			request.car_number = car_number;
			request.begin_date_s = begin_date_s;
			request.begin_date_e = begin_date_e;
			request.create_date_s = create_date_s;
			request.create_date_e = create_date_e;
			request.driver_tin = driver_tin;
			request.delivery_date_s = delivery_date_s;
			request.delivery_date_e = delivery_date_e;
			request.full_amount = full_amount;
			request.waybill_number = waybill_number;
			request.close_date_s = close_date_s;
			request.close_date_e = close_date_e;
			request.s_user_ids = s_user_ids;
			request.comment = comment;
			get_buyer_waybillsResponse response = Channel.get_buyer_waybills(request);
			return response.get_buyer_waybillsResult;
		}

		/// <summary>
		/// Returns the int result unchanged; this code maps no value to success or failure.
		/// </summary>
		public int close_waybill(string su, string sp, int waybill_id)
		{
			close_waybillRequest request = new close_waybillRequest();
			request.su = su;
			request.sp = sp;
			request.waybill_id = waybill_id;
			close_waybillResponse response = Channel.close_waybill(request);
			return response.close_waybillResult;
		}

		/// <summary>
		/// delivery_date comes before waybill_id both in the parameters and in the message Order.
		/// </summary>
		public int close_waybill_vd(string su, string sp, DateTime delivery_date, int waybill_id)
		{
			close_waybill_vdRequest request = new close_waybill_vdRequest();
			request.su = su;
			request.sp = sp;
			request.delivery_date = delivery_date;
			request.waybill_id = waybill_id;
			close_waybill_vdResponse response = Channel.close_waybill_vd(request);
			return response.close_waybill_vdResult;
		}

		/// <summary>
		/// in_inv_id goes to the service and out_inv_id comes back from it; the int result and
		/// out_inv_id are separate members of the reply.
		/// </summary>
		public int save_invoice(string su, string sp, int waybill_id, int in_inv_id, out int out_inv_id)
		{
			save_invoiceRequest request = new save_invoiceRequest();
			request.su = su;
			request.sp = sp;
			request.waybill_id = waybill_id;
			request.in_inv_id = in_inv_id;
			save_invoiceResponse response = Channel.save_invoice(request);
			out_inv_id = response.out_inv_id;
			return response.save_invoiceResult;
		}

		/// <summary>
		/// Returns the int result and hands the XML list out through bar_codes; both are read from
		/// the same reply.
		/// </summary>
		public int get_bar_codes(string su, string sp, string bar_code, out XmlElement bar_codes)
		{
			get_bar_codesRequest request = new get_bar_codesRequest();
			request.su = su;
			request.sp = sp;
			request.bar_code = bar_code;
			get_bar_codesResponse response = Channel.get_bar_codes(request);
			bar_codes = response.bar_codes;
			return response.get_bar_codesResult;
		}

		/// <summary>
		/// Like get_bar_codes but with no search value: only su and sp are sent.
		/// </summary>
		public int get_car_numbers(string su, string sp, out XmlElement car_numbers)
		{
			get_car_numbersRequest request = new get_car_numbersRequest();
			request.su = su;
			request.sp = sp;
			get_car_numbersResponse response = Channel.get_car_numbers(request);
			car_numbers = response.car_numbers;
			return response.get_car_numbersResult;
		}

		/// <summary>
		/// Sends the tin after su and sp and returns the string reply as is.
		/// </summary>
		public string get_name_from_tin(string su, string sp, string tin)
		{
			get_name_from_tinRequest request = new get_name_from_tinRequest();
			request.su = su;
			request.sp = sp;
			request.tin = tin;
			get_name_from_tinResponse response = Channel.get_name_from_tin(request);
			return response.get_name_from_tinResult;
		}

		/// <summary>
		/// Returns the error code table as XML; the int results of close_waybill and similar
		/// methods are not translated here.
		/// </summary>
		public XmlElement get_error_codes(string su, string sp)
		{
			get_error_codesRequest request = new get_error_codesRequest();
			request.su = su;
			request.sp = sp;
			get_error_codesResponse response = Channel.get_error_codes(request);
			return response.get_error_codesResult;
		}

		/// <summary>
		/// Sends the tin and returns the bool from the reply; the other VAT-related operations have
		/// wrapper-only contracts and no method here.
		/// </summary>
		public bool is_vat_payer_tin(string su, string sp, string tin)
		{
			is_vat_payer_tinRequest request = new is_vat_payer_tinRequest();
			request.su = su;
			request.sp = sp;
			request.tin = tin;
			is_vat_payer_tinResponse response = Channel.is_vat_payer_tin(request);
			return response.is_vat_payer_tinResult;
		}
	}
}
