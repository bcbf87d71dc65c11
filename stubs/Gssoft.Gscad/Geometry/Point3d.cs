// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: a point in 3D space.
using System;
using System.Globalization;

namespace Gssoft.Gscad.Geometry
{
    public struct Point3d : IFormattable
    {
        public Point3d(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public Point3d(double[] xyz) : this(xyz[0], xyz[1], xyz[2])
        {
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

        public Point3d Add(Vector3d vector)
        {
            return this + vector;
        }

        public Point3d Subtract(Vector3d vector)
        {
            return this - vector;
        }

        public Point3d TransformBy(Matrix3d leftSide)
        {
            return leftSide * this;
        }

        public Point3d MultiplyBy(double value)
        {
            return new Point3d(X * value, Y * value, Z * value);
        }

        public Point2d Convert2d()
        {
            return new Point2d(X, Y);
        }

        public bool IsEqualTo(Point3d point)
        {
            return IsEqualTo(point, Tolerance.Global);
        }

        public bool IsEqualTo(Point3d point, Tolerance tolerance)
        {
            return DistanceTo(point) <= tolerance.EqualPoint;
        }

        public double[] ToArray()
        {
            return new[] { X, Y, Z };
        }

        public double this[int index]
        {
            get
            {
                switch (index)
                {
                    case 0: return X;
                    case 1: return Y;
                    case 2: return Z;
                    default: throw new IndexOutOfRangeException();
                }
            }
        }

        public static Point3d operator +(Point3d point, Vector3d vector)
        {
            return new Point3d(point.X + vector.X, point.Y + vector.Y, point.Z + vector.Z);
        }

        public static Point3d operator -(Point3d point, Vector3d vector)
        {
            return new Point3d(point.X - vector.X, point.Y - vector.Y, point.Z - vector.Z);
        }

        public static Vector3d operator -(Point3d a, Point3d b)
        {
            return new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        }

        public static Point3d operator *(Matrix3d matrix, Point3d point)
        {
            return matrix.Transform(point);
        }

        public static Point3d operator *(double value, Point3d point)
        {
            return point.MultiplyBy(value);
        }

        public static Point3d operator *(Point3d point, double value)
        {
            return point.MultiplyBy(value);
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

        public string ToString(IFormatProvider provider)
        {
            return ToString(null, provider);
        }

        public string ToString(string format, IFormatProvider provider)
        {
            return "(" + X.ToString(format, provider) + "," + Y.ToString(format, provider) + "," + Z.ToString(format, provider) + ")";
        }
    }
}
