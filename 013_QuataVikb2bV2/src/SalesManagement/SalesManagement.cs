/*
 * Wraps the sales-management HTTP endpoints of the b2b API. Each public method of
 * SalesManagementRoutes builds a relative URL through the shared B2BClient, fills its path and
 * query placeholders, and hands the verb, URL and optional body to client.Send, returning the
 * deserialized result or nothing. The methods fall into groups for databases, customer
 * synchronization, single customers, customer suggestions and actual routes. Where a method checks
 * its arguments, it does so before any URL is built, so a rejected call sends no request. The
 * internal request classes at the end pair a DBId with a list so that one POST body carries both
 * under fixed JSON names.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using QuataVik.b2b.V2;

namespace QuataVik.b2b.V2.SalesManagement
{
    /// <summary>
    /// Filter body posted by GetCustomers. Name, TaxCode, Passport and Location are left out of the
    /// JSON when null. DBInnerId and IncludeContacts are value types, so they are always written,
    /// as 0 and false when unset.
    /// </summary>
    public class CustomerRequest
    {
        [JsonProperty(PropertyName = "dbInnerId", NullValueHandling = NullValueHandling.Ignore)]
        public int DBInnerId { get; set; }
        [JsonProperty(PropertyName = "name", NullValueHandling = NullValueHandling.Ignore)]
        public string Name { get; set; }
        [JsonProperty(PropertyName = "taxCode", NullValueHandling = NullValueHandling.Ignore)]
        public string TaxCode { get; set; }
        [JsonProperty(PropertyName = "passport", NullValueHandling = NullValueHandling.Ignore)]
        public string Passport { get; set; }
        [JsonProperty(PropertyName = "location", NullValueHandling = NullValueHandling.Ignore)]
        public GeoLocation Location { get; set; }
        [JsonProperty(PropertyName = "includeContacts", NullValueHandling = NullValueHandling.Ignore)]
        public bool IncludeContacts { get; set; }
    }
    /// <summary>
    /// Reply shape of GetCustomersSynchronizationState. Both properties are nullable and neither
    /// ignores nulls, so a field that is absent or null in the reply leaves its property null.
    /// </summary>
    public class CustomerSyncState
    {
        [JsonProperty(PropertyName = "timeSpan")]
        public TimeSpan? TimeSpan { get; set; }
        /// <summary>
        /// Has the same nullable UInt64 type as the TS argument of CustomersSynchronization, which
        /// sends it as dbts.
        /// </summary>
        [JsonProperty(PropertyName = "ts")]
        public UInt64? TS { get; set; }
    }
    public class SalesManagementRoutes
    {
        /// <summary>
        /// The only state the routes share: every method builds its URL and sends through this
        /// client, which is set once in the constructor. Because the constructor is internal, code
        /// outside the assembly cannot create the class.
        /// </summary>
        private B2BClient client;

        internal SalesManagementRoutes(B2BClient client)
        {
            this.client = client;
        }
        public List<Database> GetDatabases()
        {
            // Inside this interpolated string the doubled braces produce a literal {version}
            // placeholder, which is left for the URL builder. The string has no interpolation
            // holes, so the $ prefix changes nothing else.
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Database");
            return client.Send<List<Database>>("GET", _url.ToString());
        }
        /// <summary>
        /// Takes the database id as an int, unlike the customer sync methods, which take DBId as a
        /// string; the Database type carries both a string DBId and an int DBInnerId.
        /// </summary>
        public Database GetDatabase(int DBId)
        {
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Database/{{dbid}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            return client.Send<Database>("GET", _url.ToString());
        }
        public void EditDatabase(int DBId, DatabaseUpdateRequest request)
        {
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Database/{{dbid}}");
            _url.AddPathParameterValue("{dbid}", DBId);

            // Sends the DatabaseUpdateRequest as the PUT body. The non-generic Send is used, so
            // nothing is returned to the caller.
            client.Send("PUT", _url.ToString(), request);
        }
        public void DeleteDatabase(int DBId)
        {
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Database/{{dbid}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            client.Send("DELETE", _url.ToString());
        }
        /// <summary>
        /// A null DBId and an empty DBId both throw ArgumentNullException, before any request is
        /// made. The customer and route sync methods below check DBId the same way.
        /// </summary>
        public TimeSpan? TimeAfterLastCustomersSynchronization(string DBId)
        {
            if (string.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Customer/GetTimeSpanFromLastSyncDate/{{dbid}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            // The declared result is a nullable TimeSpan, so callers must handle null.
            return client.Send<TimeSpan?>("GET", _url.ToString());
        }
        public CustomerSyncState GetCustomersSynchronizationState(string DBId)
        {
            if (string.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Customer/GetLastSyncState/{{dbid}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            return client.Send<CustomerSyncState>("GET", _url.ToString());
        }
        public void UpdateLastSyncDate(string DBId)
        {
            if (string.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Customer/UpdateLastSyncDate/{{dbid}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            // POST with no body: only the DBId in the path says which database's customer sync
            // date is updated.
            client.Send("POST", _url.ToString());
        }
        /// <summary>
        /// Posts the caller's CustomerSyncRow list together with DBId and returns the list of ints
        /// from the reply. An empty list passes the checks; only null is rejected.
        /// </summary>
        public List<int> PrepareCustomersSynchronization(string DBId, List<CustomerSyncRow> TimeStamps)
        {
            if (string.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            if (TimeStamps == null)
            {
                throw new ArgumentNullException("TimeStamps");
            }
            // DBId travels in the body rather than the path, wrapped with the rows in
            // PrepareSynchronizationRequest so they serialize as dbId and timeStamps.
            var request = new PrepareSynchronizationRequest { DBId = DBId, TimeStamps = TimeStamps };
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Customer/PrepareSynchronization");
            return client.Send<List<int>>("POST", _url.ToString(), request);
        }
        /// <summary>
        /// Uploads customers for one database. An empty list is allowed. TS may be null and is
        /// copied unchanged into DBTS.
        /// </summary>
        public void CustomersSynchronization(string DBId, List<Customer> customers, UInt64? TS)
        {
            if (string.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            if (customers == null)
            {
                throw new ArgumentNullException("customers");
            }
            var request = new CustomersSynchronizationRequest { DBId = DBId, Entities = customers, DBTS = TS };
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Customer/Synchronization");
            client.Send("POST", _url.ToString(), request);
        }
        /// <summary>
        /// Sends the CustomerRequest filter as a POST body rather than as query parameters. A null
        /// filter is rejected.
        /// </summary>
        public List<Customer> GetCustomers(CustomerRequest customerRequest)
        {
            if (customerRequest == null)
            {
                throw new ArgumentNullException("customerRequest");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Customer");
            return client.Send<List<Customer>>("POST", _url.ToString(), customerRequest);
        }
        public Customer GetCustomer(int innerId)
        {
            // Zero is refused with ArgumentNullException before any request is made; negative ids
            // are not checked.
            if (innerId == 0)
            {
                throw new ArgumentNullException("innerId");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Customer/{{innerId}}");
            _url.AddPathParameterValue("{innerId}", innerId);
            return client.Send<Customer>("GET", _url.ToString());
        }
        public List<CustomerSuggestion> GetCustomerSuggestions(string DBId, bool includeAll = false)
        {
            if (String.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Suggestion/{{dbid}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            // The anonymous object's property takes the parameter's name, so the query key is
            // includeAll.
            _url.AddQueryParameter(new { includeAll });
            return client.Send<List<CustomerSuggestion>>("GET", _url.ToString());
        }
        /// <summary>
        /// Works like GetCustomerSuggestions but addresses one suggestion. Only DBId is checked
        /// here; id is not.
        /// </summary>
        public CustomerSuggestion GetCustomerSuggestion(string DBId, int id, bool includeAll = false)
        {
            if (String.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Suggestion/{{dbid}}/{{id}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            _url.AddPathParameterValue("{id}", id);
            _url.AddQueryParameter(new { includeAll });
            return client.Send<CustomerSuggestion>("GET", _url.ToString());
        }
        public void StoreCustomerSuggestion(CustomerSuggestion suggestion)
        {
            if (suggestion == null)
            {
                throw new ArgumentNullException("suggestion");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Suggestion");
            client.Send("POST", _url.ToString(), suggestion);
        }
        /// <summary>
        /// A zero id is rejected. The new state alone is the PATCH body, not wrapped in an object.
        /// </summary>
        public void ChangeSuggestionState(int id, AppStateEnum state)
        {
            if (id == 0)
            {
                throw new ArgumentNullException("id");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Suggestion/{{id}}/state");
            _url.AddPathParameterValue("{id}", id);
            client.Send("PATCH", _url.ToString(), state);
        }
        public void DeleteSuggestion(int id)
        {
            // This method has no argument check, so any id, zero included, goes into the path.
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Suggestion/{{id}}");
            _url.AddPathParameterValue("{id}", id);
            client.Send("DELETE", _url.ToString());
        }
        /// <summary>
        /// Routes keep their own last-sync date, read as a nullable DateTime, separate from the
        /// customer sync endpoints.
        /// </summary>
        public DateTime? GetActualRoutesLastSyncDate(string DBId)
        {
            if (string.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Route/GetLastSyncDate/{{dbid}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            return client.Send<DateTime?>("GET", _url.ToString());
        }
        /// <summary>
        /// Uploads actual routes for one database. An empty list is allowed and null is rejected.
        /// Unlike customer sync, no timestamp is sent.
        /// </summary>
        public void ActualRoutesSynchronization(string DBId, List<ActualRoute> Routes)
        {
            if (string.IsNullOrEmpty(DBId))
            {
                throw new ArgumentNullException("DBId");
            }
            if (Routes == null)
            {
                throw new ArgumentNullException("Routes");
            }
            var request = new RoutesSynchronizationRequest { DBId = DBId, Entities = Routes };
            var _url = client.CreateURLBuilder($"/api/v{{version}}/SalesManagement/Route/Synchronization");
            client.Send("POST", _url.ToString(), request);
        }
        /// <summary>
        /// Takes no database id and returns route dates as ActualRouteDate items.
        /// </summary>
        public List<ActualRouteDate> GetActualRoutesDates()
        {
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Route/GetRoutesDates");
            return client.Send<List<ActualRouteDate>>("GET", _url.ToString());
        }
        /// <summary>
        /// Reads the routes of one int-identified database on one date; the DateTime is handed to
        /// the URL builder as a path value.
        /// </summary>
        public List<ActualRoute> GetActualRoutes(int DBId, DateTime date)
        {
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Route/{{dbid}}/{{date}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            _url.AddPathParameterValue("{date}", date);
            return client.Send<List<ActualRoute>>("GET", _url.ToString());
        }
        public void DeleteActualRoutes(int DBId, DateTime date)
        {
            // Uses the same URL template as GetActualRoutes, so only the DELETE verb separates
            // removing routes from reading them.
            var _url = client.CreateURLBuilder($"api/v{{version}}/SalesManagement/Route/{{dbid}}/{{date}}");
            _url.AddPathParameterValue("{dbid}", DBId);
            _url.AddPathParameterValue("{date}", date);
            client.Send("DELETE", _url.ToString());
        }
    }
    
    /// <summary>
    /// These body types have no access modifier at namespace level, so they are internal and hidden
    /// from library users. Here dbId has no null handling, but the callers reject a null or empty
    /// DBId first.
    /// </summary>
    class PrepareSynchronizationRequest
    {
        [JsonProperty(PropertyName = "dbId")]
        public string DBId { get; set; }
        [JsonProperty(PropertyName = "timeStamps", NullValueHandling = NullValueHandling.Ignore)]
        public List<CustomerSyncRow> TimeStamps { get; set; }
    }
    class CustomersSynchronizationRequest
    {
        [JsonProperty(PropertyName = "dbId")]
        public string DBId { get; set; }
        /// <summary>
        /// Unlike entities, DBTS has no NullValueHandling.Ignore, so under Json.NET a null TS is
        /// written as dbts: null instead of being dropped.
        /// </summary>
        [JsonProperty(PropertyName = "dbts")]
        public UInt64? DBTS { get; set; }
        [JsonProperty(PropertyName = "entities", NullValueHandling = NullValueHandling.Ignore)]
        public List<Customer> Entities { get; set; }
    }
    class RoutesSynchronizationRequest
    {
        [JsonProperty(PropertyName = "dbId")]
        public string DBId { get; set; }
        [JsonProperty(PropertyName = "entities", NullValueHandling = NullValueHandling.Ignore)]
        public List<ActualRoute> Entities { get; set; }
    }
}
