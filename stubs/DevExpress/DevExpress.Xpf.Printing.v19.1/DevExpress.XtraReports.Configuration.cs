// Stand-in for DevExpress.XtraReports.Configuration (DevExpress.XtraReports.v19.1): report settings, such as the
// file extension under which report layouts are stored.
namespace DevExpress.XtraReports.Configuration
{
    public class Settings
    {
        public static Settings Default { get; } = new Settings();
        public StorageOptions StorageOptions { get; } = new StorageOptions();
    }

    public class StorageOptions
    {
        public string Extension { get; set; } = ".repx";
    }
}
