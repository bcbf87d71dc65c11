// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: base classes of the 3D geometric
// entities (curves are evaluated through a parameter running from StartParameter to EndParameter), a point on a
// curve and a plane.
using System;

namespace Gssoft.Gscad.Geometry
{
    public abstract class Entity3d : IDisposable, ICloneable
    {
        /// <summary>Transforms this entity in place and returns it.</summary>
        public abstract Entity3d TransformBy(Matrix3d transform);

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

    public abstract class Curve3d : Entity3d
    {
        internal abstract double StartParameter { get; }
        internal abstract double EndParameter { get; }

        public abstract Point3d EvaluatePoint(double parameter);

        public virtual Point3d StartPoint
        {
            get { return EvaluatePoint(StartParameter); }
        }

        public virtual Point3d EndPoint
        {
            get { return EvaluatePoint(EndParameter); }
        }

        /// <summary>numSample points evenly spaced in parameter from the start to the end (both included).</summary>
        public PointOnCurve3d[] GetSamplePoints(int numSample)
        {
            if (numSample < 2)
            {
                return new[] { new PointOnCurve3d(this, StartParameter) };
            }
            PointOnCurve3d[] result = new PointOnCurve3d[numSample];
            double t0 = StartParameter, t1 = EndParameter;
            for (int i = 0; i < numSample; i++)
            {
                result[i] = new PointOnCurve3d(this, t0 + (t1 - t0) * i / (numSample - 1));
            }
            return result;
        }

        public abstract PointOnCurve3d GetClosestPointTo(Point3d point);

        public double GetDistanceTo(Point3d point)
        {
            return GetClosestPointTo(point).Point.DistanceTo(point);
        }

        /// <summary>Closest parameter found by sampling then narrowing the best bracket (for curves with no closed form).</summary>
        internal double ClosestParameterByRefinement(Point3d point)
        {
            const int steps = 720;
            double t0 = StartParameter, t1 = EndParameter;
            double best = t0, bestD = double.MaxValue;
            for (int i = 0; i <= steps; i++)
            {
                double t = t0 + (t1 - t0) * i / steps;
                double d = EvaluatePoint(t).DistanceTo(point);
                if (d < bestD)
                {
                    bestD = d;
                    best = t;
                }
            }
            double lo = Math.Max(t0, best - (t1 - t0) / steps), hi = Math.Min(t1, best + (t1 - t0) / steps);
            for (int i = 0; i < 100; i++)
            {
                double m1 = lo + (hi - lo) / 3, m2 = hi - (hi - lo) / 3;
                if (EvaluatePoint(m1).DistanceTo(point) < EvaluatePoint(m2).DistanceTo(point))
                {
                    hi = m2;
                }
                else
                {
                    lo = m1;
                }
            }
            return (lo + hi) / 2;
        }
    }

    public class PointOnCurve3d : Entity3d
    {
        private Point3d mPoint;

        public PointOnCurve3d(Curve3d curve, double parameter)
        {
            mPoint = curve.EvaluatePoint(parameter);
        }

        public Point3d Point
        {
            get { return mPoint; }
        }

        public Point3d GetPoint()
        {
            return mPoint;
        }

        public override Entity3d TransformBy(Matrix3d transform)
        {
            mPoint = transform * mPoint;
            return this;
        }
    }

    public class Plane : Entity3d
    {
        public Plane(Point3d origin, Vector3d normal)
        {
            if (normal.Length == 0)
            {
                throw new ArgumentException("Plane normal has zero length.", nameof(normal));
            }
            PointOnPlane = origin;
            Normal = normal.GetNormal();
        }

        public Point3d PointOnPlane { get; private set; }
        public Vector3d Normal { get; private set; }

        public override Entity3d TransformBy(Matrix3d transform)
        {
            Vector3d x = Normal.GetPerpendicularVector().GetNormal();
            Vector3d y = Normal.CrossProduct(x);
            Vector3d nx = transform * x, ny = transform * y;
            PointOnPlane = transform * PointOnPlane;
            Normal = nx.CrossProduct(ny).GetNormal();
            return this;
        }
    }
}
