/*
 * Holds constants for the GE code: maximum field lengths as short values, string codes, numeric
 * enums and error-code strings. The gLen* values are plain numbers, and nothing in this class
 * enforces them. TBCCode is read by GECommon.Is_TBC_Account.
 */
namespace QuataVik.Core.GE.Common
{
    public sealed class GEConst
    {
        public const short gLenTreasury = 9;
        public const short gLenBeneficiaryName = 35;
        public const short gLenTBCImportDocNum = 10;
        public const short gLenTBCCorrName = 150;

        public const short gLenRSUser = 32;
        public const short gLenRSPassword = 20;
        public const short gLenRSServiceUser = 20;
        public const short gLenRSWayBillType = 1;
        public const short gLenRSWayBillUnit = 7;
        public const short gLenRSTransportType = 1;
        public const short gLenDriverID = 11;
        public const short gLenCarNumber = 12;
        public const short gLenWayBillN = 13;
        public const short gLenWayBillID = 10;
        public const short gLenInvoiceID = 10;
        public const short gOtherUnitID = 99;
        public const short gStartSpecWayBillN = 5;
        public const short gLenAddress = 255;
        public const short gLenTaxCode = 20;
        public const short gLenItemCode = 20;
        public const short gLenItemQuantity = 14;
        public const short gLenItemPrice = 18;


        /// <summary>
        /// The codes are strings, so they compare by text rather than as numbers.
        /// </summary>
        public struct TreasuryCodes
        {
            public const string RevenueService = "1";
            public const string OtherRevenues = "3";
            public const string LEPL = "7";
        }

        /// <summary>
        /// GECommon.Is_TBC_Account compares this with a two-character slice of the account. It must
        /// stay exactly two characters long, or that comparison can never match.
        /// </summary>
        public const string TBCCode = "TB";

        /// <summary>
        /// Suplier takes the next implicit value, 2.
        /// </summary>
        public enum TransportCostPayer : int
        {
            Buyer = 1,
            Suplier
        }


        public const string GeorgianRSUnitNameForService = "მომსახურება";
        public enum ShippingCostsTypes : short
        {
            ShippingCostsSuplier = 1,
            ShippingCostsBuyer = 2
        }

        /// <summary>
        /// Cars through Other run 1 to 4 implicitly. Value 5 is skipped, and CarsForeign and
        /// CarsCarrier are fixed at 6 and 7. Inserting a member before Other would shift the
        /// implicit values.
        /// </summary>
        public enum TransportTypes : short
        {
            Cars = 1,
            Train,
            Plane,
            Other,
            CarsForeign = 6,
            CarsCarrier = 7
        }

        /// <summary>
        /// The members run 1 to 6 in declaration order, so reordering them changes their numeric
        /// values.
        /// </summary>
        public enum ShippingTypes : short
        {
            InternalShipping = 1,
            SupplyWithShipping,
            SupplyWithOutShipping,
            Distribution,
            Reversion,
            SubWayBill
        }

        /// <summary>
        /// Raw waybill status codes of the service, compared with the int Status of its rows.
        /// </summary>
        public struct RCGEWayBillsStatuses
        {
            /// <summary>
            /// GECommon.DecodeRSGEWayBillStatus has no case for -1, so this status decodes to an
            /// empty string.
            /// </summary>
            public const int Deleted = -1;
        }

        public enum ImportFromJournalTypes : short
        {
            IssuedWayBills = 1,
            IssuedInvoices,
        }

        public enum TBCDialogMode : int
        {
            LoginPassword = 1,
            RequestToken,
            ChangePassword
        }

        public enum GoodVATType : int
        {
            Ordinary = 0,
            Zero = 1,
            UnTaxed = 2
        }

        public enum IncomeTaxReportTypes : short
        {
            SalaryCalcType = 1,
            SalaryPaymentType = 2
        }

        public const string TBCServiceURL = "https://dbi.tbconline.ge/dbi/dbiService";

        /// <summary>
        /// Each error-code string equals its constant name, so comparisons use that exact text.
        /// </summary>
        public const string INCORRECT_CREDENTIALS = "INCORRECT_CREDENTIALS";
        public const string OTP_FAILED = "OTP_FAILED";
        public const string CREDENTIALS_MUST_BE_CHANGED = "CREDENTIALS_MUST_BE_CHANGED";
        public const string SECURITY_POLICIES_NOT_MET = "SECURITY_POLICIES_NOT_MET";
        public const string GENERAL_ERROR = "GENERAL_ERROR";


        #region ECR

        public const short gLenDatecsECRProductName = 32;
        public const short gLenDatecsPricePrecision = 2;
        public const short gLenDatecsQtyPrecision = 3;

        /// <summary>
        /// The literal is \ECR\, with a backslash at each end, so it joins two path parts without
        /// extra separators.
        /// </summary>
        public const string ECRRegSectionName = "\\ECR\\";
        public const string ECRTypeRegKey = "ECRType";

        public struct ECRTypes
        {

            /// <summary>
            /// The ECR types are text codes "1" to "3", compared as strings rather than numbers.
            /// </summary>
            public const string Daisy = "1";
            public const string Datecs = "2";
            public const string AClas = "3";

        }

        #endregion

    }
}
