using System;
using System.Text;

namespace QuataVik.b2b.V2
{
    /// <summary>
    /// Routetes for manipulate with dropBox service.
    /// </summary>
    public class DropBoxRoutes
    {
        readonly B2BClient client;

        internal DropBoxRoutes(B2BClient client)
        {
            this.client = client;
        }

        /// <summary>
        /// Gets DropBox redirecting Uri.
        /// </summary>
        /// <param name="oauth2State">User account local id.</param>
        /// <returns></returns>
        public Uri GetRedirectUri(string oauth2State)
        {
            // An empty state is rejected as well as null, because an empty path segment would
            // change the route.
            if (string.IsNullOrEmpty(oauth2State)) { throw new ArgumentNullException(nameof(oauth2State)); }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/Account/GetRedirectedUri/{oauth2State}");
            url.AddPathParameterValue("{oauth2State}", oauth2State);

            // The response body is deserialized straight into a Uri, so the server must return a
            // single JSON string.
            return client.Send<Uri>("GET", url.ToString());
        }
    }
}
