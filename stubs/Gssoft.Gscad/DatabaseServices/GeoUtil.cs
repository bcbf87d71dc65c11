// Stand-in of the GstarCAD managed API, written for this project: small vector helpers the database entities use
// (entity coordinate systems, arc/ellipse extents, bulge arcs, text measure), on plain coordinates.
using System;
using System.Collections.Generic;
using Gssoft.Gscad.Geometry;

namespace Gssoft.Gscad.DatabaseServices
{
    internal static class G
    {
        public static Vector3d V(Point3d p) { return new Vector3d(p.X, p.Y, p.Z); }
        public static Point3d Add(Point3d p, Vector3d v) { return new Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z); }
        public static Vector3d Sub(Point3d a, Point3d b) { return new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }
        public static Vector3d Plus(Vector3d a, Vector3d b) { return new Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
        public static Vector3d Mul(Vector3d a, double k) { return new Vector3d(a.X * k, a.Y * k, a.Z * k); }
        public static double Dot(Vector3d a, Vector3d b) { return a.X * b.X + a.Y * b.Y + a.Z * b.Z; }
        public static Vector3d Cross(Vector3d a, Vector3d b) { return new Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X); }
        public static double Len(Vector3d a) { return Math.Sqrt(Dot(a, a)); }
        public static Vector3d Unit(Vector3d a) { double l = Len(a); return l < 1e-300 ? a : Mul(a, 1.0 / l); }
        public static double Dist(Point3d a, Point3d b) { return Len(Sub(a, b)); }
        public static Vector3d Z { get { return new Vector3d(0, 0, 1); } }

        // The CAD's arbitrary axis rule: the X axis of the coordinate system of an entity with this normal.
        public static Vector3d EcsX(Vector3d normal)
        {
            Vector3d n = Unit(normal);
            Vector3d ax = Math.Abs(n.X) < 1.0 / 64 && Math.Abs(n.Y) < 1.0 / 64 ? Cross(new Vector3d(0, 1, 0), n) : Cross(new Vector3d(0, 0, 1), n);
            return Unit(ax);
        }

        public static Vector3d EcsY(Vector3d normal)
        {
            return Unit(Cross(Unit(normal), EcsX(normal)));
        }

        // Entity coordinates (x, y, elevation) to world.
        public static Point3d EcsToWorld(Vector3d normal, double x, double y, double z)
        {
            Vector3d ax = EcsX(normal), ay = EcsY(normal), n = Unit(normal);
            return new Point3d(ax.X * x + ay.X * y + n.X * z, ax.Y * x + ay.Y * y + n.Y * z, ax.Z * x + ay.Z * y + n.Z * z);
        }

        public static Point3d WorldToEcs(Vector3d normal, Point3d p)
        {
            Vector3d v = V(p);
            return new Point3d(Dot(v, EcsX(normal)), Dot(v, EcsY(normal)), Dot(v, Unit(normal)));
        }

        // Angle of a direction in the plane of the normal, measured from the plane's X axis.
        public static double AngleInEcs(Vector3d normal, Vector3d dir)
        {
            double a = Math.Atan2(Dot(dir, EcsY(normal)), Dot(dir, EcsX(normal)));
            return a < 0 ? a + 2 * Math.PI : a;
        }

        public static double Norm2Pi(double a)
        {
            a %= 2 * Math.PI;
            return a < 0 ? a + 2 * Math.PI : a;
        }

        // Extents of the curve c + cos(t) u + sin(t) v for t from t0 to t1 (t1 > t0): the end points and the
        // extreme points of each axis that lie inside the range.
        public static Extents3d ConicExtents(Point3d c, Vector3d u, Vector3d v, double t0, double t1)
        {
            Extents3d ext = Pt(ConicPoint(c, u, v, t0));
            ext.AddPoint(ConicPoint(c, u, v, t1));
            double[][] uv = { new[] { u.X, v.X }, new[] { u.Y, v.Y }, new[] { u.Z, v.Z } };
            foreach (double[] a in uv)
            {
                double t = Math.Atan2(a[1], a[0]);
                for (int k = -2; k <= 4; k++)
                {
                    double tk = t + k * Math.PI;
                    if (tk > t0 && tk < t1) ext.AddPoint(ConicPoint(c, u, v, tk));
                }
            }
            return ext;
        }

        public static Point3d ConicPoint(Point3d c, Vector3d u, Vector3d v, double t)
        {
            return Add(Add(c, Mul(u, Math.Cos(t))), Mul(v, Math.Sin(t)));
        }

        public static Extents3d Pt(Point3d p)
        {
            return new Extents3d(p, p);
        }

        public static Extents3d Of(IEnumerable<Point3d> points)
        {
            Extents3d? ext = null;
            foreach (Point3d p in points)
            {
                if (ext == null) ext = Pt(p);
                else { Extents3d e = ext.Value; e.AddPoint(p); ext = e; }
            }
            if (ext == null) throw new Exception("eInvalidExtents");
            return ext.Value;
        }

        public static Extents3d Union(Extents3d? a, Extents3d b)
        {
            if (a == null) return b;
            Extents3d e = a.Value;
            e.AddPoint(b.MinPoint);
            e.AddPoint(b.MaxPoint);
            return e;
        }

        // Point in the middle of the bulged segment a-b (bulge = tan(sweep/4), positive = counter-clockwise).
        public static Point2d BulgeMid(Point2d a, Point2d b, double bulge)
        {
            double dx = b.X - a.X, dy = b.Y - a.Y;
            double len = Math.Sqrt(dx * dx + dy * dy);
            double s = bulge * len / 2;
            return len < 1e-300 ? a : new Point2d((a.X + b.X) / 2 + dy / len * s, (a.Y + b.Y) / 2 - dx / len * s);
        }
    }

    // Width of a line of text as the stand-in measures it (the CAD measures font glyphs): a CJK or full-width
    // character is one text height wide, any other 0.6 of it; the width factor scales it.
    internal static class TextMetrics
    {
        public static double Width(string text, double height, double xScale)
        {
            double w = 0;
            foreach (char ch in text ?? "")
            {
                w += ch >= 0x2E80 ? 1.0 : 0.6;
            }
            return w * height * (xScale == 0 ? 1 : xScale);
        }
    }
}
