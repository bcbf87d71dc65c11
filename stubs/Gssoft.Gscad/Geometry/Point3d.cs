// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: a point in 3D space.
using System;
using System.Globalization;

namespace Gssoft.Gscad.Geometry
{
    /// <summary>
    /// Unlike the GstarCAD Point3d, this stub has no TransformBy, Add or Subtract, so points are
    /// moved only through the Matrix3d * Point3d operator.
    /// </summary>
    public struct Point3d : IFormattable
    {
        public Point3d(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public double X { get; }
        public double Y { get; }
        public double Z { get; }

        public static Point3d Origin
        {
            get { return new Point3d(0, 0, 0); }
        }

        public double DistanceTo(Point3d point)
        {
            return (this - point).Length;
        }

        public Vector3d GetAsVector()
        {
            return new Vector3d(X, Y, Z);
        }

        public bool IsEqualTo(Point3d point)
        {
            return IsEqualTo(point, Tolerance.Global);
        }

        public bool IsEqualTo(Point3d point, Tolerance tolerance)
        {
            return DistanceTo(point) <= tolerance.EqualPoint;
        }

        public static Point3d operator +(Point3d point, Vector3d vector)
        {
            return new Point3d(point.X + vector.X, point.Y + vector.Y, point.Z + vector.Z);
        }

        public static Vector3d operator -(Point3d a, Point3d b)
        {
            return new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        }

        public static Point3d operator *(Matrix3d matrix, Point3d point)
        {
            return matrix.Transform(point);
        }

        /// <summary>Equal within the global point tolerance.</summary>
        public static bool operator ==(Point3d a, Point3d b)
        {
            return a.IsEqualTo(b);
        }

        public static bool operator !=(Point3d a, Point3d b)
        {
            return !a.IsEqualTo(b);
        }

        public override bool Equals(object obj)
        {
            return obj is Point3d p && p.X == X && p.Y == Y && p.Z == Z;
        }

        public override int GetHashCode()
        {
            return X.GetHashCode() ^ (Y.GetHashCode() * 397) ^ (Z.GetHashCode() * 7919);
        }

        public override string ToString()
        {
            return ToString(null, CultureInfo.InvariantCulture);
        }

        public string ToString(string format, IFormatProvider provider)
        {
            return "(" + X.ToString(format, provider) + "," + Y.ToString(format, provider) + "," + Z.ToString(format, provider) + ")";
        }
    }
}
