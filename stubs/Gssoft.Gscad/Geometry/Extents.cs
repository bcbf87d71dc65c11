// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: axis-aligned bounding boxes.
// A box made with the parameterless constructor is empty until the first AddPoint/AddExtents.
using Gssoft.Gscad.Geometry;

namespace Gssoft.Gscad.DatabaseServices
{
    public struct Extents3d
    {
        private Point3d mMin;
        private Point3d mMax;
        private bool mSet;

        /// <summary>Keeps the corners as given.</summary>
        public Extents3d(Point3d min, Point3d max)
        {
            mMin = min;
            mMax = max;
            mSet = true;
        }

        public Point3d MinPoint
        {
            get { return mMin; }
        }

        public Point3d MaxPoint
        {
            get { return mMax; }
        }

        public void AddPoint(Point3d point)
        {
            if (!mSet)
            {
                mMin = point;
                mMax = point;
                mSet = true;
                return;
            }
            mMin = new Point3d(System.Math.Min(mMin.X, point.X), System.Math.Min(mMin.Y, point.Y), System.Math.Min(mMin.Z, point.Z));
            mMax = new Point3d(System.Math.Max(mMax.X, point.X), System.Math.Max(mMax.Y, point.Y), System.Math.Max(mMax.Z, point.Z));
        }

        public bool IsEqualTo(Extents3d other, Tolerance tolerance)
        {
            return mMin.IsEqualTo(other.mMin, tolerance) && mMax.IsEqualTo(other.mMax, tolerance);
        }

        public static bool operator ==(Extents3d a, Extents3d b)
        {
            return a.IsEqualTo(b, Tolerance.Global);
        }

        public static bool operator !=(Extents3d a, Extents3d b)
        {
            return !a.IsEqualTo(b, Tolerance.Global);
        }

        public override bool Equals(object obj)
        {
            return obj is Extents3d e && e.mMin.Equals(mMin) && e.mMax.Equals(mMax);
        }

        public override int GetHashCode()
        {
            return mMin.GetHashCode() ^ (mMax.GetHashCode() * 397);
        }

        public override string ToString()
        {
            return "(" + mMin.ToString() + "," + mMax.ToString() + ")";
        }
    }

    public struct Extents2d
    {
        private Point2d mMin;
        private Point2d mMax;
        private bool mSet;

        public Extents2d(double minX, double minY, double maxX, double maxY)
            : this(new Point2d(minX, minY), new Point2d(maxX, maxY))
        {
        }

        public Extents2d(Point2d min, Point2d max)
        {
            mMin = min;
            mMax = max;
            mSet = true;
        }

        public Point2d MinPoint
        {
            get { return mMin; }
        }

        public Point2d MaxPoint
        {
            get { return mMax; }
        }

        public override bool Equals(object obj)
        {
            return obj is Extents2d e && e.mMin.Equals(mMin) && e.mMax.Equals(mMax);
        }

        public override int GetHashCode()
        {
            return mMin.GetHashCode() ^ (mMax.GetHashCode() * 397);
        }

        public override string ToString()
        {
            return "(" + mMin.ToString() + "," + mMax.ToString() + ")";
        }
    }
}
