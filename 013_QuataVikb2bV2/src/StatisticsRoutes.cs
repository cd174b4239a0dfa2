/*
 * Exposes the statistics endpoints. Each call builds its URL from the shared client and sends it
 * through the client's Send<T>, so it uses the client's token and base address.
 */
using System.Collections.Generic;
using System.Text;

namespace QuataVik.b2b.V2
{
    public class StatisticsRoutes
    {
        private B2BClient client;

        internal StatisticsRoutes(B2BClient client)
        {
            this.client = client;
        }

        public CommonStatistics GetCommonStatistics()
        {
            StringBuilder uriBuilder = client.CreateURLBuilder("api/v{version}/Statistics/Common");
            // A GET with no body, so the request's ContentLength is 0.
            return client.Send<CommonStatistics>("GET", uriBuilder.ToString(), null);
        }

        public List<OrganizationStatistics> GetOrganizationStatistics(List<string> taxCodes)
        {
            StringBuilder uriBuilder = client.CreateURLBuilder("api/v{version}/Statistics/Organizations");
            // The anonymous object is serialized as {"taxCodes":[...]}. It is never null, so a
            // body is always written, even when the list is null.
            return client.Send<List<OrganizationStatistics>>("POST", uriBuilder.ToString(), new { taxCodes });
        }

    }
}
