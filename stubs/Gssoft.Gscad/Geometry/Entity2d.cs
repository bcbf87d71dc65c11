// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: 2D geometric entities (lines, segments,
// circular arcs) used for hatch loops, polyline segments and plane tests.
using System;

namespace Gssoft.Gscad.Geometry
{
    public abstract class Entity2d : IDisposable, ICloneable
    {
        public virtual object Clone()
        {
            return MemberwiseClone();
        }

        /// <summary>
        /// Dispose does nothing here because the stub holds only managed fields, whereas the
        /// library's geometry objects wrap native objects that Dispose releases.
        /// </summary>
        public void Dispose()
        {
        }
    }

    public abstract class Curve2d : Entity2d
    {
        internal abstract double StartParameter { get; }
        internal abstract double EndParameter { get; }

        public abstract Point2d EvaluatePoint(double parameter);

        public virtual Point2d StartPoint
        {
            get { return EvaluatePoint(StartParameter); }
        }

        public virtual Point2d EndPoint
        {
            get { return EvaluatePoint(EndParameter); }
        }

        /// <summary>numSample points evenly spaced in parameter from the start to the end (both included).</summary>
        public Point2d[] GetSamplePoints(int numSample)
        {
            if (numSample < 2)
            {
                return new[] { StartPoint };
            }
            Point2d[] result = new Point2d[numSample];
            double t0 = StartParameter, t1 = EndParameter;
            for (int i = 0; i < numSample; i++)
            {
                result[i] = EvaluatePoint(t0 + (t1 - t0) * i / (numSample - 1));
            }
            return result;
        }
    }

    public abstract class LinearEntity2d : Curve2d
    {
        protected Point2d mOrigin;
        protected Vector2d mVector;

        protected LinearEntity2d(Point2d origin, Vector2d vector)
        {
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

        public override Point2d EvaluatePoint(double parameter)
        {
            return mOrigin + mVector * parameter;
        }

        public Point2d PointOnLine
        {
            get { return mOrigin; }
        }

        /// <summary>Unit direction.</summary>
        public Vector2d Direction
        {
            get { return mVector.GetNormal(); }
        }

        public bool IsParallelTo(LinearEntity2d line, Tolerance tolerance)
        {
            return mVector.IsParallelTo(line.mVector, tolerance);
        }

        public Point2d[] IntersectWith(LinearEntity2d line)
        {
            return IntersectWith(line, Tolerance.Global);
        }

        /// <summary>The single crossing point, or null when parallel (colinear included) or crossing outside a segment.</summary>
        public Point2d[] IntersectWith(LinearEntity2d line, Tolerance tolerance)
        {
            if (IsParallelTo(line, tolerance))
            {
                return null;
            }
            double denom = mVector.CrossProduct(line.mVector);
            if (denom == 0)
            {
                return null;
            }
            Vector2d w = line.mOrigin - mOrigin;
            double t = w.CrossProduct(line.mVector) / denom;
            double s = w.CrossProduct(mVector) / denom;
            if (!WithinBounds(t, tolerance) || !line.WithinBounds(s, tolerance))
            {
                return null;
            }
            return new[] { EvaluatePoint(t) };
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
    }

    public class Line2d : LinearEntity2d
    {
        public Line2d(Point2d point, Vector2d direction)
            : base(point, direction)
        {
        }

        internal override bool IsBounded
        {
            get { return false; }
        }
    }

    public class LineSegment2d : LinearEntity2d
    {
        public LineSegment2d(Point2d startPoint, Point2d endPoint)
            : base(startPoint, endPoint - startPoint)
        {
        }

        internal override bool IsBounded
        {
            get { return true; }
        }
    }

    /// <summary>
    /// Circular arc in the plane: from StartAngle to EndAngle (measured from ReferenceVector, in the arc's own
    /// sense of turning), counter-clockwise unless IsClockWise.
    /// </summary>
    public class CircularArc2d : Curve2d
    {
        private Point2d mCenter;
        private double mRadius;
        private double mStartAngle;
        private double mEndAngle;
        private Vector2d mReference;
        private bool mClockWise;

        /// <summary>The arc that starts at startPoint, passes through pointOnArc and ends at endPoint.</summary>
        public CircularArc2d(Point2d startPoint, Point2d pointOnArc, Point2d endPoint)
        {
            Vector2d a = pointOnArc - startPoint, b = endPoint - startPoint;
            double cross = a.CrossProduct(b);
            if (Math.Abs(cross) <= Tolerance.Global.EqualVector * a.Length * b.Length)
            {
                throw new ArgumentException("The three points of an arc must not lie on one line.");
            }
            double a2 = a.DotProduct(a), b2 = b.DotProduct(b);
            double cx = (b.Y * a2 - a.Y * b2) / (2 * cross);
            double cy = (a.X * b2 - b.X * a2) / (2 * cross);
            mCenter = new Point2d(startPoint.X + cx, startPoint.Y + cy);
            mRadius = Math.Sqrt(cx * cx + cy * cy);
            mClockWise = cross < 0;
            mReference = (startPoint - mCenter).GetNormal();
            mStartAngle = 0;
            mEndAngle = AngleOf(endPoint);
            if (mEndAngle == 0)
            {
                mEndAngle = 2 * Math.PI;
            }
        }

        private Vector2d Side
        {
            get
            {
                Vector2d perp = new Vector2d(-mReference.Y, mReference.X);
                return mClockWise ? perp.Negate() : perp;
            }
        }

        private double AngleOf(Point2d point)
        {
            Vector2d v = point - mCenter;
            double angle = Math.Atan2(v.DotProduct(Side), v.DotProduct(mReference));
            return angle < 0 ? angle + 2 * Math.PI : angle;
        }

        internal override double StartParameter
        {
            get { return mStartAngle; }
        }

        internal override double EndParameter
        {
            get { return mEndAngle; }
        }

        public override Point2d EvaluatePoint(double parameter)
        {
            return mCenter + (mReference * Math.Cos(parameter) + Side * Math.Sin(parameter)) * mRadius;
        }
    }
}
