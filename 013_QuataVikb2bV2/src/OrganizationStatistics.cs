/*
 * Holds one organization's state, VAT flag and counts of actors, users and products, as returned
 * by StatisticsRoutes.GetOrganizationStatistics.
 */
namespace QuataVik.b2b.V2
{
    public class OrganizationStatistics
    {
        public string TaxCode { get; set; }

        public string FullName { get; set; }

        public int StateExtended { get; set; }

        public bool IsVATPayer { get; set; }

        public int ActorsCount { get; set; }

        public int UsersCount { get; set; }

        public int ProductsCount { get; set; }
    }
}
