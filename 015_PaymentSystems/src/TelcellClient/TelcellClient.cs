/*
 * Client for a form-posting invoice service. Each operation builds a signed field set through a
 * request class, posts it as form-urlencoded data to the relative path invoices on one shared
 * HttpClient, and returns the raw reply text. CreateTransaction clears any bill under PaymentId
 * before creating a new one, so if the first post fails the second is never sent. GetQRUri does
 * not call the service: it encodes the signed QR fields into a PNG in the temp folder and returns
 * that file path. PaymentConfirmed reads a status line from the text reply.
 */
using DevExpress.BarCodes;
using PaymentSystems.Exceptions;
using PaymentSystems.TelcellClient.Requests;
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

namespace PaymentSystems.TelcellClient
{
    public class TelcellClient : PaymentSystemClient
    {
        /// <summary>
        /// Shared by all instances. Its base address comes from the TelcellAddress app setting or
        /// from a built-in default.
        /// </summary>
        private static readonly HttpClient _httpClient;

        /// <summary>
        /// Used as both the invoice description and the QR description; the request classes
        /// Base64-encode it.
        /// </summary>
        private readonly string _description;

        static TelcellClient()
        {
            _httpClient = new HttpClient { BaseAddress = new Uri(System.Configuration.ConfigurationManager.AppSettings["TelcellAddress"] ?? "https://telcellmoney.am/") };
        }

        public TelcellClient(string merchantId, string token, decimal amount,
            string paymentId, string description)
            : base(merchantId, token, amount, paymentId, DataTpyes.NonCashQRPaymentTypes.DynamicQR)
        {
            _description = description;
        }

        public override string GetQRUri()
        {
            var formUrlContent = FormQRContent();
            // The QR code holds the raw URL-query bytes from FormQRContent, not a link, rendered
            // at 96 dpi.
            var barCode = new BarCode
            {
                Symbology = Symbology.QRCode,
                Dpi = 96,
                CodeBinaryData = formUrlContent
            };
            // Each call gets a new random name under the temp PaymentSystems folder, so earlier
            // images are not overwritten.
            var file = Helper.GenerateFileInTemp("png", "Telcell");
            barCode.Save(file, ImageFormat.Png);
            return file;
        }

        public override string CreateTransaction(string buyerId)
        {
            var cancelInvoiceForRepeatRequest = FormCancelInvoiceForRepeatRequest();
            // The reply is discarded. Only an exception matters here, and an exception stops the
            // invoice from being created.
            CancelInvoiceForRepeat(cancelInvoiceForRepeatRequest);
            var createNewInvoiceRequest = FormCreateNewInvoiceRequest(buyerId);
            return CreateNewInvoice(createNewInvoiceRequest);
        }

        public override bool PaymentConfirmed()
        {
            var request = FormSearchForPaymentRequest();
            var response = SearchForPayment(request);
            return IsPaid(response);
        }

        public byte[] FormQRContent()
        {
            // PaymentId serves as the issuer id here and in the invoice and search requests, so
            // the QR, the invoice and the status check all refer to the same id.
            var qrRequest = new GetQRRequest
            {
                Issuer = _merchantId,
                IssuerId = PaymentId,
                Description = _description,
                Sum = _amount
            };
            var request = qrRequest.ToDictionary(_token);
            return Helper.FormUrlQuery(request);
        }

        public IEnumerable<KeyValuePair<string, string>> FormSearchForPaymentRequest()
        {
            var searchForPayment = new SearchForPaymentRequest
            {
                Issuer = _merchantId,
                IssuerId = PaymentId,
            };
            return searchForPayment.ToDictionary(_token);
        }

        public IEnumerable<KeyValuePair<string, string>> FormCreateNewInvoiceRequest(string buyerId)
        {
            var createNewInvoiceRequest = new CreateNewInvoiceRequest
            {
                Issuer = _merchantId,
                BuyerId = buyerId,
                Sum = _amount,
                Description = _description,
                IssuerId = PaymentId,
            };
            return createNewInvoiceRequest.ToDictionary(_token);
        }

