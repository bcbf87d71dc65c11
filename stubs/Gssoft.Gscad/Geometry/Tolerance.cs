// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: geometric tolerance.
// EqualVector is compared with the sine of the angle between unit directions, EqualPoint with distances.
namespace Gssoft.Gscad.Geometry
{
    public struct Tolerance
    {
        private static Tolerance sGlobal = new Tolerance(1e-10, 1e-10);

        public Tolerance(double equalVector, double equalPoint)
        {
            EqualVector = equalVector;
            EqualPoint = equalPoint;
        }

        public double EqualVector { get; }
        public double EqualPoint { get; }

        public static Tolerance Global
        {
            get { return sGlobal; }
            set { sGlobal = value; }
        }

        public override string ToString()
        {
            return "(" + EqualVector.ToString(System.Globalization.CultureInfo.InvariantCulture) + ","
                + EqualPoint.ToString(System.Globalization.CultureInfo.InvariantCulture) + ")";
        }
    }
}
