// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the CAD's plot renderer. It draws a layout's
// entities the way the CAD draws them on screen: each visible entity (layer on and thawed) sets its traits and calls
// WorldDraw into this sink, and every primitive it emits (lines, polylines, circles, arcs, elliptical arcs, filled
// polygons, text, nested blocks under their model transforms) is painted with System.Drawing into a bitmap.
// Colours: ACI palette (7 = black on the white sheet), ByLayer from the layer, ByBlock from the block reference,
// layer-0 entities of a block on the reference's layer; monochrome.ctb paints everything black.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;
using GI = Gssoft.Gscad.GraphicsInterface;
using SdColor = System.Drawing.Color;

namespace Gssoft.Gscad.PlottingServices
{
    internal sealed class PlotRenderer : WorldDraw
    {
        private readonly Graphics mGraphics;
        private readonly Database mDatabase;
        private readonly double mScale, mCenterX, mCenterY, mPixelsX, mPixelsY;
        private readonly bool mMonochrome;
        private readonly RenderGeometry mGeometry;
        private readonly RenderTraits mTraits;
        private readonly RenderContext mContext;
        private readonly Stack<Matrix3d> mTransforms = new Stack<Matrix3d>();
        // Layer and colour of the block references being drawn (ByBlock / layer 0 inherit them).
        private readonly Stack<KeyValuePair<ObjectId, SdColor>> mBlockTraits = new Stack<KeyValuePair<ObjectId, SdColor>>();
        private Entity mCurrent;

        /// <summary>Paints the world window (center, units per pixel) onto graphics of the given pixel size.</summary>
        public PlotRenderer(Graphics graphics, Database db, Point2d center, double pixelsPerUnit, double pixelsX, double pixelsY, bool monochrome)
        {
            mGraphics = graphics;
            mDatabase = db;
            mScale = pixelsPerUnit;
            mCenterX = center.X;
            mCenterY = center.Y;
            mPixelsX = pixelsX;
            mPixelsY = pixelsY;
            mMonochrome = monochrome;
            mGeometry = new RenderGeometry(this);
            mTraits = new RenderTraits(this);
            mContext = new RenderContext(db);
            mTransforms.Push(Matrix3d.Identity);
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
        }

        public void DrawBlock(BlockTableRecord btr)
        {
            foreach (ObjectId id in btr)
            {
                if (id.Target is Entity e && e.Visible) DrawEntity(e);
            }
        }

        internal void DrawEntity(Entity e)
        {
            mTraits.Reset();
            e.SetAttributes(mTraits);
            if (mTraits.Hidden) return;
            Entity outer = mCurrent;
            mCurrent = e;
            if (e is BlockReference)
            {
                mBlockTraits.Push(new KeyValuePair<ObjectId, SdColor>(mTraits.Layer, mTraits.Paint));
            }
            try
            {
                if (!e.WorldDraw(this)) e.ViewportDraw(null);
            }
            finally
            {
                if (e is BlockReference) mBlockTraits.Pop();
                mCurrent = outer;
            }
        }

        // World point (after the pushed model transforms) to pixel.
        internal PointF Px(Point3d p)
        {
            Point3d w = mTransforms.Peek() * p;
            return new PointF((float)((w.X - mCenterX) * mScale + mPixelsX / 2), (float)(mPixelsY / 2 - (w.Y - mCenterY) * mScale));
        }

        internal Pen Pen()
        {
            // Lineweights set to ByLayer, ByBlock or Default are negative here, so they come out
            // one pixel wide. The CAD instead takes them from the layer, the block or the default.
            // Linetype and transparency traits are stored but never applied, so every line is
            // plotted continuous and opaque.
            float width = mTraits.LineWeight > 0 ? Math.Max(1f, (int)mTraits.LineWeight / 100f * 96f / 25.4f) : 1f;
            return new Pen(Paint, width) { LineJoin = LineJoin.Round };
        }

        internal SdColor Paint { get { return mMonochrome ? SdColor.Black : mTraits.Paint; } }

        internal void Lines(IEnumerable<Point3d> points, bool closed)
        {
            PointF[] pts = points.Select(Px).ToArray();
            if (pts.Length < 2) return;
            using (Pen pen = Pen())
            {
                if (closed) mGraphics.DrawPolygon(pen, pts);
                else mGraphics.DrawLines(pen, pts);
            }
        }

