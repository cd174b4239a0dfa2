namespace QuataVik.Core {
    using System;
    
    
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    public partial class Resources {
        
        /// <summary>
        ///   Looks up a localized string similar to ԱԱՀ-ի տոկոս՝.
        /// </summary>
        public static string VATPercent {
            get {
                return ResourceManager.GetString("VATPercent", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to ԱԱՀ-ի տեսակը՝.
        /// </summary>
        public static string VATType {
            get {
                return ResourceManager.GetString("VATType", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Տեսակները.
        /// </summary>
        public static string VATTypes {
            get {
                return ResourceManager.GetString("VATTypes", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Version.
        /// </summary>
        public static string Version {
            get {
                return ResourceManager.GetString("Version", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Տարբերակ.
        /// </summary>
        public static string VersionCapital {
            get {
                return ResourceManager.GetString("VersionCapital", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Տարբերակների/Թարմացումների.
        /// </summary>
        public static string VersionsUpdates {
            get {
                return ResourceManager.GetString("VersionsUpdates", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Տարբերակն արդեն թարմացված է։.
        /// </summary>
        public static string VersionUpgraded {
            get {
                return ResourceManager.GetString("VersionUpgraded", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Դիտել.
        /// </summary>
        public static string View {
            get {
                return ResourceManager.GetString("View", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Կից փաստաթղթեր.
        /// </summary>
        public static string ViewAttachments {
            get {
                return ResourceManager.GetString("ViewAttachments", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Դիտել մանրամասները.
        /// </summary>
        public static string ViewDetails {
            get {
                return ResourceManager.GetString("ViewDetails", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Դիտել Tradex-ից.
        /// </summary>
        public static string ViewGoodFromB2B {
            get {
                return ResourceManager.GetString("ViewGoodFromB2B", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Դիտել ավելին.
        /// </summary>
        public static string ViewMoreDetails {
            get {
                return ResourceManager.GetString("ViewMoreDetails", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Դիտել Tradex-ում.
        /// </summary>
        public static string ViewOrganizationFromB2B {
            get {
                return ResourceManager.GetString("ViewOrganizationFromB2B", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Դիտել մատակարարին:.
        /// </summary>
        public static string ViewSupplierMT {
            get {
                return ResourceManager.GetString("ViewSupplierMT", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Դիտել գործարքները.
        /// </summary>
        public static string ViewTrans {
            get {
                return ResourceManager.GetString("ViewTrans", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Տեսանելիությունը կառավարվում է համակարգի կողմից.
        /// </summary>
        public static string VisibilityControlledBySystem {
            get {
                return ResourceManager.GetString("VisibilityControlledBySystem", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Սպասվում է Ձեր պատասխանը դիտարկչից:.
        /// </summary>
        public static string WaitingResponseFromBrowser {
            get {
                return ResourceManager.GetString("WaitingResponseFromBrowser", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Նախազգուշացում.
        /// </summary>
        public static string Warning {
            get {
                return ResourceManager.GetString("Warning", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Նախազգուշացումներ.
        /// </summary>
        public static string Warnings {
            get {
                return ResourceManager.GetString("Warnings", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Դիտեք տեսանյութը.
        /// </summary>
        public static string WatchVideo {
            get {
                return ResourceManager.GetString("WatchVideo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Առաքման դեպքում ապրանքագիր.
        /// </summary>
        public static string WayBill {
            get {
                return ResourceManager.GetString("WayBill", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to WCF Ծառայութուններ.
        /// </summary>
        public static string WCFServices {
            get {
                return ResourceManager.GetString("WCFServices", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Կայք.
        /// </summary>
        public static string WebPage {
            get {
                return ResourceManager.GetString("WebPage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to WebSite.
        /// </summary>
        public static string WebSite {
            get {
                return ResourceManager.GetString("WebSite", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Շաբաթ.
        /// </summary>
        public static string Week {
            get {
                return ResourceManager.GetString("Week", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Շաբաթական.
        /// </summary>
        public static string Weekly {
            get {
                return ResourceManager.GetString("Weekly", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Զանգվածը.
        /// </summary>
        public static string Weight {
            get {
                return ResourceManager.GetString("Weight", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Համապատասխանություն ըստ լրիվ բառի.
        /// </summary>
        public static string WholeWord {
            get {
                return ResourceManager.GetString("WholeWord", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Windows .
        /// </summary>
        public static string Windows {
            get {
                return ResourceManager.GetString("Windows", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Windows նույնականացում.
        /// </summary>
        public static string WindowsAuthentication {
            get {
                return ResourceManager.GetString("WindowsAuthentication", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to մնացորդ արժույքով առկա է.
        /// </summary>
        public static string WithCurrencyRemExist {
            get {
                return ResourceManager.GetString("WithCurrencyRemExist", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Առանց ԱԱՀ-ի.
        /// </summary>
        public static string WithoutVAT {
            get {
                return ResourceManager.GetString("WithoutVAT", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Ներառյալ ԱԱՀ.
        /// </summary>
        public static string WithVAT {
            get {
                return ResourceManager.GetString("WithVAT", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Աշխ․ ժամանակ․.
        /// </summary>
        public static string WorkPeriodShort {
            get {
                return ResourceManager.GetString("WorkPeriodShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Սարքը.
        /// </summary>
        public static string Workstation {
            get {
                return ResourceManager.GetString("Workstation", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Սխալ ժամանակահատված։.
        /// </summary>
        public static string WrongDatePeriod {
            get {
                return ResourceManager.GetString("WrongDatePeriod", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to XML փաստաթուղթը պետք է նկարագրված լինի Exchange խմբի տարրով։.
        /// </summary>
        public static string XMLRootElementMustBeExchange {
            get {
                return ResourceManager.GetString("XMLRootElementMustBeExchange", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to XML փաստաթուղթը սխալ տվյալների կառուցվածքի տարբերակի է: Սխալը հետևյալն է՝.
        /// </summary>
        public static string XmlSchemaValidationError {
            get {
                return ResourceManager.GetString("XmlSchemaValidationError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Տարի.
        /// </summary>
        public static string Year {
            get {
                return ResourceManager.GetString("Year", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Տարեկան.
        /// </summary>
        public static string Yearly {
            get {
                return ResourceManager.GetString("Yearly", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Այո.
        /// </summary>
        public static string Yes {
            get {
                return ResourceManager.GetString("Yes", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Երեկ.
        /// </summary>
        public static string Yesterday {
            get {
                return ResourceManager.GetString("Yesterday", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to YouTube.
        /// </summary>
        public static string YouTube {
            get {
                return ResourceManager.GetString("YouTube", resourceCulture);
            }
        }
    }
}
