/*
 * Wraps an HTTP payment API behind PaymentSystemClient. Each constructor splits a Base64
 * "user:password" token into credentials. Every public operation first calls Authentication to get
 * a bearer token by password grant, then sends one GET or POST through the single static
 * HttpClient. BuildUri joins request paths onto the configured base address, and ReadResponse
 * turns a failed status or a non-empty errorList into an exception. The synchronous typed methods
 * block on these async calls, and the object-typed overrides check argument types before
 * forwarding to them.
 */
using Newtonsoft.Json;
using PaymentSystems.ArcusClient;
using PaymentSystems.Exceptions;
using PaymentSystems.InecoPayClient.Requests;
using PaymentSystems.InecoPayClient.Responses;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using System.Web;

namespace PaymentSystems.InecoPayClient
{
    public class InecoPayClient : PaymentSystemClient
    {
        /// <summary>
        /// Shared by all instances; the bearer header is set on each request, not on the client.
        /// </summary>
        private static readonly HttpClient _httpClient;
        /// <summary>
        /// Filled from the decoded token in the constructors and sent only in the form body built
        /// by GetAuthenticationContent.
        /// </summary>
        private readonly string _userName, _password;

        /// <summary>
        /// Runs once before first use, so the InecoPayAddress app setting is read only then; when
        /// it is absent a built-in default address is used.
        /// </summary>
        static InecoPayClient()
        {
            _httpClient = new HttpClient
            {
                BaseAddress = new Uri(System.Configuration.ConfigurationManager.AppSettings["InecoPayAddress"] ?? "https://inecopay.am/intapi")
            };
        }

        /// <summary>
        /// Both constructors decode the token the same way and throw if it is not valid Base64 or
        /// does not split into exactly two parts, so no instance exists without a user name and
        /// password.
        /// </summary>
        public InecoPayClient(string clientId, string clientSecret, string token, decimal amount = 0, string paymentId = "", DataTpyes.NonCashQRPaymentTypes qrPaymentType = DataTpyes.NonCashQRPaymentTypes.StaticQR) :
            base(clientId, clientSecret, amount, paymentId, qrPaymentType)
        {
            Base64DecodeAndSetValues(token, out _userName, out _password);
        }

        public InecoPayClient(string token, decimal amount = 0, string paymentId = "", DataTpyes.NonCashQRPaymentTypes qrPaymentType = DataTpyes.NonCashQRPaymentTypes.StaticQR) :
            base("YOUR_CLIENT_ID", "YOUR_CLIENT_SECRET", amount, paymentId, qrPaymentType)
        {
            Base64DecodeAndSetValues(token, out _userName, out _password);
        }

        private void Base64DecodeAndSetValues(string token, out string userName, out string password)
        {
            var base64EncodedBytes = Convert.FromBase64String(token);
            var decoded = Encoding.UTF8.GetString(base64EncodedBytes);
            // Splitting on every ':' means a colon in the password is rejected: "user:pa:ss" gives
            // three parts and throws, while "user:" passes with an empty password.
            var parts = decoded.Split(':');
            if (parts == null || parts.Length != 2)
            {
                throw new InecoPayException("Invalid token");
            }
            userName = parts[0];
            password = parts[1];
        }

        /// <summary>
        /// Logs in fresh on every call, and nothing is cached. The body carries the user
        /// credentials and the Basic header carries the encoded client pair. A 2xx reply without a
        /// non-blank access_token throws InecoPayException with no details. Any other status
        /// becomes PaymentSystemException with its code and reason.
        /// </summary>
        public async Task<AuthenticationResponse> Authentication()
        {
            var request = new HttpRequestMessage {
                Method = HttpMethod.Post,
                RequestUri = new Uri(Constants.InecoPayRequestUri.Authentication),
                Content = new StringContent(GetAuthenticationContent())
            };
            request.Content.Headers.ContentType = new MediaTypeWithQualityHeaderValue("application/x-www-form-urlencoded") { CharSet = "UTF-8" };
            request.Headers.TryAddWithoutValidation("Authorization", "Basic " + EncodeClientIdAndSecret());
			using (var response = await _httpClient.SendAsync(request))
			{
				if (response.IsSuccessStatusCode)
				{
					using (var responseContent = response.Content)
					{
						var result = JsonConvert.DeserializeObject<AuthenticationResponse>(await responseContent.ReadAsStringAsync());
						if (result.IsSucceeded)
						{
							return result;
						}
						throw new InecoPayException();
					}
				}
				throw new PaymentSystemException((int)response.StatusCode, response.ReasonPhrase);
			}
		}

