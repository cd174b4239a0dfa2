/*
 * Holds process-wide client settings as static state, which InitCore sets once from the system
 * type and localization. InitCore builds the customized cultures and derives the registry key,
 * temp folder, icon URI and product name. It then applies proxy settings from app settings. Most
 * other members read those fields, so calling them before InitCore gives null paths or a null
 * reference. The remaining helpers lazily read and cache configuration values, pick thread and
 * resource cultures, build temp file names and strip control characters from strings.
 */
namespace QuataVik.Core
{
    using System;
    using System.Configuration;
    using System.Data.SqlClient;
    using System.Globalization;
    using System.IO;
    using System.Net;
    using System.Resources;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Threading;
    using System.Xml.XPath;
    using QuataVik.Cloud.Client.AS7X;
    using Microsoft.Win32;

    public static class SettingsHelper
    {
        /// <summary>
        /// DateLongFormat, not this one, becomes the short date pattern of every customized culture
        /// in InitCore.
        /// </summary>
        public const string DateShortFormat = "dd/MM/yy";
        public const string DateLongFormat = "dd/MM/yyyy";
        /// <summary>
        /// GetConfigValue tries the two section prefixes in this order.
        /// </summary>
        public const string FirstSectionName = "QuataVik";
        public const string SecondSectionName = "LandeNix";

        /// <summary>
        /// Assigned by InitCore and null until then.
        /// </summary>
        public static ResourceManager AppResourceManager;

        private static SystemTypes mSystemType;
        private static Localizations mLocalization;
        private static CultureInfo mAM_Culture;
        private static CultureInfo mEN_Culture;
        private static CultureInfo mGE_Culture;
        private static CultureInfo mRU_Culture;
        private static CultureInfo mAR_Culture;
        private static string mb2bServiceBaseAddress;
        private static string mb2bCloudBaseAddress;
        private static int mNotificationsCheckInterval;
        private static UpdateRequest mApplicationUpdateRequest;
        /// <summary>
        /// Starts as a short folder name chosen per system type; InitCore then makes it an absolute
        /// path under the user's temp folder, ending in a directory separator.
        /// </summary>
        private static string mTempPathID;
        private static string mRegistryKey;
        private static string mAppIconPath;
        private static string mProductNameForB2B;
        private static string mSystemTypeID;
        /// <summary>
        /// The separate flag is needed because false is also a valid cached answer.
        /// </summary>
        private static bool mIsOSVersionWindows8OrGreater = false;
        private static bool mIsOSVersionWindows8OrGreaterInitialize = false;
        /// <summary>
        /// Tab, carriage return, line feed and five more control characters; the second array is
        /// the same set without carriage return and line feed.
        /// </summary>
        private static readonly char[] IllegalChars = new char[] { '\t', '\r', '\n', (char)0x19, (char)0x12, (char)0x1C, (char)0x1D, (char)0x1F };
        private static readonly char[] IllegalCharsExceptNewLine = new char[] { '\t', (char)0x19, (char)0x12, (char)0x1C, (char)0x1D, (char)0x1F };

        /// <summary>
        /// Set only in InitCore, and only for the Accountant type under Armenian localization when
        /// the PSMode config value is exactly "1".
        /// </summary>
        public static bool mIsPublicSector = false;

        private static bool mInitialized = false;

        private static string mSQLMasterDB="";

        /// <summary>
        /// Chunk size in characters for ColumnToString.
        /// </summary>
        private const int BufferLength = 8000;

        /// <summary>
        /// Cache for GetCurrentCultureName; the parameter of the same name in
        /// SetCurrentThreadCulture shadows it and never writes here.
        /// </summary>
        private static string CultureName;

        /// <summary>
        /// Set at the end of InitCore; null before.
        /// </summary>
        public static string AppVesion { get; private set; }

