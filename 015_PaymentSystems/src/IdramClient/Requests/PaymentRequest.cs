using System.Collections.Generic;
using System.Globalization;

namespace PaymentSystems.IdramClient.Requests
{
    public class PaymentRequest : IDictionary
    {
        public string MemberNumber { get; set; }
        public decimal Amount { get; set; }
        public string ServiceMemberBranchId { get; set; }
        public string Cashier { get; set; }

        /// <summary>
        /// Amount uses the invariant culture's ToString, so the decimal separator is always a dot,
        /// for example "1500.5".
        /// </summary>
        public Dictionary<string, string> ToDictionary()
        {
            return new Dictionary<string, string>
            {
                {"MemberNumber", MemberNumber},
                {"Amount", Amount.ToString(CultureInfo.InvariantCulture)},
                {"ServiceMemberBranchId", ServiceMemberBranchId},
                {"Cashier", Cashier}
            };
        }
    }
}
