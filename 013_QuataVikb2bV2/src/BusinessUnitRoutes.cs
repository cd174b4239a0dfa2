/*
 * Typed wrappers over the business catalog endpoints. Each method asks the shared B2BClient for a
 * URL builder on an api/v{version} template, fills {…} path placeholders or appends a request
 * object as query parameters, and then calls client.Send<T> with the HTTP verb, which returns the
 * deserialized result. Filter overloads reject a null request, id lookups reject 0, and string
 * lookups reject null or empty values, all before any request is made. The two methods that take
 * id lists POST them in a body instead.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace QuataVik.b2b.V2
{
    /// <summary>
    /// References for catalog objects of business side: organizations, sales points, actors, etc.
    /// </summary>
    public class BusinessUnitRoutes
    {
        /// <summary>
        /// The only state: the client that builds URLs and sends requests, set once in the
        /// constructor.
        /// </summary>
        B2BClient client;

        /// <summary>
        /// Internal, so code outside this assembly cannot create the routes object directly.
        /// </summary>
        internal BusinessUnitRoutes(B2BClient client)
        {
            this.client = client;
        }

        public List<Actor> GetActors(ActorRequest request)
        {
            // Only null is rejected; a request whose properties are all default values is still
            // sent.
            if (request is null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            StringBuilder url = this.client.CreateURLBuilder("api/v{version}/Actors");
            // The request object's properties are appended to the URL as the query string.
            url.AddQueryParameter(request);

            return client.Send<List<Actor>>("GET", url.ToString());
        }

        public Actor GetActor(int id)
        {
            // Zero counts as a missing id and throws ArgumentNullException; negative ids are not
            // checked and go through to the server.
            if(id == 0) { throw new ArgumentNullException(nameof(id)); }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/Actors/{id}");

            // Fills the {id} segment, so id 42 gives .../Actors/42.
            url.AddPathParameterValue("{id}", id);

            return client.Send<Actor>("GET", url.ToString());
        }

        public List<ActorCombined> GetActorsCombined(ActorCombinedRequest request)
        {
            if (request is null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            StringBuilder url = this.client.CreateURLBuilder("api/v{version}/ActorsCombined");
            url.AddQueryParameter(request);

            return client.Send<List<ActorCombined>>("GET", url.ToString());
        }

        public ActorCombined GetActorCombined(int id)
        {

            // Same zero-id rule as GetActor.
            if (id == 0) { throw new ArgumentNullException(nameof(id)); }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/ActorsCombined/{id}");

            url.AddPathParameterValue("{id}", id);

            return client.Send<ActorCombined>("GET", url.ToString());
        }

        public List<SalesPoint> GetSalesPoints(SalesPointRequest request)
        {
            if (request is null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/SalesPoints");
            url.AddQueryParameter(request);

            return client.Send<List<SalesPoint>>("GET", url.ToString());
        }
        

        public SalesPoint GetSalesPoint(int id)
        {
            // Same zero-id guard as the other single-item lookups.
            if (id == 0) { throw new ArgumentNullException(nameof(id)); }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/SalesPoints/{id}");

            url.AddPathParameterValue("{id}", id);

            return client.Send<SalesPoint>("GET", url.ToString());
        }
        
        /// <summary>
        /// The id list is sent in a POST body as an object with one property, salesPointIds, rather
        /// than in the query string. Unlike the filter overload, there is no null check here.
        /// </summary>
        public List<SalesPoint> GetSalesPoints(List<int> salesPointIds)
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/SalesPoints/FilteredByIds");

            return client.Send<List<SalesPoint>>("POST", url.ToString(), new { salesPointIds });
        }

        public Dictionary<int, List<Contact>> GetSalesPointContacts(List<int> salesPointIds, AccessLevel accessLevel)
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/SalesPoints/Contacts/{accessLevel}");
            // ToString puts the enum member's name, not its numeric value, into the path segment.
            url.AddPathParameterValue("{accessLevel}", accessLevel.ToString());

            // The same single-property body as GetSalesPoints(List<int>); the reply is read as a
            // map from int key to a list of contacts.
            return client.Send<Dictionary<int, List<Contact>>>("POST", url.ToString(), new { salesPointIds });
        }

        public List<Organization> GetOrganizations(OrganizationRequest request)
        {
            if (request is null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/Organizations");
            url.AddQueryParameter(request);

            return client.Send<List<Organization>>("GET", url.ToString());
        }

        public Organization GetOrganization(string taxCode)
        {
            // Null and empty tax codes both throw; a whitespace-only code passes and goes into the
            // path.
            if (string.IsNullOrEmpty(taxCode)) { throw new ArgumentNullException(nameof(taxCode)); }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/Organizations/ByTaxCode/{taxCode}");

            url.AddPathParameterValue("{taxCode}", taxCode);

            return client.Send<Organization>("GET", url.ToString());
        }
        
        /// <summary>
        /// Takes no filter and returns the whole list the endpoint gives.
        /// </summary>
        public List<Bank> GetBanks()
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Banks");

            return client.Send<List<Bank>>("GET", url.ToString());
        }

        public Bank GetBank(string code)
        {
            // Same null-or-empty guard as GetOrganization.
            if (string.IsNullOrEmpty(code)) { throw new ArgumentNullException(nameof(code)); }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/Banks/{code}");

            url.AddPathParameterValue("{code}", code);

            return client.Send<Bank>("GET", url.ToString());
        }
    }
}
