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

    /// <summary>Argument checks: a null argument throws ArgumentNullException.</summary>
    public static class Guard
    {
        public static void ArgumentNotNull(object value, string name) { if (value == null) throw new System.ArgumentNullException(name); }
    }

    /// <summary>Color helpers over System.Drawing.Color.</summary>
    public static class DXColor
    {
        public static readonly System.Drawing.Color Empty = System.Drawing.Color.Empty;
        public static readonly System.Drawing.Color Black = System.Drawing.Color.Black;
        public static bool IsEmpty(System.Drawing.Color color) { return color.IsEmpty; }
        public static bool IsTransparentOrEmpty(System.Drawing.Color color) { return color.IsEmpty || color.A == 0; }
    }
}
