// Stand-in of the GstarCAD managed API (namespace Gssoft.Gscad.DatabaseServices), written for this project: the
// curve entities (Line, Circle, Arc, Ellipse, Polyline, Spline, Leader) with their geometry, extents, transforms,
// explode, and the primitives the CAD draws them with.
using System;
using System.Collections.Generic;
using System.Linq;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;

namespace Gssoft.Gscad.DatabaseServices
{
    public enum SegmentType
    {
        Line = 0,
        Arc = 1,
        Coincident = 2,
        Point = 3,
        Empty = 4,
    }

    public class Line : Curve
    {
        public Line()
        {
            Normal = G.Z;
        }

        public Line(Point3d pointer1, Point3d pointer2)
            : this()
        {
            StartPoint = pointer1;
            EndPoint = pointer2;
        }

        public override Point3d StartPoint { get; set; }
        public override Point3d EndPoint { get; set; }
        public Vector3d Normal { get; set; }
        public double Thickness { get; set; }

        public override Extents3d GeometricExtents { get { return G.Of(new[] { StartPoint, EndPoint }); } }

        public override void TransformBy(Matrix3d transform)
        {
            StartPoint = transform * StartPoint;
            EndPoint = transform * EndPoint;
            Normal = G.Unit(transform * Normal);
        }

        /// <summary>
        /// Thickness plays no part in drawing here, while the CAD draws a line with non-zero
        /// thickness extruded along its normal.
        /// </summary>
        public override bool WorldDraw(WorldDraw wd)
        {
            Point3dCollection pts = new Point3dCollection();
            pts.Add(StartPoint);
            pts.Add(EndPoint);
            wd.Geometry.Polyline(pts, Normal, IntPtr.Zero);
            return true;
        }
    }

    public class Circle : Curve
    {
        public Circle(Point3d center, Vector3d normal, double radius)
        {
            Center = center;
            Normal = G.Unit(normal);
            Radius = radius;
        }

        public Point3d Center { get; set; }
        public Vector3d Normal { get; set; }
        public double Radius { get; set; }
        public override Point3d StartPoint { get { return G.Add(Center, G.Mul(G.EcsX(Normal), Radius)); } }
        public override Point3d EndPoint { get { return StartPoint; } }
        public override double EndParam { get { return 2 * Math.PI; } }
        public override bool Closed { get { return true; } }

        public override Extents3d GeometricExtents
        {
            get { return G.ConicExtents(Center, G.Mul(G.EcsX(Normal), Radius), G.Mul(G.EcsY(Normal), Radius), 0, 2 * Math.PI); }
        }

        public override void TransformBy(Matrix3d transform)
        {
            Vector3d u = transform * G.Mul(G.EcsX(Normal), Radius);
            Vector3d v = transform * G.Mul(G.EcsY(Normal), Radius);
            Center = transform * Center;
            Normal = G.Unit(G.Cross(u, v));
            Radius = G.Len(u);
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            wd.Geometry.Circle(Center, Radius, Normal);
            return true;
        }
    }

    public class Arc : Curve
    {
        public Arc(Point3d center, Vector3d normal, double radius, double startAngle, double endAngle)
        {
            Center = center;
            Normal = G.Unit(normal);
            Radius = radius;
            StartAngle = startAngle;
            EndAngle = endAngle;
        }

        public Point3d Center { get; set; }
        public Vector3d Normal { get; set; }
        public double Radius { get; set; }
        // Angles in the arc's plane from its X axis (arbitrary axis rule); the arc runs counter-clockwise.
        public double StartAngle { get; set; }
        public double EndAngle { get; set; }

        public double TotalAngle
        {
            get
            {
                double sweep = G.Norm2Pi(EndAngle - StartAngle);
                return sweep == 0 ? 2 * Math.PI : sweep;
            }
        }

        public override double StartParam { get { return StartAngle; } }
        public override double EndParam { get { return StartAngle + TotalAngle; } }
        public override Point3d StartPoint { get { return PointAt(StartAngle); } }
        public override Point3d EndPoint { get { return PointAt(StartAngle + TotalAngle); } }

        internal Point3d PointAt(double angle)
        {
            return G.ConicPoint(Center, G.Mul(G.EcsX(Normal), Radius), G.Mul(G.EcsY(Normal), Radius), angle);
        }

