// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: circular and elliptical arcs in 3D.
// Both run counter-clockwise about their Normal from StartAngle to EndAngle (the parameter is the angle).
using System;

namespace Gssoft.Gscad.Geometry
{
    public class CircularArc3d : Curve3d
    {
        private Point3d mCenter;
        private Vector3d mNormal;
        private Vector3d mReference;
        private double mRadius;
        private double mStartAngle;
        private double mEndAngle;

        /// <summary>The arc that starts at startPoint, passes through pointOnArc and ends at endPoint.</summary>
        public CircularArc3d(Point3d startPoint, Point3d pointOnArc, Point3d endPoint)
        {
            SetThroughPoints(startPoint, pointOnArc, endPoint, false);
        }

        private void SetThroughPoints(Point3d p1, Point3d p2, Point3d p3, bool fullCircle)
        {
            Vector3d a = p2 - p1, b = p3 - p1;
            Vector3d n = a.CrossProduct(b);
            double n2 = n.LengthSqrd;
            if (n2 == 0 || n.Length <= Tolerance.Global.EqualVector * a.Length * b.Length)
            {
                throw new ArgumentException("The three points of an arc must not lie on one line.");
            }
            // Circumcenter of the triangle p1 p2 p3.
            Vector3d toCenter = (n.CrossProduct(a) * b.LengthSqrd + b.CrossProduct(n) * a.LengthSqrd) / (2 * n2);
            mCenter = p1 + toCenter;
            mNormal = n.GetNormal();
            mRadius = toCenter.Length;
            mReference = (p1 - mCenter).GetNormal();
            mStartAngle = 0;
            mEndAngle = fullCircle ? 2 * Math.PI : AngleOf(p3);
            if (mEndAngle == 0)
            {
                mEndAngle = 2 * Math.PI;
            }
        }

        /// <summary>Angle of the point's projection, counter-clockwise from the reference vector, 0..2PI.</summary>
        private double AngleOf(Point3d point)
        {
            Vector3d v = point - mCenter;
            Vector3d y = mNormal.CrossProduct(mReference);
            double angle = Math.Atan2(v.DotProduct(y), v.DotProduct(mReference));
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

        public override Point3d EvaluatePoint(double parameter)
        {
            Vector3d y = mNormal.CrossProduct(mReference);
            return mCenter + (mReference * Math.Cos(parameter) + y * Math.Sin(parameter)) * mRadius;
        }

        public Point3d Center
        {
            get { return mCenter; }
        }

        public Vector3d Normal
        {
            get { return mNormal; }
        }

        public double Radius
        {
            get { return mRadius; }
        }

        public double StartAngle
        {
            get { return mStartAngle; }
        }

        public double EndAngle
        {
            get { return mEndAngle; }
        }

        public bool IsClosed()
        {
            return mEndAngle - mStartAngle >= 2 * Math.PI - 1e-12;
        }

        public override PointOnCurve3d GetClosestPointTo(Point3d point)
        {
            Vector3d v = point - mCenter;
            Vector3d inPlane = v - mNormal * v.DotProduct(mNormal);
            if (inPlane.Length == 0)
            {
                return new PointOnCurve3d(this, mStartAngle);
            }
            double angle = AngleOf(point);
            while (angle < mStartAngle)
            {
                angle += 2 * Math.PI;
            }
            if (angle <= mEndAngle)
            {
                return new PointOnCurve3d(this, angle);
            }
            return StartPoint.DistanceTo(point) <= EndPoint.DistanceTo(point)
                ? new PointOnCurve3d(this, mStartAngle)
                : new PointOnCurve3d(this, mEndAngle);
        }

        /// <summary>Rebuilt through the images of three of its points (exact for moves, rotations, uniform scaling and mirroring).</summary>
        public override Entity3d TransformBy(Matrix3d transform)
        {
            bool closed = IsClosed();
            double mid = closed ? mStartAngle + 2 * Math.PI / 3 : (mStartAngle + mEndAngle) / 2;
            double last = closed ? mStartAngle + 4 * Math.PI / 3 : mEndAngle;
            Point3d p1 = transform * EvaluatePoint(mStartAngle);
            Point3d p2 = transform * EvaluatePoint(mid);
            Point3d p3 = transform * EvaluatePoint(last);
            SetThroughPoints(p1, p2, p3, closed);
            return this;
        }
    }

