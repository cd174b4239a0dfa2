/*
 * Carries a classifier record of code, name and type through data-contract exchange. Import first
 * runs the attribute validations and then passes the three values to a CPAClassifiersDataProvider
 * built on the given server object.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using QuataVik.Core.Directories;

namespace QuataVik.Core.Exchange
{
    [DataContract(Namespace = "http://www.quatavik.am/Accountant/6.0")]
    public class Classifier : ExchangeBase
    {
        [DataMember(IsRequired = true, Order = 0)]
        [StringValidatorAttribute(10, true, TrimMode.All)]
        public string Code { get; set; }

        [DataMember(IsRequired = true, Order = 1)]
        [StringValidatorAttribute(255, true, TrimMode.All)]
        public string Name { get; set; }

        [DataMember(IsRequired = true, Order = 2)]
        [StringValidatorAttribute(1, true, TrimMode.All)]
        public string Type { get; set; }

        public override void Import(BusinessObjectsServerBase BOS, ImportMode mode)
        {
            DoAttributeValidations(false);
            // A new provider is created for each imported record.
            CPAClassifiersDataProvider DataProvider = new CPAClassifiersDataProvider(BOS, null);
            DataProvider.Add(this.Code, this.Name, this.Type);
        }
    }
}
