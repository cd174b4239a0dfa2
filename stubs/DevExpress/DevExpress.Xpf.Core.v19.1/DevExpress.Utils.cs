// Stand-in for DevExpress.Utils (DevExpress.Data.v19.1): the three-state boolean and small helpers the suite uses.
namespace DevExpress.Utils
{
    public enum DefaultBoolean { True, False, Default }

    /// <summary>A point with float coordinates (report layout units).</summary>
    public struct PointFloat
    {
        public PointFloat(float x, float y) : this() { X = x; Y = y; }
        public float X { get; set; }
        public float Y { get; set; }
        public static readonly PointFloat Empty = new PointFloat();
        public override string ToString() { return X.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + Y.ToString(System.Globalization.CultureInfo.InvariantCulture); }
    }
}
