/*
 * Defines the host services that GECommon stores through InitBOSExtension and hands out through
 * BOSExtension(). An implementation supplies parameters, the tax code, and factories for inner
 * directory data providers and service data providers. It also supplies lookups that report
 * whether a record tied to a given waybill or invoice ID exists. Each service provider factory
 * receives an RSIdentityCallback, whose ref parameters let it obtain a user name and password.
 */
using System;
using System.Collections.Generic;
using QuataVik.Core.GE.eWayBills;
using QuataVik.Core.GE.DirectoriesInner;
using QuataVik.Core.GE.eInvoicingGE;

namespace QuataVik.Core.GE
{
	public interface IBOSExtension
	{
		RSParamManager RSParams();
		string ParamTaxCode();
        ShippingTypesDataProvider GetShippingTypesDataProviderInnerDir(bool IsExtented = false , bool IsGetLocalizationCulture = false);
        ShippingCostsTypesDataProvider GetShippingCostsTypesDataProviderInnerDir(bool IsGetLocalizationCulture = false);
        /// <summary>
        /// Unlike the other optional flags here, IncludeCarsCarrier defaults to true, so a caller
        /// that omits it passes true.
        /// </summary>
        TransportTypesDataProvider GetTransportTypesDataProviderInnerDir(bool IncludeCarsCarrier = true, bool IsGetLocalizationCulture = false);
        ImportFromJournalDataProvider GetImportFromJournalDataProviderInnerDir();
		RSServiceUsersDataProvider GetRSServiceUsersDataProvider(List<ServiceUser> users);
		RSServiceUsersManagmentDataProvider GetRSServiceUsersManagmentDataProvider(string Login, string Password);


		#region RSServicesDataProviders

		RSServiceCarNumbersDataProvider GetRSServiceCarNumbersDataProvider(RSIdentityCallback IdentityCallback);

		RSServiceWayBillTypesDataProvider GetRSServiceWayBillTypesDataProvider(RSIdentityCallback IdentityCallback);

		RSServiceWayBillUnitsDataProvider GetRSServiceWayBillUnitsDataProvider(RSIdentityCallback IdentityCallback);

		RSServiceTransportTypesDataProvider GetRSServiceTransportTypesDataProvider(RSIdentityCallback IdentityCallback);

		RSServiceWayBillsDataProvider GetRSServiceWayBillsDataProvider(RSIdentityCallback IdentityCallback);

		RSServiceInvoicesDataProvider GetRSServiceInvoicesDataProvider(bool BuyerInvoices, RSIdentityCallback IdentityCallback);

		RSServiceReceivedWayBillsDataProvider GetRSServiceReceivedWayBillsDataProvider(RSIdentityCallback IdentityCallback);
		#endregion

		/// <summary>
		/// Each lookup comes as a pair: the overload with an out parameter also returns a Guid
		/// through ReturnedISN, and the other returns only the bool. What ReturnedISN holds when
		/// the result is false is left to the implementation.
		/// </summary>
		bool ExistsMTIncomeByWayBillID(string WayBillID, out Guid ReturnedISN);
		bool ExistsMTIncomeByWayBillID(string WayBillID);
		bool ExistsMTRetToSupByWayBillID(string WayBillID, out Guid ReturnedISN);
		bool ExistsMTRetToSupByWayBillID(string WayBillID);
		bool ExistsInvoiceByInvoiceID(string InvoiceID, out Guid ReturnedISN);
		bool ExistsInvoiceByInvoiceID(string InvoiceID);
		bool ExistsInvoiceOrMoveByWayBillID(string WayBillID, Common.GEConst.ShippingTypes ShippingType, out Guid ReturnedISN);
		bool ExistsInvoiceOrMoveByWayBillID(string WayBillID, Common.GEConst.ShippingTypes ShippingType);
		bool ExistsReceivedServiceByInvoiceID(string InvoiceID, out Guid ReturnedISN);
		bool ExistsReceivedServiceByInvoiceID(string InvoiceID);

	}
}