        public override Extents3d GeometricExtents
        {
            get { return G.ConicExtents(Center, G.Mul(G.EcsX(Normal), Radius), G.Mul(G.EcsY(Normal), Radius), StartAngle, StartAngle + TotalAngle); }
        }

        public override void TransformBy(Matrix3d transform)
        {
            Point3d s = transform * StartPoint, m = transform * PointAt(StartAngle + TotalAngle / 2), e = transform * EndPoint;
            Vector3d u = transform * G.Mul(G.EcsX(Normal), Radius);
            Vector3d v = transform * G.Mul(G.EcsY(Normal), Radius);
            Center = transform * Center;
            Normal = G.Unit(G.Cross(u, v));
            Radius = G.Len(u);
            double sweep = TotalAngle;
            StartAngle = G.AngleInEcs(Normal, G.Sub(s, Center));
            EndAngle = G.Norm2Pi(StartAngle + sweep);
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            wd.Geometry.CircularArc(StartPoint, PointAt(StartAngle + TotalAngle / 2), EndPoint, ArcType.ArcSimple);
            return true;
        }
    }

    public class Ellipse : Curve
    {
        // startAngle/endAngle are angles from the major axis; they are kept as parameters as in the CAD.
        public Ellipse(Point3d center, Vector3d unitNormal, Vector3d majorAxis, double radiusRatio, double startAngle, double endAngle)
        {
            Center = center;
            Normal = G.Unit(unitNormal);
            MajorAxis = majorAxis;
            RadiusRatio = radiusRatio;
            StartParam2 = ParamOf(startAngle);
            EndParam2 = ParamOf(endAngle);
            if (EndParam2 <= StartParam2) EndParam2 += 2 * Math.PI;
        }

        private double StartParam2;
        private double EndParam2;

        private double ParamOf(double angle)
        {
            return G.Norm2Pi(Math.Atan2(Math.Sin(angle), RadiusRatio * Math.Cos(angle)));
        }

        public Point3d Center { get; set; }
        public Vector3d Normal { get; private set; }
        public Vector3d MajorAxis { get; private set; }
        public double RadiusRatio { get; private set; }
        public Vector3d MinorAxis { get { return G.Mul(G.Unit(G.Cross(Normal, MajorAxis)), MinorRadius); } }
        public double MajorRadius { get { return G.Len(MajorAxis); } }
        public double MinorRadius { get { return MajorRadius * RadiusRatio; } }
        public override double StartParam { get { return StartParam2; } }
        public override double EndParam { get { return EndParam2; } }
        public double StartAngle { get { return Math.Atan2(RadiusRatio * Math.Sin(StartParam2), Math.Cos(StartParam2)); } }
        public double EndAngle { get { return Math.Atan2(RadiusRatio * Math.Sin(EndParam2), Math.Cos(EndParam2)); } }
        public override Point3d StartPoint { get { return G.ConicPoint(Center, MajorAxis, MinorAxis, StartParam2); } }
        public override Point3d EndPoint { get { return G.ConicPoint(Center, MajorAxis, MinorAxis, EndParam2); } }
        public override bool Closed { get { return Math.Abs(EndParam2 - StartParam2 - 2 * Math.PI) < 1e-9; } }

        public override Extents3d GeometricExtents { get { return G.ConicExtents(Center, MajorAxis, MinorAxis, StartParam2, EndParam2); } }

        public override void TransformBy(Matrix3d transform)
        {
            Vector3d u = transform * MajorAxis, v = transform * MinorAxis;
            Center = transform * Center;
            Normal = G.Unit(G.Cross(u, v));
            MajorAxis = u;
            RadiusRatio = G.Len(v) / G.Len(u);
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            double tilt = G.AngleInEcs(Normal, MajorAxis);
            wd.Geometry.EllipticalArc(Center, Normal, MajorRadius, MinorRadius, StartParam2, EndParam2, tilt, ArcType.ArcSimple);
            return true;
        }
    }

    public class Polyline : Curve
    {
        internal struct Vertex
        {
            public Point2d Point;
            public double Bulge;
            public double StartWidth;
            public double EndWidth;
        }

        internal List<Vertex> mVertices = new List<Vertex>();
        private bool mClosed;

        public Polyline()
        {
            Normal = G.Z;
        }

