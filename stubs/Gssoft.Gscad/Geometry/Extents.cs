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

        public void Set(Point3d min, Point3d max)
        {
            mMin = min;
            mMax = max;
            mSet = true;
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

        public void AddExtents(Extents3d extents)
        {
            if (!extents.mSet)
            {
                return;
            }
            AddPoint(extents.mMin);
            AddPoint(extents.mMax);
        }

        /// <summary>Replaces the box by the box of its eight transformed corners.</summary>
        public void TransformBy(Matrix3d transform)
        {
            if (!mSet)
            {
                return;
            }
            Point3d a = mMin, b = mMax;
            mSet = false;
            for (int i = 0; i < 8; i++)
            {
                AddPoint(transform * new Point3d((i & 1) == 0 ? a.X : b.X, (i & 2) == 0 ? a.Y : b.Y, (i & 4) == 0 ? a.Z : b.Z));
            }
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

        public void AddPoint(Point2d point)
        {
            if (!mSet)
            {
                mMin = point;
                mMax = point;
                mSet = true;
                return;
            }
            mMin = new Point2d(System.Math.Min(mMin.X, point.X), System.Math.Min(mMin.Y, point.Y));
            mMax = new Point2d(System.Math.Max(mMax.X, point.X), System.Math.Max(mMax.Y, point.Y));
        }

        public static bool operator ==(Extents2d a, Extents2d b)
        {
            return a.mMin == b.mMin && a.mMax == b.mMax;
        }

        public static bool operator !=(Extents2d a, Extents2d b)
        {
            return !(a == b);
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
