/*
 * Holds the overall counts returned by StatisticsRoutes.GetCommonStatistics, read from the JSON
 * body of a GET reply.
 */
namespace QuataVik.b2b.V2
{
    public class CommonStatistics
    {
        public int ProductListsCount { get; set; }
        public int PatverQuatavikActorsCount { get; set; }
        public int MapSalesPointsCount { get; set; }
    }
}
