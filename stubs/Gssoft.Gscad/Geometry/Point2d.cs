// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: a point and a vector in the plane.
using System;
using System.Globalization;

namespace Gssoft.Gscad.Geometry
{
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

        public Vector2d GetAsVector()
        {
            return new Vector2d(X, Y);
        }

        public bool IsEqualTo(Point2d point)
        {
            return IsEqualTo(point, Tolerance.Global);
        }

        public bool IsEqualTo(Point2d point, Tolerance tolerance)
        {
            return GetDistanceTo(point) <= tolerance.EqualPoint;
        }

        public double[] ToArray()
        {
            return new[] { X, Y };
        }

        public static Point2d operator +(Point2d point, Vector2d vector)
        {
            return new Point2d(point.X + vector.X, point.Y + vector.Y);
        }

        public static Point2d operator -(Point2d point, Vector2d vector)
        {
            return new Point2d(point.X - vector.X, point.Y - vector.Y);
        }

        public static Vector2d operator -(Point2d a, Point2d b)
        {
            return new Vector2d(a.X - b.X, a.Y - b.Y);
        }

        /// <summary>Equal within the global point tolerance.</summary>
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

        public string ToString(IFormatProvider provider)
        {
            return ToString(null, provider);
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

        public static Vector2d XAxis { get { return new Vector2d(1, 0); } }
        public static Vector2d YAxis { get { return new Vector2d(0, 1); } }

        public double Length
        {
            get { return Math.Sqrt(X * X + Y * Y); }
        }

        /// <summary>Angle from the X axis, 0..2PI.</summary>
        public double Angle
        {
            get
            {
                double a = Math.Atan2(Y, X);
                return a < 0 ? a + 2 * Math.PI : a;
            }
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

        /// <summary>Angle between the two vectors, 0..PI.</summary>
        public double GetAngleTo(Vector2d v)
        {
            if (Length == 0 || v.Length == 0)
            {
                return 0;
            }
            return Math.Abs(Math.Atan2(CrossProduct(v), DotProduct(v)));
        }

        public Vector2d Negate()
        {
            return new Vector2d(-X, -Y);
        }

        public Vector2d MultiplyBy(double value)
        {
            return new Vector2d(X * value, Y * value);
        }

        public Vector2d RotateBy(double angle)
        {
            double c = Math.Cos(angle), s = Math.Sin(angle);
            return new Vector2d(X * c - Y * s, X * s + Y * c);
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

        public bool IsEqualTo(Vector2d v, Tolerance tolerance)
        {
            return (this - v).Length <= tolerance.EqualVector;
        }

        public static Vector2d operator +(Vector2d a, Vector2d b)
        {
            return new Vector2d(a.X + b.X, a.Y + b.Y);
        }

        public static Vector2d operator -(Vector2d a, Vector2d b)
        {
            return new Vector2d(a.X - b.X, a.Y - b.Y);
        }

        public static Vector2d operator -(Vector2d v)
        {
            return v.Negate();
        }

        public static Vector2d operator *(Vector2d v, double value)
        {
            return v.MultiplyBy(value);
        }

        public static Vector2d operator *(double value, Vector2d v)
        {
            return v.MultiplyBy(value);
        }

        public static bool operator ==(Vector2d a, Vector2d b)
        {
            return a.IsEqualTo(b, Tolerance.Global);
        }

        public static bool operator !=(Vector2d a, Vector2d b)
        {
            return !a.IsEqualTo(b, Tolerance.Global);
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