        private static string Base64Encode(string plainText)
        {
            var plainTextBytes = Encoding.UTF8.GetBytes(plainText);
            return Convert.ToBase64String(plainTextBytes);
        }

        private string GetAuthenticationContent()
        {
            // URL-encodes the user name and password so '&', '=' or spaces cannot break the form;
            // "a b&c" becomes "a+b%26c".
            return @"grant_type=password" + "&username=" + HttpUtility.UrlEncode(_userName) + "&password=" + HttpUtility.UrlEncode(_password) + "&scope=" + @"read write";
        }

        /// <summary>
        /// Joins the inherited _merchantId and _token, each URL-encoded, with a colon, and
        /// Base64-encodes the pair for the Basic header.
        /// </summary>
        private string EncodeClientIdAndSecret()
        {
            var urlEncodedId = HttpUtility.UrlEncode(_merchantId);
            var urlEncodedSecret = HttpUtility.UrlEncode(_token);
            return Base64Encode(urlEncodedId + ":" + urlEncodedSecret);
        }

        /// <summary>
        /// Copies the filters into a GetTransactionsRequest, with orderDataFrom feeding
        /// OrderDateFrom. When useInitialAmount is true, both bounds take the inherited _amount and
        /// amountFrom/amountTo are ignored; with _amount 500 the request carries 500 to 500.
        /// </summary>
        public GetTransactionsResponse GetTransactionsTyped(
            int page = 0,
            int count = 0,
            string state = "",
            string externalId = "",
            string orderDateTo = "",
            string orderDataFrom = "",
            decimal amountFrom = 0,
            decimal amountTo = 0,
            bool useInitialAmount = false)
        {
            var request = new GetTransactionsRequest
            {
                Page = page,
                Count = count,
                State = state,
                ExternalId = externalId,
                OrderDateTo = orderDateTo,
                OrderDateFrom = orderDataFrom
            };
            if (useInitialAmount)
            {
                request.AmountFrom = _amount;
                request.AmountTo = _amount;
            }
            else
            {
                request.AmountFrom = amountFrom;
                request.AmountTo = amountTo;
            }
            return GetTransactionsTyped(request);
        }

        public GetTransactionsResponse GetTransactionsTyped(GetTransactionsRequest request)
        {
            // Task.Run keeps the async work off the caller's synchronization context, so blocking
            // on GetResult does not deadlock there, and GetResult rethrows the original exception
            // rather than an AggregateException. The login must finish first because its token
            // goes into the next request.
            var authentication = Task.Run(async () => { return await Authentication(); }).GetAwaiter().GetResult();
            return Task.Run(async () => { return await GetRequestAsync<GetTransactionsRequest, GetTransactionsResponse>(authentication.AccessToken, request, "api/transaction"); }).GetAwaiter().GetResult();
        }

        public GetTransactionByIdResponse GetTransactionByIdTyped(int transactionId)
        {
            var authentication = Task.Run(async () => { return await Authentication(); }).GetAwaiter().GetResult();
            // A null request leaves the query empty, so only the id in the path selects the
            // transaction.
            return Task.Run(async () => { return await GetRequestAsync<object, GetTransactionByIdResponse>(authentication.AccessToken, null, string.Format("api/transaction/{0}", transactionId)); }).GetAwaiter().GetResult();
        }

        public GetTransactionHistoryResponse GetTransactionHistory(int transactionId)
        {
            var authentication = Task.Run(async () => { return await Authentication(); }).GetAwaiter().GetResult();
            return Task.Run(async () => { return await GetRequestAsync<TransactionInfoUpdateRequest, GetTransactionHistoryResponse>(authentication.AccessToken, null, string.Format("api/transaction/{0}/history", transactionId)); }).GetAwaiter().GetResult();
        }

        public GetCurrentDateResponse GetCurrentDateTyped()
        {
            var authentication = Task.Run(async () => { return await Authentication(); }).GetAwaiter().GetResult();
            return Task.Run(async () => { return await GetRequestAsync<object, GetCurrentDateResponse>(authentication.AccessToken, null, "api/transaction/current-date"); }).GetAwaiter().GetResult();
        }

