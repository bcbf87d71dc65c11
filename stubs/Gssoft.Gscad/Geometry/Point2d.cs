// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: a point and a vector in the plane.
using System;
using System.Globalization;

namespace Gssoft.Gscad.Geometry
{
    /// <summary>
    /// Only part of the library type is imitated here. The GstarCAD Point2d also has Add, Subtract
    /// and TransformBy, and this stub has none of them.
    /// </summary>
    public struct Point2d : IFormattable
    {
        public Point2d(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double X { get; }
        public double Y { get; }

        public static Point2d Origin
        {
            get { return new Point2d(0, 0); }
        }

        public double GetDistanceTo(Point2d point)
        {
            return (this - point).Length;
        }

        public bool IsEqualTo(Point2d point)
        {
            return IsEqualTo(point, Tolerance.Global);
        }

        public bool IsEqualTo(Point2d point, Tolerance tolerance)
        {
            return GetDistanceTo(point) <= tolerance.EqualPoint;
        }

        public static Point2d operator +(Point2d point, Vector2d vector)
        {
            return new Point2d(point.X + vector.X, point.Y + vector.Y);
        }

        public static Vector2d operator -(Point2d a, Point2d b)
        {
            return new Vector2d(a.X - b.X, a.Y - b.Y);
        }

        public static bool operator ==(Point2d a, Point2d b)
        {
            return a.IsEqualTo(b);
        }

        public static bool operator !=(Point2d a, Point2d b)
        {
            return !a.IsEqualTo(b);
        }

        public override bool Equals(object obj)
        {
            return obj is Point2d p && p.X == X && p.Y == Y;
        }

        public override int GetHashCode()
        {
            return X.GetHashCode() ^ (Y.GetHashCode() * 397);
        }

        public override string ToString()
        {
            return ToString(null, CultureInfo.InvariantCulture);
        }

        public string ToString(string format, IFormatProvider provider)
        {
            return "(" + X.ToString(format, provider) + "," + Y.ToString(format, provider) + ")";
        }
    }

    public struct Vector2d : IFormattable
    {
        public Vector2d(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double X { get; }
        public double Y { get; }

        public double Length
        {
            get { return Math.Sqrt(X * X + Y * Y); }
        }

        public Vector2d GetNormal()
        {
            double len = Length;
            return len == 0 ? this : new Vector2d(X / len, Y / len);
        }

        public double DotProduct(Vector2d v)
        {
            return X * v.X + Y * v.Y;
        }

        /// <summary>Z component of the cross product (positive when v is counter-clockwise from this).</summary>
        public double CrossProduct(Vector2d v)
        {
            return X * v.Y - Y * v.X;
        }

        public Vector2d Negate()
        {
            return new Vector2d(-X, -Y);
        }

        public Vector2d MultiplyBy(double value)
        {
            return new Vector2d(X * value, Y * value);
        }

        public bool IsParallelTo(Vector2d v, Tolerance tolerance)
        {
            Vector2d a = GetNormal(), b = v.GetNormal();
            if (a.Length == 0 || b.Length == 0)
            {
                return false;
            }
            return Math.Abs(a.CrossProduct(b)) <= tolerance.EqualVector;
        }

        public static Vector2d operator +(Vector2d a, Vector2d b)
        {
            return new Vector2d(a.X + b.X, a.Y + b.Y);
        }

        public static Vector2d operator *(Vector2d v, double value)
        {
            return v.MultiplyBy(value);
        }

        public override bool Equals(object obj)
        {
            return obj is Vector2d v && v.X == X && v.Y == Y;
        }

        public override int GetHashCode()
        {
            return X.GetHashCode() ^ (Y.GetHashCode() * 397);
        }

        public override string ToString()
        {
            return ToString(null, CultureInfo.InvariantCulture);
        }

        public string ToString(string format, IFormatProvider provider)
        {
            return "(" + X.ToString(format, provider) + "," + Y.ToString(format, provider) + ")";
        }
    }
}
