/*
 * Talks to Idram's two QR payment APIs over HTTP. For dynamic QR it renders a PNG code holding
 * merchant name, merchant id, amount and payment id, then confirms payment by searching the
 * history API for that order. For static QR it logs in for a bearer token, reads client info,
 * posts a payment and checks its status, logging in again before each of these public calls. The
 * static QR calls depend on order: GetClientInfo stores the member number that PaymentRequest()
 * sends, and PaymentRequest stores the reply that CheckIdramPaymentStatusRequest() reads. Both
 * HTTP clients are static and shared by every instance.
 */
using DevExpress.BarCodes;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using PaymentSystems.ArcusClient;
using PaymentSystems.Exceptions;
using PaymentSystems.IdramClient.Requests;
using PaymentSystems.IdramClient.Responses;
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using PaymentRequest = PaymentSystems.IdramClient.Requests.PaymentRequest;
using PaymentResponse = PaymentSystems.IdramClient.Responses.PaymentResponse;

namespace PaymentSystems.IdramClient
{
    public class IdramClient : PaymentSystemClient
    {
        #region DynamicQR Fields
        /// <summary>
        /// Shared by every instance; its base address comes from the IdramDynamicQRAddress app
        /// setting or a built-in default.
        /// </summary>
        private static readonly HttpClient _httpDynamicQRClient;
        #endregion

        #region StaticQR Fields
        /// <summary>
        /// Shared by every instance; the Authorization header is set on each request message rather
        /// than the client, so instances do not overwrite each other's token.
        /// </summary>
        private static readonly HttpClient _httpStaticQRClient;
        /// <summary>
        /// Trimmed branch id, sent as branchId in the client-info query and as
        /// ServiceMemberBranchId in the payment form.
        /// </summary>
        private readonly string _branchId;
        /// <summary>
        /// Trimmed cashier id, sent in the same two calls as cashier and Cashier.
        /// </summary>
        private readonly string _cashierId;
        /// <summary>
        /// Member number of the first client from the last GetClientInfo call, or empty;
        /// PaymentRequest() sends it.
        /// </summary>
        private string _memeberNumber;
        /// <summary>
        /// Reply of the last PaymentRequest, reset to null at the start of each one.
        /// CheckIdramPaymentStatusRequest() reads its document id, so it must not be null then.
        /// </summary>
        private PaymentResponse _paymentResponse;
        #endregion

        #region DynamicQR Properties
        public string DynamicQRMerchantName => MerchantName;
        #endregion

        #region StaticQR Properties
        public string StaticQRLogin => MerchantName;
        /// <summary>
        /// The static QR constructor passes the password to the base class as its merchant id
        /// argument, and this property reads it back from _merchantId.
        /// </summary>
        public string StaticQRPassword => _merchantId;
        #endregion

        public string MerchantName { get; }

        static IdramClient()
        {
            // Relative request paths resolve against these base addresses, so a configured address
            // needs a trailing '/'. Without it, the last path segment of the base address is
            // replaced.
            _httpDynamicQRClient = new HttpClient { BaseAddress = new Uri(System.Configuration.ConfigurationManager.AppSettings["IdramDynamicQRAddress"] ?? "https://web.idram.am/api/History/") };
            _httpStaticQRClient = new HttpClient { BaseAddress = new Uri(System.Configuration.ConfigurationManager.AppSettings["IdramStaticQRAddress"] ?? "https://cashback.idram.am/api/") };
        }

        #region Constructors

        /// <summary>
        /// Method for DynamicQR
        /// </summary>
        public IdramClient(string merchantId, string token, decimal amount, string paymentId, string merchantName, DataTpyes.NonCashQRPaymentTypes qrPaymentType = DataTpyes.NonCashQRPaymentTypes.DynamicQR)
            : base(merchantId, token, amount, paymentId, qrPaymentType)
        {
            MerchantName = merchantName;
        }

        /// <summary>
        /// Method for StaticQR
        /// </summary>
        public IdramClient(string login, string password, string branchId = "", string cashiedId = "", decimal amount = 0m, DataTpyes.NonCashQRPaymentTypes qrPaymentType = DataTpyes.NonCashQRPaymentTypes.StaticQR)
            : base(password, string.Empty, amount, string.Empty, qrPaymentType)
        {
            // The login is kept as MerchantName and read back as StaticQRLogin. Token and payment
            // id start empty, and PaymentRequest later sets PaymentId.
            MerchantName = login;
            // Trim throws on null, so branchId and cashiedId must not be null; both default to
            // empty strings.
            _branchId = branchId.Trim();
            _cashierId = cashiedId.Trim();
        }