        internal void Fill(IEnumerable<Point3d> points)
        {
            PointF[] pts = points.Select(Px).ToArray();
            if (pts.Length < 3) return;
            // A pattern hatch is painted with a hatch pattern, a solid fill or a 2D solid in full.
            Hatch hatch = mCurrent as Hatch;
            // Every pattern hatch gets the same diagonal GDI+ pattern, whatever pattern the hatch
            // names, unlike the CAD, which draws the hatch's own pattern lines.
            using (Brush brush = hatch != null && !hatch.IsSolidFill ? (Brush)new HatchBrush(HatchStyle.WideUpwardDiagonal, Paint, SdColor.Transparent) : new SolidBrush(Paint))
            {
                mGraphics.FillPolygon(brush, pts, FillMode.Alternate);
            }
        }

        internal void Text(Point3d position, Vector3d normal, Vector3d direction, double height, double widthFactor, string text)
        {
            if (string.IsNullOrEmpty(text) || height <= 0) return;
            Vector3d along = direction.GetNormal();
            Vector3d up = normal.GetNormal().CrossProduct(along).GetNormal();
            using (GraphicsPath path = new GraphicsPath())
            using (FontFamily family = new FontFamily(System.Drawing.Text.GenericFontFamilies.SansSerif))
            {
                const float em = 100f;
                // Text is always set in a generic sans-serif face rather than in the font of its
                // text style, so glyph shapes and widths differ from a CAD plot.
                path.AddString(text, family, (int)FontStyle.Regular, em, new PointF(0, 0), StringFormat.GenericTypographic);
                if (path.PointCount == 0) return;
                double ascent = em * family.GetCellAscent(FontStyle.Regular) / family.GetEmHeight(FontStyle.Regular);
                // The CAD's text height is the capital height, about 0.7 em.
                double k = height / (0.7 * em);
                PointF[] pts = path.PathPoints.Select(q => Px(position + along * (q.X * k * widthFactor) + up * ((ascent - q.Y) * k))).ToArray();
                using (GraphicsPath mapped = new GraphicsPath(pts, path.PathTypes))
                using (Brush brush = new SolidBrush(Paint))
                {
                    mGraphics.FillPath(brush, mapped);
                }
            }
        }

        // Points of an arc about center in the plane (u, v), from angle a0 over sweep.
        internal static IEnumerable<Point3d> ArcPoints(Point3d center, Vector3d u, Vector3d v, double a0, double sweep)
        {
            int n = Math.Max(8, (int)(Math.Abs(sweep) / (2 * Math.PI) * 72));
            for (int i = 0; i <= n; i++)
            {
                double a = a0 + sweep * i / n;
                yield return center + u * Math.Cos(a) + v * Math.Sin(a);
            }
        }

        internal static IEnumerable<Point3d> PolylinePoints(DatabaseServices.Polyline pl, int from, int count)
        {
            int segments = pl.Closed ? pl.NumberOfVertices : pl.NumberOfVertices - 1;
            int last = count > 0 ? Math.Min(segments, from + count) : segments;
            if (pl.NumberOfVertices > 0) yield return pl.GetPoint3dAt(from);
            for (int i = from; i < last; i++)
            {
                Point3d a = pl.GetPoint3dAt(i), b = pl.GetPoint3dAt((i + 1) % pl.NumberOfVertices);
                double bulge = pl.GetBulgeAt(i);
                if (Math.Abs(bulge) > 1e-9)
                {
                    // Bulge = tan(sweep / 4); the centre lies on the chord's perpendicular.
                    double sweep = 4 * Math.Atan(bulge), chord = a.DistanceTo(b);
                    if (chord > 0)
                    {
                        double radius = chord / (2 * Math.Sin(Math.Abs(sweep) / 2));
                        Vector3d n = pl.Normal.GetNormal(), t = (b - a).GetNormal(), side = n.CrossProduct(t);
                        double h = radius * Math.Cos(sweep / 2) * Math.Sign(bulge);
                        Point3d c = a + (b - a) * 0.5 + side * h;
                        Vector3d u = a - c, v = n.CrossProduct(u);
                        foreach (Point3d p in ArcPoints(c, u, v, 0, sweep).Skip(1)) yield return p;
                        continue;
                    }
                }
                yield return b;
            }
        }

