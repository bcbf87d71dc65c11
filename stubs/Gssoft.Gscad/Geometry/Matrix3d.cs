// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: a 4x4 affine transform, row-major
// (element [i, j] is row i, column j; the translation is column 3, so ToArray()[3], [7], [11] are X, Y, Z moves).
// Points are column vectors: (A * B) * p == A * (B * p).
using System;
using System.Globalization;
using System.Text;

namespace Gssoft.Gscad.Geometry
{
    /// <summary>
    /// Only part of the library struct is imitated here. The GstarCAD Matrix3d also offers
    /// Transpose, Mirroring, Projection, PreMultiplyBy and PostMultiplyBy, and this stub has none
    /// of them.
    /// </summary>
    public struct Matrix3d
    {
        // Never changed after construction (copies of the struct share it); null stands for the zero matrix.
        private readonly double[] mData;

        public Matrix3d(double[] data)
        {
            if (data == null || data.Length != 16)
            {
                throw new ArgumentException("Matrix3d needs 16 values (row-major).", nameof(data));
            }
            mData = (double[])data.Clone();
        }

        private Matrix3d(double[] data, bool own)
        {
            mData = data;
        }

        public static Matrix3d Identity
        {
            get { return new Matrix3d(new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 }, true); }
        }

        public double this[int row, int column]
        {
            get
            {
                if (row < 0 || row > 3 || column < 0 || column > 3)
                {
                    throw new IndexOutOfRangeException();
                }
                return mData == null ? 0 : mData[row * 4 + column];
            }
        }

        /// <summary>Same as the indexer; the project calls it under this name.</summary>
        public double get_ElementAt(int row, int column)
        {
            return this[row, column];
        }

        public double[] ToArray()
        {
            return mData == null ? new double[16] : (double[])mData.Clone();
        }

        private double E(int r, int c)
        {
            return mData == null ? 0 : mData[r * 4 + c];
        }

        internal Point3d Transform(Point3d p)
        {
            double x = E(0, 0) * p.X + E(0, 1) * p.Y + E(0, 2) * p.Z + E(0, 3);
            double y = E(1, 0) * p.X + E(1, 1) * p.Y + E(1, 2) * p.Z + E(1, 3);
            double z = E(2, 0) * p.X + E(2, 1) * p.Y + E(2, 2) * p.Z + E(2, 3);
            double w = E(3, 0) * p.X + E(3, 1) * p.Y + E(3, 2) * p.Z + E(3, 3);
            if (w != 1 && w != 0)
            {
                x /= w;
                y /= w;
                z /= w;
            }
            return new Point3d(x, y, z);
        }

        internal Vector3d Transform(Vector3d v)
        {
            return new Vector3d(E(0, 0) * v.X + E(0, 1) * v.Y + E(0, 2) * v.Z,
                                E(1, 0) * v.X + E(1, 1) * v.Y + E(1, 2) * v.Z,
                                E(2, 0) * v.X + E(2, 1) * v.Y + E(2, 2) * v.Z);
        }

        public static Matrix3d operator *(Matrix3d a, Matrix3d b)
        {
            double[] r = new double[16];
            for (int i = 0; i < 4; i++)
            {
                for (int j = 0; j < 4; j++)
                {
                    double s = 0;
                    for (int k = 0; k < 4; k++)
                    {
                        s += a.E(i, k) * b.E(k, j);
                    }
                    r[i * 4 + j] = s;
                }
            }
            return new Matrix3d(r, true);
        }

        /// <summary>Inverse by Gauss-Jordan elimination; throws for a singular matrix.</summary>
        public Matrix3d Inverse()
        {
            double[,] a = new double[4, 8];
            for (int i = 0; i < 4; i++)
            {
                for (int j = 0; j < 4; j++)
                {
                    a[i, j] = E(i, j);
                }
                a[i, 4 + i] = 1;
            }
            for (int col = 0; col < 4; col++)
            {
                int pivot = col;
                for (int r = col + 1; r < 4; r++)
                {
                    if (Math.Abs(a[r, col]) > Math.Abs(a[pivot, col]))
                    {
                        pivot = r;
                    }
                }
                if (Math.Abs(a[pivot, col]) < 1e-300)
                {
                    throw new InvalidOperationException("Matrix3d is singular and has no inverse.");
                }
                if (pivot != col)
                {
                    for (int j = 0; j < 8; j++)
                    {
                        double t = a[col, j];
                        a[col, j] = a[pivot, j];
                        a[pivot, j] = t;
                    }
                }
                double d = a[col, col];
                for (int j = 0; j < 8; j++)
                {
                    a[col, j] /= d;
                }
                for (int r = 0; r < 4; r++)
                {
                    if (r != col && a[r, col] != 0)
                    {
                        double f = a[r, col];
                        for (int j = 0; j < 8; j++)
                        {
                            a[r, j] -= f * a[col, j];
                        }
                    }
                }
            }
            double[] res = new double[16];
            for (int i = 0; i < 4; i++)
            {
                for (int j = 0; j < 4; j++)
                {
                    res[i * 4 + j] = a[i, 4 + j];
                }
            }
            return new Matrix3d(res, true);
        }

        /// <summary>Largest length of the images of the three unit axes (the scale of a uniform scaling).</summary>
        public double GetScale()
        {
            double sx = new Vector3d(E(0, 0), E(1, 0), E(2, 0)).Length;
            double sy = new Vector3d(E(0, 1), E(1, 1), E(2, 1)).Length;
            double sz = new Vector3d(E(0, 2), E(1, 2), E(2, 2)).Length;
            return Math.Max(sx, Math.Max(sy, sz));
        }

