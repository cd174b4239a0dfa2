/*
 * Shared constants: bounds for operation dates, small enums for bank, classifier, payment and b2b
 * document codes, and column and parameter lengths with their numeric precisions. It also holds UI
 * sizing factors, culture names, image URIs, map settings and service addresses. A few values
 * depend on runtime settings, so they are methods that read SettingsHelper: user-name and
 * bank-code lengths, capital coordinates and the backup file extension. SqlConstants repeats the
 * timestamp length under another name.
 */
using System;
using System.Threading;
using System.Data.SqlClient;
using System.Resources;
using QuataVik.Core.MetaData;
using QuataVik.Core.Directories;

namespace QuataVik.Core
{
    public static class CommonConstants
    {
        /// <summary>
        /// Lower and upper bounds for operation dates, kept as static readonly fields because
        /// DateTime cannot be a const.
        /// </summary>
        public static readonly DateTime minOPDate = new DateTime(1951, 1, 1);
        public static readonly DateTime maxOPDate = new DateTime(2050, 1, 1);
        public static readonly DateTime B2BDateNothing = new DateTime(1900, 1, 1);

        public enum BankCodeAM : short
        {
            AEB = 163,
            ACBA = 220,
            HSBC = 217
        }

        public enum Classifiers : byte
        {
            CNFEA = 1,
            CPA = 2,
            All = 4
        }

        public enum CachIds : short
        {
            Classifiers = 109
        }

        /// <summary>
        /// Values 5 to 9 mean the same in this enum and in NonCashPaymentTypeforSaleWindow, so
        /// casting between the two keeps those meanings. Values 1 to 4 exist only here.
        /// </summary>
        public enum NonCashPaymentType : short
        {
            None = 0,
            ARCA = 1,
            VISA = 2,
            MASTER = 3,
            AMEX = 4,
            PayX = 5,
            Idram = 6,
            InecoPay = 7,
            EasyPay = 8,
            Telcell = 9
        }

        /// <summary>
        /// Values 10 to 12 are the bank-card variants used only by the sale window; 1 to 4 are not
        /// defined here.
        /// </summary>
        public enum NonCashPaymentTypeforSaleWindow : short
        {
            None = 0,
            PayX = 5,
            Idram = 6,
            InecoPay = 7,
            EasyPay = 8,
            Telcell = 9,
            BankCardWithNoPOS = 10,
            BankCardWithECRPOS = 11,
            BankCardWithIngenicoPOS = 12
        }

        /// <summary>
        /// The states are numbered in steps of ten, from 10 to 50, with 90 for undefined.
        /// </summary>
        public enum b2bDocStates : short
        {
            Proposed = 10,
            Pending = 20,
            Sent = 30,
            Confirmed = 40,
            Rejected = 50,
            Undefined = 90
        }

        public static class ImageURIs
        {
            public const string Action = "action_16.png";
            public const string IconGroupDelete16 = "groupDelete_16.png";
            public const string IconGroupEdit16 = "groupEdit_16.png";
            public const string GridFillDown32 = "grid_fill_down_32.png";
        }

        /// <summary>
        /// Pixel sizes of the large and small tiles; 298 is a little more than twice 144.
        /// </summary>
        public const int TileSizeLarge = 298;
        public const int TileSizeSmall = 144;

        /// <summary>
        /// A SQL Server rowversion/timestamp value is 8 bytes, which is where this length comes
        /// from; TSLen and SqlConstants.SQLTIMESTAMP_LEN both reuse it.
        /// </summary>
        public const short LenTimeStamp = 8;

