/*
 * Read-only lookups of reference lists: regions, cities, districts, dimensions, spheres,
 * classifiers, organization states and legal statuses, calendar data and products. Each method
 * gets a builder for an api/v{version} template from the shared B2BClient, appends parameters
 * either from an anonymous object or from a request object, and returns what client.Send<T>
 * deserializes from a GET. Only GetProducts validates its argument; the other methods send their
 * values without local checks.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace QuataVik.b2b.V2
{
    /// <summary>
    /// References directories.
    /// </summary>
    public class DirectoryRoutes
    {
        /// <summary>
        /// The only state, supplied by the constructor and used by every method for URL building
        /// and sending.
        /// </summary>
        B2BClient client;

        /// <summary>
        /// Internal, so instances come only from code inside this assembly.
        /// </summary>
        internal DirectoryRoutes(B2BClient client)
        {
            this.client = client;
        }

        /// <summary>
        /// Returns a list of all administrative regions.
        /// </summary>
        /// <returns></returns>
        public List<string> GetRegions()
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/Regions");

            return client.Send<List<string>>("GET", url.ToString());
        }

        /// <summary>
        /// Returns a list of cities in the administrative region.
        /// </summary>
        /// <param name="region">Administrative region.</param>
        /// <returns></returns>
        public List<string> GetCities(string region = "")
        {
            // With the default argument, an empty region is passed to AddQueryParameter like any
            // other value; nothing here skips or checks it.
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/Cities");
            url.AddQueryParameter(new { region });

            return client.Send<List<string>>("GET", url.ToString());
        }
        
        public List<string> GetDistricts(
            string region = "",
            string city = "")
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/Districts");
            // The anonymous object's property names, region and city, become the query parameter
            // names.
            url.AddQueryParameter(new { region, city });

            return client.Send<List<string>>("GET", url.ToString());
        }
        
        /// <summary>
        /// Dimensions and spheres share the IdName shape and differ only by endpoint.
        /// </summary>
        public List<IdName> GetDimensions()
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/Dimensions");

            return client.Send<List<IdName>>("GET", url.ToString());
        }
        
        public List<IdName> GetSpheres()
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/Spheres");

            return client.Send<List<IdName>>("GET", url.ToString());
        }
        
        public List<Classifier> GetClassifiers()
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/Classifiers");

            return client.Send<List<Classifier>>("GET", url.ToString());
        }

        /// <summary>
        /// States come back as int-keyed pairs, while both legal-status lists use string keys.
        /// </summary>
        public List<KeyValuePair<int, string>> GetOrganizationStates()
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/OrganizationStates");

            return client.Send<List<KeyValuePair<int, string>>>("GET", url.ToString());
        }
        public List<KeyValuePair<string, string>> GetOrganizationLegalStatuses()
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/OrganizationLegalStatuses");

            return client.Send<List<KeyValuePair<string, string>>>("GET", url.ToString());
        }
        /// <summary>
        /// Same shape as GetOrganizationLegalStatuses, read from a separate endpoint.
        /// </summary>
        public List<KeyValuePair<string, string>> GetOrganizationShortLegalStatuses()
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Directories/OrganizationShortLegalStatuses");

            return client.Send<List<KeyValuePair<string, string>>>("GET", url.ToString());
        }

        /// <summary>
        /// Year is UInt16, so a negative year cannot be passed. Country and year are both sent as
        /// query parameters, and the reply is a map from string key to DayDescription.
        /// </summary>
        public Dictionary<string, DayDescription> GetCalendarSpecialDates(CountryEnum country, UInt16 year)
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Calendar/SpecialDates");
            url.AddQueryParameter(new { country, year });

            return client.Send<Dictionary<string, DayDescription>>("GET", url.ToString());
        }
        public List<TimeSheet> GetCalendarTimeSheet(CountryEnum country, UInt16 year)
        {
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Calendar/TimeSheet");
            // Takes the same country and year query as GetCalendarSpecialDates but deserializes
            // into a list of TimeSheet.
            url.AddQueryParameter(new { country, year });

            return client.Send<List<TimeSheet>>("GET", url.ToString());
        }

        public List<Product> GetProducts(ProductRequest request)
        {
            // A null request throws before any URL is built, the only argument check in this
            // class.
            if (request is null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            StringBuilder url = client.CreateURLBuilder("api/v{version}/Products");
            url.AddQueryParameter(request);

            return client.Send<List<Product>>("GET", url.ToString());
        }

        public Product GetProduct(int id)
        {
            // The id is not checked, so 0 or a negative value goes straight into the {id} segment.
            StringBuilder url = client.CreateURLBuilder("api/v{version}/Products/{id}");
            url.AddPathParameterValue("{id}", id);

            return client.Send<Product>("GET", url.ToString());
        }
    }
}