        public bool IsEqualTo(Matrix3d m, Tolerance tolerance)
        {
            for (int i = 0; i < 4; i++)
            {
                for (int j = 0; j < 4; j++)
                {
                    if (Math.Abs(E(i, j) - m.E(i, j)) > tolerance.EqualPoint)
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        private static Matrix3d FromColumns(Vector3d x, Vector3d y, Vector3d z, Point3d origin)
        {
            return new Matrix3d(new double[]
            {
                x.X, y.X, z.X, origin.X,
                x.Y, y.Y, z.Y, origin.Y,
                x.Z, y.Z, z.Z, origin.Z,
                0, 0, 0, 1
            }, true);
        }

        public static Matrix3d Displacement(Vector3d vector)
        {
            return FromColumns(Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, new Point3d(vector.X, vector.Y, vector.Z));
        }

        /// <summary>Uniform scaling by scale about center.</summary>
        public static Matrix3d Scaling(double scale, Point3d center)
        {
            return new Matrix3d(new double[]
            {
                scale, 0, 0, center.X * (1 - scale),
                0, scale, 0, center.Y * (1 - scale),
                0, 0, scale, center.Z * (1 - scale),
                0, 0, 0, 1
            }, true);
        }

        /// <summary>Counter-clockwise rotation by angle (radians) about axis through center (right-hand rule).</summary>
        public static Matrix3d Rotation(double angle, Vector3d axis, Point3d center)
        {
            Vector3d u = axis.GetNormal();
            if (u.Length == 0)
            {
                throw new ArgumentException("Rotation axis has zero length.", nameof(axis));
            }
            double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            double x = u.X, y = u.Y, z = u.Z;
            double r00 = t * x * x + c, r01 = t * x * y - s * z, r02 = t * x * z + s * y;
            double r10 = t * x * y + s * z, r11 = t * y * y + c, r12 = t * y * z - s * x;
            double r20 = t * x * z - s * y, r21 = t * y * z + s * x, r22 = t * z * z + c;
            // p' = R (p - c) + c
            double tx = center.X - (r00 * center.X + r01 * center.Y + r02 * center.Z);
            double ty = center.Y - (r10 * center.X + r11 * center.Y + r12 * center.Z);
            double tz = center.Z - (r20 * center.X + r21 * center.Y + r22 * center.Z);
            return new Matrix3d(new double[] { r00, r01, r02, tx, r10, r11, r12, ty, r20, r21, r22, tz, 0, 0, 0, 1 }, true);
        }

        /// <summary>
        /// Maps the coordinate system (fromOrigin, fromXAxis, fromYAxis, fromZAxis) onto (toOrigin, toXAxis, toYAxis,
        /// toZAxis): a point with coordinates (a, b, c) in the first system goes to the point with the same
        /// coordinates in the second.
        /// </summary>
        public static Matrix3d AlignCoordinateSystem(Point3d fromOrigin, Vector3d fromXAxis, Vector3d fromYAxis, Vector3d fromZAxis,
            Point3d toOrigin, Vector3d toXAxis, Vector3d toYAxis, Vector3d toZAxis)
        {
            Matrix3d from = FromColumns(fromXAxis, fromYAxis, fromZAxis, fromOrigin);
            Matrix3d to = FromColumns(toXAxis, toYAxis, toZAxis, toOrigin);
            return to * from.Inverse();
        }

        /// <summary>
        /// From the plane with this normal through the origin (its X axis chosen by the arbitrary axis rule, see
        /// Vector3d.GetPerpendicularVector) to world coordinates.
        /// </summary>
        public static Matrix3d PlaneToWorld(Vector3d normal)
        {
            Vector3d z = normal.GetNormal();
            if (z.Length == 0)
            {
                throw new ArgumentException("Plane normal has zero length.", nameof(normal));
            }
            Vector3d x = z.GetPerpendicularVector().GetNormal();
            Vector3d y = z.CrossProduct(x).GetNormal();
            return FromColumns(x, y, z, Point3d.Origin);
        }

        public static Matrix3d PlaneToWorld(Plane plane)
        {
            return Displacement(plane.PointOnPlane.GetAsVector()) * PlaneToWorld(plane.Normal);
        }

        public static Matrix3d WorldToPlane(Plane plane)
        {
            return PlaneToWorld(plane).Inverse();
        }

        public override bool Equals(object obj)
        {
            return obj is Matrix3d m && IsEqualTo(m, new Tolerance(0, 0));
        }

        public override int GetHashCode()
        {
            int h = 17;
            for (int i = 0; i < 16; i++)
            {
                h = h * 31 + E(i / 4, i % 4).GetHashCode();
            }
            return h;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder("(");
            for (int i = 0; i < 4; i++)
            {
                sb.Append(i == 0 ? "(" : ",(");
                for (int j = 0; j < 4; j++)
                {
                    sb.Append(j == 0 ? "" : ",").Append(E(i, j).ToString(CultureInfo.InvariantCulture));
                }
                sb.Append(")");
            }
            return sb.Append(")").ToString();
        }
    }

    /// <summary>Placeholder of the 2D transform: the project only passes it through (raster image arguments).</summary>
    public struct Matrix2d
    {
    }
}