        public IEnumerable<KeyValuePair<string, string>> FormCancelInvoiceForRepeatRequest()
        {
            var cancelInvoiceForRepeat = new CancelInvoiceForRepeatRequest
            {
                Issuer = _merchantId,
                IssuerId = PaymentId,
            };
            return cancelInvoiceForRepeat.ToDictionary(_token);
        }

        public static string CreateNewInvoice(IEnumerable<KeyValuePair<string, string>> request)
        {
            // Blocks on the async call through the thread pool, and exceptions surface unwrapped.
            // The other two wrappers work the same way.
            return Task.Run(async () => { return await CreateNewInvoiceAsync(request); }).GetAwaiter().GetResult();
        }

        public static async Task<string> CreateNewInvoiceAsync(IEnumerable<KeyValuePair<string, string>> request)
        {
            // All three operations post to the same path. They differ only in the field set, whose
            // first key is bill:issuer, clear_bill:issuer or check_bill:issuer.
            return await PostRequestAsync(request, "invoices");
        }

        public static string CancelInvoiceForRepeat(IEnumerable<KeyValuePair<string, string>> request)
        {
            return Task.Run(async () => { return await CancelInvoiceForRepeatAsync(request); }).GetAwaiter().GetResult();
        }

        public static async Task<string> CancelInvoiceForRepeatAsync(IEnumerable<KeyValuePair<string, string>> request)
        {
            return await PostRequestAsync(request, "invoices");
        }

        public static string SearchForPayment(IEnumerable<KeyValuePair<string, string>> request)
        {
            return Task.Run(async () => { return await SearchForPaymentAsync(request); }).GetAwaiter().GetResult();
        }

        public static async Task<string> SearchForPaymentAsync(IEnumerable<KeyValuePair<string, string>> request)
        {
            return await PostRequestAsync(request, "invoices");
        }

        private static async Task<string> PostRequestAsync(IEnumerable<KeyValuePair<string, string>> request, string postUri)
        {
            // FormUrlEncodedContent escapes the keys as well as the values, so the colon in
            // bill:issuer is sent percent-encoded.
            var httpContent = new FormUrlEncodedContent(request);
            using (var response = await _httpClient.PostAsync(postUri, httpContent))
            {
                // A 2xx reply can still carry an error code in its text, so the body is checked
                // before it is returned. A non-2xx status throws PaymentSystemException with the
                // status code and reason phrase.
                if (response.IsSuccessStatusCode)
                {
                    using (var responseContent = response.Content)
                    {
                        var content = await responseContent.ReadAsStringAsync();
                        if (IsFailure(content))
                        {
                            throw new TelcellException(content);
                        }
                        return content;
                    }
                }
                throw new PaymentSystemException((int)response.StatusCode,
                    response.ReasonPhrase);
            }
        }

        private static bool IsPaid(string response)
        {
            // The reply is read as lines of key=value. "status=PAID" gives true and "status=NEW"
            // gives false. A reply with no line starting with status also gives false.
            var statusLine = response.Split('\n').FirstOrDefault(line => line.StartsWith("status"));
            if (statusLine is null)
            {
                return false;
            }
            else
            {
                return statusLine.Split('=')[1] == "PAID";
            }
        }

        private static bool IsFailure(string response)
        {
            // E0007 is checked first because it would otherwise match the E00 prefix. A reply
            // starting "E0007" is passed back as a normal reply, "E0003" throws TelcellException,
            // and anything not starting with E00 counts as success.
            if (response.StartsWith("E0007"))
            {
                return false;
            }
            if (response.StartsWith("E00"))
            {
                return true;
            }
            return false;
        }

        public override bool CheckConnection(params object[] obj)
        {
            throw new NotImplementedException();
        }
    }
}