        /// <summary>
        /// Must run before the other members, because they read the fields it sets. A second call
        /// rebuilds every culture and restarts the registry key from its base value, so no subkey
        /// is appended twice.
        /// </summary>
        public static void InitCore(SystemTypes SystemType, Localizations Localization, string SQLMasterDB, ResourceManager ResourceManager, Version version)
        {
            AppResourceManager = ResourceManager;
            mSystemType = SystemType;
            mLocalization = Localization;

            #region initializing all cultures' date and number formats

            // Each culture comes from its own constructor call, which yields a writable instance,
            // so its formats can be changed. Dates become dd/MM/yyyy with a slash, and times use a
            // 24-hour clock with no leading zero on the hour. Numbers use a dot for decimals and a
            // comma for groups; for example, 1234.5 formats as 1,234.5 and 9:05 as a time.
            mAM_Culture = new CultureInfo("hy-AM");
            var aDateFormat = mAM_Culture.DateTimeFormat;
            aDateFormat.DateSeparator = "/";
            aDateFormat.ShortDatePattern = DateLongFormat;
            aDateFormat.LongTimePattern = "H:mm:ss";
            aDateFormat.ShortTimePattern = "H:mm";
            var aNumberFormat = mAM_Culture.NumberFormat;
            aNumberFormat.CurrencyDecimalSeparator = ".";
            aNumberFormat.PercentDecimalSeparator = ".";
            aNumberFormat.NumberDecimalSeparator = ".";
            aNumberFormat.CurrencyGroupSeparator = ",";
            aNumberFormat.PercentGroupSeparator = ",";
            aNumberFormat.NumberGroupSeparator = ",";

            mGE_Culture = new CultureInfo("ka-GE");
            aDateFormat = mGE_Culture.DateTimeFormat;
            aDateFormat.DateSeparator = "/";
            aDateFormat.ShortDatePattern = DateLongFormat;
            aDateFormat.LongTimePattern = "H:mm:ss";
            aDateFormat.ShortTimePattern = "H:mm";
            aNumberFormat = mGE_Culture.NumberFormat;
            aNumberFormat.CurrencyDecimalSeparator = ".";
            aNumberFormat.PercentDecimalSeparator = ".";
            aNumberFormat.NumberDecimalSeparator = ".";
            aNumberFormat.CurrencyGroupSeparator = ",";
            aNumberFormat.PercentGroupSeparator = ",";
            aNumberFormat.NumberGroupSeparator = ",";

            mRU_Culture = new CultureInfo("ru-RU");
            aDateFormat = mRU_Culture.DateTimeFormat;
            aDateFormat.DateSeparator = "/";
            aDateFormat.ShortDatePattern = DateLongFormat;
            aDateFormat.LongTimePattern = "H:mm:ss";
            aDateFormat.ShortTimePattern = "H:mm";
            aNumberFormat = mRU_Culture.NumberFormat;
            aNumberFormat.CurrencyDecimalSeparator = ".";
            aNumberFormat.PercentDecimalSeparator = ".";
            aNumberFormat.NumberDecimalSeparator = ".";
            aNumberFormat.CurrencyGroupSeparator = ",";
            aNumberFormat.PercentGroupSeparator = ",";
            aNumberFormat.NumberGroupSeparator = ",";

            mAR_Culture = new CultureInfo("ar-SY");
            aDateFormat = mAR_Culture.DateTimeFormat;
            aDateFormat.DateSeparator = "/";
            aDateFormat.ShortDatePattern = DateLongFormat;
            aDateFormat.LongTimePattern = "H:mm:ss";
            aDateFormat.ShortTimePattern = "H:mm";
            aNumberFormat = mAR_Culture.NumberFormat;
            aNumberFormat.CurrencyDecimalSeparator = ".";
            aNumberFormat.PercentDecimalSeparator = ".";
            aNumberFormat.NumberDecimalSeparator = ".";
            aNumberFormat.CurrencyGroupSeparator = ",";
            aNumberFormat.PercentGroupSeparator = ",";
            aNumberFormat.NumberGroupSeparator = ",";

            // An empty name gives a writable copy of the invariant culture; only the date and time
            // patterns are copied from the Armenian culture, so its separators stay at the
            // invariant defaults.
            mEN_Culture = new CultureInfo("");
            var aENDateFormat = mEN_Culture.DateTimeFormat;
            aENDateFormat.ShortDatePattern = mAM_Culture.DateTimeFormat.ShortDatePattern;
            aENDateFormat.LongTimePattern = mAM_Culture.DateTimeFormat.LongTimePattern;
            aENDateFormat.ShortTimePattern = mAM_Culture.DateTimeFormat.ShortTimePattern;

            #endregion

            // The base registry path depends on localization and system type; each case below
            // appends a product-specific subkey to it.
            if (mLocalization == Localizations.Armenia || mSystemType == SystemTypes.SalesManagement)
            {
                mRegistryKey = @"Software\LandeNix\";
            }
            else
            {
                mRegistryKey = @"Software\Apricot Software\";
            }

            // Each case sets the product ID, temp folder name, registry subkey and icon file. A
            // type with no case leaves the ID, temp name and icon unset, so the temp path becomes
            // the temp folder plus a separator and the icon URI ends at Images/.
            switch (mSystemType)
            {
                case SystemTypes.SeedSystem:
                    mSystemTypeID = "SeedSystem";
                    mTempPathID = "AS " + mSystemTypeID;
                    mRegistryKey += mTempPathID + " 6";
                    mAppIconPath = mSystemTypeID + ".ico";
                    break;
                case SystemTypes.BookKeeper:
                    mSystemTypeID = "BookKeeper";
                    mTempPathID = "SolriVik";
                    mRegistryKey += "As BookKeeper 6";
                    if (mLocalization == Localizations.Armenia)
                    {
                        mAppIconPath = "SolriVik.ico";
                    }
                    else
                    {
                        mAppIconPath = "Logo/Apricot.ico";
                    }
                    break;
                case SystemTypes.Accountant:
                    mSystemTypeID = "Accountant";
                    mTempPathID = "SolriVik";
                    mRegistryKey += "SolriVik 7";
                    // PSMode
                    if (mLocalization == Localizations.Armenia)
                    {
                        mAppIconPath = "SolriVik.ico";
                        // mSystemTypeID is set just above, so GetConfigValue already looks in the
                        // Accountant section here.
                        mIsPublicSector = GetConfigValue("PSMode") == "1";
                    }
                    else
                    {
                        mAppIconPath = "Logo/Apricot.ico";
                    }
                    break;
                case SystemTypes.Trade:
                    mSystemTypeID = "Trade";
                    mTempPathID = "ASTrade";
                    mRegistryKey += "AS Trade 7";
                    if (mLocalization == Localizations.Armenia)
                    {
                        mAppIconPath = "ASTrade.ico";
                    }
                    else
                    {
                        mAppIconPath = "Logo/Apricot.ico";
                    }
                    break;
                case SystemTypes.MarketPlace:
                    mSystemTypeID = "MarketPlace";
                    mTempPathID = "ASMarketPlace";
                    mRegistryKey += "AS MarketPlace 7";
                    if (mLocalization == Localizations.Armenia)
                    {
                        mAppIconPath = "ASMarketPlace.ico";
                    }
                    else
                    {
                        mAppIconPath = "Logo/Apricot.ico";
                    }
                    break;
                case SystemTypes.HRMS:
                    mSystemTypeID = "HRMS";
                    mTempPathID = mSystemTypeID;
                    mRegistryKey += "AS HRMS 6";
                    if (mLocalization == Localizations.Armenia)
                    {
                        mAppIconPath = "SolriVik.ico";
                    }
                    else
                    {
                        mAppIconPath = "Logo/Apricot.ico";
                    }
                    break;
                case SystemTypes.SalesManagement:
                    mSystemTypeID = "SalesManagement";
                    mTempPathID = mSystemTypeID;
                    mRegistryKey += mSystemTypeID + " 7";
                    mAppIconPath = "SalesManagement.ico";

                    break;
                case SystemTypes.InternetTradeAdmin:
                    mSystemTypeID = "InternetTrade.Admin";
                    mTempPathID = "InternetTradeAdmin";
                    mRegistryKey += "InternetTrade Admin";
                    mAppIconPath = "b2b.ico";
                    break;
                case SystemTypes.ETL:
                    mSystemTypeID = "ETL";
                    mTempPathID = "AS " + mSystemTypeID;
                    mRegistryKey += mTempPathID + " 6";
                    mAppIconPath = mSystemTypeID + ".ico";
                    break;
                case SystemTypes.ZigzagShop:
                    mSystemTypeID = "ZigzagShop";
                    mTempPathID = mSystemTypeID;
                    mRegistryKey += mTempPathID + " 6";
                    mAppIconPath = mSystemTypeID + ".ico";
                    break;

                default:
                    break;
            }

            // For example, Trade gets the user's temp folder followed by ASTrade and a separator;
            // the folder itself is created only later, by EnsureTempPath.
            mTempPathID = Path.GetTempPath() + mTempPathID + Path.DirectorySeparatorChar;

            // Turns the bare icon file name into a pack URI in the application's Images folder, so
            // AppIconPath returns the full URI.
            mAppIconPath = "pack://application:,,,/Images/" + mAppIconPath;

            mProductNameForB2B = mSystemTypeID;

            mInitialized = true;

            mSQLMasterDB = SQLMasterDB;

            ReadProxySettingsFromConfig();

            if (mSystemType == SystemTypes.SalesManagement ||
                mSystemType == SystemTypes.InternetTradeAdmin ||
                mSystemType == SystemTypes.ETL)
            {
                AppVesion = string.Format("{0}.{1}.{2}.{3}", version.Major, version.Minor, version.Build, version.Revision);
            }
            else
            {
                AppVesion = string.Format("{0}.{1}.{2}", version.Major, version.Minor, version.Build);
            }
        }

