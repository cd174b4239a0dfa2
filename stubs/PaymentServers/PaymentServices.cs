// Stand-in for the Telcell, Idram (dynamic-QR history and static-QR cashback API), PayX and InecoPay
// payment services: one HTTP listener on 127.0.0.1:47015 that answers PaymentSystems' clients under
// /telcell/, /idram/History/, /idram/api/, /payx/ and /inecopay (the caller's appSettings TelcellAddress,
// IdramDynamicQRAddress, IdramStaticQRAddress, PayXAddress and InecoPayAddress point there). Answers are
// computed from the requests; every payment is unpaid until the caller's own Pay marks it paid.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace PaymentServers
{
    /// <summary>
    /// The services of one merchant, whose key signs the Telcell requests and serves as Idram's session
    /// id and static-QR password, PayX's token and InecoPay's password: a request signed with another
    /// key is refused. Every payment is unpaid until Pay marks it paid.
    /// </summary>
    public class PaymentServices : IDisposable
    {
        readonly string _key;
        readonly HttpListener _listener = new HttpListener();
        readonly List<KeyValuePair<string, decimal>> _paid = new List<KeyValuePair<string, decimal>>();
        readonly HashSet<string> _invoices = new HashSet<string>();
        int _transfers;
        public readonly List<Tuple<string, string>> TelcellCancels = new List<Tuple<string, string>>();
        public readonly Dictionary<string, string> IdramPayments = new Dictionary<string, string>();

        public PaymentServices(string merchantKey)
        {
            _key = merchantKey;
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
            // Both logins here hand out the same fixed token, bearer-1, which never expires even
            // though the Idram login states an expiry of 3600, and that token alone passes this
            // check; the real Idram and InecoPay services issue their own tokens from their
            // logins.
            var bearer = request.Headers["Authorization"] == "Bearer bearer-1";
            var transaction = path.StartsWith("/inecopay/api/transaction/") ? int.Parse(path.Split('/')[4]) : 0;
            switch (path)
            {
                case "/telcell/invoices":
                    var values = string.Concat(form.Take(form.Count - 1).Select(f => f.Value));
                    if (Md5(_key + values) != form.Last().Value)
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
                    if (request.Headers["_SessionId_"] != _key)
                    {
                        return "{\"OpCode\":3,\"OpDesc\":\"Session is not valid\"}";
                    }
                    var order = (string)JObject.Parse(body)["Detail"];
                    var rows = _paid.Where(p => p.Key == order).Select(p =>
                        $"{{\"TRANSACTION_ID\":\"{order}\",\"TR_DATE\":\"14/12/2026 10:05\",\"SRC_STATUS\":0,\"DEBIT\":{p.Value},\"CREDIT\":0}}");
                    return $"{{\"OpCode\":0,\"OpDesc\":\"\",\"Result\":[{string.Join(",", rows)}]}}";
                case "/idram/api/Cashback/BLogin":
                    return form.Single(f => f.Key == "Password").Value == _key
                        ? "{\"succeeded\":true,\"value\":{\"access_token\":\"bearer-1\",\"expires_in\":\"3600\"}}"
                        : "{\"succeeded\":false,\"message\":\"Wrong login or password\"}";
                case "/idram/api/Data/GetClientInfo" when bearer:
                    // The answer is fixed and ignores the request, so every caller gets the same
                    // single client record; the real Idram service answers with the data of the
                    // client that is asked about.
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
                    if ((string)json["token"] != _key)
                    {
                        return "{\"success\":0,\"respmess\":\"Wrong token\"}";
                    }
                    var transfer = path == "/payx/generate_qr" ? "T" + ++_transfers : (string)json["transfer_id"];
                    var url = $"http://{request.Url.Authority}/payx/qr/{transfer}.png";
                    return path == "/payx/check_status"
                        ? $"{{\"success\":1,\"content\":{{\"status\":{(_paid.Any(p => p.Key == transfer) ? 2 : 1)}}}}}"
                        : $"{{\"success\":1,\"content\":{{\"url\":\"{url}\",\"qrUrl\":\"{url}\",\"transfer_id\":\"{transfer}\"}}}}";
                case "/inecopay/oauth/token":
                    if (form.Single(f => f.Key == "password").Value != _key)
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