        #endregion

        #region DynamicQR Methods

        /// <summary>
        /// Prepare QR Image
        /// </summary>
        public override string GetQRUri()
        {
            // Fields are joined with ';', so a merchant name containing ';' shifts the fields. The
            // amount is formatted with the invariant culture, so 1500.5 appears as "1500.5".
            var qrData = $"{DynamicQRMerchantName};{_merchantId};{_amount.ToString(CultureInfo.InvariantCulture)};{PaymentId}";

            // The UTF-8 bytes of the joined text are encoded as a QR symbol at 96 dpi.
            var barCode = new BarCode
            {
                Symbology = Symbology.QRCode,
                Dpi = 96,
                CodeBinaryData = Encoding.UTF8.GetBytes(qrData)
            };

            // The image is written to a temporary png path from Helper.GenerateFileInTemp, and
            // that file path is the return value.
            var uri = Helper.GenerateFileInTemp("png", "Idram");

            barCode.Save(uri, ImageFormat.Png);

            return uri;
        }

        /// <summary>
        /// Check Payment
        /// </summary>
        public override bool PaymentConfirmed()
        {
            // Only dynamic QR can be confirmed here. Static QR reports false and is checked
            // through CheckIdramPaymentStatusRequest instead.
            switch (QRPaymentType)
            {
                case DataTpyes.NonCashQRPaymentTypes.StaticQR:
                    return false;
                case DataTpyes.NonCashQRPaymentTypes.DynamicQR:

                    // Searches the history for an order whose detail equals PaymentId. An HTTP or
                    // service failure throws instead of returning false.
                    var getResult = SearchByOrder(new PaymentConfirmationRequest
                    {
                        PaymentId = PaymentId
                    });
            
                    // A null result means no matching transaction. Otherwise the status must be 0
                    // and the debit must equal _amount exactly.
                    return getResult != null && getResult.IsPaid(_amount);
                default:
                    return false;
            }
        }

        public PaymentConfirmationContent SearchByOrder(PaymentConfirmationRequest request)
        {
            // Runs the async search on the thread pool and blocks, so a caller's synchronization
            // context cannot deadlock it. GetAwaiter().GetResult() rethrows the original exception
            // rather than an AggregateException.
            return Task.Run(async () => await SearchByOrderAsync(request)).GetAwaiter().GetResult();
        }

        public async Task<PaymentConfirmationContent> SearchByOrderAsync(PaymentConfirmationRequest request)
        {
            var response = await PostRequestDynamicQRAsync(request, "SearchByOrder");

            // Only the first match is used; an empty Result array gives null.
            return response.Content.Length > 0 ? response.Content.First() : null;
        }

        /// <summary>
        /// Send Request to Payment System
        /// </summary>
        private async Task<PaymentConfirmationResponse> PostRequestDynamicQRAsync(PaymentConfirmationRequest request, string postUri)
        {
            // Json.NET follows the DataContract names, so the body is an object whose Detail field
            // holds the payment id.
            var jsonRequest = JsonConvert.SerializeObject(request);

            // Dates in the reply, such as TR_DATE, are read day first, then month, year, hours and
            // minutes.
            var dateTimeConverter = new IsoDateTimeConverter { DateTimeFormat = "dd/MM/yyyy HH:mm" };

            HttpContent iContent = new StringContent(jsonRequest, Encoding.UTF8, "application/json");

            // Both headers go on the content rather than on the shared client, so one instance's
            // session value does not leak to another. The session header carries _token.
            iContent.Headers.Add("_EncMethod_", "NONE");
            iContent.Headers.Add("_SessionId_", _token);

            using (var response = await _httpDynamicQRClient.PostAsync(postUri, iContent))
            {
                if (response.IsSuccessStatusCode)
                {
                    using (var responseContent = response.Content)
                    {
                        var result = JsonConvert.DeserializeObject<PaymentConfirmationResponse>(await responseContent.ReadAsStringAsync(), dateTimeConverter);

                        // A reply whose OpCode is not 0 becomes an IdramException carrying OpDesc.
                        return result.IsSucceeded ? result : throw new IdramException(result.OperationDescription);
                    }
                }

                // A non-success status becomes a PaymentSystemException; for example, 500 gives
                // "HTTP Error 500 : Internal Server Error".
                throw new PaymentSystemException((int)response.StatusCode, response.ReasonPhrase);
            }
        }
        #endregion

        #region StaticQR Methods

