/*
 * Sends JSON requests over HttpWebRequest and turns responses into typed results or B2BException.
 * A client holds a base address and a token, and lazily creates one route group per area, each
 * holding a reference back to the client. A route builds an absolute URL with CreateURLBuilder and
 * calls Send or Send<T>. CreateRequest serializes the body, picks the auth and language headers
 * and writes the body. The static HandleWebResponse and HandleError read the reply, and
 * B2BOAuth2Helper uses them as well. All calls share one lazily built set of serializer settings.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using QuataVik.b2b.V2.SalesManagement;
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class B2BClient : IDisposable
    {
        /// <summary>
        /// This address is used by the one-argument constructor. It ends with "/" because route
        /// templates are appended without a leading slash.
        /// </summary>
        private const string _defaultBaseAddress = "https://services.vendor.example:5443/";
        private const string version = "1";

        /// <summary>
        /// This must end with "/", because CreateURLBuilder appends relative routes such as
        /// "api/v{version}/Statistics/Common" straight after it.
        /// </summary>
        public string BaseAddress { get; private set; }
        /// <summary>
        /// This is sent with every request, and CreateRequest picks the header name from its first
        /// character.
        /// </summary>
        public string Token { get; private set; }

        public B2BClient(string token)
        {
            this.Token = token;
            this.BaseAddress = DefaultBaseAddress();
        }

        public B2BClient(string token, string baseAddress)
        {
            this.Token = token;
            this.BaseAddress = baseAddress;
        }

        /// <summary>
        /// It is static so B2BOAuth2Helper can compare addresses with it without having a client.
        /// </summary>
        public static string DefaultBaseAddress()
        {
            return _defaultBaseAddress;
        }

        /// <summary>
        /// Returns a builder rather than a string, so that route methods can still replace their
        /// own placeholders with AddPathParameterValue and append one query with AddQueryParameter.
        /// </summary>
        internal StringBuilder CreateURLBuilder(string url)
        {
            StringBuilder uriBuilder = new StringBuilder();
            uriBuilder.Append(this.BaseAddress).Append(url);
            // Every route template carries "{version}", which is always replaced with the version
            // constant ("1") here.
            uriBuilder.AddPathParameterValue("{version}", version);
            return uriBuilder;
        }

        /// <summary>
        /// Built on first access and then shared by every client and by the static helpers. It is
        /// used both to write request bodies and to read responses.
        /// </summary>
        private static JsonSerializerSettings _settings;

        internal static JsonSerializerSettings JsonSerializerSettings
        {
            get
            {
                if (_settings == null)
                {
                    _settings = new JsonSerializerSettings
                    {
                        DateTimeZoneHandling = DateTimeZoneHandling.Utc
                    };
                }
                return _settings;
            }
        }
        /// <summary>
        /// Each route group is created on first use and then cached for the life of the client.
        /// Every group calls back into this client, so all of them share its token and base
        /// address.
        /// </summary>
        private BusinessUnitRoutes _BusinessUnits;
        public BusinessUnitRoutes BusinessUnits => _BusinessUnits ?? (_BusinessUnits = new BusinessUnitRoutes(this));

        private DirectoryRoutes _Directories;
        public DirectoryRoutes Directories => _Directories ?? (_Directories = new DirectoryRoutes(this));

        private StatisticsRoutes _Statistics;
        public StatisticsRoutes Statistics => _Statistics ?? (_Statistics = new StatisticsRoutes(this));

        private SalesManagementRoutes _SalesManagement;
        public SalesManagementRoutes SalesManagement => _SalesManagement ?? (_SalesManagement = new SalesManagementRoutes(this));

        private DropBoxRoutes _DropBox;
        public DropBoxRoutes DropBox => _DropBox ?? (_DropBox = new DropBoxRoutes(this));

        /// <summary>
        /// Returns the deserialized body for 200, default(T) for 204, and throws B2BException for
        /// any other status. Errors with no HTTP response are rethrown as the original
        /// WebException.
        /// </summary>
        public T Send<T>(string method, string url, object requestObject = null, TimeSpan? timeout = null)
        {
            var httpRequest = B2BClient.CreateRequest(
                method, url, Token, requestObject,
                timeout
            );
            HttpWebResponse response = null;
            try
            {
                // HttpWebRequest throws WebException for 4xx and 5xx statuses, so those replies
                // arrive through the catch block.
                response = (HttpWebResponse)httpRequest.GetResponse();
            }
            catch (WebException ex)
            {
                // Timeouts and connection or name-resolution failures carry no response, so they
                // are rethrown unchanged.
                if (ex.Response == null)
                    throw;
                // HandleError always throws, so when control leaves this catch block the response
                // is never null.
                B2BClient.HandleError((HttpWebResponse)ex.Response);
            }
            using (response)
            {
                return HandleWebResponse<T>(response);
            }
        }

        /// <summary>
        /// For calls with no result. Only 200 and 204 count as success, so a 201 Created, for
        /// example, also reaches HandleError and throws.
        /// </summary>
        public void Send(string method, string url, object requestObject = null, TimeSpan? timeout = null)
        {
            var httpRequest = CreateRequest(
                method, url, Token, requestObject,
                timeout
            );
            HttpWebResponse response = null;
            try
            {
                response = (HttpWebResponse)httpRequest.GetResponse();
            }
            catch (WebException ex)
            {
                if (ex.Response == null)
                    throw;
                B2BClient.HandleError((HttpWebResponse)ex.Response);
            }
            using (response)
            {
                if (response.StatusCode != HttpStatusCode.OK && response.StatusCode != HttpStatusCode.NoContent)
                {
                    HandleError(response);
                }
            }
        }

        /// <summary>
        /// Creates a fully prepared request whose body, if any, is already written, so the caller
        /// only has to call GetResponse.
        /// </summary>
        internal static HttpWebRequest CreateRequest(string method, string url, string token, object requestObject, TimeSpan? timeout = null)
        {
            // These are process-wide ServicePointManager settings. They change every
            // HttpWebRequest in the process, not just this client's.
            if (ServicePointManager.DefaultConnectionLimit < 10)
                ServicePointManager.DefaultConnectionLimit = 10;
            if (ServicePointManager.Expect100Continue)
                ServicePointManager.Expect100Continue = false;

            var httpRequest = (HttpWebRequest)HttpWebRequest.Create(url);
            httpRequest.Method = method;
            httpRequest.Accept = "application/json";
            // An empty token, which B2BOAuth2Helper passes when asking for a token, sends no
            // credential header.
            if (!String.IsNullOrEmpty(token))
            {
                // A token starting with "{" goes in a bearer Authorization header. Any other token
                // is sent in the apiToken header.
                if (token.StartsWith("{"))
                {
                    httpRequest.Headers.Add("Authorization", "bearer " + token);
                }
                else
                {
                    httpRequest.Headers.Add("apiToken", token);
                }
            }

            // The culture name is lower-cased so that, for example, "ru-RU" and "ru-ru" both
            // match. Any other culture, including the invariant one with its empty name, falls
            // back to English.
            var culture = Thread.CurrentThread.CurrentUICulture.Name.ToLower();
            string Language;
            switch (culture)
            {
                case "hy-am": Language = "hy-AM,hy;q=0.5"; break;
                case "ka-ge": Language = "ka-GE,ka;q=0.5"; break;
                case "ru-ru": Language = "ru-RU,ru;q=0.5"; break;
                default: Language = "en-US,en;q=0.5"; break;
            }

            httpRequest.Headers.Add("Accept-Language", Language);
            httpRequest.ContentType = "application/json; charset=utf-8";
            // With no body, the length is 0 and no request stream is opened.
            if (requestObject == null)
            {
                httpRequest.ContentLength = 0;
            }
            else
            {
                var text = JsonConvert.SerializeObject(requestObject, JsonSerializerSettings);
                // ContentLength is the UTF-8 byte count, not the character count, because
                // non-ASCII characters take several bytes. It has to be set before
                // GetRequestStream is called.
                var bytes = Encoding.UTF8.GetBytes(text);
                httpRequest.ContentLength = bytes.Length;
                using (var requestStream = httpRequest.GetRequestStream())
                {
                    requestStream.Write(bytes, 0, bytes.Length);
                }
            }

            if (timeout != null)
            {
                // Convert.ToInt32 rounds the total milliseconds, and a span above Int32.MaxValue
                // milliseconds throws OverflowException. A null timeout keeps the HttpWebRequest
                // default.
                httpRequest.Timeout = Convert.ToInt32(timeout.Value.TotalMilliseconds);
            }
            return httpRequest;
        }

        /// <summary>
        /// Never returns normally: every path throws B2BException, and the response's status code
        /// is always attached.
        /// </summary>
        internal static void HandleError(HttpWebResponse response)
        {
            // For example, a 404 gives "(404 - NotFound)" inside this text.
            string message = string.Format("The HTTP status code of the response was not expected ({0} - {1}).", (int)response.StatusCode, response.StatusCode);

            var responseStream = response.GetResponseStream();
            if (responseStream == null)
            {
                throw new B2BException(message, response.StatusCode, null);
            }

            using (responseStream)
            {
                string responseData = "";
                using (var streamReader = new StreamReader(responseStream, Encoding.UTF8))
                {
                    responseData = streamReader.ReadToEnd();
                }

                ErrorResponse errorResponse = null;
                try
                {
                    // A body that is not JSON, such as an HTML error page, makes this throw and
                    // gives the generic exception. An empty body or a literal null yields null and
                    // is handled below.
                    errorResponse = JsonConvert.DeserializeObject<ErrorResponse>(responseData, JsonSerializerSettings);
                }
                catch
                {
                    throw new B2BException(message, response.StatusCode, null);
                }
                if (errorResponse == null)
                {
                    throw new B2BException(message, response.StatusCode, null);
                }
                // B2BException falls back to InternalMessage when UserMessage is empty, so filling
                // it here means the exception always has text.
                if (string.IsNullOrEmpty(errorResponse.InternalMessage))
                {
                    errorResponse.InternalMessage = message;
                }
                throw new B2BException(errorResponse, response.StatusCode);
            }
        }

        /// <summary>
        /// A 200 is deserialized into T, a 204 yields default(T), and any other status goes to
        /// HandleError, which throws.
        /// </summary>
        internal static T HandleWebResponse<T>(HttpWebResponse response)
        {
            if (response.StatusCode == HttpStatusCode.OK)
            {
                var responseStream = response.GetResponseStream();
                if (responseStream == null)
                {
                    throw new B2BException("Response is empty.", response.StatusCode, null);
                }

                using (responseStream)
                {
                    string responseData = null;
                    using (var streamReader = new StreamReader(responseStream, Encoding.UTF8))
                    {
                        responseData = streamReader.ReadToEnd();
                    }
                    try
                    {
                        // A body of just "null" also returns default(T).
                        return JsonConvert.DeserializeObject<T>(responseData, JsonSerializerSettings);
                    }
                    catch (Exception ex)
                    {
                        // The parser's exception is kept as the inner exception.
                        throw new B2BException("Could not deserialize the response body.", response.StatusCode, ex);
                    }
                }
            }
            else if (response.StatusCode != HttpStatusCode.NoContent)
            {
                HandleError(response);
            }
            // Only a 204 reaches this line, because HandleError throws for every other non-200
            // status.
            return default(T);
        }

        /// <summary>
        /// The check for calls without a result: 200 and 204 pass, and anything else throws.
        /// </summary>
        internal static void HandleWebResponse(HttpWebResponse response)
        {
            if (response.StatusCode != HttpStatusCode.OK && response.StatusCode != HttpStatusCode.NoContent)
            {
                HandleError(response);
            }
        }

        /// <summary>
        /// Nothing is released here. Derived classes override this method, and disposing is true
        /// from Dispose and false from the finalizer.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
        }

        ~B2BClient()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            // Once Dispose has run, the finalizer is not called.
            GC.SuppressFinalize(this);
        }
    }
}