        public TransactionInfoUpdateResponse TransactionUpdateTyped(int transactionId, TransactionInfoUpdateRequest request)
        {
            var authentication = Task.Run(async () => { return await Authentication(); }).GetAwaiter().GetResult();
            return Task.Run(async () => { return await PostRequestAsync<TransactionInfoUpdateRequest, TransactionInfoUpdateResponse>(authentication.AccessToken, request, string.Format("api/transaction/{0}/state/update", transactionId)); }).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Json.NET honours DataMember names on DataContract types, so an update is posted with
        /// keys state, notes and externalId.
        /// </summary>
        private static async Task<ResponseType> PostRequestAsync<RequestType, ResponseType>(string authorizationToken, RequestType request, string requestPath) where ResponseType : ResponseBase
		{
            // Written on the request itself, not on the shared client's default headers.
            var builder = BuildUri(requestPath);
            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            var message = new HttpRequestMessage(HttpMethod.Post, builder.Uri) { Content = content };
            message.Headers.Authorization = new AuthenticationHeaderValue("Bearer", authorizationToken);
			using (var response = await _httpClient.SendAsync(message))
			{
				return await ReadResponse<ResponseType>(response);
			}
		}

        private static async Task<ResponseType> GetRequestAsync<RequestType, ResponseType>(string authorizationToken, RequestType request, string requestPath) where ResponseType : ResponseBase
		{
            var builder = BuildUri(requestPath);
            if (request != null)
            {
                builder.Query = Helper.ParamSerialization(request);
            }
            var message = new HttpRequestMessage(HttpMethod.Get, builder.Uri);
            message.Headers.Authorization = new AuthenticationHeaderValue("Bearer", authorizationToken);
			using (var response = await _httpClient.SendAsync(message))
			{
				return await ReadResponse<ResponseType>(response);
			}
		}

        /// <summary>
        /// Copies only scheme, host and port from the base address and appends requestPath to its
        /// path after a slash. A base path /intapi with "api/transaction" gives
        /// /intapi/api/transaction. The result is absolute, so HttpClient does not apply
        /// BaseAddress again.
        /// </summary>
        private static UriBuilder BuildUri(string requestPath)
        {
            return new UriBuilder
            {
                Scheme = _httpClient.BaseAddress.Scheme,
                Path = _httpClient.BaseAddress.AbsolutePath + "/" + requestPath,
                Host = _httpClient.BaseAddress.Host,
                Port = _httpClient.BaseAddress.Port
            };
        }

        /// <summary>
        /// A 2xx body is deserialized and returned only when its errorList is absent or empty;
        /// otherwise InecoPayException carries that list. A non-2xx status becomes
        /// PaymentSystemException without the body being read.
        /// </summary>
        private static async Task<ResponseType> ReadResponse<ResponseType>(HttpResponseMessage response) where ResponseType : ResponseBase
        {
			if (response.IsSuccessStatusCode)
			{
				using (var responseContent = response.Content)
				{
					var result = JsonConvert.DeserializeObject<ResponseType>(await responseContent.ReadAsStringAsync());
					if (result.IsSuccess)
					{
						return result;
					}
					throw new InecoPayException(result.ErrorList);
				}
			}
			throw new PaymentSystemException((int)response.StatusCode, response.ReasonPhrase);
		}

        public override object GetTransactionById(int transactionId)
        {
            return GetTransactionByIdTyped(transactionId);
        }

        public override object GetTransactions(int page, int count, string state, string externalId, string orderDateTo, string orderDataFrom, decimal amountFrom, decimal amountTo, bool useInitialAmount)
        {
            return GetTransactionsTyped(page, count, state, externalId, orderDateTo, orderDataFrom, amountFrom, amountTo, useInitialAmount);
        }

        /// <summary>
        /// Only a GetTransactionsRequest is accepted; any other type, and null, throws
        /// ArgumentException.
        /// </summary>
        public override object GetTransactions(object request)
        {
            if (request is GetTransactionsRequest r)
            {
                return GetTransactionsTyped(r);
            }

            throw new ArgumentException();
        }

        /// <summary>
        /// Same type check as GetTransactions(object): anything but a TransactionInfoUpdateRequest,
        /// null included, throws ArgumentException.
        /// </summary>
        public override object TransactionUpdate(int transactionId, object request)
        {
            if (request is TransactionInfoUpdateRequest r)
            {
                return TransactionUpdateTyped(transactionId, r);
            }

            throw new ArgumentException();
        }

        /// <summary>
        /// Always throws, whatever arguments are passed.
        /// </summary>
        public override bool CheckConnection(params object[] obj)
        {
            throw new NotSupportedException();
        }
    }
}