        /// <summary>
        /// Get Client Information from REST API
        /// </summary>
        public GetClientInfoResponse GetClientInfo()
        {
            // Every call logs in first, so each request uses a fresh token.
            var authResult = Task.Run(async () => await Authentication()).GetAwaiter().GetResult();

            var clientInfo = Task.Run(async () =>
                                               await GetRequestAsync<GetClientInfoRequest, GetClientInfoResponse>(
                                                   authResult.AccessToken,
                                                   new GetClientInfoRequest { BranchId = _branchId, Cashier = _cashierId },
                                                   "Data/GetClientInfo")).GetAwaiter().GetResult();

            // Stores the first client's member number for PaymentRequest(). A null reply, missing
            // list or empty list leaves an empty string.
            _memeberNumber = clientInfo?.Clients?.FirstOrDefault()?.MemeberNumber ?? string.Empty;

            return clientInfo;
        }

        /// <summary>
        /// Get Request from REST API
        /// </summary>
        private static async Task<ResponseType> GetRequestAsync<RequestType, ResponseType>(string authorizationToken, RequestType request, string requestPath)
            where ResponseType : ResponseBase
        {
            var uriBuilder = BuildStaticQRUri(requestPath);

            // A null request leaves the query empty; otherwise Helper.ParamSerialization builds
            // the query from the request object.
            if (request != null)
            {
                uriBuilder.Query = Helper.ParamSerialization(request, "");
            }

            using (var requestMessage = new HttpRequestMessage(HttpMethod.Get, uriBuilder.Uri))
            {
                // The token is set on this request only, not on the shared client.
                requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", authorizationToken);

                using (var response = await _httpStaticQRClient.SendAsync(requestMessage))
                {
                    return await ReadResponse<ResponseType>(response);
                }
            }
        }

        /// <summary>
        /// Building the URI StaticQR Address
        /// </summary>
        private static UriBuilder BuildStaticQRUri(string requestPath)
        {
            // The path is plain string concatenation. A base path ending in '/' plus
            // "Data/GetClientInfo" gives the base path followed by that segment, while a base path
            // without the slash would join the two segments together.
            return new UriBuilder
            {
                Scheme = _httpStaticQRClient.BaseAddress.Scheme,
                Path = _httpStaticQRClient.BaseAddress.PathAndQuery + requestPath,
                Host = _httpStaticQRClient.BaseAddress.Host,
                Port = _httpStaticQRClient.BaseAddress.Port
            };
        }

        /// <summary>
        /// Call PaymentRequest
        /// </summary>
        public PaymentResponse PaymentRequest()
        {
            // Sends the member number stored by GetClientInfo, which must run first; if it has not
            // run, an empty member number is sent.
            return PaymentRequest(_memeberNumber);
        }

        /// <summary>
        /// Payment Request
        /// </summary>
        public PaymentResponse PaymentRequest(string memberNumber)
        {
            // Cleared first, so that if the call throws, no earlier reply is left for the status
            // check.
            _paymentResponse = null;

            var authResult = Task.Run(async () => await Authentication()).GetAwaiter().GetResult();

            var paymentResponse = Task.Run(async () =>
                                               await PostRequestStaticQRAsync<PaymentRequest, PaymentResponse>(
                                                   authResult.AccessToken,
                                                   new PaymentRequest
                                                   {
                                                       MemberNumber = memberNumber,
                                                       Amount = _amount,
                                                       ServiceMemberBranchId = _branchId,
                                                       Cashier = _cashierId
                                                   },
                                                   "Cashback/PayIdram")).GetAwaiter().GetResult();

            _paymentResponse = paymentResponse;
            // PaymentId becomes the returned document id, or empty when the reply is null.
            PaymentId = _paymentResponse?.PaymentDocumentId ?? string.Empty;
            return paymentResponse;
        }

        /// <summary>
        /// Check Payment Status
        /// </summary>
        public CheckIdramPaymentStatusResponse CheckIdramPaymentStatusRequest()
        {
            // Needs an earlier PaymentRequest that returned a reply; otherwise _paymentResponse is
            // null here.
            return CheckIdramPaymentStatusRequest(_paymentResponse.PaymentDocumentId);
        }

