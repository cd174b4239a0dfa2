using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using PaymentSystems.Exceptions;
using PaymentSystems.IdramClient;
using PaymentSystems.InecoPayClient;
using PaymentSystems.PayXClient;
using PaymentSystems.TelcellClient;
using Xunit;

namespace QuataVik.Tests
{
    /// <summary>
    /// Part 015: the payment clients, each against a stand-in of its service on 127.0.0.1:47015
    /// (the test project's app.config points the clients' addresses there).
    /// </summary>
    public class Part015Tests : IClassFixture<Part015Tests.PaymentServices>
    {
        const string Key = "k3y";
        readonly PaymentServices _services;

        public Part015Tests(PaymentServices services)
        {
            _services = services;
        }

        [Fact]
        public void Part015_IdramDynamicQR_ForAnOrder_IsAPngOfAQRCodeHoldingTheOrder()
        {
            var file = new IdramClient("M-100", Key, 1500m, "ORD-1", "Shop").GetQRUri();

            var bytes = File.ReadAllBytes(file);
            Assert.Equal(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, bytes.Take(4));
            using (var bitmap = new Bitmap(file))
            {
                var result = new ZXing.BarcodeReader().Decode(bitmap);
                Assert.Equal(ZXing.BarcodeFormat.QR_CODE, result.BarcodeFormat);
                Assert.Equal("Shop;M-100;1500;ORD-1", result.Text);
            }
        }

        [Fact]
        public void Part015_TelcellInvoice_SendsItsFieldsInOrderSignedWithTheToken()
        {
            var fields = new TelcellClient("shop-1", Key, 2500.50m, "ORD-7", "Table 4")
                .FormCreateNewInvoiceRequest("37499000000").ToList();

            Assert.Equal(new[] { "bill:issuer", "buyer", "currency", "sum", "description", "valid_days", "issuer_id", "checksum" },
                fields.Select(f => f.Key));
            Assert.Equal(new[] { "shop-1", "37499000000", "51", "2500.5", "VGFibGUgNA==", "1", "T1JELTc=", "2c06be6966d2c0569d24712931cae153" },
                fields.Select(f => f.Value));
        }

        [Fact]
        public void Part015_Telcell_ReadsUnpaidPaidAndFailedAnswers()
        {
            Assert.False(new TelcellClient("shop-1", Key, 10m, "ORD-20", "Tea").PaymentConfirmed());
            _services.Pay("ORD-20", 10m);
            Assert.True(new TelcellClient("shop-1", Key, 10m, "ORD-20", "Tea").PaymentConfirmed());

            var e = Assert.ThrowsAny<PaymentSystemException>(() => new TelcellClient("shop-1", "wrong", 10m, "ORD-20", "Tea").PaymentConfirmed());
            Assert.StartsWith("Telcell Error: E0001", e.Message);
        }

        [Fact]
        public void Part015_TelcellCreateTransaction_LetsThroughE0007OfTheCancelAndCancelsARepeat()
        {
            var client = new TelcellClient("shop-1", Key, 12m, "ORD-21", "Cake");

            Assert.Equal("invoice=ORD-21", client.CreateTransaction("37499000000"));
            Assert.Equal("invoice=ORD-21", client.CreateTransaction("37499000000"));
            Assert.Equal(new[] { "E0007", "OK" }, _services.TelcellCancels.Where(c => c.Item1 == "ORD-21").Select(c => c.Item2));
        }

        [Fact]
        public void Part015_IdramDynamicQR_ReadsUnpaidPaidPartlyPaidAndFailedAnswers()
        {
            Assert.False(new IdramClient("M-100", Key, 1500m, "ORD-30", "Shop").PaymentConfirmed());
            _services.Pay("ORD-30", 1500m);
            Assert.True(new IdramClient("M-100", Key, 1500m, "ORD-30", "Shop").PaymentConfirmed());
            _services.Pay("ORD-31", 1499.99m);
            Assert.False(new IdramClient("M-100", Key, 1500m, "ORD-31", "Shop").PaymentConfirmed());

            var e = Assert.ThrowsAny<PaymentSystemException>(() => new IdramClient("M-100", "wrong", 1500m, "ORD-30", "Shop").PaymentConfirmed());
            Assert.Equal("Idram Error: Session is not valid", e.Message);
        }

        [Fact]
        public void Part015_IdramStaticQR_RequestsPaymentFromTheScanningClientAndReadsItsStatus()
        {
            var client = new IdramClient("cashier-login", Key, " 7 ", " 2 ", 800m);

            Assert.Equal("099000111", client.GetClientInfo().Clients.Single().MemeberNumber);
            var payment = client.PaymentRequest();
            Assert.Equal(payment.PaymentDocumentId, client.PaymentId);
            Assert.Equal("099000111|800|7|2", _services.IdramPayments[payment.PaymentDocumentId]);
            Assert.False(client.CheckIdramPaymentStatusRequest().IsPaid);
            _services.Pay(payment.PaymentDocumentId, 800m);
            Assert.True(client.CheckIdramPaymentStatusRequest().IsPaid);

            var e = Assert.ThrowsAny<PaymentSystemException>(() => new IdramClient("cashier-login", "wrong").CheckConnection());
            Assert.Equal("Idram Error: Wrong login or password", e.Message);
        }