        public static SystemTypes SystemType { get { return mSystemType; } }

        public static Localizations Localization { get { return mLocalization; } }

        public static bool IsCoreInitialized { get { return mInitialized; } }

        public static string SQLMasterDB { get { return mSQLMasterDB; } }

        public static CultureInfo AM_Culture { get { return mAM_Culture; } }

        public static CultureInfo EN_Culture { get { return mEN_Culture; } }

        public static CultureInfo GE_Culture { get { return mGE_Culture; } }

        public static CultureInfo RU_Culture { get { return mRU_Culture; } }

        public static CultureInfo AR_Culture { get { return mAR_Culture; } }

        /// <summary>
        /// Only the MarketPlace system type counts as using a local database.
        /// </summary>
        public static bool IsLocalDatabase { get { return mSystemType == SystemTypes.MarketPlace; } }

        public static bool IsPublicSector { get { return mIsPublicSector; } }

        /// <summary>
        /// Compares the name, ignoring case, with the four customized cultures and sets both the UI
        /// and formatting culture, on the calling thread only. Any other name, en-US included,
        /// falls back to the customized invariant copy. For example, "ka-ge" becomes KA-GE and
        /// matches GE_Culture. The name must not be null and InitCore must have run, or the
        /// comparisons throw.
        /// </summary>
        public static void SetCurrentThreadCulture(string CultureName)
        {
            var aCurrentThread = Thread.CurrentThread;

            CultureName = CultureName.ToUpper();

            if (AM_Culture.Name.ToUpper() == CultureName)
            {
                aCurrentThread.CurrentUICulture = SettingsHelper.AM_Culture;
                aCurrentThread.CurrentCulture = SettingsHelper.AM_Culture;
            }
            else if (GE_Culture.Name.ToUpper() == CultureName)
            {
                aCurrentThread.CurrentUICulture = SettingsHelper.GE_Culture;
                aCurrentThread.CurrentCulture = SettingsHelper.GE_Culture;
            }
            else if (RU_Culture.Name.ToUpper() == CultureName)
            {
                aCurrentThread.CurrentUICulture = SettingsHelper.RU_Culture;
                aCurrentThread.CurrentCulture = SettingsHelper.RU_Culture;
            }
            else if (AR_Culture.Name.ToUpper() == CultureName)
            {
                aCurrentThread.CurrentUICulture = SettingsHelper.AR_Culture;
                aCurrentThread.CurrentCulture = SettingsHelper.AR_Culture;
            }

            else
            {
                aCurrentThread.CurrentCulture = EN_Culture;
                aCurrentThread.CurrentUICulture = EN_Culture;
            }
        }

