/*
 * Holds the filters for a transaction list query. Each property carries Helper.UriParamValue with
 * a camelCase name, and GetRequestAsync hands an instance to Helper.ParamSerialization to build
 * the query for api/transaction.
 */
namespace PaymentSystems.InecoPayClient.Requests
{
    public sealed class GetTransactionsRequest
    {
        [Helper.UriParamValue("page")]
        public int Page { get; set; }

        [Helper.UriParamValue("count")]
        public int Count { get; set; }

        [Helper.UriParamValue("state")]
        public string State { get; set; }

        [Helper.UriParamValue("externalId")]
        public string ExternalId { get; set; }

        [Helper.UriParamValue("orderDateFrom")]
        public string OrderDateFrom { get; set; }

        [Helper.UriParamValue("orderDateTo")]
        public string OrderDateTo { get; set; }

        [Helper.UriParamValue("amountFrom")]
        public decimal AmountFrom { get; set; }

        [Helper.UriParamValue("amountTo")]
        public decimal AmountTo { get; set; }
    }
}
