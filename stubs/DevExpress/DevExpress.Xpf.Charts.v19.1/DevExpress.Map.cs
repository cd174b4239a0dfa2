// Stand-in for the DevExpress.Map namespace (DevExpress.Map.v19.1.Core): map coordinates.
namespace DevExpress.Map
{
    public abstract class CoordPoint
    {
        protected CoordPoint(double x, double y) { X = x; Y = y; }
        protected double X { get; set; }
        protected double Y { get; set; }
        public double GetX() { return X; }
        public double GetY() { return Y; }
    }
}