        /// <summary>
        /// Reads the culture name once and caches it in the static field; passing true forces a
        /// fresh read. A non-blank per-user registry value under RegistryKey wins; otherwise the
        /// Culture setting from the config file is used. If both are missing, the cache stays null
        /// or blank, so the next call reads again.
        /// </summary>
        public static string GetCurrentCultureName(bool getFromRegistry = false)
        {
            if (string.IsNullOrWhiteSpace(CultureName) || getFromRegistry)
            {
                // Opened read-only; a missing key gives null instead of throwing.
                RegistryKey key = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, false);

                if (key == null)
                {
                    CultureName = GetConfigValue("Culture");
                }
                else
                {
                    CultureName = (string)key.GetValue("Culture", "");
                    key.Close();

                    if (string.IsNullOrWhiteSpace(CultureName))
                    {
                        CultureName = GetConfigValue("Culture");
                    }
                }
            }
            return CultureName;
        }

        /// <summary>
        /// MemoryStream.WriteTo writes the stream's entire contents, whatever its Position is.
        /// </summary>
        public static void CopyToFile(string filename, MemoryStream ms)
        {
            using (FileStream file = File.OpenWrite(filename))
            {
                ms.WriteTo(file);
                file.Flush();
                file.Close();
            }
        }

        /// <summary>
        /// Reads a possibly large text column in chunks of BufferLength characters. Each step moves
        /// the field offset forward by the count GetChars returned, and reading stops when a call
        /// returns zero. For example, a 20,000-character value is read as 8,000, 8,000 and 4,000
        /// characters, and the fourth call returns 0.
        /// </summary>
        public static string ColumnToString(this SqlDataReader reader, int ColumnOrdinal)
        {
            char[] buffer = new char[BufferLength];
            StringBuilder builder = new StringBuilder();
            int index = 0;
            int offset = 0;

            // ... Ensure we are not at the end of the stream.
            long number = reader.GetChars(ColumnOrdinal, (long)index, buffer, 0, BufferLength);

            while (number > 0)
            {
                builder.Append(buffer, 0, (int)number);
                // checked makes an offset beyond int range throw OverflowException instead of
                // wrapping around.
                offset = checked((int)((long)offset + number));

                number = reader.GetChars(ColumnOrdinal, (long)offset, buffer, 0, BufferLength);
            }

            return builder.ToString();
        }