        /// <summary>
        /// Check Payment Status
        /// </summary>
        public CheckIdramPaymentStatusResponse CheckIdramPaymentStatusRequest(string paymentDocumentId)
        {
            // Logs in again before the status request; the reply's IsPaid is true only for status
            // "8".
            var authResult = Task.Run(async () => await Authentication()).GetAwaiter().GetResult();

            return Task.Run(async () =>
                                                        await PostRequestStaticQRAsync<CheckIdramPaymentStatusRequest, CheckIdramPaymentStatusResponse>(
                                                            authResult.AccessToken,
                                                            new CheckIdramPaymentStatusRequest { PaymentDocumentId = paymentDocumentId },
                                                            "Cashback/CheckIdramPaymentStatus")).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Post Request to REST API
        /// </summary>
        private async Task<ResponseType> PostRequestStaticQRAsync<RequestType, ResponseType>(string authorizationToken, RequestType request, string requestPath)
            where RequestType : IDictionary
            where ResponseType : ResponseBase
        {
            var uriBuilder = BuildStaticQRUri(requestPath);

            // The request's ToDictionary pairs become a form-urlencoded body. A PaymentRequest,
            // for instance, sends MemberNumber, Amount, ServiceMemberBranchId and Cashier.
            var httpContent = new FormUrlEncodedContent(request.ToDictionary());

            using (var requestMessage = new HttpRequestMessage(HttpMethod.Post, uriBuilder.Uri) { Content = httpContent })
            {
                requestMessage.Headers.Authorization = new AuthenticationHeaderValue("Bearer", authorizationToken);

                using (var response = await _httpStaticQRClient.SendAsync(requestMessage))
                {
                    return await ReadResponse<ResponseType>(response);
                }
            }
        }

        /// <summary>
        /// Read Response from REST API
        /// </summary>
        private static async Task<ResponseType> ReadResponse<ResponseType>(HttpResponseMessage response) where ResponseType : ResponseBase
        {
            // Used by every static QR call, including login. The outcome is the parsed reply, an
            // IdramException or a PaymentSystemException.
            if (response.IsSuccessStatusCode)
            {
                using (var responseContent = response.Content)
                {
                    var result = JsonConvert.DeserializeObject<ResponseType>(await responseContent.ReadAsStringAsync());

                    // A false succeeded flag turns the service's message into an IdramException,
                    // "Idram Error: " followed by that message.
                    return result.Succeeded ? result : throw new IdramException(result.Message);
                }
            }

            throw new PaymentSystemException((int)response.StatusCode, response.ReasonPhrase);
        }

        /// <summary>
        /// Authentication in StaticQR REST API
        /// </summary>
        public async Task<AuthenticationBaseResponse> Authentication()
        {
            // Posts StaticQRLogin and StaticQRPassword as the smLogin and Password form fields.
            var httpContent = new FormUrlEncodedContent(new AuthenticationRequest { UserName = StaticQRLogin, Password = StaticQRPassword }.ToDictionary());

            using (var response = await _httpStaticQRClient.PostAsync("Cashback/BLogin", httpContent))
            {
                // Returns only the value object, which holds access_token and expires_in; failures
                // throw from ReadResponse.
                return (await ReadResponse<AuthenticationResponse>(response)).Authentication;
            }
        }
        #endregion

        #region Override Methods
        public override object GetTransactions(object request)
        {
            return GetTransaction();
        }

        public override object GetTransactions(int page = 0, int count = 0, string state = "", string externalId = "", string orderDateTo = "",
            string orderDataFrom = "", decimal amountFrom = 0, decimal amountTo = 0, bool useInitialAmount = false)
        {
            return GetTransaction();
        }

        public override object GetTransactionById(int transactionId)
        {
            return GetTransaction();
        }

        public PaymentRow GetTransaction()
        {
            return null;
        }

        public override bool CheckConnection(params object[] obj)
        {
            switch (QRPaymentType)
            {
                case DataTpyes.NonCashQRPaymentTypes.StaticQR:

                    // Static QR counts as connected when login returns a non-blank access token. A
                    // failed login throws instead of returning false.
                    return !String.IsNullOrWhiteSpace(Task.Run(async () => await Authentication()).GetAwaiter().GetResult()?.AccessToken);

                case DataTpyes.NonCashQRPaymentTypes.DynamicQR:
                    
                    // Dynamic QR sends a search with no payment id. Reaching the next line means
                    // the service answered with OpCode 0; any failure throws.
                    SearchByOrder(new PaymentConfirmationRequest());
                    return true;

                default:
                    return false;
            }
        }
        #endregion
    }

    /// <summary>
    /// Row type used as GetTransaction's return type, holding a scan date, an amount and a payment
    /// id.
    /// </summary>
    public class PaymentRow
    {
        public DateTime ScanDate { get; set; }

        public decimal Amount { get; set; }

        public string PaymentId { get; set; }
    }
}
