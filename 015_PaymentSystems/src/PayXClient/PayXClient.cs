/*
 * Client for a JSON-over-HTTP QR payment API. Each operation serializes a request object, posts it
 * to a relative path on one shared HttpClient, and unwraps the typed content of the response
 * envelope. GetQRUri either creates a QR and stores the returned transfer id in PaymentId, or
 * fetches the QR for a PaymentId given at construction. PaymentConfirmed checks the status of that
 * same id, so it needs PaymentId set by the constructor or by an earlier GetQRUri call. Each async
 * call also has a blocking wrapper.
 */
using PaymentSystems.Exceptions;
using PaymentSystems.PayXClient.Requests;
using PaymentSystems.PayXClient.Responses;
using PaymentSystems.PayXClient.ResponseContents;
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace PaymentSystems.PayXClient
{
    public class PayXClient : PaymentSystemClient
    {
        /// <summary>
        /// A single HttpClient is shared by every instance and thread and is created once in the
        /// static constructor. The relative paths below resolve against its BaseAddress.
        /// </summary>
        private static readonly HttpClient _httpClient;


        static PayXClient()
        {
            // The address comes from the PayXAddress app setting when present, otherwise from a
            // built-in default. The default ends in a slash, so relative paths such as generate_qr
            // are appended to it rather than replacing its last segment.
            _httpClient = new HttpClient { BaseAddress = new Uri(System.Configuration.ConfigurationManager.AppSettings["PayXAddress"] ?? "https://online.payx.am/pos_api/") };
        }

        public PayXClient(string merchantId, string token, decimal amount, string paymentId = "") : base(merchantId, token, amount, paymentId, DataTpyes.NonCashQRPaymentTypes.DynamicQR)
        {
        }

        public override string GetQRUri()
        {
            // An empty or whitespace PaymentId means no transfer exists yet, so a new QR is
            // generated.
            if (string.IsNullOrWhiteSpace(PaymentId))
            {
                var request = new Requests.GenerateQRRequest
                {
                    MerchantId = _merchantId,
                    Token = _token,
                    Amount = _amount,
                };
                var response = GenerateQR(request);
                // Storing the transfer id lets later GetQRUri calls take the else branch, and lets
                // PaymentConfirmed query the same transfer.
                PaymentId = response.TransferId;
                return response.QRImageUrl;
            }
            else
            {
                var request = new Requests.GetQRRequest
                {
                    MerchantId = _merchantId,
                    Token = _token,
                    TransferId = PaymentId,
                };
                var response = GetQR(request);
                return response.QRImageUrl;
            }
        }

        public override bool PaymentConfirmed()
        {
            var request = new Requests.CheckStatusRequest
            {
                MerchantId = _merchantId,
                Token = _token,
                TransferId = PaymentId,
            };
            var response = CheckStatus(request);
            return response.IsPaid;
        }

        public static GenerateQRResponseContent GenerateQR(GenerateQRRequest request)
        {
            // Runs the async call on the thread pool and blocks until it finishes.
            // GetAwaiter().GetResult() rethrows the original PayXException or
            // PaymentSystemException rather than wrapping it in an AggregateException. The other
            // three wrappers work the same way.
            return Task.Run(async () => { return await GenerateQRAsync(request); }).GetAwaiter().GetResult();
        }

        public static GetQRResponseContent GetQR(GetQRRequest request)
        {
            return Task.Run(async () => { return await GetQRAsync(request); }).GetAwaiter().GetResult();
        }

        public static CheckStatusResponseContent CheckStatus(CheckStatusRequest request)
        {
            return Task.Run(async () => { return await CheckStatusAsync(request); }).GetAwaiter().GetResult();
        }

        public static AddTransferResponseContent AddTransfer(AddTransferRequest request)
        {
            return Task.Run(async () => { return await AddTransferAsync(request); }).GetAwaiter().GetResult();
        }

        public static async Task<GenerateQRResponseContent> GenerateQRAsync(GenerateQRRequest request)
        {
            var response = await PostRequestAsync<GenerateQRRequest, GenerateQRResponse>(request, "generate_qr");
            return response.Content;
        }

        public static async Task<GetQRResponseContent> GetQRAsync(GetQRRequest request)
        {
            var response = await PostRequestAsync<GetQRRequest, GetQRResponse>(request, "get_qr");
            return response.Content;
        }

        public static async Task<CheckStatusResponseContent> CheckStatusAsync(CheckStatusRequest request)
        {
            var response = await PostRequestAsync<CheckStatusRequest, CheckStatusResponse>(request, "check_status");
            return response.Content;
        }

        public static async Task<AddTransferResponseContent> AddTransferAsync(AddTransferRequest request)
        {
            var response = await PostRequestAsync<AddTransferRequest, AddTransferResponse>(request, "add_transfer");
            return response.Content;
        }

        private static async Task<ResponseType> PostRequestAsync<RequestType, ResponseType>(RequestType request, string postUri) where ResponseType : ResponseBase
        {
            // The request object is serialized with Newtonsoft default settings and sent as UTF-8
            // JSON.
            var httpContent = new StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            using (var response = await _httpClient.PostAsync(postUri, httpContent))
            {
                // There are three outcomes. A non-success HTTP status throws
                // PaymentSystemException with the status code and reason phrase. A 2xx reply whose
                // success field is not 1 throws PayXException carrying the respmess text. Only
                // success equal to 1 returns the envelope to the caller.
                if (response.IsSuccessStatusCode)
                {
                    using (var responseContent = response.Content)
                    {
                        var content = Newtonsoft.Json.JsonConvert.DeserializeObject<ResponseType>(await responseContent.ReadAsStringAsync());
                        if (content.IsSucceeded)
                        {
                            return content;
                        }
                        else
                        {
                            throw new PayXException(content.ErrorMessage);
                        }
                    }
                }
                throw new PaymentSystemException((int)response.StatusCode,
                    response.ReasonPhrase);
            }
        }

        public override bool CheckConnection(params object[] obj)
        {
            throw new NotImplementedException();
        }
    }
}
