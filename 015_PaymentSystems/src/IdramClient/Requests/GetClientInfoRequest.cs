/*
 * Holds the branch and cashier values sent as query parameters when client info is fetched.
 */
namespace PaymentSystems.IdramClient.Requests
{
    public class GetClientInfoRequest
    {
        [Helper.UriParamValue("branchId")] public string BranchId { get; set; }
        [Helper.UriParamValue("cashier")] public string Cashier { get; set; }
    }
}