        internal static SdColor AciColor(int aci)
        {
            int[] basic = { 0x000000, 0xFF0000, 0xFFFF00, 0x00FF00, 0x00FFFF, 0x0000FF, 0xFF00FF, 0x000000, 0x808080, 0xC0C0C0 };
            if (aci >= 1 && aci <= 9) return SdColor.FromArgb(unchecked((int)0xFF000000) | basic[aci]);
            if (aci >= 250 && aci <= 255) return SdColor.FromArgb(51 + (aci - 250) * 41, 51 + (aci - 250) * 41, 51 + (aci - 250) * 41);
            if (aci < 10 || aci > 249) return SdColor.Black;
            // 10..249: hue in steps of 15 degrees; the last digit gives the shade (even full, odd half saturation).
            double hue = (aci / 10 - 1) * 15.0;
            int shade = aci % 10;
            double value = new[] { 1.0, 1.0, 0.65, 0.65, 0.5, 0.5, 0.3, 0.3, 0.15, 0.15 }[shade];
            double saturation = shade % 2 == 0 ? 1.0 : 0.5;
            double c = value * saturation, x = c * (1 - Math.Abs(hue / 60 % 2 - 1)), m = value - c;
            double r = 0, g = 0, b = 0;
            if (hue < 60) { r = c; g = x; } else if (hue < 120) { r = x; g = c; } else if (hue < 180) { g = c; b = x; }
            else if (hue < 240) { g = x; b = c; } else if (hue < 300) { r = x; b = c; } else { r = c; b = x; }
            return SdColor.FromArgb((int)((r + m) * 255), (int)((g + m) * 255), (int)((b + m) * 255));
        }

        public override WorldGeometry Geometry { get { return mGeometry; } }
        public override GI.Geometry RawGeometry { get { return mGeometry; } }
        public override SubEntityTraits SubEntityTraits { get { return mTraits; } }
        public override Context Context { get { return mContext; } }
        public override RegenType RegenType { get { return RegenType.StandardDisplay; } }
        /// <summary>
        /// Always false in this stub, whereas the CAD reports true once the user cancels a
        /// regeneration.
        /// </summary>
        public override bool RegenAbort { get { return false; } }
        public override bool IsDragging { get { return false; } }
        /// <summary>
        /// Fixed at 4 here, where the CAD returns its ISOLINES setting.
        /// </summary>
        public override int NumberOfIsolines { get { return 4; } }
        public override double Deviation(DeviationType deviationType, Point3d pointOnCurve) { return 0.5 / mScale; }

        private sealed class RenderContext : Context
        {
            private readonly Database mDb;
            public RenderContext(Database db) { mDb = db; }
            public override Database Database { get { return mDb; } }
            public override bool IsPlotGeneration { get { return true; } }
            public override bool IsPostScriptOut { get { return false; } }
            public override bool IsBoundaryClipping { get { return false; } }
        }

        private sealed class RenderTraits : DrawableTraits
        {
            private readonly PlotRenderer mR;
            public RenderTraits(PlotRenderer r) { mR = r; }

            public bool Hidden;
            public SdColor Paint;
            private ObjectId mLayer;

            public void Reset()
            {
                Hidden = false;
                mLayer = ObjectId.Null;
                Paint = SdColor.Black;
                LineWeight = LineWeight.ByLayer;
            }

            public override ObjectId Layer
            {
                get { return mLayer; }
                set
                {
                    mLayer = value;
                    LayerTableRecord ltr = value.Target as LayerTableRecord;
                    // Layer 0 inside a block takes the block reference's layer.
                    if (ltr != null && ltr.Name == "0" && mR.mBlockTraits.Count > 0)
                    {
                        mLayer = mR.mBlockTraits.Peek().Key;
                        ltr = mLayer.Target as LayerTableRecord;
                    }
                    if (ltr != null && (ltr.IsOff || ltr.IsFrozen)) Hidden = true;
                }
            }

            public override short Color
            {
                // The getter always gives 0 (ByBlock) in this stub, whereas the CAD returns the
                // colour last set.
                get { return 0; }
                set
                {
                    if (value == 256)
                    {
                        LayerTableRecord ltr = mLayer.Target as LayerTableRecord;
                        EntityColor c = ltr != null ? ltr.EntityColor : new EntityColor(ColorMethod.ByAci, 7);
                        Paint = c.IsByColor ? SdColor.FromArgb(c.Red, c.Green, c.Blue) : AciColor(c.ColorIndex);
                    }
                    else if (value == 0)
                    {
                        Paint = mR.mBlockTraits.Count > 0 ? mR.mBlockTraits.Peek().Value : SdColor.Black;
                    }
                    else if (value > 0)
                    {
                        Paint = AciColor(value);
                    }
                }
            }

            public override EntityColor TrueColor
            {
                get { return new EntityColor(Paint.R, Paint.G, Paint.B); }
                set { if (value.IsByColor) Paint = SdColor.FromArgb(value.Red, value.Green, value.Blue); }
            }