        [Fact]
        public void Part015_PayX_GeneratesTheQROnceAndReadsUnpaidPaidAndFailedAnswers()
        {
            var client = new PayXClient("payx-1", Key, 300m);

            var url = client.GetQRUri();
            Assert.Equal($"http://127.0.0.1:47015/payx/qr/{client.PaymentId}.png", url);
            Assert.Equal(url, client.GetQRUri());
            Assert.False(client.PaymentConfirmed());
            _services.Pay(client.PaymentId, 300m);
            Assert.True(client.PaymentConfirmed());

            var e = Assert.ThrowsAny<PaymentSystemException>(() => new PayXClient("payx-1", "wrong", 300m, client.PaymentId).PaymentConfirmed());
            Assert.Equal("PayX Error: Wrong token", e.Message);
        }

        [Fact]
        public void Part015_InecoPay_FindsTheOrdersPaymentByItsAmountAndReadsFailedAnswers()
        {
            var token = Convert.ToBase64String(Encoding.UTF8.GetBytes("shop-user:" + Key));
            var client = new InecoPayClient("client-1", "secret-1", token, 450m);

            Assert.Empty(client.GetTransactionsTyped(externalId: "ORD-40", useInitialAmount: true).Transactions);
            _services.Pay("ORD-40", 450m);
            _services.Pay("ORD-40", 45m);
            var paid = client.GetTransactionsTyped(externalId: "ORD-40", useInitialAmount: true).Transactions.Single();
            Assert.Equal(450m, paid.Amount);
            Assert.Equal("ORD-40", client.GetTransactionByIdTyped(paid.Id).Transaction.ExternalId);

            var e = Assert.ThrowsAny<PaymentSystemException>(() => client.GetTransactionByIdTyped(9999));
            Assert.Equal("InecoPay Error: Transaction 9999 not found", e.Message);
            var badLogin = Convert.ToBase64String(Encoding.UTF8.GetBytes("shop-user:wrong"));
            e = Assert.ThrowsAny<PaymentSystemException>(() => new InecoPayClient("client-1", "secret-1", badLogin).GetTransactionByIdTyped(paid.Id));
            Assert.Equal("HTTP Error 400 : Bad Request", e.Message);
            Assert.Throws<FormatException>(() => new InecoPayClient("client-1", "secret-1", "not base64!"));
        }

        /// <summary>
        /// Stand-in for the Telcell, Idram, PayX and InecoPay services: every payment is unpaid until
        /// a test pays it; a request signed with another key than the merchant's is refused.
        /// </summary>
        public sealed class PaymentServices : IDisposable
        {
            readonly HttpListener _listener = new HttpListener();
            readonly List<KeyValuePair<string, decimal>> _paid = new List<KeyValuePair<string, decimal>>();
            readonly HashSet<string> _invoices = new HashSet<string>();
            int _transfers;
            public readonly List<Tuple<string, string>> TelcellCancels = new List<Tuple<string, string>>();
            public readonly Dictionary<string, string> IdramPayments = new Dictionary<string, string>();

            public PaymentServices()
            {
                _listener.Prefixes.Add("http://127.0.0.1:47015/");
                _listener.Start();
                Task.Run(async () =>
                {
                    while (_listener.IsListening)
                    {
                        var context = await _listener.GetContextAsync();
                        string body;
                        using (var reader = new StreamReader(context.Request.InputStream))
                        {
                            body = reader.ReadToEnd();
                        }
                        int status = 200;
                        string answer;
                        try
                        {
                            lock (_paid)
                            {
                                answer = Answer(context.Request, body, ref status);
                            }
                        }
                        catch (Exception e)
                        {
                            status = 500;
                            answer = e.Message;
                        }
                        context.Response.StatusCode = status;
                        var bytes = Encoding.UTF8.GetBytes(answer);
                        context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                        context.Response.Close();
                    }
                });
            }

            public void Pay(string id, decimal amount)
            {
                lock (_paid)
                {
                    _paid.Add(new KeyValuePair<string, decimal>(id, amount));
                }
            }

            public void Dispose()
            {
                _listener.Close();
            }