        /// <summary>
        /// Computed on the first call and cached. Version 6.2 and above counts, as does any major
        /// version above 6: 6.1 gives false, while 6.2 and 10.0 give true. The version is whatever
        /// Environment.OSVersion reports to this process.
        /// </summary>
        public static bool IsOSVersionWindows8OrGreater()
        {
            if (!mIsOSVersionWindows8OrGreaterInitialize)
            {
                OperatingSystem os = System.Environment.OSVersion;
                mIsOSVersionWindows8OrGreater = (os.Platform == PlatformID.Win32NT) && ((os.Version.Major > 6) || (os.Version.Major == 6 && os.Version.Minor >= 2));
                mIsOSVersionWindows8OrGreaterInitialize = true;
            }
            return mIsOSVersionWindows8OrGreater;
        }

        /// <summary>
        /// Same test with a threshold of 6.1, recomputed on every call because it is not cached.
        /// </summary>
        public static bool IsOSVersionWindows7OrGreater()
        {
            OperatingSystem os = System.Environment.OSVersion;
            return (os.Platform == PlatformID.Win32NT) && ((os.Version.Major > 6) || (os.Version.Major == 6 && os.Version.Minor >= 1));
        }

        /// <summary>
        /// Replaces the process-wide default proxy for WebRequest only when address, user and
        /// password are all non-blank; otherwise the existing default stays.
        /// </summary>
        private static void ReadProxySettingsFromConfig()
        {
            var proxyAddress = ConfigurationManager.AppSettings["ProxyAddress"];
            var proxyUser = ConfigurationManager.AppSettings["ProxyUser"];
            var proxyPassword = ConfigurationManager.AppSettings["ProxyPassword"];

            if (!string.IsNullOrWhiteSpace(proxyAddress) && !string.IsNullOrWhiteSpace(proxyUser) && !string.IsNullOrWhiteSpace(proxyPassword))
            {
                WebRequest.DefaultWebProxy = new WebProxy(proxyAddress)
                {
                    Credentials = new NetworkCredential(proxyUser, proxyPassword)
                };
            }
        }

