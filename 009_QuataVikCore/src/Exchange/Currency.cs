/*
 * Carries a currency record through data-contract exchange and imports it. Import runs the
 * attribute validations, then creates a currency data provider on the server object and adds the
 * code, the name, and the unit and cent names.
 */
using System.Linq;
using System.Runtime.Serialization;
using QuataVik.Core.Directories;

namespace QuataVik.Core.Exchange
{
    [DataContract(Namespace = "http://www.quatavik.am/Accountant/6.0")]
    public class Currency : ExchangeBase
    {
        [DataMember(IsRequired = true, Order = 0)]
        [StringValidatorAttribute(3, true, TrimMode.All)]
        public string CurrencyCode { get; set; }

        [DataMember(IsRequired = true, Order = 1)]
        [StringValidatorAttribute(50, true, TrimMode.All)]
        public string Name { get; set; }

        /// <summary>
        /// UnitName and CentName are optional members, so they may be absent from the incoming data
        /// and reach Add as null.
        /// </summary>
        [DataMember(IsRequired = false, Order = 2)]
        [StringValidatorAttribute(10, false, TrimMode.All)]
        public string UnitName { get; set; }

        [DataMember(IsRequired = false, Order = 3)]
        [StringValidatorAttribute(10, false, TrimMode.All)]
        public string CentName { get; set; }

        public override void Import(BusinessObjectsServerBase BOS, ImportMode mode)
        {
            DoAttributeValidations(false);
            CurrencyDataProviderBase DataProvider = new CurrencyDataProviderBase(BOS, false, "");
            DataProvider.Add(this.CurrencyCode, this.Name, this.UnitName, this.CentName);
        }
    }
}
