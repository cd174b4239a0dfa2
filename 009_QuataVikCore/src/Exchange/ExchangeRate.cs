/*
 * Carries one exchange rate (date, currency code, rate and base) through data-contract exchange.
 * Import runs the attribute validations and then adds the four values, in that order, to a new
 * RatesOfExchangeDataProvider built on the server object.
 */
using System;
using QuataVik.Core.Directories;
using System.Runtime.Serialization;

namespace QuataVik.Core.Exchange
{
    [DataContract(Namespace = "http://www.quatavik.am/Accountant/6.0")]
    public class ExchangeRate : ExchangeBase
    {
        [DataMember(IsRequired = true, Order = 0)]
        [DateValidator(false)]
        public DateTime Date { get; set; }

        [DataMember(IsRequired = true, Order = 1)]
        [StringValidatorAttribute(3, true, TrimMode.All)]
        public string CurrencyCode { get; set; }

        [DataMember(IsRequired = true, Order = 2)]
        [NumberValidator(11, 4, true, false)]
        public decimal Rate { get; set; }

        [DataMember(IsRequired = true, Order = 3)]
        [NumberValidator(5, 0, true, false)]
        public decimal Base { get; set; }

        public override void Import(BusinessObjectsServerBase BOS, ImportMode mode)
        {
            DoAttributeValidations(false);
            RatesOfExchangeDataProvider DataProvider = new RatesOfExchangeDataProvider(BOS);
            DataProvider.Add(this.Date, this.CurrencyCode, this.Rate, this.Base);
        }
    }
}