        public Polyline(int vertices)
            : this()
        {
        }

        public Vector3d Normal { get; set; }
        public double Elevation { get; set; }
        public double ConstantWidth { get; set; }
        public int NumberOfVertices { get { return mVertices.Count; } }
        public override bool Closed { get { return mClosed; } set { mClosed = value; } }
        public override Point3d StartPoint { get { return GetPoint3dAt(0); } }
        public override Point3d EndPoint { get { return mClosed ? GetPoint3dAt(0) : GetPoint3dAt(mVertices.Count - 1); } }
        public override double EndParam { get { return mClosed ? mVertices.Count : mVertices.Count - 1; } }

        internal override void CopyOwnData()
        {
            mVertices = new List<Vertex>(mVertices);
        }

        public void AddVertexAt(int index, Point2d pt, double bulge, double startWidth, double endWidth)
        {
            mVertices.Insert(index, new Vertex { Point = pt, Bulge = bulge, StartWidth = startWidth, EndWidth = endWidth });
        }

        public Point2d GetPoint2dAt(int index)
        {
            return mVertices[index].Point;
        }

        public Point3d GetPoint3dAt(int index)
        {
            Point2d p = mVertices[index].Point;
            return G.EcsToWorld(Normal, p.X, p.Y, Elevation);
        }

        public double GetBulgeAt(int index)
        {
            return mVertices[index].Bulge;
        }

        // Segment i runs from vertex i to vertex i+1 (to vertex 0 for the last one of a closed polyline).
        public SegmentType GetSegmentType(int index)
        {
            int n = mVertices.Count;
            if (n == 1 && index == 0) return SegmentType.Point;
            if (index < 0 || index >= n || (index == n - 1 && !mClosed)) return SegmentType.Empty;
            Point2d a = mVertices[index].Point, b = mVertices[(index + 1) % n].Point;
            if (a.GetDistanceTo(b) < 1e-10) return SegmentType.Coincident;
            return mVertices[index].Bulge != 0 ? SegmentType.Arc : SegmentType.Line;
        }

        private void SegmentEnds(int index, SegmentType wanted, out Point2d a, out Point2d b)
        {
            if (GetSegmentType(index) != wanted) throw new Exception("eInvalidInput: segment " + index + " is not a " + wanted);
            a = mVertices[index].Point;
            b = mVertices[(index + 1) % mVertices.Count].Point;
        }

        public LineSegment2d GetLineSegment2dAt(int index)
        {
            SegmentEnds(index, SegmentType.Line, out Point2d a, out Point2d b);
            return new LineSegment2d(a, b);
        }

        public LineSegment3d GetLineSegmentAt(int index)
        {
            SegmentEnds(index, SegmentType.Line, out Point2d a, out Point2d b);
            return new LineSegment3d(G.EcsToWorld(Normal, a.X, a.Y, Elevation), G.EcsToWorld(Normal, b.X, b.Y, Elevation));
        }

        public CircularArc2d GetArcSegment2dAt(int index)
        {
            SegmentEnds(index, SegmentType.Arc, out Point2d a, out Point2d b);
            return new CircularArc2d(a, G.BulgeMid(a, b, mVertices[index].Bulge), b);
        }

        public CircularArc3d GetArcSegmentAt(int index)
        {
            SegmentEnds(index, SegmentType.Arc, out Point2d a, out Point2d b);
            Point2d m = G.BulgeMid(a, b, mVertices[index].Bulge);
            return new CircularArc3d(G.EcsToWorld(Normal, a.X, a.Y, Elevation), G.EcsToWorld(Normal, m.X, m.Y, Elevation), G.EcsToWorld(Normal, b.X, b.Y, Elevation));
        }

        // The segments as separate lines and arcs, with this polyline's properties (the CAD's explode).
        internal List<Entity> Pieces()
        {
            List<Entity> pieces = new List<Entity>();
            for (int i = 0; i < mVertices.Count; i++)
            {
                SegmentType t = GetSegmentType(i);
                if (t == SegmentType.Line)
                {
                    LineSegment3d seg = GetLineSegmentAt(i);
                    pieces.Add(CopyProps(new Line(seg.StartPoint, seg.EndPoint) { Normal = Normal }));
                }
                else if (t == SegmentType.Arc)
                {
                    Point2d a = mVertices[i].Point, b = mVertices[(i + 1) % mVertices.Count].Point;
                    Point2d m = G.BulgeMid(a, b, mVertices[i].Bulge);
                    pieces.Add(CopyProps(ArcThrough(G.EcsToWorld(Normal, a.X, a.Y, Elevation), G.EcsToWorld(Normal, m.X, m.Y, Elevation), G.EcsToWorld(Normal, b.X, b.Y, Elevation), Normal)));
                }
            }
            return pieces;
        }

