// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: infinite lines and line segments in 3D.
// The parameter runs along the defining vector: 0 at the first point, 1 at the second (the segment's end).
using System;

namespace Gssoft.Gscad.Geometry
{
    public abstract class LinearEntity3d : Curve3d
    {
        protected Point3d mOrigin;
        protected Vector3d mVector;

        protected LinearEntity3d(Point3d origin, Vector3d vector)
        {
            // A zero vector is kept (a degenerate segment): it is parallel to nothing and meets nothing.
            mOrigin = origin;
            mVector = vector;
        }

        internal abstract bool IsBounded { get; }

        internal override double StartParameter
        {
            get { return 0; }
        }

        internal override double EndParameter
        {
            get { return 1; }
        }

        public override Point3d EvaluatePoint(double parameter)
        {
            return mOrigin + mVector * parameter;
        }

        /// <summary>Unit direction.</summary>
        public Vector3d Direction
        {
            get { return mVector.GetNormal(); }
        }

        internal double ClampParameter(double t)
        {
            return IsBounded ? Math.Max(0, Math.Min(1, t)) : t;
        }

        public override PointOnCurve3d GetClosestPointTo(Point3d point)
        {
            double len2 = mVector.LengthSqrd;
            double t = len2 == 0 ? 0 : (point - mOrigin).DotProduct(mVector) / len2;
            return new PointOnCurve3d(this, ClampParameter(t));
        }

        public bool IsParallelTo(LinearEntity3d line, Tolerance tolerance)
        {
            return mVector.IsParallelTo(line.mVector, tolerance);
        }

        public bool IsColinearTo(LinearEntity3d line)
        {
            return IsColinearTo(line, Tolerance.Global);
        }

        /// <summary>
        /// Colinear when parallel within EqualVector and both defining points of the other entity lie within
        /// EqualPoint of this one's infinite line.
        /// </summary>
        public bool IsColinearTo(LinearEntity3d line, Tolerance tolerance)
        {
            if (!IsParallelTo(line, tolerance))
            {
                return false;
            }
            Point3d a = line.mOrigin;
            Point3d b = line.IsBounded ? line.mOrigin + line.mVector : line.mOrigin + line.mVector.GetNormal();
            double limit = tolerance.EqualPoint + RoundingFloor(line);
            return DistanceToInfiniteLine(a) <= limit && DistanceToInfiniteLine(b) <= limit;
        }

        private double DistanceToInfiniteLine(Point3d point)
        {
            double len2 = mVector.LengthSqrd;
            double t = len2 == 0 ? 0 : (point - mOrigin).DotProduct(mVector) / len2;
            return (mOrigin + mVector * t).DistanceTo(point);
        }

        public Point3d[] IntersectWith(LinearEntity3d line)
        {
            return IntersectWith(line, Tolerance.Global);
        }

        /// <summary>
        /// The single crossing point, or null when the entities are parallel (colinear ones included), pass each
        /// other farther apart than EqualPoint, or cross outside a segment's ends.
        /// </summary>
        public Point3d[] IntersectWith(LinearEntity3d line, Tolerance tolerance)
        {
            if (IsParallelTo(line, tolerance))
            {
                return null;
            }
            Vector3d d1 = mVector, d2 = line.mVector, w0 = mOrigin - line.mOrigin;
            double a = d1.DotProduct(d1), b = d1.DotProduct(d2), c = d2.DotProduct(d2);
            double d = d1.DotProduct(w0), e = d2.DotProduct(w0);
            double denom = a * c - b * b;
            if (denom == 0)
            {
                return null;
            }
            double t = (b * e - c * d) / denom;
            double s = (a * e - b * d) / denom;
            Point3d q1 = mOrigin + d1 * t;
            Point3d q2 = line.mOrigin + d2 * s;
            if (q1.DistanceTo(q2) > tolerance.EqualPoint + RoundingFloor(line))
            {
                return null;
            }
            if (!WithinBounds(t, tolerance) || !line.WithinBounds(s, tolerance))
            {
                return null;
            }
            return new[] { new Point3d((q1.X + q2.X) / 2, (q1.Y + q2.Y) / 2, (q1.Z + q2.Z) / 2) };
        }

        /// <summary>Rounding noise of distances between points of the two entities (far-off drawings have large coordinates).</summary>
        private double RoundingFloor(LinearEntity3d line)
        {
            double m = 0;
            foreach (Point3d p in new[] { mOrigin, mOrigin + mVector, line.mOrigin, line.mOrigin + line.mVector })
            {
                m = Math.Max(m, Math.Max(Math.Abs(p.X), Math.Max(Math.Abs(p.Y), Math.Abs(p.Z))));
            }
            return m * 1e-12;
        }

        internal bool WithinBounds(double t, Tolerance tolerance)
        {
            if (!IsBounded)
            {
                return true;
            }
            double len = mVector.Length;
            if (len == 0)
            {
                return t == 0;
            }
            double slack = tolerance.EqualPoint / len + 1e-12;
            return t >= -slack && t <= 1 + slack;
        }

        public override Entity3d TransformBy(Matrix3d transform)
        {
            Point3d end = mOrigin + mVector;
            mOrigin = transform * mOrigin;
            mVector = (transform * end) - mOrigin;
            return this;
        }
    }

    public class Line3d : LinearEntity3d
    {
        public Line3d(Point3d point1, Point3d point2)
            : base(point1, point2 - point1)
        {
        }

        internal override bool IsBounded
        {
            get { return false; }
        }
    }

    public class LineSegment3d : LinearEntity3d
    {
        public LineSegment3d(Point3d startPoint, Point3d endPoint)
            : base(startPoint, endPoint - startPoint)
        {
        }

        /// <summary>The segment from point to point + vector.</summary>
        public LineSegment3d(Point3d point, Vector3d vector)
            : base(point, vector)
        {
        }

        internal override bool IsBounded
        {
            get { return true; }
        }

        public double Length
        {
            get { return mVector.Length; }
        }
    }
}