        /// <summary>
        /// Column sizes of the master database tables (USERS, DATABASES, USERDB, DBLOG,
        /// APPKEYTOKENS); they match the parameter sizes used by the queries on those tables.
        /// </summary>
        public const short TSLen = LenTimeStamp;
        /// <summary>
        /// 16 bytes is an MD5 digest. BusinessObjectsServerBase.ChangePassword writes
        /// USERS.fPASSWORD with the same VarBinary size.
        /// </summary>
        public const short MD5_Size = 16;
        /// <summary>
        /// These refer to constants declared further down. C# works out constant values regardless
        /// of their order in the file, so CaptionLen is 50, DBNameSystemLen 20, ServerNameLen 32
        /// and KeyLen 8.
        /// </summary>
        public const short CaptionLen = LenCaption;
        public const short DBNameSystemLen = LenDBName;
        public const short ServerNameLen = LenServerName;
        public const short MachineNameLen = 32;
        public const short KeyLen = AppKeyCodeLength;
        public const short DescriptionLen = 50;

        /// <summary>
        /// An int rather than short like most lengths here. If used as SqlCommand.CommandTimeout,
        /// which counts seconds, 3600 is one hour, compared with the 120 that
        /// BusinessObjectsServerBase gives ReportQueryTimeout.
        /// </summary>
        public const int LongQueryTimeout = 3600;

        public const string LockKeyword = "#Lock#";

        #region Protected string

        public const string UnDefinedValueForKeyOfInnerDirectories = "???";
        #endregion

        #region General Constants

        public const short LenMaxUsrPasswd = 16;
        /// <summary>
        /// The maximum user-name length depends on the system type: 30 for Trade and 20 for every
        /// other type.
        /// </summary>
        public static short LenMaxUsrName()
        {
            switch (SettingsHelper.SystemType)
            {
                case SystemTypes.Trade:
                    return 30;
                default:
                    return 20;
            }
        }

        public const short LenServerName = 32;
        public const short LenDBName = 20;
        public const short LenFullCaption = 255;
        public const short LenCaption = 50;
        public const short LenDoubleCaption = 100;
        public const short LenMTCaption = 200;

        public const string Exchange = "Exchange";

        public const string AdminUserName = "ADMIN";
        public const string MasterDB = "master";

        public const short LenCurrency = 3;
        public const short LenCurrUnitCentName = 10;
        public const string Unknown = "Unknown";

        public const short LenIBANCODE = 2;
        public const short LenSWIFTCODE = 11;
        /// <summary>
        /// The bank code length depends on the localization: LenBankAM (5) for Armenia and
        /// LenBankGE (8) for any other localization.
        /// </summary>
        public static short LenBank()
        {
            if (SettingsHelper.Localization == Localizations.Armenia)
                return LenBankAM;
            else
                return LenBankGE;
        }


        public const short LenTemplateName = 20;
        public const short LenTemplateCaption = 50;
        public const short LenTemplateFile = 512;

        public const string XmlNS = @"http://www.quatavik.am/Accountant/6.0";

        public const short LenExchangeRate = 11;
        public const short LenExchangeRatePrecision = 4;
        public const short LenExchangeBase = 5;

        public const short LenCompName = 32;

        public const short LenAttachDescription = 50;
        public const short LenAttachLink = 256;

        public const short LenSumma = 16;

        public const int BestFitMaxRowCount = 50;

        public const short LenComment = 50;

        public const short LenResourceName = 50;
        public const short LenResourceCulture = 6;
        public const short LenResourceValue = 500;

        public const short LenTreeName = 8;
        public const short LenTreeCaption = 150;
        public const short LenTreeCode = 20;
        public const short LenTreePath = 255;
        public const short LenTreeBody = 3000;

        public const short LenString = 512;

        public const short LenDataViewName = 20;
        public const short LenUserReportName = 20;
        public const short LenAWPName = 20;
        public const short LenDataProviderName = 50;
        public const short DialogDataViewNameCodeWidth = 10;

        public const short LenDataViewGroup = 20;

        public const short LenDocumentExtension = 32;

        public const short AppKeyCodeLength = 8;

        public const short LenUserScriptNameLength = 32;


        public const short LenUserScriptCaptionLength = 150;

        public const short LenColor = 9;

        public const short LenUserCardNumber = 50;

