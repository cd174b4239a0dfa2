using System.Collections.Generic;

namespace PaymentSystems.IdramClient.Requests
{
    public class PaymentRequest : IDictionary
    {
        public string MemberNumber { get; set; }
        public decimal Amount { get; set; }
        public string ServiceMemberBranchId { get; set; }
        public string Cashier { get; set; }

        /// <summary>
        /// Amount uses the current culture's ToString, so the decimal separator can be a comma on
        /// some systems, for example "1500,5".
        /// </summary>
        public Dictionary<string, string> ToDictionary()
        {
            return new Dictionary<string, string>
            {
                {"MemberNumber", MemberNumber},
                {"Amount", Amount.ToString()},
                {"ServiceMemberBranchId", ServiceMemberBranchId},
                {"Cashier", Cashier}
            };
        }
    }
}
