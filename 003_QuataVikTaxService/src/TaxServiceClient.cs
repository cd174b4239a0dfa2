/*
 * Wraps a SOAP tax service in a COM-visible client. It logs in with a TIN, login and password;
 * lists received and submitted invoices and accounting documents; fetches single documents; looks
 * up taxpayer data; and keeps invoice and accounting-document drafts as files in a shared folder.
 * A static constructor builds one BasicHttpBinding from defaults or the assembly's .config file,
 * and every channel is created on it. Channels and login responses live in arrays indexed by slot:
 * slot 0 serves the one-connection calls, and each parallel task of a many-connection fetch gets
 * its own slot, login and channel. Open, or the three-argument constructor, stores the credentials
 * that every later re-login reuses, and Dispose logs each open slot out and closes its channels.
 */
using System;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.Text;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.CompilerServices;
using QuataVik.TaxService.Native;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace QuataVik.TaxService
{
    /// <summary>
    /// The fixed Guid and AutoDual class interface let COM clients bind to this class. COM callers
    /// use the public overloads that take a DateTime plus a Specified flag, because the nullable
    /// overloads are hidden from COM.
    /// </summary>
    [ComVisible(true)]
    [Guid("5FA923B9-8221-4573-8E56-CB75A63DC461")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class TaxServiceClient : IDisposable
    {
        /// <summary>
        /// Shared by every channel of every instance. It is built once in the static constructor
        /// after the config has been read, so its size limits reflect that config.
        /// </summary>
        private static BasicHttpBinding basicHttpBinding;
        /// <summary>
        /// Used when the config file is absent or its MaxReceivedMessageSize entry is missing or
        /// cannot be parsed.
        /// </summary>
        private const long defaultMaxReceivedMessageSize = 2000000;
        /// <summary>
        /// Also feeds MaxBufferSize, which the binding receives cast to int.
        /// </summary>
        private static long maxReceivedMessageSize;
        /// <summary>
        /// Reused as the reader quota's MaxArrayLength.
        /// </summary>
        private const int chunkSize = 200000;

        /// <summary>
        /// Each endpoint address is this base followed by a service name: loginService,
        /// invoiceService or accDocService.
        /// </summary>
        private const string serviceBaseAddress = "http://ews.taxservice.am:80/taxsystem-fe-ws/taxpayer/";
        /// <summary>
        /// Number of timeouts allowed once the page size has already fallen to MinRowCountPerCall.
        /// The third such timeout is rethrown to the caller.
        /// </summary>
        private const int MaxFailCount = 3;

        /// <summary>
        /// Floor for the page size when timeouts keep halving it.
        /// </summary>
        private const int MinRowCountPerCall = 100;
        /// <summary>
        /// Set by Dispose and cleared by every successful OpenAndGetLoginResponse, so a disposed
        /// client can be used again and will reconnect.
        /// </summary>
        private bool disposed = false;

        /// <summary>
        /// Shared by all tasks of one many-connection fetch. Each fetch replaces it with a fresh
        /// source, and a faulted task cancels it so its sibling tasks stop at their next page.
        /// </summary>
        private CancellationTokenSource cts;

        /// <summary>
        /// Used when the config gives no valid ThreadCount.
        /// </summary>
        private const int DefaultThreadCount = 4;
        /// <summary>
        /// Number of connection slots. The static constructor sets it to a configured value from 1
        /// to 9, or else to DefaultThreadCount. Instance arrays are sized from it at construction
        /// and loops elsewhere read it again, so it has to stay unchanged while instances exist.
        /// </summary>
        public static int ThreadCount;

        /// <summary>
        /// Credentials kept by Open so that OpenAndGetLoginResponse can log in again on any slot.
        /// They stay null until Open runs.
        /// </summary>
        private string tin;
        private string login;
        private string password;

        /// <summary>
        /// Set from the current UI culture by each constructor.
        /// </summary>
        public short Language { get; set; }

        /// <summary>
        /// Exposes the two TaxServiceLanguage values as short constants, hidden from COM.
        /// </summary>
        [ComVisible(false)]
        public static class tkLanguage
        {
            public const short hy = TaxServiceLanguage.hy;
            public const short en = TaxServiceLanguage.en;
        }

        /// <summary>
        /// Progress callback. It receives the running row count and may set its ref flag to stop a
        /// one-connection listing early. The many-connection paths never call it.
        /// </summary>
        public Transferred Transferred { get; set; }

        /// <summary>
        /// Upper bound on the page size of list calls. Timeouts halve the working size, and each
        /// later clean page adds 50 back, up to this value. Both constructors set it to 1000.
        /// </summary>
        public int RowCountPerCall { get; set; }

        /// <summary>
        /// Resets both settings to their defaults. Then, if a file named after the assembly path
        /// plus .config exists, it overrides them from that file's appSettings entries. Each entry
        /// is read in its own try, so a missing or malformed entry leaves only that setting at its
        /// default.
        /// </summary>
        private static void TryGetRecordsFromConfig()
        {
            // Defaults are assigned first so that every failure path below still leaves usable
            // values.
            maxReceivedMessageSize = defaultMaxReceivedMessageSize;
            ThreadCount = DefaultThreadCount; 

            // Location is the full path of the assembly file, so for X.dll the file looked for is
            // X.dll.config in the same folder.
            string dllpath = typeof(TaxServiceClient).Assembly.Location;
            if (File.Exists(dllpath + ".config"))
            {
                System.Configuration.Configuration conf = null;
                try
                {
                    // OpenExeConfiguration takes the assembly path and opens the .config beside
                    // it.
                    conf = System.Configuration.ConfigurationManager.OpenExeConfiguration(dllpath);
                    // A missing key yields a null entry, and reading .Value then throws. The catch
                    // keeps the default.
                    maxReceivedMessageSize = Int64.Parse(((System.Configuration.AppSettingsSection)(conf.GetSection("appSettings"))).Settings["MaxReceivedMessageSize"].Value);
                }
                catch (Exception) { }

                // If opening the file failed, conf is still null here and the lookup throws; this
                // catch absorbs that too.
                try
                {
                    int tc = Int32.Parse(((System.Configuration.AppSettingsSection)(conf.GetSection("appSettings"))).Settings["ThreadCount"].Value);
                    // Only 1 through 9 are accepted. 0, negative values and 10 or more keep the
                    // default of 4.
                    if (tc > 0 && tc < 10)
                    {
                        ThreadCount = tc;
                    }
                }
                catch (Exception) { }
            }
        }
        /// <summary>
        /// Runs before any instance field initializer, so ThreadCount is already known when the
        /// per-slot arrays are sized.
        /// </summary>
        static TaxServiceClient()
        {
            TryGetRecordsFromConfig();

            // Uses buffered transfer with text encoding. Receiving may take ten minutes, while
            // open, close and send allow one minute each. In buffered mode WCF requires
            // MaxBufferSize to equal MaxReceivedMessageSize, hence the same value cast to int.
            basicHttpBinding = new BasicHttpBinding
            {
                Name = "TaxServiceBiding",
                CloseTimeout = new TimeSpan(0, 1, 0),
                OpenTimeout = new TimeSpan(0, 1, 0),
                ReceiveTimeout = new TimeSpan(0, 10, 0),
                SendTimeout = new TimeSpan(0, 1, 0),
                AllowCookies = false,
                BypassProxyOnLocal = false,
                HostNameComparisonMode = HostNameComparisonMode.StrongWildcard,
                MaxReceivedMessageSize = maxReceivedMessageSize,
                MaxBufferSize = (int)maxReceivedMessageSize,
                MessageEncoding = WSMessageEncoding.Text,
                TextEncoding = new UTF8Encoding(),
                TransferMode = TransferMode.Buffered,
                UseDefaultWebProxy = true,
            };

            // Reader quotas bound each incoming message: nesting depth 32, strings up to 250000
            // characters and arrays up to chunkSize elements.
            basicHttpBinding.ReaderQuotas.MaxDepth = 32;
            basicHttpBinding.ReaderQuotas.MaxStringContentLength = 250000;
            basicHttpBinding.ReaderQuotas.MaxArrayLength = chunkSize;
            basicHttpBinding.ReaderQuotas.MaxBytesPerRead = 4096;
            basicHttpBinding.ReaderQuotas.MaxNameTableCharCount = 3216384;
        }

        /// <summary>
        /// Per-slot state. Slot i holds the login channel, its login response carrying the
        /// AuthToken, and the invoice and accounting-document channels used by task i. Slot 0 also
        /// serves every one-connection call.
        /// </summary>
        LoginServicePortTypeClient[] innerLoginServices = new LoginServicePortTypeClient[ThreadCount];
        LoginResponse[] loginResponses = new LoginResponse[ThreadCount];
        InvoiceServicePortTypeClient[] innerInvoiceServices = new InvoiceServicePortTypeClient[ThreadCount];
        AccountingDocumentServicePortTypeClient[] innerAccDocServices = new AccountingDocumentServicePortTypeClient[ThreadCount];

        /// <summary>
        /// Leaves the credential fields unset, so Open has to be called before any service call.
        /// Otherwise logins send the unset fields.
        /// </summary>
        public TaxServiceClient()
        {
            Transferred = null;
            RowCountPerCall = 1000;
            DeterminateLanguage();
        }

        /// <summary>
        /// Logs in on slot 0 at once, so rejected credentials throw TaxServiceException from the
        /// constructor itself.
        /// </summary>
        public TaxServiceClient(string tin, string login, string password)
        {
            Transferred = null;
            RowCountPerCall = 1000;
            DeterminateLanguage();
            Open(tin, login, password);
        }

        /// <summary>
        /// Compares the UI culture name case-insensitively against HY-AM. Every other culture,
        /// including the neutral hy culture, selects English.
        /// </summary>
        private void DeterminateLanguage()
        {
            if (Thread.CurrentThread.CurrentUICulture.Name.ToUpper() == "HY-AM")
                Language = TaxServiceLanguage.hy;
            else
                Language = TaxServiceLanguage.en;
        }

        /// <summary>
        /// Returns the slot's cached login response while its login channel is open. Otherwise it
        /// builds a new login channel, logs in with the stored credentials, caches the response and
        /// checks its status, throwing TaxServiceException on failure. Only a successful return
        /// clears disposed.
        /// </summary>
        private LoginResponse OpenAndGetLoginResponse(int i)
        {
            // A channel that Dispose closed, or that is no longer open for any other reason,
            // counts as absent and forces a fresh login.
            if (innerLoginServices[i] == null || innerLoginServices[i].State != CommunicationState.Opened)
            {
                EndpointAddress loginServiceEndpoint = new EndpointAddress(serviceBaseAddress + "loginService");
                innerLoginServices[i] = new LoginServicePortTypeClient(basicHttpBinding, loginServiceEndpoint);                

                // Credentials come from the fields set by Open, so every slot logs in as the same
                // user and gets its own AuthToken.
                loginResponses[i] = innerLoginServices[i].login(new LoginRequest
                {
                    Tin = this.tin,
                    Login = this.login,
                    Password = this.password,
                });
                CheckStatus(loginResponses[i].Status);
            }
            // Marks the client live again, so a later Dispose will log this slot out.
            disposed = false;
            return loginResponses[i];
        }

        /// <summary>
        /// Lazily opens slot i's invoice channel, replacing it whenever its state is anything but
        /// Opened. It does not log in, so callers fetch the slot's AuthToken first.
        /// </summary>
        private InvoiceServicePortTypeClient OpenAndGetInvoiceService(int i)
        {
            if (innerInvoiceServices[i] == null || innerInvoiceServices[i].State != CommunicationState.Opened)
            {
                EndpointAddress invoiceServiceEndpoint = new EndpointAddress(serviceBaseAddress + "invoiceService");
                InvoiceServicePortTypeClient service = new InvoiceServicePortTypeClient(basicHttpBinding, invoiceServiceEndpoint);
                service.Open();
                innerInvoiceServices[i] = service;
            }
            return innerInvoiceServices[i];
        }

        /// <summary>
        /// Same lazy pattern for slot i's accounting-document channel.
        /// </summary>
        private AccountingDocumentServicePortTypeClient OpenAndGetAccDocService(int i)
        {
            if (innerAccDocServices[i] == null || innerAccDocServices[i].State != CommunicationState.Opened)
            {
                EndpointAddress accDocServiceEndpoint = new EndpointAddress(serviceBaseAddress + "accDocService");
                AccountingDocumentServicePortTypeClient service = new AccountingDocumentServicePortTypeClient(basicHttpBinding, accDocServiceEndpoint);
                service.Open();
                innerAccDocServices[i] = service;
            }
            return innerAccDocServices[i];
        }

        /// <summary>
        /// Null arguments become empty strings. Unlike the lazy re-login, this always builds a new
        /// slot 0 login channel and opens it explicitly before logging in. The response is stored
        /// only after its status passes, so a rejected login leaves the previous slot 0 response in
        /// place.
        /// </summary>
        public void Open(string tin, string login, string password)
        {
            if (tin == null) tin = string.Empty;
            if (login == null) login = string.Empty;
            if (password == null) password = string.Empty;
            this.tin = tin;
            this.login = login;
            this.password = password;

            EndpointAddress loginServiceEndpoint = new EndpointAddress(serviceBaseAddress + "loginService");
            innerLoginServices[0] = new LoginServicePortTypeClient(basicHttpBinding,  loginServiceEndpoint);            
            innerLoginServices[0].Open();

            LoginResponse loginResponse = innerLoginServices[0].login(new LoginRequest
            {
                Tin = tin,
                Login = login,
                Password = password,
            });
            CheckStatus(loginResponse.Status);
            loginResponses[0] = loginResponse;
        }

        /// <summary>
        /// Logs out and closes channels, then suppresses the finalizer. The many-connection fetches
        /// call it themselves once their tasks finish.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
           
        /// <summary>
        /// Any status code other than "0000" becomes a TaxServiceException carrying the whole
        /// status object.
        /// </summary>
        private void CheckStatus(Status status)
        {
            if (status.Code != "0000")
                throw new TaxServiceException(status);
        }

        /// <summary>
        /// Passes the running row count to Transferred when a handler is attached. Without one,
        /// cancel keeps whatever value the caller gave it.
        /// </summary>
        private void OnTransfer(int count, ref bool cancel)
        {
            if (Transferred != null)
                Transferred(count, ref cancel);
        }

        /// <summary>
        /// Returns at once if already disposed. With disposing true, it logs out every slot that
        /// has both an open login channel and a login response, then closes every open invoice and
        /// accounting-document channel. The finalizer path makes no network calls and only sets the
        /// flag.
        /// </summary>
        [ComVisible(false)]
        protected virtual void Dispose(bool disposing)
        {
            if (disposed) return;

            if (disposing)
            {
                // Log out and close the service connections.
                for (int i = 0; i < ThreadCount; i++)
                {
                    if (innerLoginServices[i] != null && innerLoginServices[i].State == CommunicationState.Opened)
                    {
                        // A slot whose login channel is open but which has no stored response is
                        // closed without a logout.
                        if (loginResponses[i] != null)
                        {
                            innerLoginServices[i].logout(new LogoutRequest
                            {
                                AuthToken = loginResponses[i].AuthToken
                            });
                        }
                        innerLoginServices[i].Close();
                    }
                }
                foreach (var iis in innerInvoiceServices)
                {
                    if (iis != null && iis.State == CommunicationState.Opened)
                    {
                        iis.Close();
                    }
                }
                foreach (var iis in innerAccDocServices)
                {
                    if (iis != null && iis.State == CommunicationState.Opened)
                    {
                        iis.Close();
                    }
                }
            }

            // OpenAndGetLoginResponse clears this again, so the flag tracks the current session
            // rather than the object's lifetime.
            disposed = true;
        }

        /// <summary>
        /// Finalizer path. Channels are left alone and only the flag is set.
        /// </summary>
        ~TaxServiceClient()
        {
            Dispose(false);
        }

        // http://ews.taxservice.am:80/taxsystem-fe-ws/taxpayer/invoiceService
        [ComVisible(false)]
        private InvoiceServicePortTypeClient InvoiceService
        {
            // Logs slot 0 in again if its login channel is no longer open, then reopens slot 0's
            // invoice channel if needed. Every one-connection invoice call goes through here.
            get
            {
                // The returned response is not used here. The call restores slot 0's session after
                // Dispose or a closed channel.
                OpenAndGetLoginResponse(0);
                if (innerInvoiceServices[0] == null || innerInvoiceServices[0].State != CommunicationState.Opened)
                {
                    EndpointAddress invoiceServiceEndpoint = new EndpointAddress(serviceBaseAddress + "invoiceService");
                    InvoiceServicePortTypeClient service = new InvoiceServicePortTypeClient(basicHttpBinding, invoiceServiceEndpoint);
                    service.Open();
                    innerInvoiceServices[0] = service;
                }
                return innerInvoiceServices[0];
            }
        }

        /// <summary>
        /// COM entry point. Each DateTime counts only when its Specified flag is true, null strings
        /// become empty, and AdjustingType is passed only with AdjustingTypeSpecified. With
        /// bExecuteAsync false it pages through slot 0 and drops duplicate invoice numbers. With
        /// true it splits the range over ThreadCount connections, skips duplicate detection and the
        /// Transferred callback, and disposes the client at the end. Both branches return only when
        /// the data is complete.
        /// </summary>
        public GetInvoicesResponseCOM GetReceivedInvoices(DateTime SubmitDateStart, bool SubmitDateStartSpecified, 
                DateTime SubmitDateEnd, bool SubmitDateEndSpecified,
                DateTime SupplyDateStart, bool SupplyDateStartSpecified, 
                DateTime SupplyDateEnd, bool SupplyDateEndSpecified,
                string SupplierTin = "", string SupplierName = "", string InvoiceSerialNumber = "", 
                int AdjustingType = (int)Native.AdjustingType.ORIGINAL, bool AdjustingTypeSpecified = false, 
                bool ResignNeeded = false, bool bExecuteAsync = false)
        {
            if (SupplierTin == null) SupplierTin = string.Empty;
            if (SupplierName == null) SupplierName = string.Empty;
            if (InvoiceSerialNumber == null) InvoiceSerialNumber = string.Empty;

            // COM cannot pass nullable dates, so each flag pair is folded into a DateTime? here.
            // An unspecified date becomes null and leaves the matching filter field unset.
            var submitDateStart = SubmitDateStartSpecified ? (DateTime?)SubmitDateStart : null;
            var submitDateEnd = SubmitDateEndSpecified ? (DateTime?)SubmitDateEnd : null;
            var supplyDateStart = SupplyDateStartSpecified ? (DateTime?)SupplyDateStart : null;
            var supplyDateEnd = SupplyDateEndSpecified ? (DateTime?)SupplyDateEnd : null;
            var adjustingType = AdjustingTypeSpecified ? (int?)AdjustingType : null;

            if (!bExecuteAsync)
            {
                var response = GetReceivedInvoices(submitDateStart, submitDateEnd,
                                              supplyDateStart, supplyDateEnd,
                                              SupplierTin, SupplierName, InvoiceSerialNumber,
                                              adjustingType, ResignNeeded);
                return new GetInvoicesResponseCOM(response.Invoices.ToArray(), response.RowCountMismatch);
            }
            else
            {
                var response = GetReceivedInvoicesViaManyConnection(submitDateStart, submitDateEnd,
                                                supplyDateStart, supplyDateEnd,
                                                SupplierTin, SupplierName, InvoiceSerialNumber,
                                                adjustingType, ResignNeeded);
                // The many-connection path has no duplicate detection, so the mismatch flag is
                // passed as false.
                return new GetInvoicesResponseCOM(response.ToArray(), false);
            }
        }

        /// <summary>
        /// Pages through the received-invoice list on slot 0 in ascending submit-date order. Each
        /// page asks for cnt rows from position start. A full page means more rows may follow,
        /// while a short or empty page ends the loop, as does a true cancel flag from Transferred.
        /// A row whose invoice number was already seen is dropped and sets RowCountMismatch in the
        /// result.
        /// </summary>
        [ComVisible(false)]
        public GetInvoicesResponse GetReceivedInvoices(DateTime? SubmitDateStart, DateTime? SubmitDateEnd,
                DateTime? SupplyDateStart, DateTime? SupplyDateEnd,
                string SupplierTin = "", string SupplierName = "", string InvoiceSerialNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            InvoiceFilter invoiceFilter = GetInvoiceFilter(SubmitDateStart, SubmitDateEnd,
                                                           SupplyDateStart, SupplyDateEnd,
                                                           SupplierTin, SupplierName, InvoiceSerialNumber,
                                                           AdjustingType, ResignNeeded);

            // Collects the rows to return plus the set of invoice numbers seen so far. A number
            // already in the set marks a duplicate.
            List<InvoiceListRow> invoicesList = new List<InvoiceListRow>();
            HashSet<string> invoiceNumbers = new HashSet<string>();
            
            // Takes the AuthToken once. The same request object is reused for every page, and only
            // its filter's paging fields change.
            var login = OpenAndGetLoginResponse(0);
            GetInvoicesRequest request = new GetInvoicesRequest
            {
                AuthToken = login.AuthToken,
                InvoiceFilter = invoiceFilter,
            };

            // start counts the rows the server returned, duplicates included, so each page begins
            // right after the previous one.
            int start = 0;
            int i; int cnt = RowCountPerCall;
            var rowCountMismatch = false;
            var transferred = false;
            bool shouldContinue;
            int failCount = 0;
            // The callback runs once with 0 before the first page is requested, so a handler can
            // cancel the listing before any paging.
            OnTransfer(start, ref transferred);
            if (!transferred)
                do
                {
                    // Every page uses the same ascending submitDate sort, which keeps the meaning
                    // of start fixed from page to page.
                    invoiceFilter.SortCondition = new SortCondition { SortAsc = true, SortBy = "submitDate" };
                    invoiceFilter.StartPosition = start;
                    invoiceFilter.StartPositionSpecified = true;
                    invoiceFilter.Count = cnt;
                    invoiceFilter.CountSpecified = true;
                    Native.GetInvoicesResponse response = null;
                    try
                    {
                        // The InvoiceService getter reopens slot 0's channels if they were closed.
                        response = InvoiceService.getReceivedList(request);
                    }
                    catch (TimeoutException e)
                    {
                        cnt /= 2;
                        if (cnt < MinRowCountPerCall) 
                        {
                            cnt = MinRowCountPerCall;

                            failCount++;

                            if (failCount == MaxFailCount)
                            {
                                throw e;
                            }
                        }

                        // In a do-while, continue jumps straight to the loop test, so this flag
                        // must be true for the retry to happen.
                        shouldContinue = true;

                        continue;
                    }
                    
                    // A failing status ends the whole listing with TaxServiceException, and rows
                    // gathered so far are discarded.
                    CheckStatus(response.Status);

                    if (response.InvoiceListElement != null)
                    {
                        foreach (var rec in response.InvoiceListElement)
                        {
                            var row = new InvoiceListRow(this, rec);

                            // HashSet.Add returns false for a number already seen. That row is
                            // then dropped and the mismatch flag set.
                            if (invoiceNumbers.Add(row.InvoiceNumber))
                            {
                                invoicesList.Add(row);
                            }
                            else
                            {
                                rowCountMismatch = true;
                            }
                        }
                        // i counts every row returned, including dropped duplicates, because it
                        // drives both the next start and the full-page test.
                        i = response.InvoiceListElement.Length;
                    }
                    else
                    {
                        i = 0;
                    }

                    start += i;

                    OnTransfer(start, ref transferred);

                    // A page exactly as large as requested may not be the last. For example,
                    // asking for 1000 and getting 1000 continues, while getting 640 stops.
                    shouldContinue = i == cnt && !transferred;

                    // The size grows by 50 only after a page with no clamped timeout. A success
                    // after a clamped timeout just resets failCount, so the next page is still
                    // requested at the floor. After halving to 500, ten clean pages bring it back
                    // to 1000.
                    if (failCount == 0)
                    {
                        cnt = Math.Min(RowCountPerCall, cnt + 50);
                    }
                    else
                    {
                        failCount = 0;
                    }

                } while (shouldContinue);

            return new GetInvoicesResponse(invoicesList, rowCountMismatch);
        }

        /// <summary>
        /// Fetches the total count first, then splits the positions into ThreadCount contiguous
        /// slices. The slices run as parallel tasks, each on its own slot, login and channel. Below
        /// 2000 rows, a single task on the last slot fetches everything from position 0. When the
        /// tasks end, the first non-cancellation exception is rethrown; otherwise the client is
        /// disposed and the slices are joined in slot order.
        /// </summary>
        private List<InvoiceListRow> GetReceivedInvoicesViaManyConnection(DateTime? SubmitDateStart, DateTime? SubmitDateEnd,
                DateTime? SupplyDateStart, DateTime? SupplyDateEnd,
                string SupplierTin = "", string SupplierName = "", string InvoiceSerialNumber = "",
                int? AdjustingType = null, bool ResignNeeded = true)
        {
            // A new source per call, so a cancellation left over from an earlier fetch cannot stop
            // this one.
            cts = new CancellationTokenSource();

            // One filter per slot, because each task rewrites StartPosition and Count on its own
            // filter for every page. A shared filter would mix the tasks' pages.
            InvoiceFilter[] invoiceFilter = new InvoiceFilter[ThreadCount];

            // Evaluating InvoiceService to obtain the method group first makes sure slot 0 is
            // logged in with an open invoice channel. The count then uses the same criteria as the
            // slices.
            int totalInvoiceCount = (int)GetInvoiceCount(InvoiceService.getReceivedListCount, SubmitDateStart, SubmitDateEnd,
                                                           SupplyDateStart, SupplyDateEnd,
                                                           SupplierTin, SupplierName, InvoiceSerialNumber,
                                                           AdjustingType, ResignNeeded);
            bool isSmallDataSet = false;
            if (totalInvoiceCount < 2000)
            {
                isSmallDataSet = true;
            }

            // A small set uses only the last slot, so only that filter is built and the other
            // entries stay null.
            if (isSmallDataSet)
            {
                invoiceFilter[ThreadCount - 1] = GetInvoiceFilter(SubmitDateStart, SubmitDateEnd,
                                                   SupplyDateStart, SupplyDateEnd,
                                                   SupplierTin, SupplierName, InvoiceSerialNumber,
                                                   AdjustingType, ResignNeeded);
            }
            else
            {
                for (int i = 0; i < ThreadCount; i++)
                {
                    invoiceFilter[i] = GetInvoiceFilter(SubmitDateStart, SubmitDateEnd,
                                                   SupplyDateStart, SupplyDateEnd,
                                                   SupplierTin, SupplierName, InvoiceSerialNumber,
                                                   AdjustingType, ResignNeeded);
                }
            }

            Task<List<InvoiceListRow>>[] tasks = new Task<List<InvoiceListRow>>[ThreadCount];
            // Slice arithmetic: with 10003 rows and 4 threads, count is 2500. Tasks 0 to 2 start
            // at 0, 2500 and 5000 with 2500 rows each, and the last task starts at 7500 with the
            // remaining 2503.
            int count = totalInvoiceCount / ThreadCount;
            int last_check_point = 0;
            if (!isSmallDataSet)
            {
                for (int i = 0; i < ThreadCount - 1; i++)
                {
                    // start and count are passed by value when each task is created, so resetting
                    // count below does not reach earlier tasks.
                    int index = i;
                    int start = index * count;
                    last_check_point += count;

                    // The async method runs on this thread up to its first await, so each slot
                    // logs in here before the next task is created.
                    tasks[i] = GetReceivedInvoicesAsync(invoiceFilter[index], index, start, count);
                    // The continuation is not awaited. It only cancels the shared token when this
                    // task faults, and it may run after the waits below have returned.
                    tasks[i].ContinueWith(t =>
                    {
                        if (t.IsFaulted)
                        {
                            cts.Cancel();
                        }
                    });
                }
            }
            // For a small set last_check_point is still 0, so the last task gets start 0 and the
            // whole total.
            count = totalInvoiceCount - last_check_point;

            tasks[ThreadCount - 1] = GetReceivedInvoicesAsync(invoiceFilter[ThreadCount - 1], ThreadCount - 1, last_check_point, count);
            tasks[ThreadCount - 1].ContinueWith(t =>
                {
                    if (t.IsFaulted)
                    {
                        cts.Cancel();
                    }
                });

            try
            {
                // In the small case every other entry of tasks is null, so only the last task is
                // waited on.
                if (isSmallDataSet)
                {
                    tasks[ThreadCount - 1].Wait();
                }
                else
                {
                    // WaitAll waits for every task even after one has faulted. The canceled token
                    // makes the others end at their next page.
                    Task.WaitAll(tasks);
                }
            }
            catch (AggregateException e)
            {
                // Canceled siblings show up as TaskCanceledException and are skipped. The first
                // other exception is rethrown on its own, not wrapped.
                foreach (var v in e.InnerExceptions)
                    if (!(v is TaskCanceledException))
                        throw v;
            }

            // Logs every slot out and closes all channels. This also runs when all failures were
            // cancellations, since only other exceptions leave early. A later call reconnects
            // through OpenAndGetLoginResponse.
            Dispose();

            List<InvoiceListRow> invoiceList = new List<InvoiceListRow>();

            if (isSmallDataSet)
            {
                invoiceList = tasks[ThreadCount - 1].Result;
            }
            else
            {
                // Appending slices in slot order keeps the rows in the order of their positions in
                // the sorted list.
                for (int i = 0; i < ThreadCount; i++)
                {
                    invoiceList.AddRange(tasks[i].Result);
                }
            }
            return invoiceList;
        }

        /// <summary>
        /// Pages through one slice, count rows from position start, using slot i's AuthToken and
        /// invoice channel. The blocking loop runs as a LongRunning task, which hints a dedicated
        /// thread for the long WCF calls. The loop ends when count rows have arrived or a page
        /// comes back empty, and the task ends canceled once the shared token is canceled.
        /// </summary>
        private async Task<List<InvoiceListRow>> GetReceivedInvoicesAsync(InvoiceFilter invoiceFilter, int i, int start, int count)
        {
            List<InvoiceListRow> invoicesList = new List<InvoiceListRow>();

            // Evaluated before the first await, so this login happens on the caller's thread.
            GetInvoicesRequest request = new GetInvoicesRequest
            {
                AuthToken = OpenAndGetLoginResponse(i).AuthToken,
                InvoiceFilter = invoiceFilter,
            };

            int cnt = RowCountPerCall;
            int transferred = 0;
            int failCount = 0;


            await Task.Factory.StartNew(() =>
            {
                do
                {
                    // Checked once per page. The OperationCanceledException escapes the inner
                    // task, and awaiting it makes this async method's task canceled rather than
                    // faulted, which is how the caller recognizes it.
                    cts.Token.ThrowIfCancellationRequested();

                    invoiceFilter.SortCondition = new SortCondition { SortAsc = true, SortBy = "submitDate" };
                    invoiceFilter.StartPosition = start;
                    invoiceFilter.StartPositionSpecified = true;
                    // The request never goes past the slice end. For example, count 2503 with a
                    // page of 1000 gives requests of 1000, 1000 and 503. With count 0 the first
                    // request asks for 0 rows, and an empty reply then ends the loop.
                    invoiceFilter.Count = Math.Min(cnt, count - transferred);
                    invoiceFilter.CountSpecified = true;

                    Native.GetInvoicesResponse response = null;
                    try
                    {
                        response = OpenAndGetInvoiceService(i).getReceivedList(request);
                    }
                    catch (TimeoutException e)
                    {
                        cnt /= 2;
                        if (cnt < MinRowCountPerCall)
                        {
                            cnt = MinRowCountPerCall;

                            failCount++;

                            if (failCount == MaxFailCount)
                            {
                                throw e;
                            }
                        }

                        // Retries the same start with the smaller page. The loop test still holds
                        // because nothing was added.
                        continue;
                    }
                    CheckStatus(response.Status);

                    int responseCount;
                    if (response.InvoiceListElement != null)
                    {
                        foreach (var rec in response.InvoiceListElement)
                        {
                            var row = new InvoiceListRow(this, rec);
                            // No duplicate check here; every returned row is kept.
                            invoicesList.Add(row);
                        }
                        responseCount = response.InvoiceListElement.Length;
                    }
                    else
                    {
                        responseCount = 0;
                    }

                    // An empty page ends the slice even if fewer than count rows have arrived, so
                    // a slice never keeps requesting an empty position.
                    if (responseCount == 0)
                        break;

                    // start moves the paging window, while transferred tracks progress against
                    // this slice's count.
                    start += responseCount;
                    transferred += responseCount;

                    if (failCount == 0)
                    {
                        cnt = Math.Min(RowCountPerCall, cnt + 50);
                    }
                    else
                    {
                        failCount = 0;
                    }

                } while (transferred < count);
            }, TaskCreationOptions.LongRunning);

            return invoicesList;
        }

        /// <summary>
        /// Lets GetInvoiceCount call either the received or the submitted count operation with the
        /// same request.
        /// </summary>
        private delegate GetListCountResponse GetInvoiceCountFunc(GetInvoicesRequest request);

        /// <summary>
        /// Builds the filter from the same criteria as the listing, without paging fields, and
        /// returns the count reported for it using slot 0's token.
        /// </summary>
        private long GetInvoiceCount(GetInvoiceCountFunc func, DateTime? SubmitDateStart, DateTime? SubmitDateEnd,
                                                    DateTime? SupplyDateStart, DateTime? SupplyDateEnd,
                                                    string SupplierTin = "", string SupplierName = "", string InvoiceSerialNumber = "",
                                                    int? AdjustingType = null, bool ResignNeeded = false)
        {
            InvoiceFilter invoiceFilter = GetInvoiceFilter(SubmitDateStart, SubmitDateEnd,
                                                           SupplyDateStart, SupplyDateEnd,
                                                           SupplierTin, SupplierName, InvoiceSerialNumber,
                                                           AdjustingType, ResignNeeded);

            var login = OpenAndGetLoginResponse(0);
            GetInvoicesRequest request = new GetInvoicesRequest
            {
                AuthToken = login.AuthToken,
                InvoiceFilter = invoiceFilter,
            };

            return func(request).Count;
        }

        /// <summary>
        /// Builds an invoice filter from optional criteria. With ResignNeeded true the filter
        /// carries only that flag and every other argument is ignored. Otherwise submit dates are
        /// copied freely. Supply dates may not be combined with any text criterion, and at most one
        /// of TIN, name and serial number may be non-blank; any other mix throws
        /// TaxServiceException. Blank or whitespace-only strings count as absent.
        /// </summary>
        private InvoiceFilter GetInvoiceFilter(DateTime? SubmitDateStart, DateTime? SubmitDateEnd,
                DateTime? SupplyDateStart, DateTime? SupplyDateEnd,
                string SupplierTin = "", string SupplierName = "", string InvoiceSerialNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            InvoiceFilter invoiceFilter = new InvoiceFilter();

            // With ResignNeeded set, the other criteria are not checked, so even a conflicting
            // combination passes.
            if (ResignNeeded)
            {
                invoiceFilter.ResignNeededSpecified = ResignNeeded;
                invoiceFilter.ResignNeeded = ResignNeeded;
                return invoiceFilter; 
            }

            // Each Specified flag is set explicitly, so an unset date is left out of the
            // serialized filter.
            if (SubmitDateStart.HasValue)
            {
                invoiceFilter.SubmitDateStart = SubmitDateStart.Value;
                invoiceFilter.SubmitDateStartSpecified = true;
            }
            else
            {
                invoiceFilter.SubmitDateStartSpecified = false;
            }

            if (SubmitDateEnd.HasValue)
            {
                invoiceFilter.SubmitDateEnd = SubmitDateEnd.Value;
                invoiceFilter.SubmitDateEndSpecified = true;
            }
            else
            {
                invoiceFilter.SubmitDateEndSpecified = false;
            }

            if (SupplyDateStart.HasValue)
            {
                // Supply dates exclude every text criterion. For example, a supply start together
                // with a SupplierTin throws.
                if (string.IsNullOrWhiteSpace(SupplierTin) &&
                    string.IsNullOrWhiteSpace(SupplierName) &&
                    string.IsNullOrWhiteSpace(InvoiceSerialNumber))
                {
                    invoiceFilter.SupplyDateStart = SupplyDateStart.Value;
                    invoiceFilter.SupplyDateStartSpecified = true;
                }
                else
                    throw new TaxServiceException("Too many arguments");
            }
            else
            {
                invoiceFilter.SupplyDateStartSpecified = false;
            }

            if (SupplyDateEnd.HasValue)
            {
                if (string.IsNullOrWhiteSpace(SupplierTin) &&
                    string.IsNullOrWhiteSpace(SupplierName) &&
                    string.IsNullOrWhiteSpace(InvoiceSerialNumber))
                {

                    invoiceFilter.SupplyDateEnd = SupplyDateEnd.Value;
                    invoiceFilter.SupplyDateEndSpecified = true;
                }
                else
                    throw new TaxServiceException("Too many arguments");
            }
            else
            {
                invoiceFilter.SupplyDateEndSpecified = false;
            }

            // The three text criteria are exclusive. TIN plus name throws, name plus serial number
            // throws, and a lone serial number fills InvoiceNumber.
            if (!string.IsNullOrWhiteSpace(SupplierTin))
            {
                if (string.IsNullOrWhiteSpace(SupplierName) &&
                    string.IsNullOrWhiteSpace(InvoiceSerialNumber))
                    invoiceFilter.SupplierTin = SupplierTin;
                else
                    throw new TaxServiceException("Too many arguments");
            }
            else if (!string.IsNullOrWhiteSpace(SupplierName))
            {
                if (string.IsNullOrWhiteSpace(InvoiceSerialNumber))
                    invoiceFilter.SupplierName = SupplierName;
                else
                    throw new TaxServiceException("Too many arguments");
            }
            else if (!string.IsNullOrWhiteSpace(InvoiceSerialNumber))
            {
                invoiceFilter.InvoiceNumber = InvoiceSerialNumber;
            }

            // Left unspecified, AdjustingTypeSpecified stays false and the XML serializer omits
            // the element.
            if (AdjustingType.HasValue)
            {
                invoiceFilter.AdjustingType = AdjustingType.Value;
                invoiceFilter.AdjustingTypeSpecified = true;
            }
            else
            {
                invoiceFilter.AdjustingTypeSpecified = false;
            }

            return invoiceFilter;
        }

        /// <summary>
        /// Mirrors the received-invoice COM entry point for the submitted list, with the buyer
        /// arguments in place of the supplier ones.
        /// </summary>
        public GetInvoicesResponseCOM GetSubmittedInvoices(DateTime SubmitDateStart, bool SubmitDateStartSpecified,
                DateTime SubmitDateEnd, bool SubmitDateEndSpecified,
                DateTime SupplyDateStart, bool SupplyDateStartSpecified,
                DateTime SupplyDateEnd, bool SupplyDateEndSpecified,
                string BuyerTin = "", string BuyerName = "", string InvoiceSerialNumber = "", 
                int AdjustingType = (int)Native.AdjustingType.ORIGINAL, bool AdjustingTypeSpecified = false, 
                bool ResignNeeded = false, bool bExecuteAsync = false)
        {
            if (BuyerTin == null) BuyerTin = string.Empty;
            if (BuyerName == null) BuyerName = string.Empty;
            if (InvoiceSerialNumber == null) InvoiceSerialNumber = string.Empty;

            var submitDateStart = SubmitDateStartSpecified ? (DateTime?)SubmitDateStart : null;
            var submitDateEnd = SubmitDateEndSpecified ? (DateTime?)SubmitDateEnd : null;
            var supplyDateStart = SupplyDateStartSpecified ? (DateTime?)SupplyDateStart : null;
            var supplyDateEnd = SupplyDateEndSpecified ? (DateTime?)SupplyDateEnd : null;
            var adjustingType = AdjustingTypeSpecified ? (int?)AdjustingType : null;

            if (!bExecuteAsync)
            {
                var response = GetSubmittedInvoices(submitDateStart, submitDateEnd,
                                              supplyDateStart, supplyDateEnd,
                                              BuyerTin, BuyerName, InvoiceSerialNumber,
                                              adjustingType, ResignNeeded);
                return new GetInvoicesResponseCOM(response.Invoices.ToArray(), response.RowCountMismatch);
            }
            else
            {
                var response = GetSubmittedInvoicesViaManyConnection(submitDateStart, submitDateEnd,
                                                supplyDateStart, supplyDateEnd,
                                                BuyerTin, BuyerName, InvoiceSerialNumber,
                                                adjustingType, ResignNeeded);
                return new GetInvoicesResponseCOM(response.ToArray(), false);
            }
        }

        /// <summary>
        /// Same paging, timeout retry and duplicate handling as the received-invoice listing, but
        /// against getSubmittedList. BuyerTin and BuyerName pass through GetInvoiceFilter, so they
        /// fill the filter's SupplierTin and SupplierName fields under the same exclusivity rules.
        /// </summary>
        [ComVisible(false)]
        public GetInvoicesResponse GetSubmittedInvoices(DateTime? SubmitDateStart, DateTime? SubmitDateEnd,
                DateTime? SupplyDateStart, DateTime? SupplyDateEnd,
                string BuyerTin = "", string BuyerName = "", string InvoiceSerialNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            InvoiceFilter invoiceFilter = GetInvoiceFilter(SubmitDateStart, SubmitDateEnd,
                                                           SupplyDateStart, SupplyDateEnd,
                                                           BuyerTin, BuyerName, InvoiceSerialNumber,
                                                           AdjustingType, ResignNeeded);

            List<InvoiceListRow> invoicesList = new List<InvoiceListRow>();
            HashSet<string> invoiceNumbers = new HashSet<string>();
            
            var login = OpenAndGetLoginResponse(0);
            GetInvoicesRequest request = new GetInvoicesRequest
            {
                AuthToken = login.AuthToken,
                InvoiceFilter = invoiceFilter,
            };

            // Same paging state as the received listing: start counts returned rows, cnt is the
            // adaptive page size and failCount counts clamped timeouts.
            int start = 0; int i; int cnt = RowCountPerCall;
            var rowCountMismatch = false;
            var transferred = false;
            bool shouldContinue;
            int failCount = 0;
            OnTransfer(start, ref transferred);
            if (!transferred)
                do
                {
                    invoiceFilter.SortCondition = new SortCondition { SortAsc = true, SortBy = "submitDate" };
                    invoiceFilter.StartPosition = start;
                    invoiceFilter.StartPositionSpecified = true;
                    invoiceFilter.Count = cnt;
                    invoiceFilter.CountSpecified = true;

                    Native.GetInvoicesResponse response = null;
                    try
                    {
                        response = InvoiceService.getSubmittedList(request);
                    }
                    catch (TimeoutException e)
                    {
                        cnt /= 2;
                        if (cnt < MinRowCountPerCall)
                        {
                            cnt = MinRowCountPerCall;

                            failCount++;

                            if (failCount == MaxFailCount)
                            {
                                throw e;
                            }
                        }

                        // Keeps the loop alive for the retry, since continue goes straight to the
                        // loop test.
                        shouldContinue = true;

                        continue;
                    }
                    
                    CheckStatus(response.Status);

                    if (response.InvoiceListElement != null)
                    {
                        foreach (var rec in response.InvoiceListElement)
                        {
                            var row = new InvoiceListRow(this, rec);
                            if (invoiceNumbers.Add(row.InvoiceNumber))
                            {
                                invoicesList.Add(row);
                            }
                            else
                            {
                                rowCountMismatch = true;
                            }
                        }
                        i = response.InvoiceListElement.Length;
                    }
                    else
                    {
                        i = 0;
                    }

                    start += i;

                    OnTransfer(start, ref transferred);

                    // Stops on a short page or a true cancel from Transferred. For example, asking
                    // for 550 and getting 550 continues.
                    shouldContinue = i == cnt && !transferred;
                    if (failCount == 0)
                    {
                        cnt = Math.Min(RowCountPerCall, cnt + 50);
                    }
                    else
                    {
                        failCount = 0;
                    }

                } while (shouldContinue);

            return new GetInvoicesResponse(invoicesList, rowCountMismatch);
        }

        /// <summary>
        /// Same count-then-slice scheme as the received version, but counting and listing through
        /// the submitted operations. The buyer criteria arrive under supplier parameter names.
        /// </summary>
        private List<InvoiceListRow> GetSubmittedInvoicesViaManyConnection(DateTime? SubmitDateStart, DateTime? SubmitDateEnd,
                DateTime? SupplyDateStart, DateTime? SupplyDateEnd,
                string BuyerTin = "", string BuyerName = "", string InvoiceSerialNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            cts = new CancellationTokenSource();

            InvoiceFilter[] invoiceFilter = new InvoiceFilter[ThreadCount];

            // Slice boundaries are fixed by this count before any task starts. Each slice stops
            // after its own share, so the tasks together fetch at most this many rows.
            int totalInvoiceCount = (int)GetInvoiceCount(InvoiceService.getSubmittedListCount, SubmitDateStart, SubmitDateEnd,
                                                           SupplyDateStart, SupplyDateEnd,
                                                           BuyerTin, BuyerName, InvoiceSerialNumber,
                                                           AdjustingType, ResignNeeded);

            bool isSmallDataSet = false;
            if (totalInvoiceCount < 2000)
            {
                isSmallDataSet = true;
            }
            if (isSmallDataSet)
            {
                invoiceFilter[ThreadCount - 1] = GetInvoiceFilter(SubmitDateStart, SubmitDateEnd,
                                                   SupplyDateStart, SupplyDateEnd,
                                                   BuyerTin, BuyerName, InvoiceSerialNumber,
                                                   AdjustingType, ResignNeeded);
            }
            else
            {
                for (int i = 0; i < ThreadCount; i++)
                {
                    invoiceFilter[i] = GetInvoiceFilter(SubmitDateStart, SubmitDateEnd,
                                                   SupplyDateStart, SupplyDateEnd,
                                                   BuyerTin, BuyerName, InvoiceSerialNumber,
                                                   AdjustingType, ResignNeeded);
                }
            }

            Task<List<InvoiceListRow>>[] tasks = new Task<List<InvoiceListRow>>[ThreadCount];
            int count = totalInvoiceCount / ThreadCount;
            int last_check_point = 0;
            if (!isSmallDataSet)
            {
                for (int i = 0; i < ThreadCount - 1; i++)
                {
                    int index = i;
                    int start = index * count;
                    last_check_point += count;

                    tasks[i] = GetSubmittedInvoicesAsync(invoiceFilter[index], index, start, count);
                    tasks[i].ContinueWith(t =>
                    {
                        if (t.IsFaulted)
                        {
                            cts.Cancel();
                        }
                    });
                }
            }
            // The remainder of the integer division goes to the last task. With 2001 rows and 4
            // threads the slices are 500, 500, 500 and 501.
            count = totalInvoiceCount - last_check_point;
            tasks[ThreadCount - 1] = GetSubmittedInvoicesAsync(invoiceFilter[ThreadCount - 1], ThreadCount - 1, last_check_point, count);
            tasks[ThreadCount - 1].ContinueWith(t =>
            {
                if (t.IsFaulted)
                {
                    cts.Cancel();
                }
            });

            try
            {
                if (isSmallDataSet)
                {
                    tasks[ThreadCount - 1].Wait();
                }
                else
                {
                    Task.WaitAll(tasks);
                }
            }
            catch (AggregateException e)
            {
                foreach (var v in e.InnerExceptions)
                    if (!(v is TaskCanceledException))
                        throw v;
            }

            // As in the received version, the client is logged out and its channels closed before
            // the results are read.
            Dispose();

            List<InvoiceListRow> invoiceList = new List<InvoiceListRow>();
            
            if (isSmallDataSet)
            {
                invoiceList = tasks[ThreadCount - 1].Result;
            }
            else
            {
                for (int i = 0; i < ThreadCount; i++)
                {
                    invoiceList.AddRange(tasks[i].Result);
                }
            }
            return invoiceList;
        }

        /// <summary>
        /// Slice worker for the submitted list. Its paging matches GetReceivedInvoicesAsync, but it
        /// calls getSubmittedList on slot i's invoice channel.
        /// </summary>
        private async Task<List<InvoiceListRow>> GetSubmittedInvoicesAsync(InvoiceFilter invoiceFilter, int i, int start, int count)
        {
            List<InvoiceListRow> invoicesList = new List<InvoiceListRow>();

            GetInvoicesRequest request = new GetInvoicesRequest
            {
                AuthToken = OpenAndGetLoginResponse(i).AuthToken,
                InvoiceFilter = invoiceFilter,
            };

            int cnt = RowCountPerCall;
            int transferred = 0;
            int failCount = 0;


            await Task.Factory.StartNew(() =>
            {
                do
                {
                    // A cancellation requested by a sibling stops this worker before its next
                    // request.
                    cts.Token.ThrowIfCancellationRequested();

                    invoiceFilter.SortCondition = new SortCondition { SortAsc = true, SortBy = "submitDate" };
                    invoiceFilter.StartPosition = start;
                    invoiceFilter.StartPositionSpecified = true;
                    // The requested size shrinks to the rows still missing in the slice.
                    invoiceFilter.Count = Math.Min(cnt, count - transferred);
                    invoiceFilter.CountSpecified = true;

                    Native.GetInvoicesResponse response = null;
                    try
                    {
                        response = OpenAndGetInvoiceService(i).getSubmittedList(request);
                    }
                    catch (TimeoutException e)
                    {
                        cnt /= 2;
                        if (cnt < MinRowCountPerCall)
                        {
                            cnt = MinRowCountPerCall;

                            failCount++;

                            if (failCount == MaxFailCount)
                            {
                                throw e;
                            }
                        }

                        continue;
                    }
                    CheckStatus(response.Status);

                    int responseCount;
                    if (response.InvoiceListElement != null)
                    {
                        foreach (var rec in response.InvoiceListElement)
                        {
                            var row = new InvoiceListRow(this, rec);
                            invoicesList.Add(row);
                        }
                        responseCount = response.InvoiceListElement.Length;
                    }
                    else
                    {
                        responseCount = 0;
                    }

                    // An empty page ends the slice.
                    if (responseCount == 0)
                        break;

                    start += responseCount;
                    transferred += responseCount;

                    if (failCount == 0)
                    {
                        cnt = Math.Min(RowCountPerCall, cnt + 50);
                    }
                    else
                    {
                        failCount = 0;
                    }
                    
                } while (transferred < count);
            }, TaskCreationOptions.LongRunning);

            return invoicesList;
        }

        /// <summary>
        /// Splits the number into a one-character series and the rest; for example, "A12345" gives
        /// series "A" and number "12345". It then fetches the document on slot 0. A null or empty
        /// number reaches Substring on an empty string and throws ArgumentOutOfRangeException.
        /// </summary>
        public String GetDocByInvoiceNumber(string InvoiceNumber)
        {
            if (InvoiceNumber == null) InvoiceNumber = string.Empty;

            var login = OpenAndGetLoginResponse(0);
            GetDocByInvoiceNumberRequest request = new GetDocByInvoiceNumberRequest
            {
                AuthToken = login.AuthToken,
                InvoiceNumber = new Native.InvoiceNumber
                {
                    Series = InvoiceNumber.Substring(0, 1),
                    Number = InvoiceNumber.Substring(1),
                }
            };

            var response = InvoiceService.getDocByInvoiceNumber(request);
            
            CheckStatus(response.Status);

            // The document bytes are decoded as UTF-8 and returned unparsed. ParseInvoiceDoc can
            // turn the text into SignedData.
            return Encoding.UTF8.GetString(response.Doc);
        }

        /// <summary>
        /// Built on first use in the invoice definitions namespace and then shared by all
        /// instances.
        /// </summary>
        private static XmlSerializer _SignedDataSerializer;
        private static XmlSerializer SignedDataSerializer
        {
            get
            {
                if (_SignedDataSerializer == null)
                {
                    _SignedDataSerializer = new XmlSerializer(typeof(SignedData), "http://www.taxservice.am/tp3/invoice/definitions");

                }
                return _SignedDataSerializer;
            }
        }

        /// <summary>
        /// Null or empty input returns null. Other text must deserialize to SignedData in that
        /// namespace, or the serializer throws InvalidOperationException.
        /// </summary>
        public SignedData ParseInvoiceDoc(string xml)
        {
            if (string.IsNullOrEmpty(xml)) return null;
            using (var reader = new StringReader(xml))
            {
                return (SignedData)SignedDataSerializer.Deserialize(reader);
            }
        }

        /// <summary>
        /// Looks up a taxpayer using slot 0's token. A status code of "11" returns null instead of
        /// throwing, while any other failing status throws through CheckStatus. Tin is sent as
        /// given, null included.
        /// </summary>
        public TINInfo GetTINInfo(string Tin)
        {
            var login = OpenAndGetLoginResponse(0);
            GetTaxpayerInfoRequest request = new GetTaxpayerInfoRequest
            {
                AuthToken = login.AuthToken,
                TIN = Tin,
            };
            var response = InvoiceService.getTaxpayerInfo(request);
            if (response.Status.Code == "11")
            {
                return null;
            }
            CheckStatus(response.Status);

            return new TINInfo(this, response.TaxpayerInfo, Tin);
        }

        /// <summary>
        /// Reads the TIN's draft index and returns one row for each line that
        /// InvoiceDraftListRow.Parse accepts. Lines it turns into null are skipped. The draft
        /// directory and its .index file must exist, or TaxServiceException is thrown.
        /// </summary>
        public InvoiceDraftListRow[] GetInvoicesDraft(string Tin)
        {
            if (Tin == null) Tin = string.Empty;
            string index = GetInvoicesDraftIndexFile(Tin);
            List<InvoiceDraftListRow> invoices = new List<InvoiceDraftListRow>();
            foreach (var line in File.ReadAllLines(index))
            {
                var row = InvoiceDraftListRow.Parse(this, line);
                if (row != null)
                {
                    invoices.Add(row);
                }
            }
            return invoices.ToArray();
        }

        /// <summary>
        /// Scans the index for the first parsed row whose Id equals id, and returns null when none
        /// matches. A null id becomes empty and so matches only a row with an empty Id.
        /// </summary>
        public InvoiceDraftListRow GetInvoiceDraft(string Tin, string id)
        {
            if (Tin == null) Tin = string.Empty;
            if (id == null) id = string.Empty;
            string index = GetInvoicesDraftIndexFile(Tin);
            foreach (var line in File.ReadAllLines(index))
            {
                var row = InvoiceDraftListRow.Parse(this, line);
                if (row != null && row.Id == id)
                {
                    return row;
                }
            }
            return null;
      }

        /// <summary>
        /// Returns the raw text of &lt;id&gt;.txt in the TIN's draft directory. With throwException
        /// true, a missing directory or file throws TaxServiceException.
        /// </summary>
        public string GetInvoiceDocDraft(string Tin, string id, bool throwException = true)
        {
            var file = GetInvoiceDraftFile(Tin, id, throwException);
            return File.ReadAllText(file);
        }

        /// <summary>
        /// Lazily built serializer for Invoice drafts in the same namespace, shared by all
        /// instances.
        /// </summary>
        private static XmlSerializer _InvoiceSerializer;
        private static XmlSerializer InvoiceSerializer
        {
            get
            {
                if (_InvoiceSerializer == null)
                {
                    _InvoiceSerializer = new XmlSerializer(typeof(Invoice), "http://www.taxservice.am/tp3/invoice/definitions");

                }
                return _InvoiceSerializer;
            }
        }

        /// <summary>
        /// Inverse of InvoiceDocDraftToString; null or empty text gives null.
        /// </summary>
        public Invoice ParseInvoiceDocDraft(string xml)
        {
            if (string.IsNullOrEmpty(xml)) return null;
            using (var reader = new StringReader(xml))
            {
                return (Invoice)InvoiceSerializer.Deserialize(reader);
            }
        }

        /// <summary>
        /// Serializes an invoice draft to a string. Because the writer targets a StringWriter, the
        /// XML declaration names UTF-16. NewLineChars makes line breaks inside written text come
        /// out as a bare LF.
        /// </summary>
        public string InvoiceDocDraftToString(Invoice invoice)
        {
            string xml = "";

            using (StringWriter textWriter = new StringWriter())
            {
                XmlWriterSettings xwsettings = new XmlWriterSettings
                {
                    NewLineChars = "\n",
                };
                using (XmlWriter xmlWriter = XmlWriter.Create(textWriter, xwsettings))
                {
                    InvoiceSerializer.Serialize(xmlWriter, invoice);
                    xml = textWriter.ToString();
                }
            }

            return xml;
        }

        /// <summary>
        /// Stores a new draft. It gives the row a fresh 32-hex-digit Id in Guid "N" format, writes
        /// the XML to &lt;Id&gt;.txt, then appends the row text plus CRLF to .index. The index must
        /// already exist, so the first draft for a TIN needs a prepared directory. The body is
        /// written before the index line, so a failure between the two leaves an unlisted file
        /// rather than an entry without a body.
        /// </summary>
        public string AddInvoiceDraft(string Tin, InvoiceDraftListRow row, string xml)
        {
            if (Tin == null) Tin = string.Empty;
            string index = GetInvoicesDraftIndexFile(Tin);
            // The row passed in is changed in place, so the caller sees the new Id on its own
            // object as well as in the return value.
            row.Id = Guid.NewGuid().ToString("N");
            string newline = row.ToString();

            File.WriteAllText(Path.Combine(GetInvoicesDraftDirectory(Tin), row.Id + ".txt"), xml);
            File.AppendAllText(index, newline+"\r\n");
            return row.Id;
        }

        /// <summary>
        /// Removes the first index line whose parsed Id equals id and rewrites the index, then
        /// deletes &lt;id&gt;.txt if it exists. A missing index throws before anything is deleted,
        /// while an unknown id or a missing body file is ignored. Lines that do not parse are kept
        /// as they are.
        /// </summary>
        public void DeleteInvoiceDraft(string Tin, string id)
        {
            if (Tin == null) Tin = string.Empty;
            string index = GetInvoicesDraftIndexFile(Tin);
            string[] all = File.ReadAllLines(index);
            int i;
            bool bFound = false;
            for (i = 0; i < all.Length; i++)
            {
                InvoiceDraftListRow row = InvoiceDraftListRow.Parse(this, all[i]);
                if (row != null && row.Id == id)
                {
                    bFound = true;
                    break;
                }
            }
            if (bFound)
            {
                string[] newcont = new string[all.Length - 1];
                if (i > 0) Array.Copy(all, 0, newcont, 0, i);
                if (i < all.Length - 1) Array.Copy(all, i + 1, newcont, i, all.Length - i - 1);
                // WriteAllLines ends each line with Environment.NewLine, which on Windows matches
                // the CRLF that AddInvoiceDraft appends.
                File.WriteAllLines(index, newcont);
            }

            // With throwException false, a missing directory or file comes back as an empty string
            // and the delete is skipped.
            string invoiceDraftFile = GetInvoiceDraftFile(Tin, id, false);

            if (!string.IsNullOrEmpty(invoiceDraftFile))
            {
                File.Delete(invoiceDraftFile);
            }
    }

        /// <summary>
        /// Resolves &lt;id&gt;.txt in the TIN's draft directory. Depending on throwException, a
        /// missing directory or file either throws TaxServiceException or returns an empty string.
        /// </summary>
        private static string GetInvoiceDraftFile(string Tin, string id, bool throwException)
        {
            string dir = GetInvoicesDraftDirectory(Tin);
            if (!Directory.Exists(dir))
            {
                if (throwException)
                {
                    throw new TaxServiceException(String.Format("Directory {0} does not exist", dir));
                }

                return "";
            }
   
            string file = Path.Combine(dir, id + ".txt");
            if (!File.Exists(file))
            {
                if (throwException)
                {
                    throw new TaxServiceException(String.Format("File {0} does not exist", file));
                }

                return "";
            }

            return file;
        }

        /// <summary>
        /// The drafts live beside the common desktop, not inside it. With the desktop at
        /// C:\Users\Public\Desktop, the directory is
        /// C:\Users\Public\tp3\drafts\einvoicing\&lt;tin&gt;.
        /// </summary>
        private static string GetInvoicesDraftDirectory(string tin)
        {
            // windows7 like
            var dir = new DirectoryInfo(GetCommonDesktopDirectory());

            return Path.Combine(dir.Parent.FullName, "tp3", "drafts", "einvoicing", tin);
        }

        /// <summary>
        /// Returns the path of the TIN's .index file and throws TaxServiceException when the
        /// directory or the file is missing. It never creates either one.
        /// </summary>
        private static string GetInvoicesDraftIndexFile(string Tin)
        {
            string dir = GetInvoicesDraftDirectory(Tin);
            if (!Directory.Exists(dir))
            {
                throw new TaxServiceException(String.Format("Directory {0} does not exist", dir));
            }
            string file = Path.Combine(dir, ".index");
            if (!File.Exists(file))
            {
                throw new TaxServiceException(String.Format("File {0} does not exist", file));
            }
            return file;
        }

        /// <summary>
        /// Accounting-document counterpart of AddInvoiceDraft under the accdoc drafts directory. It
        /// likewise overwrites row.Id and needs an existing .index.
        /// </summary>
        public string AddAccDocDraft(string Tin, AccDocDraftListRow row, string xml)
        {
            if (Tin == null) Tin = string.Empty;
            string index = GetAccDocDraftIndexFile(Tin);
            row.Id = Guid.NewGuid().ToString("N");
            string newline = row.ToString();

            File.WriteAllText(Path.Combine(GetAccDocDraftDirectory(Tin), row.Id + ".txt"), xml);
            File.AppendAllText(index, newline+"\r\n");
            return row.Id;
        }

        /// <summary>
        /// Same base as the invoice drafts, but under drafts\accdoc\&lt;tin&gt;.
        /// </summary>
        private static string GetAccDocDraftDirectory(string tin)
        {
            // windows7 like
            var dir = new DirectoryInfo(GetCommonDesktopDirectory());

            return Path.Combine(dir.Parent.FullName, "tp3", "drafts", "accdoc", tin);
        }

        /// <summary>
        /// GetFolderPath returns an empty string for a special folder the platform lacks, and that
        /// case falls back to the user's desktop.
        /// </summary>
        private static string GetCommonDesktopDirectory()
        {
            // Mono names no common desktop: there the user's desktop stands for it.
            string dir = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory);
            return dir != "" ? dir : Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);
        }

        /// <summary>
        /// Accounting-document version of GetInvoicesDraftIndexFile, with the same exceptions.
        /// </summary>
        private static string GetAccDocDraftIndexFile(string Tin)
        {
            string dir = GetAccDocDraftDirectory(Tin);
            if (!Directory.Exists(dir))
            {
                throw new TaxServiceException(String.Format("Directory {0} does not exist", dir));
            }
            string file = Path.Combine(dir, ".index");
            if (!File.Exists(file))
            {
                throw new TaxServiceException(String.Format("File {0} does not exist", file));
            }
            return file;
        }


        // http://ews.taxservice.am:80/taxsystem-fe-ws/taxpayer/accDocService
        [ComVisible(false)]
        private AccountingDocumentServicePortTypeClient AccDocService
        {
            // Logs slot 0 in again when its login channel is closed and reopens slot 0's
            // accounting-document channel if needed. All one-connection accounting-document calls
            // use it.
            get
            {
                OpenAndGetLoginResponse(0);
                if (innerAccDocServices[0] == null || innerAccDocServices[0].State != CommunicationState.Opened)
                {
                    EndpointAddress accDocServiceEndpoint = new EndpointAddress(serviceBaseAddress + "accDocService");
                    AccountingDocumentServicePortTypeClient service = new AccountingDocumentServicePortTypeClient(basicHttpBinding, accDocServiceEndpoint);
                    service.Open();
                    innerAccDocServices[0] = service;
                }
                return innerAccDocServices[0];
            }
        }

        /// <summary>
        /// COM entry point for received accounting documents. Only submit dates filter here, given
        /// as DateStart and DateEnd with their flags. Everything else, including the
        /// many-connection branch for bExecuteAsync true, follows the invoice entry points.
        /// </summary>
        public GetAccDocsResponseCOM GetReceivedAccDocs(DateTime DateStart, bool DateStartSpecified,
                DateTime DateEnd, bool DateEndSpecified,
                string SupplierTin = "", string SupplierName = "", string AccDocSerialNumber = "",
                int AdjustingType = (int)Native.AdjustingType.ORIGINAL, bool AdjustingTypeSpecified = false,
                bool ResignNeeded = false, bool bExecuteAsync = false)
        {
            if (SupplierTin == null) SupplierTin = string.Empty;
            if (SupplierName == null) SupplierName = string.Empty;
            if (AccDocSerialNumber == null) AccDocSerialNumber = string.Empty;

            var submitDateStart = DateStartSpecified ? (DateTime?)DateStart : null;
            var submitDateEnd = DateEndSpecified ? (DateTime?)DateEnd : null;
            var adjustingType = AdjustingTypeSpecified ? (int?)AdjustingType : null;


            if (!bExecuteAsync)
            {
                var response = GetReceivedAccDocs(submitDateStart, submitDateEnd,
                                              SupplierTin, SupplierName, AccDocSerialNumber,
                                              adjustingType, ResignNeeded);
                return new GetAccDocsResponseCOM(response.AccDocs.ToArray(), response.RowCountMismatch);
            }
            else
            {
                var response = GetReceivedAccDocsViaManyConnection(submitDateStart, submitDateEnd,
                                               SupplierTin, SupplierName, AccDocSerialNumber,
                                                adjustingType, ResignNeeded);
                return new GetAccDocsResponseCOM(response.ToArray(), false);
            }
        }

        /// <summary>
        /// One-connection listing of received accounting documents on slot 0. It uses the same
        /// timeout halving, growth by 50 and duplicate detection as the invoice listings, keyed
        /// here by AccDocNumber.
        /// </summary>
        [ComVisible(false)]
        public GetAccDocsResponse GetReceivedAccDocs(DateTime? DateStart, DateTime? DateEnd,
                string SupplierTin = "", string SupplierName = "", string AccDocNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            AccDocFilter accDocFilter = GetAccDocFilter(DateStart, DateEnd,
                                                         SupplierTin, SupplierName, AccDocNumber,
                                                         AdjustingType, ResignNeeded);

            List<AccDocListRow> accDocList = new List<AccDocListRow>();
            HashSet<string> accDocNumbers = new HashSet<string>();

            var login = OpenAndGetLoginResponse(0);
            GetAccDocsRequest request = new GetAccDocsRequest
            {
                AuthToken = login.AuthToken,
                AccDocFilter = accDocFilter,
            };

            int start = 0;
            int i; int cnt = RowCountPerCall;
            var rowCountMismatch = false;
            var transferred = false;
            bool shouldContinue;
            int failCount = 0;
            OnTransfer(start, ref transferred);
            if (!transferred)
                do
                {
                    accDocFilter.SortCondition = new SortCondition { SortAsc = true, SortBy = "submitDate" };
                    accDocFilter.StartPosition = start;
                    accDocFilter.StartPositionSpecified = true;
                    accDocFilter.Count = cnt;
                    accDocFilter.CountSpecified = true;
                    Native.GetAccDocsResponse response = null;
                    try
                    {
                        // A timeout leaves start unchanged, so the retry asks for the same
                        // position with a smaller page.
                        response = AccDocService.getAccDocReceivedList(request);
                    }
                    catch (TimeoutException e)
                    {
                        cnt /= 2;
                        if (cnt < MinRowCountPerCall)
                        {
                            cnt = MinRowCountPerCall;
                            failCount++;
                            if (failCount == MaxFailCount)
                            {
                                throw e;
                            }
                        }
                        shouldContinue = true;
                        continue;
                    }

                    CheckStatus(response.Status);

                    if (response.AccDocListElement != null)
                    {
                        foreach (var rec in response.AccDocListElement)
                        {
                            var row = new AccDocListRow(this, rec);

                            if (accDocNumbers.Add(row.AccDocNumber))
                            {
                                accDocList.Add(row);
                            }
                            else
                            {
                                rowCountMismatch = true;
                            }
                        }
                        i = response.AccDocListElement.Length;
                    }
                    else
                    {
                        i = 0;
                    }

                    start += i;

                    OnTransfer(start, ref transferred);

                    // Example: with RowCountPerCall 1000 and no timeouts, 2350 rows arrive in
                    // pages of 1000, 1000 and 350, and the short last page stops the loop.
                    shouldContinue = i == cnt && !transferred;
                    if (failCount == 0)
                    {
                        cnt = Math.Min(RowCountPerCall, cnt + 50);
                    }
                    else
                    {
                        failCount = 0;
                    }

                } while (shouldContinue);

            return new GetAccDocsResponse(accDocList, rowCountMismatch);
        }

        /// <summary>
        /// Builds the accounting-document filter. ResignNeeded alone short-circuits, and DateStart
        /// and DateEnd become the submit-date bounds. At most one of SupplierTin, SupplierName and
        /// AccDocNumber may be non-blank, otherwise TaxServiceException is thrown. There are no
        /// supply dates, so dates never conflict with text criteria.
        /// </summary>
        private AccDocFilter GetAccDocFilter(DateTime? DateStart, DateTime? DateEnd,
                string SupplierTin = "", string SupplierName = "", string AccDocNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            AccDocFilter accDocFilter = new AccDocFilter();

            if (ResignNeeded)
            {
                accDocFilter.ResignNeededSpecified = ResignNeeded;
                accDocFilter.ResignNeeded = ResignNeeded;
                return accDocFilter;
            }

            if (DateStart.HasValue)
            {
                accDocFilter.SubmitDateStart = DateStart.Value;
                accDocFilter.SubmitDateStartSpecified = true;
            }
            else
            {
                accDocFilter.SubmitDateStartSpecified = false;
            }

            if (DateEnd.HasValue)
            {
                accDocFilter.SubmitDateEnd = DateEnd.Value;
                accDocFilter.SubmitDateEndSpecified = true;
            }
            else
            {
                accDocFilter.SubmitDateEndSpecified = false;
            }

            if (!string.IsNullOrWhiteSpace(SupplierTin))
            {
                if (string.IsNullOrWhiteSpace(SupplierName) && string.IsNullOrWhiteSpace(AccDocNumber))
                    accDocFilter.SupplierTin = SupplierTin;
                else
                    throw new TaxServiceException("Too many arguments");
            }
            else if (!string.IsNullOrWhiteSpace(SupplierName))
            {
                if (string.IsNullOrWhiteSpace(AccDocNumber))
                    accDocFilter.SupplierName = SupplierName;
                else
                    throw new TaxServiceException("Too many arguments");
            }
            else if (!string.IsNullOrWhiteSpace(AccDocNumber))
            {
                accDocFilter.AccDocNumber = AccDocNumber;
            }

            if (AdjustingType.HasValue)
            {
                accDocFilter.AdjustingType = AdjustingType.Value;
                accDocFilter.AdjustingTypeSpecified = true;
            }
            else
            {
                accDocFilter.AdjustingTypeSpecified = false;
            }

            return accDocFilter;
        }

        /// <summary>
        /// Parallel fetch of received accounting documents. It uses the same count-then-slice
        /// scheme, the 2000-row single-task threshold and the final disposal as the invoice
        /// versions.
        /// </summary>
        private List<AccDocListRow> GetReceivedAccDocsViaManyConnection(DateTime? DateStart, DateTime? DateEnd,
                string SupplierTin = "", string SupplierName = "", string AccDocSerialNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            cts = new CancellationTokenSource();

            AccDocFilter[] accDocFilter = new AccDocFilter[ThreadCount];

            // Evaluating AccDocService first makes sure slot 0 is logged in with an open
            // accounting-document channel before the count call.
            int totalAccDocCount = (int)GetAccDocCount(AccDocService.getAccDocReceivedListCount, DateStart, DateEnd,
                                                           SupplierTin, SupplierName, AccDocSerialNumber,
                                                           AdjustingType, ResignNeeded);
            bool isSmallDataSet = false;
            if (totalAccDocCount < 2000)
            {
                isSmallDataSet = true;
            }

            if (isSmallDataSet)
            {
                accDocFilter[ThreadCount - 1] = GetAccDocFilter(DateStart, DateEnd,
                                                   SupplierTin, SupplierName, AccDocSerialNumber,
                                                   AdjustingType, ResignNeeded);
            }
            else
            {
                for (int i = 0; i < ThreadCount; i++)
                {
                    accDocFilter[i] = GetAccDocFilter(DateStart, DateEnd,
                                                   SupplierTin, SupplierName, AccDocSerialNumber,
                                                   AdjustingType, ResignNeeded);
                }
            }

            Task<List<AccDocListRow>>[] tasks = new Task<List<AccDocListRow>>[ThreadCount];
            // count is the per-task slice length. Integer division leaves up to ThreadCount - 1
            // extra rows for the last task.
            int count = totalAccDocCount / ThreadCount;
            int last_check_point = 0;
            if (!isSmallDataSet)
            {
                for (int i = 0; i < ThreadCount - 1; i++)
                {
                    int index = i;
                    int start = index * count;
                    last_check_point += count;

                    tasks[i] = GetReceivedAccDocsAsync(accDocFilter[index], index, start, count);
                    tasks[i].ContinueWith(t =>
                    {
                        if (t.IsFaulted)
                        {
                            cts.Cancel();
                        }
                    });
                }
            }
            count = totalAccDocCount - last_check_point;

            tasks[ThreadCount - 1] = GetReceivedAccDocsAsync(accDocFilter[ThreadCount - 1], ThreadCount - 1, last_check_point, count);
            tasks[ThreadCount - 1].ContinueWith(t =>
            {
                if (t.IsFaulted)
                {
                    cts.Cancel();
                }
            });

            try
            {
                if (isSmallDataSet)
                {
                    tasks[ThreadCount - 1].Wait();
                }
                else
                {
                    Task.WaitAll(tasks);
                }
            }
            catch (AggregateException e)
            {
                foreach (var v in e.InnerExceptions)
                    if (!(v is TaskCanceledException))
                        throw v;
            }

            // Disposal also happens when every task failure was a cancellation, since only other
            // exceptions leave the method early.
            Dispose();

            List<AccDocListRow> accDocList = new List<AccDocListRow>();

            if (isSmallDataSet)
            {
                accDocList = tasks[ThreadCount - 1].Result;
            }
            else
            {
                for (int i = 0; i < ThreadCount; i++)
                {
                    accDocList.AddRange(tasks[i].Result);
                }
            }
            return accDocList;
        }

        /// <summary>
        /// Slice worker for received accounting documents, using slot i's own login and
        /// accounting-document channel. Its paging, timeout and cancellation rules match
        /// GetReceivedInvoicesAsync.
        /// </summary>
        private async Task<List<AccDocListRow>> GetReceivedAccDocsAsync(AccDocFilter accDocFilter, int i, int start, int count)
        {
            List<AccDocListRow> accDocList = new List<AccDocListRow>();

            GetAccDocsRequest request = new GetAccDocsRequest
            {
                AuthToken = OpenAndGetLoginResponse(i).AuthToken,
                AccDocFilter = accDocFilter,
            };

            int cnt = RowCountPerCall;
            int transferred = 0;
            int failCount = 0;
            await Task.Factory.StartNew(() =>
            {
                do
                {
                    cts.Token.ThrowIfCancellationRequested();

                    accDocFilter.SortCondition = new SortCondition { SortAsc = true, SortBy = "submitDate" };
                    accDocFilter.StartPosition = start;
                    accDocFilter.StartPositionSpecified = true;
                    // The last request of a slice is trimmed. With count 1200 and a page of 1000,
                    // the second request asks for 200.
                    accDocFilter.Count = Math.Min(cnt, count - transferred);
                    accDocFilter.CountSpecified = true;

                    Native.GetAccDocsResponse response = null;
                    try
                    {
                        response = OpenAndGetAccDocService(i).getAccDocReceivedList(request);
                    }
                    catch (TimeoutException e)
                    {
                        cnt /= 2;
                        if (cnt < MinRowCountPerCall)
                        {
                            cnt = MinRowCountPerCall;

                            failCount++;

                            if (failCount == MaxFailCount)
                            {
                                throw e;
                            }
                        }

                        continue;
                    }
                    CheckStatus(response.Status);

                    int responseCount;
                    if (response.AccDocListElement != null)
                    {
                        foreach (var rec in response.AccDocListElement)
                        {
                            var row = new AccDocListRow(this, rec);
                            accDocList.Add(row);
                        }
                        responseCount = response.AccDocListElement.Length;
                    }
                    else
                    {
                        responseCount = 0;
                    }

                    // Stopping on an empty page keeps a slice from requesting the same position
                    // again and again.
                    if (responseCount == 0)
                        break;

                    start += responseCount;
                    transferred += responseCount;

                    if (failCount == 0)
                    {
                        cnt = Math.Min(RowCountPerCall, cnt + 50);
                    }
                    else
                    {
                        failCount = 0;
                    }
                    
                } while (transferred < count);
            }, TaskCreationOptions.LongRunning);

            return accDocList;
        }


        /// <summary>
        /// Count operation shared by the received and submitted accounting-document paths.
        /// </summary>
        private delegate GetAccDocListCountResponse GetAccDocCountFunc(GetAccDocsRequest request);

        /// <summary>
        /// Counts matching documents with a filter built from the listing criteria and slot 0's
        /// token. The callers narrow the long result to int.
        /// </summary>
        private long GetAccDocCount(GetAccDocCountFunc func, DateTime? DateS, DateTime? DateE,
                                                   string SupplierTin = "", string SupplierName = "", string AccDocSerialNumber = "",
                                                   int? AdjustingType = null, bool ResignNeeded = false)
        {
            AccDocFilter accDocFilter = GetAccDocFilter(DateS, DateE,
                                                         SupplierTin, SupplierName, AccDocSerialNumber,
                                                         AdjustingType, ResignNeeded);
            var login = OpenAndGetLoginResponse(0);
            GetAccDocsRequest request = new GetAccDocsRequest
            {
                AuthToken = login.AuthToken,
                AccDocFilter = accDocFilter,
            };

            return func(request).Count;
        }

        /// <summary>
        /// COM entry point for submitted accounting documents. The buyer arguments follow the same
        /// path as the supplier ones of the received variant.
        /// </summary>
        public GetAccDocsResponseCOM GetSubmittedAccDocs(DateTime DateStart, bool DateStartSpecified,
                DateTime DateEnd, bool DateEndSpecified,
                string BuyerTin = "", string BuyerName = "", string AccDocSerialNumber = "",
                int AdjustingType = (int)Native.AdjustingType.ORIGINAL, bool AdjustingTypeSpecified = false, bool ResignNeeded = false,
                bool bExecuteAsync = false)
        {
            if (BuyerTin == null) BuyerTin = string.Empty;
            if (BuyerName == null) BuyerName = string.Empty;
            if (AccDocSerialNumber == null) AccDocSerialNumber = string.Empty;

            var submitDateStart = DateStartSpecified ? (DateTime?)DateStart : null;
            var submitDateEnd = DateEndSpecified ? (DateTime?)DateEnd : null;
            var adjustingType = AdjustingTypeSpecified ? (int?)AdjustingType : null;


            if (!bExecuteAsync)
            {
                var response = GetSubmittedAccDocs(submitDateStart, submitDateEnd,
                                              BuyerTin, BuyerName, AccDocSerialNumber,
                                              adjustingType, ResignNeeded);
                return new GetAccDocsResponseCOM(response.AccDocs.ToArray(), response.RowCountMismatch);
            }
            else
            {
                var response = GetSubmittedAccDocsViaManyConnection(submitDateStart, submitDateEnd,
                                               BuyerTin, BuyerName, AccDocSerialNumber,
                                                adjustingType, ResignNeeded);
                return new GetAccDocsResponseCOM(response.ToArray(), false);
            }
        }

        /// <summary>
        /// Submitted-document version of the parallel fetch. Its buyer criteria arrive under
        /// supplier parameter names and end up in the filter's supplier fields.
        /// </summary>
        private List<AccDocListRow> GetSubmittedAccDocsViaManyConnection(DateTime? DateStart, DateTime? DateEnd,
                string SupplierTin = "", string SupplierName = "", string AccDocSerialNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            cts = new CancellationTokenSource();

            AccDocFilter[] accDocFilter = new AccDocFilter[ThreadCount];

            // Slice boundaries come from this count, taken once before any task starts.
            int totalAccDocCount = (int)GetAccDocCount(AccDocService.getAccDocSubmittedListCount, DateStart, DateEnd,
                                                           SupplierTin, SupplierName, AccDocSerialNumber,
                                                           AdjustingType, ResignNeeded);
            bool isSmallDataSet = false;
            if (totalAccDocCount < 2000)
            {
                isSmallDataSet = true;
            }
            if (isSmallDataSet)
            {
                accDocFilter[ThreadCount - 1] = GetAccDocFilter(DateStart, DateEnd,
                                                   SupplierTin, SupplierName, AccDocSerialNumber,
                                                   AdjustingType, ResignNeeded);
            }
            else
            {
                for (int i = 0; i < ThreadCount; i++)
                {
                    accDocFilter[i] = GetAccDocFilter(DateStart, DateEnd,
                                                   SupplierTin, SupplierName, AccDocSerialNumber,
                                                   AdjustingType, ResignNeeded);
                }
            }

            Task<List<AccDocListRow>>[] tasks = new Task<List<AccDocListRow>>[ThreadCount];
            int count = totalAccDocCount / ThreadCount;
            int last_check_point = 0;

            if (!isSmallDataSet)
            {
                for (int i = 0; i < ThreadCount - 1; i++)
                {
                    int index = i;
                    int start = index * count;
                    last_check_point += count;

                    tasks[i] = GetSubmittedAccDocsAsync(accDocFilter[index], index, start, count);
                    tasks[i].ContinueWith(t =>
                    {
                        if (t.IsFaulted)
                        {
                            cts.Cancel();
                        }
                    });
                }
            }
            // Rows left over from the even split go to the last slot.
            count = totalAccDocCount - last_check_point;
            tasks[ThreadCount - 1] = GetSubmittedAccDocsAsync(accDocFilter[ThreadCount - 1], ThreadCount - 1, last_check_point, count);
            tasks[ThreadCount - 1].ContinueWith(t =>
            {
                if (t.IsFaulted)
                {
                    cts.Cancel();
                }
            });

            try
            {
                if (isSmallDataSet)
                {
                    tasks[ThreadCount - 1].Wait();
                }
                else
                {
                    Task.WaitAll(tasks);
                }
            }
            catch (AggregateException e)
            {
                foreach (var v in e.InnerExceptions)
                    if (!(v is TaskCanceledException))
                        throw v;
            }

            Dispose();

            List<AccDocListRow> accDocList = new List<AccDocListRow>();

            if (isSmallDataSet)
            {
                accDocList = tasks[ThreadCount - 1].Result;
            }
            else
            {
                for (int i = 0; i < ThreadCount; i++)
                {
                    accDocList.AddRange(tasks[i].Result);
                }
            }
            return accDocList;
        }

        /// <summary>
        /// Slice worker for submitted accounting documents, with the same paging and stop rules as
        /// the other slice workers.
        /// </summary>
        private async Task<List<AccDocListRow>> GetSubmittedAccDocsAsync(AccDocFilter accDocFilter, int i, int start, int count)
        {
            List<AccDocListRow> accDocList = new List<AccDocListRow>();

            GetAccDocsRequest request = new GetAccDocsRequest
            {
                AuthToken = OpenAndGetLoginResponse(i).AuthToken,
                AccDocFilter = accDocFilter,
            };

            int cnt = RowCountPerCall;
            int transferred = 0;
            int failCount = 0;


            await Task.Factory.StartNew(() =>
            {
                do
                {
                    // The shared token is checked at the top of each page.
                    cts.Token.ThrowIfCancellationRequested();

                    accDocFilter.SortCondition = new SortCondition { SortAsc = true, SortBy = "submitDate" };
                    accDocFilter.StartPosition = start;
                    accDocFilter.StartPositionSpecified = true;
                    accDocFilter.Count = Math.Min(cnt, count - transferred);
                    accDocFilter.CountSpecified = true;

                    Native.GetAccDocsResponse response = null;
                    try
                    {
                        response = OpenAndGetAccDocService(i).getAccDocSubmittedList(request);
                    }
                    catch (TimeoutException e)
                    {
                        cnt /= 2;
                        if (cnt < MinRowCountPerCall)
                        {
                            cnt = MinRowCountPerCall;

                            failCount++;

                            if (failCount == MaxFailCount)
                            {
                                throw e;
                            }
                        }

                        continue;
                    }
                    CheckStatus(response.Status);

                    int responseCount;
                    if (response.AccDocListElement != null)
                    {
                        foreach (var rec in response.AccDocListElement)
                        {
                            var row = new AccDocListRow(this, rec);
                            accDocList.Add(row);
                        }
                        responseCount = response.AccDocListElement.Length;
                    }
                    else
                    {
                        responseCount = 0;
                    }

                    if (responseCount == 0)
                        break;

                    start += responseCount;
                    transferred += responseCount;

                    if (failCount == 0)
                    {
                        cnt = Math.Min(RowCountPerCall, cnt + 50);
                    }
                    else
                    {
                        failCount = 0;
                    }

                } while (transferred < count);
            }, TaskCreationOptions.LongRunning);

            return accDocList;
        }
        /// <summary>
        /// One-connection listing of submitted accounting documents. It has no timeout retry: every
        /// page asks for exactly RowCountPerCall rows, and a timeout reaches the caller. It still
        /// drops duplicate AccDocNumber rows, sets RowCountMismatch, and stops on a short page or a
        /// true cancel from Transferred.
        /// </summary>
        [ComVisible(false)]
        public GetAccDocsResponse GetSubmittedAccDocs(DateTime? DateStart, DateTime? DateEnd,
                string BuyerTin = "", string BuyerName = "", string AccDocSerialNumber = "",
                int? AdjustingType = null, bool ResignNeeded = false)
        {
            AccDocFilter accDocFilter = GetAccDocFilter(DateStart, DateEnd,
                                        BuyerTin, BuyerName, AccDocSerialNumber,
                                        AdjustingType, ResignNeeded);

            List<AccDocListRow> accDocList = new List<AccDocListRow>();
            HashSet<string> accDocNumbers = new HashSet<string>();

            var login = OpenAndGetLoginResponse(0);
            GetAccDocsRequest request = new GetAccDocsRequest
            {
                AuthToken = login.AuthToken,
                AccDocFilter = accDocFilter,
            };

            int start = 0; int i;
            var rowCountMismatch = false;
            var transferred = false;
            OnTransfer(start, ref transferred);
            if (!transferred)
                do
                {
                    accDocFilter.SortCondition = new SortCondition { SortAsc = true, SortBy = "submitDate" };
                    accDocFilter.StartPosition = start;
                    accDocFilter.StartPositionSpecified = true;
                    accDocFilter.Count = RowCountPerCall;
                    accDocFilter.CountSpecified = true;

                    Native.GetAccDocsResponse response = AccDocService.getAccDocSubmittedList(request);
                    CheckStatus(response.Status);

                    if (response.AccDocListElement != null)
                    {
                        foreach (var rec in response.AccDocListElement)
                        {
                            var row = new AccDocListRow(this, rec);
                            if (accDocNumbers.Add(row.AccDocNumber))
                            {
                                accDocList.Add(row);
                            }
                            else
                            {
                                rowCountMismatch = true;
                            }
                        }
                        i = response.AccDocListElement.Length;
                    }
                    else
                    {
                        i = 0;
                    }

                    // start counts every returned row, duplicates included.
                    start += i;

                    OnTransfer(start, ref transferred);

                } while (i == RowCountPerCall && !transferred);

            return new GetAccDocsResponse(accDocList, rowCountMismatch);
        }

        /// <summary>
        /// Fetches an accounting document through the accounting-document service, using the
        /// invoice-number request shape. The first character is the series and the rest the number,
        /// so null or empty input throws ArgumentOutOfRangeException. The bytes are decoded as
        /// UTF-8.
        /// </summary>
        public String GetDocByAccDocNumber(string InvoiceNumber)
        {
            if (InvoiceNumber == null) InvoiceNumber = string.Empty;

            var login = OpenAndGetLoginResponse(0);
            GetDocByInvoiceNumberRequest request = new GetDocByInvoiceNumberRequest
            {
                AuthToken = login.AuthToken,
                InvoiceNumber = new Native.InvoiceNumber
                {
                    Series = InvoiceNumber.Substring(0, 1),
                    Number = InvoiceNumber.Substring(1),
                }
            };

            // Goes through AccDocService, which reopens slot 0's channels if they were closed.
            var response = AccDocService.getDocByInvoiceNumber(request);

            CheckStatus(response.Status);

            return Encoding.UTF8.GetString(response.Doc);
        }

    }

}