        public const short LenEmail = 129; // https://tools.ietf.org/html/rfc3696#section-3

        public const short LenPhone = 16;


        #endregion
        #region Propertyes

        public const double ImageWidthm = 31.5;
        public const double ImageHeightm = 31.5;
        /// <summary>
        /// The resize factor is the same value as the image width, 31.5.
        /// </summary>
        public const double ImageResizeCoef = ImageWidthm;

        public const short WeekLong = 7;
        public const short MonthLong = 30;
        public const short Quarter = 90;
        public const short YearLong = 365;

        public const short ImageWidthp = 119;
        public const short ImageHeightp = 119;

        public const string BaseUri = @"pack://application:,,,/QuataVik.Core.UI;component/Images/";
        public const string AppUri = @"pack://application:,,,/Images/";

        public const string PathDelimiter = "!";

        /// <summary>
        /// The leading and trailing spaces let this be appended directly to SQL text. A binary
        /// collation compares strings by code point, so case and accents count.
        /// </summary>
        public const string CollateCondition = @" COLLATE Latin1_General_BIN ";

        public const string MaleCode = "1";
        public const string FemaleCode = "2";

        public const string CaptionCode = "1";
        public const string FullCaptionCode = "2";

        public const string Office2013GreenThemeName = "Office2013Green";
        public const string Office2013OrangeThemeName = "Office2013Orange";

        /// <summary>
        /// Culture names are upper-cased, the same form StringResources uses when it looks up
        /// STRINGRESOURCES. Culture_EN equals the "EN-US" fallback it uses for the invariant
        /// culture.
        /// </summary>
        public const string Culture_EN = "EN-US";
        public const string Culture_AM = "HY-AM";
        public const string Culture_GE = "KA-GE";
        public const string Culture_RU = "RU-RU";
        public const string Culture_AR = "AR-SY";

        public const string householdandgroceryCode = "1";
        public const string medicineCode = "2";

        public const string OSMTileUriTemplate = "http://{subdomain}.tile.openstreetmap.org/{tileLevel}/{tileX}/{tileY}.png";
        public const string OpenStreetMapUri = "https://www.openstreetmap.org/";

        public const string MapWebRequestCoreUserAgent = "core.quatavik.am";
        #endregion

        public const short LenCPAClassifier = 10;
        public const short LenBankAM = 5;
        public const short LenBankGE = 8;
        #region Layout
        public const short LenLayoutName = 50;
        public const short LenLayoutCaption = 50;
        #endregion
        #region GeoPoint
        public const short LenGeoCoordLength = 10;
        public const short LenGeoCoordPrecision = 6;
        #endregion
        #region Constants for getting map point by initial location tag
        public const double YerevanHeartLatitude = 40.177624;
        public const double YerevanHeartLongitude = 44.512646;
        public const double TbilisiHeartLatitude = 41.693443;
        public const double TbilisiHeartLongitude = 44.801499;
        #endregion

        #region User AWP
        public const short StartUserAWPNavigationId = 5000;
        public const string UserAWPNavigationName = "UserAPW";
        #endregion

        #region AssemblyName
        public const short LenAssemblyName = 50;
        #endregion

        #region Version of AppKey.
        public const short LenAppKeyVersion = 20;
        #endregion

        public const short HistoryItemBackup = 999;

        public const string b2bQuataVikServiceBaseAddress = "https://services.quatavik.am:4443/";

        public const short LenExactTaxCode = 8;
        public const short LenTaxAreaCode = 2;

        public const short Lenb2bProduct = 20;
        public const short Lenb2bProductName = 50;
        public const short Lenb2bProductFullName = 250;
        public const short Lenb2bDescription = 4000;
        public const short Lenb2bCPACode = 8;
        public const short Lenb2bCategoryCode = 50;
        /// <summary>
        /// Twice the category code length, so 100 characters.
        /// </summary>
        public const short Lenb2bCategoryCaption = Lenb2bCategoryCode * 2;
        public const short Lenb2bCategoryComment = 100;
        public const string b2bCategoryPathDelimiter = "/";