        /// <summary>
        /// Read from the b2bCloud app setting on first access and cached, with null meaning not yet
        /// read; a missing or blank setting falls back to the built-in default.
        /// </summary>
        public static string B2BCloudBaseAddress
        {
            get
            {
                if (mb2bCloudBaseAddress == null)
                {
                    mb2bCloudBaseAddress = ConfigurationManager.AppSettings["b2bCloud"];
                    if (string.IsNullOrWhiteSpace(mb2bCloudBaseAddress))
                    {
                        mb2bCloudBaseAddress = "https://cloud.vendor.example/";
                    }
                }
                return mb2bCloudBaseAddress;
            }
        }

        /// <summary>
        /// Not cached, so it is read on every access. A missing or blank setting means true, and a
        /// value that bool.TryParse rejects means false.
        /// </summary>
        public static bool AutoDetectProxyForUpdater
        {
            get
            {
                var value = ConfigurationManager.AppSettings["AutoDetectProxyForUpdater"];
                if (string.IsNullOrWhiteSpace(value))
                {
                    return true;
                }
                // TryParse leaves the out value false when parsing fails.
                bool.TryParse(value, out var intValue);
                return intValue;
            }
        }

        /// <summary>
        /// Same lazy, cached pattern as B2BCloudBaseAddress, but using the b2bService setting.
        /// </summary>
        public static string B2BServiceBaseAddress
        {
            get
            {
                if (mb2bServiceBaseAddress == null)
                {
                    mb2bServiceBaseAddress = ConfigurationManager.AppSettings["b2bService"];
                    if (string.IsNullOrWhiteSpace(mb2bServiceBaseAddress))
                    {
                        mb2bServiceBaseAddress = "https://services.vendor.example:4443/";
                    }
                }
                return mb2bServiceBaseAddress;
            }
        }

        /// <summary>
        /// Zero means not yet read. The default is 300, and a configured value replaces it only if
        /// it parses and is at least 5: "60" gives 60, while "3" or "abc" gives 300.
        /// </summary>
        public static int NotificationsCheckInterval
        {
            get
            {
                if (mNotificationsCheckInterval == 0)
                {
                    mNotificationsCheckInterval = 300;
                    if (int.TryParse(ConfigurationManager.AppSettings["NotificationsCheckInterval"], out var intValue) && intValue >= 5)
                    {
                        mNotificationsCheckInterval = intValue;
                    }
                }
                return mNotificationsCheckInterval;
            }
        }

        /// <summary>
        /// Returns one shared request, built on first use with empty DB, SQL server and instance
        /// parts. Callers fill it in, and later calls return the same object until
        /// ResetApplicationUpdateRequest drops it.
        /// </summary>
        public static UpdateRequest GetApplicationUpdateRequest()
        {
            if (mApplicationUpdateRequest == null)
            {
                mApplicationUpdateRequest = new UpdateRequest()
                {
                    DB = new DBInfo(),
                    SQLServer = new SQLServerInfo(),
                    Instance = new InstanceInfo()
                };
            }
            return mApplicationUpdateRequest;
        }

        public static void ResetApplicationUpdateRequest()
        {
            mApplicationUpdateRequest = null;
        }