            public override LineWeight LineWeight { get; set; }
            public override ObjectId LineType { get; set; }
            public override double LineTypeScale { get; set; }
            public override Transparency Transparency { get; set; }
            public override double Thickness { get; set; }
            public override Fill Fill { get; set; }
            public override FillType FillType { get; set; }
            public override int DrawFlags { get; set; }
            public override ObjectId Material { get; set; }
            public override Mapper Mapper { get; set; }
            public override ObjectId VisualStyle { get; set; }
            public override PlotStyleDescriptor PlotStyleDescriptor { get; set; }
            public override ShadowFlags ShadowFlags { get; set; }
            public override bool Sectionable { get; set; }
            public override bool SelectionOnlyGeometry { get; set; }
            public override void SetSelectionMarker(IntPtr markerId) { }
            public override GI.Linetype LinePattern { get; set; }
            public override SelectionFlags SelectionFlags { get; set; }
            public override void SetupForEntity(Entity entity) { entity.SetAttributes(this); }
            public override void AddLight(ObjectId lightId) { }
            public override void SetHighlightProperty(HighlightProperty property, object value) { }
            public override object GetHighlightProperty(HighlightProperty property) { return null; }
            protected override void SetLayerFlags(LayerFlags flags) { }
        }

        private sealed class RenderGeometry : WorldGeometry
        {
            private readonly PlotRenderer mR;
            public RenderGeometry(PlotRenderer r) { mR = r; }

            public override Matrix3d ModelToWorldTransform { get { return mR.mTransforms.Peek(); } }
            public override Matrix3d WorldToModelTransform { get { return mR.mTransforms.Peek().Inverse(); } }
            public override bool PushModelTransform(Matrix3d matrix) { mR.mTransforms.Push(mR.mTransforms.Peek() * matrix); return true; }
            public override bool PushModelTransform(Vector3d normal) { return PushModelTransform(Matrix3d.PlaneToWorld(normal)); }
            public override bool PopModelTransform() { if (mR.mTransforms.Count > 1) mR.mTransforms.Pop(); return true; }
            /// <summary>
            /// These push an identity transform and ignore the behaviour and offset or extents
            /// given, unlike the CAD, which builds orientation, position and scale transforms from
            /// them.
            /// </summary>
            public override Matrix3d PushOrientationTransform(OrientationBehavior behavior) { PushModelTransform(Matrix3d.Identity); return Matrix3d.Identity; }
            public override Matrix3d PushPositionTransform(PositionBehavior behavior, Point3d offset) { PushModelTransform(Matrix3d.Identity); return Matrix3d.Identity; }
            public override Matrix3d PushPositionTransform(PositionBehavior behavior, Point2d offset) { PushModelTransform(Matrix3d.Identity); return Matrix3d.Identity; }
            public override Matrix3d PushScaleTransform(ScaleBehavior behavior, Point3d extents) { PushModelTransform(Matrix3d.Identity); return Matrix3d.Identity; }
            public override Matrix3d PushScaleTransform(ScaleBehavior behavior, Point2d extents) { PushModelTransform(Matrix3d.Identity); return Matrix3d.Identity; }
            // Clipped block references are drawn whole (the stand-in's drawings do not clip them).
            public override bool PushClipBoundary(ClipBoundary boundary) { return true; }
            public override void PopClipBoundary() { }

            public override bool Draw(Drawable value)
            {
                if (value is Entity e)
                {
                    if (e.Visible) mR.DrawEntity(e);
                }
                else if (value != null && !value.WorldDraw(mR))
                {
                    value.ViewportDraw(null);
                }
                return true;
            }

            public override bool WorldLine(Point3d startPoint, Point3d endPoint) { mR.Lines(new[] { startPoint, endPoint }, false); return true; }
            public override bool Ray(Point3d point1, Point3d point2) { return WorldLine(point1, point2); }
            public override bool Xline(Point3d point1, Point3d point2) { return WorldLine(point1, point2); }
            public override bool Polyline(Point3dCollection points, Vector3d normal, IntPtr subEntityMarker) { mR.Lines(points.ToArray(), false); return true; }
            public override bool Polyline(DatabaseServices.Polyline value, int fromIndex, int segments) { mR.Lines(PolylinePoints(value, fromIndex, segments).ToList(), false); return true; }
            /// <summary>
            /// The GI polyline, polypolyline, polypolygon, polypoint and row-of-dots calls draw
            /// nothing in this stub. So do the edge, shell, mesh, image and owner-draw calls
            /// further down. The CAD renders all of them.
            /// </summary>
            public override bool Polyline(GI.Polyline polylineObj) { return true; }
            public override bool PolyPolyline(PolylineCollection polylineCollection) { return true; }
            public override bool Polygon(Point3dCollection points) { mR.Fill(points.ToArray()); return true; }
            public override bool PolyPolygon(UInt32Collection numPolygonPositions, Point3dCollection polygonPositions, UInt32Collection numPolygonPoints,
                Point3dCollection polygonPoints, EntityColorCollection outlineColors, LinetypeCollection outlineTypes, EntityColorCollection fillColors,
                TransparencyCollection fillOpacities) { return true; }
            public override bool Polypoint(Point3dCollection points, Vector3dCollection normals, IntPtrCollection subentityMarkers) { return true; }
            public override bool RowOfDots(int count, Point3d start, Vector3d step) { return true; }