    public class EllipticalArc3d : Curve3d
    {
        private Point3d mCenter;
        private Vector3d mMajorAxis;
        private Vector3d mMinorAxis;
        private double mMajorRadius;
        private double mMinorRadius;
        private double mStartAngle;
        private double mEndAngle;

        /// <summary>Points center + majorRadius*cos(t)*majorAxis + minorRadius*sin(t)*minorAxis, t from startAngle to endAngle.</summary>
        public EllipticalArc3d(Point3d center, Vector3d majorAxis, Vector3d minorAxis, double majorRadius, double minorRadius,
            double startAngle, double endAngle)
        {
            mCenter = center;
            mMajorAxis = majorAxis.GetNormal();
            mMinorAxis = minorAxis.GetNormal();
            mMajorRadius = majorRadius;
            mMinorRadius = minorRadius;
            mStartAngle = startAngle;
            mEndAngle = endAngle;
            while (mEndAngle < mStartAngle)
            {
                mEndAngle += 2 * Math.PI;
            }
        }

        internal override double StartParameter
        {
            get { return mStartAngle; }
        }

        internal override double EndParameter
        {
            get { return mEndAngle; }
        }

        public override Point3d EvaluatePoint(double parameter)
        {
            return mCenter + mMajorAxis * (mMajorRadius * Math.Cos(parameter)) + mMinorAxis * (mMinorRadius * Math.Sin(parameter));
        }

        public Point3d Center
        {
            get { return mCenter; }
        }

        /// <summary>Unit vector along the major axis.</summary>
        public Vector3d MajorAxis
        {
            get { return mMajorAxis; }
        }

        public Vector3d Normal
        {
            get { return mMajorAxis.CrossProduct(mMinorAxis).GetNormal(); }
        }

        public double MajorRadius
        {
            get { return mMajorRadius; }
        }

        public double MinorRadius
        {
            get { return mMinorRadius; }
        }

        public double StartAngle
        {
            get { return mStartAngle; }
        }

        public double EndAngle
        {
            get { return mEndAngle; }
        }

        /// <summary>Circular when the two radii differ by no more than EqualPoint.</summary>
        public bool IsCircular(Tolerance tolerance)
        {
            return Math.Abs(mMajorRadius - mMinorRadius) <= tolerance.EqualPoint;
        }

        public override PointOnCurve3d GetClosestPointTo(Point3d point)
        {
            return new PointOnCurve3d(this, ClosestParameterByRefinement(point));
        }

        /// <summary>
        /// Exact for any affine transform: the images of the two axes are conjugate semi-diameters, from which the
        /// new principal axes are found; the angles are shifted so every point keeps its image.
        /// </summary>
        public override Entity3d TransformBy(Matrix3d transform)
        {
            Vector3d p = transform * (mMajorAxis * mMajorRadius);
            Vector3d q = transform * (mMinorAxis * mMinorRadius);
            mCenter = transform * mCenter;
            // Point(t) = c + p cos t + q sin t; the principal directions are at t0 with tan(2 t0) = 2 p.q / (p.p - q.q).
            double t0 = 0.5 * Math.Atan2(2 * p.DotProduct(q), p.LengthSqrd - q.LengthSqrd);
            Vector3d u = p * Math.Cos(t0) + q * Math.Sin(t0);
            Vector3d v = q * Math.Cos(t0) - p * Math.Sin(t0);
            double a = u.Length, b = v.Length;
            if (b > a)
            {
                // Swap so the major axis is the longer one: t = s + PI/2 gives c + v cos s - u sin s.
                Vector3d tmp = u;
                u = v;
                v = tmp.Negate();
                double r = a;
                a = b;
                b = r;
                t0 += Math.PI / 2;
            }
            mMajorAxis = u.GetNormal();
            mMinorAxis = v.GetNormal();
            mMajorRadius = a;
            mMinorRadius = b;
            mStartAngle -= t0;
            mEndAngle -= t0;
            return this;
        }
    }
}