        public const string ArmenianPhoneMask = "+374(00)00-00-00";

        public const short LenBarCode = 20;
        public const short LenTaxCode = 20;

        public const short LenSettlAcc = 22;

        public const short LenCustomerPassport = 50;

        public const short LenShowComm = 50;
        public const short LenShortComment = 32;
        public const short LenDocNum = 12;

        public const short LenGuid = 36;

        public const short LenQuantity = 13;
        public const short LenQuantityPrecision = 3;

        public const short LenPercent = 6;
        public const short LenPercentPrecision = 2;
        /// <summary>
        /// Discount percentages share the general percent format: 6 digits in total, 2 after the
        /// decimal point.
        /// </summary>
        public const short LenDiscPercent = LenPercent;
        public const short LenDiscPercentPrecision = LenPercentPrecision;

        public const short LenSummaPrecision = 2;

        public const short LenPrice = 16;
        public const short LenPricePrecision = 2;

        public const double ClickDropDownLenCoefficient = 9.50;
        /// <summary>
        /// The sum is 11.0, larger than the factors for drop-downs (9.5), numbers (9.0) and long
        /// strings (4.5).
        /// </summary>
        public const double StringLenCoefficient = 7.85 + 3.15;
        public const double LongStringLenCoefficient = 4.50;
        public const double NumberLenCoefficient = 9.00;

        public const short LenMeasureUnit = 6;

        /// <summary>
        /// An int because one million is far above the short range used by most lengths here.
        /// </summary>
        public const int LenMaximumArrayQuotaB2B = 1000000;

        public const short MerchantIdLength = 100;
        #region Payment gateway
        public const short TokenLength = 100;
        public const short NonCashPaymentIdLength = 100;
        #endregion
        /// <summary>
        /// Returns the Georgia coordinate for the Georgia localization and the Armenia coordinate
        /// for every other localization; CapitalLongitude follows the same rule.
        /// </summary>
        public static double CapitalLatitude()
        {
            if (SettingsHelper.Localization == Localizations.Georgia)
                return TbilisiHeartLatitude;
            return YerevanHeartLatitude;
        }

        public static double CapitalLongitude()
        {
            if (SettingsHelper.Localization == Localizations.Georgia)
                return TbilisiHeartLongitude;
            return YerevanHeartLongitude;
        }

        #region BackupExtension
        /// <summary>
        /// Picks the backup file extension from the system type. Only Accountant also depends on
        /// the public-sector flag.
        /// </summary>
        public static string BackupsExtension()
        {
            switch (SettingsHelper.SystemType)
            {
                case SystemTypes.Trade:
                    return ".ast";
                case SystemTypes.MarketPlace:
                    return ".asmp";
                case SystemTypes.Accountant:
                    if (SettingsHelper.IsPublicSector)
                    {
                        return ".asps";
                    }
                    else
                    {
                        return ".asb";
                    }
                case SystemTypes.HRMS:
                    return ".ashr";
                case SystemTypes.SalesManagement:
                    return ".assm";
                case SystemTypes.InternetTradeAdmin:
                    return ".assa";
                case SystemTypes.BookKeeper:
                    return ".asbk";
                case SystemTypes.SeedSystem:
                    return ".asss";
                case SystemTypes.ETL:
                    return ".asetl";
                case SystemTypes.ZigzagShop:
                    return ".aszs";
                // Any system type not listed above, including ones added later, gets this generic
                // extension.
                default:
                    return ".asnn";
            }
        }
        #endregion

    }

    /// <summary>
    /// Timestamp length under a SQL-style name; it always equals CommonConstants.LenTimeStamp.
    /// </summary>
    public static class SqlConstants
    {
        public const int SQLTIMESTAMP_LEN = CommonConstants.LenTimeStamp;
    }
}
