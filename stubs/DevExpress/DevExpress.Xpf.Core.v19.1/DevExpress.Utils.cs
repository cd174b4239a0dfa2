// Stand-in for DevExpress.Utils (DevExpress.Data.v19.1): the three-state boolean and small helpers the suite uses.
namespace DevExpress.Utils
{
    public enum DefaultBoolean { True, False, Default }
}