            public override bool Circle(Point3d center, double radius, Vector3d normal)
            {
                Vector3d u = normal.GetPerpendicularVector().GetNormal() * radius, v = normal.GetNormal().CrossProduct(u);
                mR.Lines(ArcPoints(center, u, v, 0, 2 * Math.PI).ToList(), true);
                return true;
            }

            public override bool Circle(Point3d firstPoint, Point3d secondPoint, Point3d thirdPoint)
            {
                CircularArc3d arc = new CircularArc3d(firstPoint, secondPoint, thirdPoint);
                return Circle(arc.Center, arc.Radius, arc.Normal);
            }

            public override bool CircularArc(Point3d center, double radius, Vector3d normal, Vector3d startVector, double sweepAngle, ArcType arcType)
            {
                Vector3d u = startVector.GetNormal() * radius, v = normal.GetNormal().CrossProduct(u);
                // The ArcType is ignored, so sector and chord arcs are drawn as open arcs, where
                // the CAD closes them with radii or a chord.
                mR.Lines(ArcPoints(center, u, v, 0, sweepAngle).ToList(), false);
                return true;
            }

            public override bool CircularArc(Point3d startPoint, Point3d pointOnArc, Point3d endPoint, ArcType arcType)
            {
                CircularArc3d arc = new CircularArc3d(startPoint, pointOnArc, endPoint);
                mR.Lines(arc.GetSamplePoints(Math.Max(9, (int)((arc.EndAngle - arc.StartAngle) / (2 * Math.PI) * 72))).Select(p => p.Point).ToList(), false);
                return true;
            }

            public override bool EllipticalArc(Point3d center, Vector3d normal, double majorAxisLength, double minorAxisLength, double startDegreeInRads,
                double endDegreeInRads, double tiltDegreeInRads, ArcType arcType)
            {
                Vector3d n = normal.GetNormal();
                Vector3d major = normal.GetPerpendicularVector().GetNormal().RotateBy(tiltDegreeInRads, n);
                Vector3d minor = n.CrossProduct(major);
                mR.Lines(ArcPoints(center, major * majorAxisLength, minor * minorAxisLength, startDegreeInRads, endDegreeInRads - startDegreeInRads).ToList(), false);
                return true;
            }

            public override bool Edge(Curve2dCollection e) { return true; }
            public override bool Shell(Point3dCollection points, IntegerCollection faces, EdgeData edgeData, FaceData faceData, VertexData vertexData,
                bool bAutoGenerateNormals) { return true; }
            public override bool Mesh(int rows, int columns, Point3dCollection points, EdgeData edgeData, FaceData faceData, VertexData vertexData,
                bool bAutoGenerateNormals) { return true; }

            public override bool Text(Point3d position, Vector3d normal, Vector3d direction, string message, bool raw, TextStyle textStyle)
            {
                // The raw flag and the style's font and obliquing angle are ignored here; the
                // message is painted as given and unslanted, only its size and width factor are
                // taken from the style.
                mR.Text(position, normal, direction, textStyle.TextSize, textStyle.XScale, message);
                return true;
            }

            public override bool Text(Point3d position, Vector3d normal, Vector3d direction, double height, double width, double oblique, string message)
            {
                // Width and oblique are ignored in this stub: the text gets a width factor of 1
                // and no slant, whereas the CAD applies both.
                mR.Text(position, normal, direction, height, 1, message);
                return true;
            }

            public override bool Image(ImageBGRA32 imageSource, Point3d position, Vector3d u, Vector3d v) { return true; }
            public override bool Image(ImageBGRA32 imageSource, Point3d position, Vector3d u, Vector3d v, TransparencyMode transparencyMode) { return true; }
            public override bool OwnerDraw(GdiDrawObject gdiDrawObject, Point3d position, Vector3d u, Vector3d v) { return true; }
            public override void SetExtents(Extents3d extents) { }
            public override void StartAttributesSegment() { }
        }
    }
}