        // The arc through three points, counter-clockwise about the given normal.
        internal static Arc ArcThrough(Point3d s, Point3d m, Point3d e, Vector3d normal)
        {
            CircularArc3d ca = new CircularArc3d(s, m, e);
            Point3d c = ca.Center;
            bool ccw = G.Dot(G.Cross(G.Sub(m, s), G.Sub(e, m)), normal) > 0;
            Point3d from = ccw ? s : e, to = ccw ? e : s;
            return new Arc(c, normal, ca.Radius, G.AngleInEcs(normal, G.Sub(from, c)), G.AngleInEcs(normal, G.Sub(to, c)));
        }

        public override Extents3d GeometricExtents
        {
            get
            {
                if (mVertices.Count == 0) throw new Exception("eInvalidExtents");
                Extents3d? ext = G.Pt(GetPoint3dAt(0));
                foreach (Entity piece in Pieces()) ext = G.Union(ext, piece.GeometricExtents);
                for (int i = 0; i < mVertices.Count; i++) ext = G.Union(ext, G.Pt(GetPoint3dAt(i)));
                return ext.Value;
            }
        }

        public override void TransformBy(Matrix3d transform)
        {
            Point3d[] pts = Enumerable.Range(0, mVertices.Count).Select(i => transform * GetPoint3dAt(i)).ToArray();
            Vector3d u = transform * G.EcsX(Normal), v = transform * G.EcsY(Normal);
            double scale = G.Len(u);
            Normal = G.Unit(G.Cross(u, v));
            for (int i = 0; i < pts.Length; i++)
            {
                Point3d p = G.WorldToEcs(Normal, pts[i]);
                Vertex vx = mVertices[i];
                vx.Point = new Point2d(p.X, p.Y);
                vx.StartWidth *= scale;
                vx.EndWidth *= scale;
                mVertices[i] = vx;
                Elevation = p.Z;
            }
            ConstantWidth *= scale;
        }

        public override void Explode(DBObjectCollection entitySet)
        {
            foreach (Entity piece in Pieces()) entitySet.Add(piece);
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            wd.Geometry.Polyline(this, 0, 0);
            return true;
        }
    }

    // A curve kept as a list of points (a spline's fit points, a leader's vertices); drawn and exploded as the
    // chords between them.
    public abstract class PointsCurve : Curve
    {
        internal List<Point3d> mPoints = new List<Point3d>();

        public override Point3d StartPoint { get { return mPoints[0]; } }
        public override Point3d EndPoint { get { return mPoints[mPoints.Count - 1]; } }

        internal override void CopyOwnData()
        {
            mPoints = new List<Point3d>(mPoints);
        }

        public override Extents3d GeometricExtents { get { return G.Of(mPoints); } }

        public override void TransformBy(Matrix3d transform)
        {
            mPoints = mPoints.Select(p => transform * p).ToList();
        }

        public override void Explode(DBObjectCollection entitySet)
        {
            for (int i = 0; i + 1 < mPoints.Count; i++) entitySet.Add(CopyProps(new Line(mPoints[i], mPoints[i + 1])));
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            Point3dCollection pts = new Point3dCollection();
            foreach (Point3d p in mPoints) pts.Add(p);
            wd.Geometry.Polyline(pts, G.Z, IntPtr.Zero);
            return true;
        }
    }

    /// <summary>
    /// Its extents are the box of its points alone, whereas the CAD's spline is a smooth curve
    /// through its fit points that can reach outside that box.
    /// </summary>
    public class Spline : PointsCurve
    {
    }

    public class Leader : PointsCurve
    {
        /// <summary>
        /// This is fixed at the world Z axis, even after TransformBy tilts the points, while the
        /// CAD's leader reports the normal of its own plane.
        /// </summary>
        public Vector3d Normal { get { return G.Z; } }
    }
}