            string Answer(HttpListenerRequest request, string body, ref int status)
            {
                var path = request.Url.AbsolutePath;
                var form = request.ContentType?.StartsWith("application/x-www-form-urlencoded") != true ? new List<KeyValuePair<string, string>>() : body.Split('&').Select(f => f.Split('='))
                    .Select(f => new KeyValuePair<string, string>(WebUtility.UrlDecode(f[0]), WebUtility.UrlDecode(f[1]))).ToList();
                var bearer = request.Headers["Authorization"] == "Bearer bearer-1";
                var transaction = path.StartsWith("/inecopay/api/transaction/") ? int.Parse(path.Split('/')[4]) : 0;
                switch (path)
                {
                    case "/telcell/invoices":
                        var values = string.Concat(form.Take(form.Count - 1).Select(f => f.Value));
                        if (Md5(Key + values) != form.Last().Value)
                        {
                            return "E0001 wrong checksum";
                        }
                        var id = Encoding.UTF8.GetString(Convert.FromBase64String(form.Single(f => f.Key == "issuer_id").Value));
                        switch (form[0].Key)
                        {
                            case "check_bill:issuer":
                                return $"invoice={id}\nstatus={(_paid.Any(p => p.Key == id) ? "PAID" : "ACTIVE")}";
                            case "clear_bill:issuer":
                                TelcellCancels.Add(Tuple.Create(id, _invoices.Remove(id) ? "OK" : "E0007"));
                                return TelcellCancels.Last().Item2;
                            default:
                                _invoices.Add(id);
                                return $"invoice={id}";
                        }
                    case "/idram/History/SearchByOrder":
                        if (request.Headers["_SessionId_"] != Key)
                        {
                            return "{\"OpCode\":3,\"OpDesc\":\"Session is not valid\"}";
                        }
                        var order = (string)JObject.Parse(body)["Detail"];
                        var rows = _paid.Where(p => p.Key == order).Select(p =>
                            $"{{\"TRANSACTION_ID\":\"{order}\",\"TR_DATE\":\"14/12/2026 10:05\",\"SRC_STATUS\":0,\"DEBIT\":{p.Value},\"CREDIT\":0}}");
                        return $"{{\"OpCode\":0,\"OpDesc\":\"\",\"Result\":[{string.Join(",", rows)}]}}";
                    case "/idram/api/Cashback/BLogin":
                        return form.Single(f => f.Key == "Password").Value == Key
                            ? "{\"succeeded\":true,\"value\":{\"access_token\":\"bearer-1\",\"expires_in\":\"3600\"}}"
                            : "{\"succeeded\":false,\"message\":\"Wrong login or password\"}";
                    case "/idram/api/Data/GetClientInfo" when bearer:
                        return "{\"succeeded\":true,\"value\":[{\"id\":1,\"date\":\"2026-12-14T10:00:00\",\"memberNumber\":\"099000111\"}]}";
                    case "/idram/api/Cashback/PayIdram" when bearer:
                        var doc = "D" + (IdramPayments.Count + 1);
                        IdramPayments[doc] = string.Join("|", form.Select(f => f.Value));
                        return $"{{\"succeeded\":true,\"value\":\"{doc}\"}}";
                    case "/idram/api/Cashback/CheckIdramPaymentStatus" when bearer:
                        var docId = form.Single(f => f.Key == "docId").Value;
                        return $"{{\"succeeded\":true,\"value\":\"{(_paid.Any(p => p.Key == docId) ? 8 : 1)}\"}}";
                    case "/payx/generate_qr":
                    case "/payx/get_qr":
                    case "/payx/check_status":
                        var json = JObject.Parse(body);
                        if ((string)json["token"] != Key)
                        {
                            return "{\"success\":0,\"respmess\":\"Wrong token\"}";
                        }
                        var transfer = path == "/payx/generate_qr" ? "T" + ++_transfers : (string)json["transfer_id"];
                        var url = $"http://127.0.0.1:47015/payx/qr/{transfer}.png";
                        return path == "/payx/check_status"
                            ? $"{{\"success\":1,\"content\":{{\"status\":{(_paid.Any(p => p.Key == transfer) ? 2 : 1)}}}}}"
                            : $"{{\"success\":1,\"content\":{{\"url\":\"{url}\",\"qrUrl\":\"{url}\",\"transfer_id\":\"{transfer}\"}}}}";
                    case "/inecopay/oauth/token":
                        if (form.Single(f => f.Key == "password").Value != Key)
                        {
                            status = 400;
                            return "{\"error\":\"invalid_grant\"}";
                        }
                        return "{\"access_token\":\"bearer-1\",\"token_type\":\"bearer\"}";
                    case "/inecopay/api/transaction" when bearer:
                        var query = request.QueryString;
                        var list = _paid.Select((p, i) => new { p, i }).Where(t => t.p.Key == query["externalId"]
                                && t.p.Value >= decimal.Parse(query["amountFrom"]) && t.p.Value <= decimal.Parse(query["amountTo"]))
                            .Select(t => InecoPayTransaction(t.i));
                        return $"{{\"list\":[{string.Join(",", list)}]}}";
                    case var _ when transaction > 0 && bearer:
                        return transaction <= _paid.Count
                            ? $"{{\"entity\":{InecoPayTransaction(transaction - 1)}}}"
                            : $"{{\"errorList\":[\"Transaction {transaction} not found\"]}}";
                }
                status = 401;
                return "";
            }

            string InecoPayTransaction(int index)
            {
                var paid = _paid[index];
                return $"{{\"id\":{index + 1},\"amount\":{paid.Value},\"state\":\"PAID\",\"externalId\":\"{paid.Key}\"}}";
            }

            static string Md5(string text)
            {
                using (var md5 = MD5.Create())
                {
                    return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(b => b.ToString("x2")));
                }
            }
        }
    }
}
