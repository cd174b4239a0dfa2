/*
 * Carries a bank record through data-contract exchange and imports it. Import runs the attribute
 * validations, applies a length limit on Code under the Armenian localization, and then hands the
 * code, the name and the two optional codes to a banks data provider's Add.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using QuataVik.Core.Directories;

namespace QuataVik.Core.Exchange
{
    [DataContract(Namespace = "http://www.quatavik.am/Accountant/6.0")]
    public class Bank : ExchangeBase
    {
        [DataMember(IsRequired = true, Order = 0)]
        [StringValidatorAttribute(8, true, TrimMode.All)]
        public string Code { get; set; }

        [DataMember(IsRequired = true, Order = 1)]
        [StringValidatorAttribute(255, true, TrimMode.All)]
        public string Name { get; set; }
        
        [DataMember(IsRequired = false, Order = 2)]
        [StringValidatorAttribute(2, false, TrimMode.All)]
        public String IBANCODE { get; set; }
        
        [DataMember(IsRequired = false, Order = 3)]
        [StringValidatorAttribute(11, false, TrimMode.All)]
        public String SWIFTCODE { get; set; }

        public override void Import(BusinessObjectsServerBase BOS, ImportMode mode)
        {
            DoAttributeValidations(false);
            // Only under the Armenian localization is Code held to CommonConstants.LenBankAM; a
            // longer code throws ASException before anything reaches the provider.
            if (SettingsHelper.Localization == Localizations.Armenia && this.Code.Length > CommonConstants.LenBankAM)
                throw new ASException(string.Format(Resources.FieldLengthExceeded, "Code", Code.Trim(), CommonConstants.LenBankAM));
            BanksDataProviderBase DataProvider = new BanksDataProviderBase(BOS);
            DataProvider.Add(this.Code, this.Name, this.IBANCODE, this.SWIFTCODE);
        }
    }
}