        /// <summary>
        /// Returns as soon as any character from IllegalChars is found; the value must not be null.
        /// </summary>
        public static bool ContainsIllegalChars(string value)
        {
            foreach(var ch in IllegalChars)
            {
                if (value.IndexOf(ch) >= 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Removes every occurrence of each character; the IndexOf check skips Replace when a
        /// character is absent.
        /// </summary>
        public static string RemoveIllegalChars(string value)
        {
            foreach (var ch in IllegalChars)
            {
                if (value.IndexOf(ch) >= 0)
                {
                    value = value.Replace(ch.ToString(), "");
                }
            }
            return value;
        }

        /// <summary>
        /// Same check against IllegalCharsExceptNewLine, so carriage returns and line feeds are
        /// allowed.
        /// </summary>
        public static bool ContainsCharsExceptNewLine(string value)
        {
            foreach (var ch in IllegalCharsExceptNewLine)
            {
                if (value.IndexOf(ch) >= 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Strips the same reduced set, leaving carriage returns and line feeds in place.
        /// </summary>
        public static string RemoveIllegalCharsExceptNewLine(string value)
        {
            foreach (var ch in IllegalCharsExceptNewLine)
            {
                if (value.IndexOf(ch) >= 0)
                {
                    value = value.Replace(ch.ToString(), "");
                }
            }
            return value;
        }

        /// <summary>
        /// Parses the application's config file on every call and returns the setting's text. It
        /// returns null when the file is missing, neither section has the setting, or any exception
        /// occurs, because exceptions are swallowed.
        /// </summary>
        public static string GetConfigValue(string SettingName)
        {
            string value;

            try
            {
                var configFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile;
                if (File.Exists(configFile))
                {
                    var xpathDocument = new XPathDocument(configFile);
                    var xpathNavigator = xpathDocument.CreateNavigator();

                    // Settings are looked up in the applicationSettings section named after the
                    // product, first under the first section prefix and then under the second.
                    // Example: "Culture" for Trade is read from
                    // QuataVik.Trade.WPFClient.MySettings. This depends on mSystemTypeID, so it
                    // only finds values after InitCore has run.
                    var xPath = @"/configuration/applicationSettings/{0}.{1}.WPFClient.MySettings/setting[@name='{2}']";
                    var valueNavigator = xpathNavigator.SelectSingleNode(string.Format(xPath, FirstSectionName, mSystemTypeID, SettingName));
                    if (valueNavigator != null)
                    {
                        value = valueNavigator.Value;
                        return value;
                    }
                    else
                    {
                        valueNavigator = xpathNavigator.SelectSingleNode(string.Format(xPath, SecondSectionName, mSystemTypeID, SettingName));
                        if (valueNavigator != null)
                        {
                            value = valueNavigator.Value;
                            return value;
                        }
                    }
                }
            }
            catch (Exception)
            {            }
            return null;
        }

        /// <summary>
        /// AdditionalPath is joined as is, so it needs its own trailing slash: ("Save.png",
        /// "Toolbar/") ends in Images/Toolbar/Save.png inside the core UI assembly.
        /// </summary>
        public static string CreateCoreImageUri(string Image, string AdditionalPath = "")
        {
            return "pack://application:,,,/QuataVik.Core.UI;component/Images/" + AdditionalPath + Image;
        }

        /// <summary>
        /// Same as CreateCoreImageUri, but resolves against the application's own Images folder.
        /// </summary>
        public static string CreateAppImageUri(string Image, string AdditionalPath = "")
        {
            return "pack://application:,,,/Images/" + AdditionalPath + Image;
        }

        /// <summary>
        /// Creates the product temp folder when needed, so the returned path exists.
        /// </summary>
        public static string GetTempPath()
        {
            EnsureTempPath();
            return mTempPathID;
        }

        /// <summary>
        /// The prefix goes before a random name from Path.GetRandomFileName; only a name is
        /// returned and no file is created.
        /// </summary>
        public static string GetTempFileName(string extension = ".tmp", string prephix = "")
        {
            EnsureTempPath();
            return mTempPathID + prephix + Path.GetRandomFileName() + extension;
        }

        /// <summary>
        /// Returns the first free name, trying the bare prefix first and then numbered suffixes
        /// from 2 upward. For example, if Report.tmp and Report_2.tmp exist, it returns
        /// Report_3.tmp. The name is only checked, never created.
        /// </summary>
        public static string GetTempFileNameByPrephix(string Prephix, string extension = ".tmp")
        {
            var n = 2;

            var aFileName = Path.Combine(mTempPathID, Prephix + extension);

            EnsureTempPath();

            var aFileExists = File.Exists(aFileName);
            while (aFileExists)
            {
                aFileName = Path.Combine(mTempPathID, Prephix + "_" + n.ToString() + extension);
                aFileExists = File.Exists(aFileName);
                n += 1;
            }

            return aFileName;
        }

        /// <summary>
        /// Directory.CreateDirectory also creates any missing parent folders.
        /// </summary>
        private static void EnsureTempPath()
        {
            if (!Directory.Exists(mTempPathID))
            {
                Directory.CreateDirectory(mTempPathID);
            }
        }

        public static string RegistryKey { get { return mRegistryKey; } }

        /// <summary>
        /// Subkey under the product registry key that InitCore set.
        /// </summary>
        public static string ExcelAddInRegistryKey { get { return mRegistryKey + @"\ExcelAddIn"; } }

        public static string AppIconPath { get { return mAppIconPath; } }

        public static string ProductNameForB2B { get { return mProductNameForB2B; } }

        /// <summary>
        /// Calls Equals on sValue for each listed value; an empty list gives false, and a null
        /// sValue of a reference type throws.
        /// </summary>
        public static bool Inlist<T>(T sValue, params T[] lValues)
        {
            foreach (T lValue in lValues)
            {
                if (sValue.Equals(lValue))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Compares only the first eight bytes. Either array being null gives false, and a non-null
        /// array shorter than eight bytes throws.
        /// </summary>
        public static bool IsSameTS(byte[] ts1, byte[] ts2)
        {
            return (ts1 != null && ts2 != null) && ((((((((ts1[0] == ts2[0]) && (ts1[1] == ts2[1])) && (ts1[2] == ts2[2])) && (ts1[3] == ts2[3])) && (ts1[4] == ts2[4])) && (ts1[5] == ts2[5])) && (ts1[6] == ts2[6])) && (ts1[7] == ts2[7]));
        }

        /// <summary>
        /// Picks a culture for resource lookup from the calling thread's UI culture, returning new
        /// instances rather than the customized ones from InitCore. Print mode changes only the
        /// Armenian and fallback branches. Under Georgian localization an Armenian UI prints in
        /// ka-GE, and a fallback UI prints in hy-AM or ka-GE by localization, otherwise invariant.
        /// For example, an en-US UI in print mode under Armenia gives hy-AM.
        /// </summary>
        public static CultureInfo GetResourcesCulture(bool IsPrintMode = true)
        {
            var aCurrentCultureName = Thread.CurrentThread.CurrentUICulture.Name;
            switch (aCurrentCultureName.ToUpper())
            {
                case "HY-AM":
                    if (IsPrintMode)
                    {
                        if (mLocalization == Localizations.Georgia)
                        {
                            return new CultureInfo("ka-GE");
                        }
                        else
                        {
                            return new CultureInfo("hy-AM");
                        }
                    }
                    return new CultureInfo("hy-AM");

                case "AR-SY":
                    return new CultureInfo("ar-SY");

                case "KA-GE":
                    return new CultureInfo("ka-GE");

                case "RU-RU":
                    return new CultureInfo("ru-RU");

                // Also covers the invariant copy set up as EN_Culture, whose name is empty.
                default: // "EN-US"
                    if (IsPrintMode)
                    {
                        if (mLocalization == Localizations.Armenia)
                        {
                            return new CultureInfo("hy-AM");
                        }
                        else if (mLocalization == Localizations.Georgia)
                        {
                            return new CultureInfo("ka-GE");
                        }
                        else
                        {
                            return new CultureInfo("");

                        }
                    }
                    return new CultureInfo("");

            }
        }

        /// <summary>
        /// Reads the Release value of the .NET Framework 4 setup key from the 32-bit registry view
        /// and maps it through the descending thresholds in the local function, which return the
        /// first match. Returns "?" when the key or the value is missing, and "???" when opening
        /// the key throws.
        /// </summary>
        public static string GetDotNetVersionFromRegistry()
        {
            string CheckFor45PlusVersion(int releaseKey)
            {
                if (releaseKey >= 528040)
                    return "4.8 or later";
                if (releaseKey >= 461808)
                    return "4.7.2";
                if (releaseKey >= 461308)
                    return "4.7.1";
                if (releaseKey >= 460798)
                    return "4.7";
                if (releaseKey >= 394802)
                    return "4.6.2";
                if (releaseKey >= 394254)
                    return "4.6.1";
                if (releaseKey >= 393295)
                    return "4.6";
                if (releaseKey >= 379893)
                    return "4.5.2";
                if (releaseKey >= 378675)
                    return "4.5.1";
                if (releaseKey >= 378389)
                    return "4.5";
                // This line should never execute. A non-null release key should mean
                // that 4.5 or later is installed.
                return "??";
            }

            string version = "?";
            RegistryKey key = null;
            try
            {
                key = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\");
            }
            catch (Exception)
            {
                version = "???";
            }
            if (key != null)
            {
                using (key)
                {
                    object releaseKey = key.GetValue("Release");
                    if (releaseKey != null)
                    {
                        // The cast expects the registry value to be a DWORD, which boxes to int.
                        version = CheckFor45PlusVersion((int)releaseKey);
                    }
                }
            }
            return version;
        }
    }
}
