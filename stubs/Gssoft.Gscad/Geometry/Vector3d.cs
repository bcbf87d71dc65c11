// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: a vector in 3D space.
using System;
using System.Globalization;

namespace Gssoft.Gscad.Geometry
{
    public struct Vector3d : IFormattable
    {
        public Vector3d(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public double X { get; }
        public double Y { get; }
        public double Z { get; }

        public static Vector3d XAxis { get { return new Vector3d(1, 0, 0); } }
        public static Vector3d YAxis { get { return new Vector3d(0, 1, 0); } }
        public static Vector3d ZAxis { get { return new Vector3d(0, 0, 1); } }

        public double Length
        {
            get { return Math.Sqrt(X * X + Y * Y + Z * Z); }
        }

        public double LengthSqrd
        {
            get { return X * X + Y * Y + Z * Z; }
        }

        public double DotProduct(Vector3d v)
        {
            return X * v.X + Y * v.Y + Z * v.Z;
        }

        public Vector3d CrossProduct(Vector3d v)
        {
            return new Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X);
        }

        /// <summary>Unit vector of the same direction; a zero vector stays zero.</summary>
        public Vector3d GetNormal()
        {
            double len = Length;
            return len == 0 ? this : new Vector3d(X / len, Y / len, Z / len);
        }

        /// <summary>
        /// A vector perpendicular to this one, chosen by the arbitrary axis rule of the drawing format: for a direction
        /// near the Z axis the world Y axis crossed with it, otherwise the world Z axis crossed with it (so Z gives X).
        /// </summary>
        public Vector3d GetPerpendicularVector()
        {
            Vector3d n = GetNormal();
            const double limit = 1.0 / 64.0;
            if (Math.Abs(n.X) < limit && Math.Abs(n.Y) < limit)
            {
                return YAxis.CrossProduct(n);
            }
            return ZAxis.CrossProduct(n);
        }

        public Vector3d MultiplyBy(double value)
        {
            return new Vector3d(X * value, Y * value, Z * value);
        }

        public Vector3d DivideBy(double value)
        {
            return new Vector3d(X / value, Y / value, Z / value);
        }

        public Vector3d Negate()
        {
            return new Vector3d(-X, -Y, -Z);
        }

        /// <summary>Rotates counter-clockwise by angle (radians) about axis (right-hand rule).</summary>
        public Vector3d RotateBy(double angle, Vector3d axis)
        {
            return Matrix3d.Rotation(angle, axis, Point3d.Origin) * this;
        }

        /// <summary>Angle between the two vectors, 0..PI.</summary>
        public double GetAngleTo(Vector3d v)
        {
            double la = Length, lb = v.Length;
            if (la == 0 || lb == 0)
            {
                return 0;
            }
            double cross = CrossProduct(v).Length;
            double dot = DotProduct(v);
            return Math.Atan2(cross, dot);
        }

        /// <summary>Angle from this vector to v, counter-clockwise about referenceVector, 0..2PI.</summary>
        public double GetAngleTo(Vector3d v, Vector3d referenceVector)
        {
            double angle = GetAngleTo(v);
            if (CrossProduct(v).DotProduct(referenceVector) < 0)
            {
                angle = 2 * Math.PI - angle;
            }
            return angle >= 2 * Math.PI ? 0 : angle;
        }

        /// <summary>Parallel (same or opposite direction) when the sine of the angle is within EqualVector.</summary>
        public bool IsParallelTo(Vector3d v, Tolerance tolerance)
        {
            Vector3d a = GetNormal(), b = v.GetNormal();
            if (a.Length == 0 || b.Length == 0)
            {
                return false;
            }
            return a.CrossProduct(b).Length <= tolerance.EqualVector;
        }

        public bool IsEqualTo(Vector3d v)
        {
            return IsEqualTo(v, Tolerance.Global);
        }

        public bool IsEqualTo(Vector3d v, Tolerance tolerance)
        {
            return (this - v).Length <= tolerance.EqualVector;
        }

        public static Vector3d operator +(Vector3d a, Vector3d b)
        {
            return new Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        }

        public static Vector3d operator -(Vector3d a, Vector3d b)
        {
            return new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        }

        public static Vector3d operator *(Vector3d v, double value)
        {
            return v.MultiplyBy(value);
        }

        public static Vector3d operator /(Vector3d v, double value)
        {
            return v.DivideBy(value);
        }

        public static Vector3d operator *(Matrix3d matrix, Vector3d v)
        {
            return matrix.Transform(v);
        }

        public static bool operator ==(Vector3d a, Vector3d b)
        {
            return a.IsEqualTo(b);
        }

        public static bool operator !=(Vector3d a, Vector3d b)
        {
            return !a.IsEqualTo(b);
        }

        public override bool Equals(object obj)
        {
            return obj is Vector3d v && v.X == X && v.Y == Y && v.Z == Z;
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
