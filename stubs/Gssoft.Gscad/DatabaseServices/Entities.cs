// Stand-in of the GstarCAD managed API (namespace Gssoft.Gscad.DatabaseServices), written for this project: text,
// block, hatch, solid, viewport and graphics-only entities (dimensions, multileaders, proxies and custom objects,
// whose graphics are kept as an anonymous block as the CAD does), with extents, transforms, explode and drawing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.DatabaseServices
{
    public class DBText : Entity
    {
        public DBText()
        {
            Normal = G.Z;
            Height = 2.5;
            WidthFactor = 1.0;
            TextString = "";
        }

        protected override string DxfClassName { get { return "AcDbText"; } }

        public Point3d Position { get; set; }
        public Point3d AlignmentPoint { get; set; }
        public double Height { get; set; }
        public double Rotation { get; set; }
        public double WidthFactor { get; set; }
        public double Oblique { get; set; }
        public string TextString { get; set; }
        public Vector3d Normal { get; set; }
        public string TextStyleName { get; set; } = "Standard";

        internal Vector3d Direction
        {
            get
            {
                return G.Plus(G.Mul(G.EcsX(Normal), Math.Cos(Rotation)), G.Mul(G.EcsY(Normal), Math.Sin(Rotation)));
            }
        }

        internal Vector3d Up { get { return G.Unit(G.Cross(Normal, Direction)); } }

        internal double Width { get { return TextMetrics.Width(TextString, Height, WidthFactor); } }

        public override Extents3d GeometricExtents
        {
            get
            {
                if (string.IsNullOrEmpty(TextString)) throw new Exception("eInvalidExtents");
                Vector3d w = G.Mul(Direction, Width), h = G.Mul(Up, Height);
                return G.Of(new[] { Position, G.Add(Position, w), G.Add(Position, h), G.Add(G.Add(Position, w), h) });
            }
        }

        public override void TransformBy(Matrix3d transform)
        {
            Vector3d dir = transform * Direction, up = transform * Up;
            Position = transform * Position;
            AlignmentPoint = transform * AlignmentPoint;
            Normal = G.Unit(G.Cross(dir, up));
            Height *= G.Len(up);
            WidthFactor *= G.Len(dir) / G.Len(up);
            Rotation = G.AngleInEcs(Normal, dir);
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            using (TextStyle style = new TextStyle())
            {
                style.TextSize = Height;
                style.XScale = WidthFactor;
                wd.Geometry.Text(Position, Normal, Direction, TextString, true, style);
            }
            return true;
        }
    }

    public class AttributeDefinition : DBText
    {
        protected override string DxfClassName { get { return "AcDbAttributeDefinition"; } }

        public string Tag { get; set; } = "";
        public string Prompt { get; set; } = "";
        public bool Constant { get; set; }
        public bool Invisible { get; set; }
    }

    public class AttributeReference : DBText
    {
        public string Tag { get; set; } = "";
        public bool Invisible { get; set; }

        protected override string DxfClassName { get { return "AcDbAttribute"; } }

        public override bool WorldDraw(WorldDraw wd)
        {
            return Invisible || base.WorldDraw(wd);
        }
    }

    // Multiline text; lines are separated by \P in Contents. Drawn and exploded as one DBText per line, the first
    // line's top at Location (top-left attachment), lines 5/3 of the height apart.
    public class MText : Entity
    {
        public MText()
        {
            Normal = G.Z;
            TextHeight = 2.5;
            Contents = "";
        }

        public Point3d Location { get; set; }
        public string Contents { get; set; }
        public double TextHeight { get; set; }
        public double Width { get; set; }
        public double Rotation { get; set; }
        public Vector3d Normal { get; set; }
        public string TextStyleName { get; set; } = "Standard";

        public Vector3d Direction
        {
            get { return G.Plus(G.Mul(G.EcsX(Normal), Math.Cos(Rotation)), G.Mul(G.EcsY(Normal), Math.Sin(Rotation))); }
        }

        // The contents without formatting codes, lines joined by "\r\n".
        public string Text
        {
            get { return string.Join("\r\n", Lines()); }
        }

        internal List<string> Lines()
        {
            string s = Contents ?? "";
            s = Regex.Replace(s, @"\\[ACcFfHhQqTtWw][^;]*;", "");
            s = Regex.Replace(s, @"\\[LlOoKk]", "");
            s = s.Replace("{", "").Replace("}", "").Replace("\\~", " ");
            return Regex.Split(s, @"\\P|\n").ToList();
        }

        internal List<DBText> Pieces()
        {
            List<DBText> pieces = new List<DBText>();
            Vector3d up = G.Unit(G.Cross(Normal, Direction));
            List<string> lines = Lines();
            for (int i = 0; i < lines.Count; i++)
            {
                if (lines[i].Length == 0) continue;
                Point3d pos = G.Add(Location, G.Mul(up, -TextHeight * (1 + i * 5.0 / 3)));
                DBText t = CopyProps(new DBText { Position = pos, Height = TextHeight, Rotation = Rotation, Normal = Normal, TextString = lines[i], TextStyleName = TextStyleName });
                pieces.Add(t);
            }
            return pieces;
        }

        public override Extents3d GeometricExtents
        {
            get
            {
                Extents3d? ext = null;
                foreach (DBText t in Pieces()) ext = G.Union(ext, t.GeometricExtents);
                if (ext == null) throw new Exception("eInvalidExtents");
                return ext.Value;
            }
        }

        public override void TransformBy(Matrix3d transform)
        {
            Vector3d dir = transform * Direction, up = transform * G.Unit(G.Cross(Normal, Direction));
            Location = transform * Location;
            Normal = G.Unit(G.Cross(dir, up));
            TextHeight *= G.Len(up);
            Width *= G.Len(dir);
            Rotation = G.AngleInEcs(Normal, dir);
        }

        public override void Explode(DBObjectCollection entitySet)
        {
            foreach (DBText t in Pieces()) entitySet.Add(t);
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            foreach (DBText t in Pieces()) t.WorldDraw(wd);
            return true;
        }
    }

    public sealed class AttributeCollection : RXObject, IEnumerable
    {
        private readonly BlockReference mOwner;
        internal List<ObjectId> mIds = new List<ObjectId>();

        internal AttributeCollection(BlockReference owner)
        {
            mOwner = owner;
        }

        public int Count { get { return mIds.Count; } }

        public ObjectId this[int index] { get { return mIds[index]; } }

        public ObjectId AppendAttribute(AttributeReference attribute)
        {
            if (mOwner.Database == null) throw new Exception("eNoDatabase");
            ObjectId id = mOwner.Database.AddObject(attribute, mOwner.ObjectId);
            mIds.Add(id);
            return id;
        }

        public IEnumerator GetEnumerator()
        {
            return mIds.GetEnumerator();
        }
    }

    public class BlockReference : Entity
    {
        private AttributeCollection mAttributes;

        public BlockReference(Point3d position, ObjectId blockTableRecord)
        {
            Position = position;
            BlockTableRecord = blockTableRecord;
            Normal = G.Z;
            ScaleX = ScaleY = ScaleZ = 1;
            mAttributes = new AttributeCollection(this);
        }

        public Point3d Position { get; set; }
        public ObjectId BlockTableRecord { get; set; }
        public double Rotation { get; set; }
        public Vector3d Normal { get; set; }
        internal double ScaleX, ScaleY, ScaleZ;

        public string Name { get { return (BlockTableRecord.Target as BlockTableRecord)?.Name ?? ""; } }
        public AttributeCollection AttributeCollection { get { return mAttributes; } }

        // Copies of the attributes of a cloned reference; they enter the database with it, as in the CAD.
        private List<AttributeReference> mPending = new List<AttributeReference>();

        internal override void CopyOwnData()
        {
            mPending = Attributes.Select(a => (AttributeReference)a.Clone()).ToList();
            mAttributes = new AttributeCollection(this);
        }

        internal override void OnAttached()
        {
            base.OnAttached();
            foreach (AttributeReference a in mPending) mAttributes.AppendAttribute(a);
            mPending.Clear();
        }

        // Block coordinates to world: move the block's base point to the origin, scale, turn into the plane of the
        // normal with the rotation, move to the insertion point.
        public Matrix3d BlockTransform
        {
            get
            {
                Vector3d n = G.Unit(Normal);
                Vector3d x = G.Plus(G.Mul(G.EcsX(n), Math.Cos(Rotation)), G.Mul(G.EcsY(n), Math.Sin(Rotation)));
                Vector3d y = G.Cross(n, x);
                Vector3d cx = G.Mul(x, ScaleX), cy = G.Mul(y, ScaleY), cz = G.Mul(n, ScaleZ);
                Point3d o = (BlockTableRecord.Target as BlockTableRecord)?.Origin ?? Point3d.Origin;
                double tx = Position.X - (cx.X * o.X + cy.X * o.Y + cz.X * o.Z);
                double ty = Position.Y - (cx.Y * o.X + cy.Y * o.Y + cz.Y * o.Z);
                double tz = Position.Z - (cx.Z * o.X + cy.Z * o.Y + cz.Z * o.Z);
                return new Matrix3d(new[] { cx.X, cy.X, cz.X, tx, cx.Y, cy.Y, cz.Y, ty, cx.Z, cy.Z, cz.Z, tz, 0, 0, 0, 1.0 });
            }
        }

        internal BlockTableRecord Block { get { return BlockTableRecord.Target as BlockTableRecord; } }

        internal IEnumerable<AttributeReference> Attributes
        {
            get { return mAttributes.mIds.Select(id => id.Target as AttributeReference).Where(a => a != null && !a.IsErased).Concat(mPending).ToList(); }
        }

        public override Extents3d GeometricExtents
        {
            get
            {
                Extents3d? ext = Block?.ComputeExtents(BlockTransform);
                foreach (AttributeReference a in Attributes)
                {
                    if (!string.IsNullOrEmpty(a.TextString) && !a.Invisible) ext = G.Union(ext, a.GeometricExtents);
                }
                if (ext == null) throw new Exception("eInvalidExtents");
                return ext.Value;
            }
        }

        public override void TransformBy(Matrix3d transform)
        {
            Matrix3d m = transform * BlockTransform;
            double[] a = m.ToArray();
            Vector3d cx = new Vector3d(a[0], a[4], a[8]), cy = new Vector3d(a[1], a[5], a[9]), cz = new Vector3d(a[2], a[6], a[10]);
            bool mirrored = G.Dot(G.Cross(cx, cy), cz) < 0;
            Normal = G.Unit(cz);
            ScaleZ = G.Len(cz);
            ScaleY = G.Len(cy);
            ScaleX = mirrored ? -G.Len(cx) : G.Len(cx);
            Rotation = G.AngleInEcs(Normal, G.Mul(cx, 1 / ScaleX));
            Position = transform * Position;
            foreach (AttributeReference att in Attributes) att.TransformBy(transform);
        }

        // The block's entities, each moved by the block transform (attribute definitions included, attribute
        // references not), as the CAD explodes a block reference.
        public override void Explode(DBObjectCollection entitySet)
        {
            BlockTableRecord btr = Block;
            if (btr == null) throw new Exception("eInvalidInput: no block");
            Matrix3d m = BlockTransform;
            foreach (Entity e in btr.Entities)
            {
                Entity copy = (Entity)e.Clone();
                copy.TransformBy(m);
                entitySet.Add(copy);
            }
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            BlockTableRecord btr = Block;
            if (btr == null) return true;
            ClipBoundary clip = ClipBoundaryOf();
            wd.Geometry.PushModelTransform(BlockTransform);
            if (clip != null) wd.Geometry.PushClipBoundary(clip);
            wd.Geometry.Draw(btr);
            if (clip != null) wd.Geometry.PopClipBoundary();
            wd.Geometry.PopModelTransform();
            return true;
        }

        private ClipBoundary ClipBoundaryOf()
        {
            DBDictionary ext = ExtensionDictionary.Target as DBDictionary;
            if (ext == null || !ext.Contains("ACAD_FILTER")) return null;
            DBDictionary filters = ext.GetAt("ACAD_FILTER").Target as DBDictionary;
            Filters.SpatialFilter filter = filters != null && filters.Contains("SPATIAL") ? filters.GetAt("SPATIAL").Target as Filters.SpatialFilter : null;
            if (filter == null) return null;
            Point2dCollection pts = new Point2dCollection();
            foreach (Point2d p in filter.Points) pts.Add(p);
            return new ClipBoundary(pts, Matrix3d.Identity, Matrix3d.Identity);
        }
    }

    public class BlockBegin : Entity
    {
    }

    public class BlockEnd : Entity
    {
    }

    public sealed class BlockTableRecord : SymbolTableRecord, IEnumerable<ObjectId>
    {
        private readonly List<ObjectId> mEntities = new List<ObjectId>();

        public BlockTableRecord()
        {
            Origin = Point3d.Origin;
        }

        public static string ModelSpace { get { return "*Model_Space"; } }
        public static string PaperSpace { get { return "*Paper_Space"; } }

        public Point3d Origin { get; set; }
        public ObjectId LayoutId { get; internal set; }
        public bool IsLayout { get { return !LayoutId.IsNull; } }

        // Anonymous blocks are the *U, *D, *X... blocks the CAD makes (not the layout blocks).
        public bool IsAnonymous
        {
            // The stub decides this from the name alone. The CAD reads the block record's
            // anonymous flag, so a record named with a leading asterisk but lacking that flag
            // would answer differently there.
            get { return Name != null && Name.StartsWith("*") && !IsLayout && !Name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) && !Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase); }
        }

        public ObjectId AppendEntity(Entity entity)
        {
            if (Database == null) throw new Exception("eNoDatabase");
            ObjectId id = Database.AddObject(entity, ObjectId);
            mEntities.Add(id);
            return id;
        }

        internal IEnumerable<Entity> Entities
        {
            get { return mEntities.Select(id => id.Target as Entity).Where(e => e != null && !e.IsErased); }
        }

        internal Extents3d? ComputeExtents(Matrix3d transform)
        {
            Extents3d? ext = null;
            foreach (Entity e in Entities)
            {
                try
                {
                    if (!IsLayout && e is AttributeDefinition) continue;
                    Entity placed = e;
                    if (!transform.Equals(Matrix3d.Identity))
                    {
                        placed = (Entity)e.Clone();
                        placed.TransformBy(transform);
                    }
                    ext = G.Union(ext, placed.GeometricExtents);
                }
                catch (System.Exception)
                {
                    // Entities without extents (empty text, ...) add nothing.
                }
            }
            return ext;
        }

        public IEnumerator<ObjectId> GetEnumerator()
        {
            return mEntities.Where(id => !id.IsErased).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        // The CAD draws a block by drawing each of its entities through the geometry.
        public override bool WorldDraw(WorldDraw wd)
        {
            foreach (Entity e in Entities.ToList())
            {
                // Attribute definitions show only in the block's own space, not through its references.
                if (!IsLayout && e is AttributeDefinition ad && !ad.Constant) continue;
                if (e.Visible) wd.Geometry.Draw(e);
            }
            return true;
        }
    }

    public enum HatchPatternType
    {
        /// <summary>
        /// Only PreDefined is declared here. The CAD's enum also has UserDefined (0) and
        /// CustomDefined (2), so a pattern type of either kind cannot be expressed in this stub.
        /// </summary>
        PreDefined = 1,
    }

    [Flags]
    public enum HatchLoopTypes
    {
        Default = 0,
        External = 1,
        Polyline = 2,
        Derived = 4,
        Textbox = 8,
        Outermost = 16,
        NotClosed = 32,
        SelfIntersecting = 64,
        TextIsland = 128,
        Duplicate = 256,
    }

    [Flags]
    public enum HatchObjectType
    {
        HatchObject = 0,
        GradientObject = 1,
    }

    public class BulgeVertex
    {
        public BulgeVertex(Point2d vertex, double bulge)
        {
            Vertex = vertex;
            Bulge = bulge;
        }

        public Point2d Vertex { get; set; }
        public double Bulge { get; set; }
    }

    public sealed class BulgeVertexCollection : IEnumerable
    {
        internal readonly List<BulgeVertex> mItems = new List<BulgeVertex>();

        public int Count { get { return mItems.Count; } }
        public BulgeVertex this[int index] { get { return mItems[index]; } }
        public int Add(BulgeVertex value) { mItems.Add(value); return mItems.Count - 1; }
        public IEnumerator GetEnumerator() { return mItems.GetEnumerator(); }
    }

    // A hatch boundary loop, kept as a polyline loop (vertices with bulges) in the hatch's plane.
    public class HatchLoop : IDisposable
    {
        internal HatchLoop(HatchLoopTypes type, BulgeVertexCollection vertices)
        {
            LoopType = type | HatchLoopTypes.Polyline;
            Polyline = vertices;
        }

        public HatchLoopTypes LoopType { get; }
        /// <summary>
        /// This is fixed at true because every loop here is stored as vertices with bulges. In the
        /// CAD, a loop built from separate edge curves reports false and keeps its edges in Curves.
        /// </summary>
        public bool IsPolyline { get { return true; } }
        public BulgeVertexCollection Polyline { get; }

        // A polyline loop has no separate curves (the CAD gives an empty collection).
        public Curve2dCollection Curves { get { return new Curve2dCollection(); } }

        public void Dispose()
        {
        }
    }

    public class Hatch : Entity
    {
        internal List<HatchLoop> mLoops = new List<HatchLoop>();
        private List<Line2d> mLines = new List<Line2d>();

        public Hatch()
        {
            Normal = G.Z;
            PatternName = "SOLID";
            PatternType = HatchPatternType.PreDefined;
            PatternScale = 1;
        }

        public Vector3d Normal { get; set; }
        public double Elevation { get; set; }
        public string PatternName { get; private set; }
        public HatchPatternType PatternType { get; private set; }
        public double PatternScale { get; set; }
        public double PatternAngle { get; set; }
        public bool Associative { get; set; }
        public bool IsGradient { get; internal set; }
        public bool IsHatch { get { return !IsGradient; } }
        public bool IsSolidFill { get { return string.Equals(PatternName, "SOLID", StringComparison.OrdinalIgnoreCase); } }
        public HatchObjectType HatchObjectType { get { return IsGradient ? HatchObjectType.GradientObject : HatchObjectType.HatchObject; } }
        public int NumberOfLoops { get { return mLoops.Count; } }
        public int NumberOfHatchLines { get { return mLines.Count; } }

        // Hatch plane coordinates to world.
        public Matrix3d Ecs
        {
            get
            {
                Vector3d x = G.EcsX(Normal), y = G.EcsY(Normal), n = G.Unit(Normal);
                return new Matrix3d(new[] { x.X, y.X, n.X, n.X * Elevation, x.Y, y.Y, n.Y, n.Y * Elevation, x.Z, y.Z, n.Z, n.Z * Elevation, 0, 0, 0, 1.0 });
            }
        }

        internal override void CopyOwnData()
        {
            mLoops = new List<HatchLoop>(mLoops);
            mLines = new List<Line2d>(mLines);
        }

        public void SetHatchPattern(HatchPatternType patternType, string patternName)
        {
            PatternType = patternType;
            PatternName = patternName;
        }

        public void AppendLoop(HatchLoopTypes loopType, Point2dCollection vertices, DoubleCollection bulges)
        {
            BulgeVertexCollection loop = new BulgeVertexCollection();
            for (int i = 0; i < vertices.Count; i++)
            {
                loop.Add(new BulgeVertex(vertices[i], bulges != null && i < bulges.Count ? bulges[i] : 0));
            }
            mLoops.Add(new HatchLoop(loopType, loop));
        }

        internal void AppendLoop(HatchLoopTypes loopType, BulgeVertexCollection vertices)
        {
            mLoops.Add(new HatchLoop(loopType, vertices));
        }

        public HatchLoop GetLoopAt(int index)
        {
            return mLoops[index];
        }

        public ObjectIdCollection GetAssociatedObjectIds()
        {
            // This always returns an empty collection, even when Associative is set. In the CAD,
            // an associative hatch returns the ids of the boundary objects it follows.
            return new ObjectIdCollection();
        }

        // The pattern lines the hatch is drawn with: for a pattern other than SOLID, parallel lines across the
        // boundary's box, 45 degrees plus the pattern angle, 3.175 * scale apart (the ANSI31 rule).
        public void EvaluateHatch(bool underEstimateNumLines)
        {
            // The underEstimateNumLines argument is ignored, and the named pattern's definition is
            // never read. Every pattern other than SOLID gets the same single family of lines,
            // whereas the CAD evaluates the line families of the pattern that is actually set.
            mLines = new List<Line2d>();
            if (IsSolidFill || mLoops.Count == 0) return;
            List<Point2d> pts = mLoops.SelectMany(l => l.Polyline.mItems.Select(v => v.Vertex)).ToList();
            if (pts.Count == 0) return;
            double minX = pts.Min(p => p.X), maxX = pts.Max(p => p.X), minY = pts.Min(p => p.Y), maxY = pts.Max(p => p.Y);
            double angle = Math.PI / 4 + PatternAngle;
            double spacing = 3.175 * (PatternScale <= 0 ? 1 : PatternScale);
            Vector2d dir = new Vector2d(Math.Cos(angle), Math.Sin(angle));
            double nx = -Math.Sin(angle), ny = Math.Cos(angle);
            double[] offs = { minX * nx + minY * ny, maxX * nx + minY * ny, minX * nx + maxY * ny, maxX * nx + maxY * ny };
            double lo = Math.Ceiling(offs.Min() / spacing), hi = Math.Floor(offs.Max() / spacing);
            for (double k = lo; k <= hi && mLines.Count < 100000; k++)
            {
                mLines.Add(new Line2d(new Point2d(nx * k * spacing, ny * k * spacing), dir));
            }
        }

        public Line2dCollection GetHatchLinesData()
        {
            Line2dCollection lines = new Line2dCollection();
            foreach (Line2d l in mLines) lines.Add(l);
            return lines;
        }

        internal IEnumerable<Polyline> LoopPolylines()
        {
            foreach (HatchLoop loop in mLoops)
            {
                Polyline pl = new Polyline { Normal = Normal, Elevation = Elevation, Closed = true };
                for (int i = 0; i < loop.Polyline.Count; i++) pl.AddVertexAt(i, loop.Polyline[i].Vertex, loop.Polyline[i].Bulge, 0, 0);
                yield return pl;
            }
        }

        public override Extents3d GeometricExtents
        {
            get
            {
                Extents3d? ext = null;
                foreach (Polyline pl in LoopPolylines())
                {
                    if (pl.NumberOfVertices > 0) ext = G.Union(ext, pl.GeometricExtents);
                }
                if (ext == null) throw new Exception("eInvalidExtents");
                return ext.Value;
            }
        }

        public override void TransformBy(Matrix3d transform)
        {
            List<Polyline> loops = LoopPolylines().ToList();
            Vector3d n = Normal;
            List<HatchLoop> moved = new List<HatchLoop>();
            for (int i = 0; i < loops.Count; i++)
            {
                loops[i].TransformBy(transform);
                BulgeVertexCollection vs = new BulgeVertexCollection();
                for (int j = 0; j < loops[i].NumberOfVertices; j++) vs.Add(new BulgeVertex(loops[i].GetPoint2dAt(j), loops[i].GetBulgeAt(j)));
                moved.Add(new HatchLoop(mLoops[i].LoopType, vs));
                n = loops[i].Normal;
                Elevation = loops[i].Elevation;
            }
            Normal = loops.Count > 0 ? n : G.Unit(transform * Normal);
            PatternScale *= G.Len(transform * new Vector3d(1, 0, 0));
            mLoops = moved;
            if (mLines.Count > 0) EvaluateHatch(false);
        }

        // Exploding a hatch gives its boundary loops as lines and arcs.
        public override void Explode(DBObjectCollection entitySet)
        {
            foreach (Polyline pl in LoopPolylines())
            {
                pl.SetPropertiesFrom(this);
                foreach (Entity piece in pl.Pieces()) entitySet.Add(piece);
            }
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            foreach (Polyline pl in LoopPolylines())
            {
                Point3dCollection pts = new Point3dCollection();
                for (int i = 0; i < pl.NumberOfVertices; i++) pts.Add(pl.GetPoint3dAt(i));
                if (pts.Count > 2) wd.Geometry.Polygon(pts);
            }
            return true;
        }
    }

    // A 2D solid: four corners, drawn in the order 0, 1, 3, 2 as the CAD does.
    public class Solid : Entity
    {
        private Point3d[] mPoints = new Point3d[4];

        public Solid()
        {
            Normal = G.Z;
        }

        public Solid(Point3d pointer1, Point3d pointer2, Point3d pointer3, Point3d pointer4)
            : this()
        {
            mPoints = new[] { pointer1, pointer2, pointer3, pointer4 };
        }

        public Vector3d Normal { get; set; }

        public Point3d GetPointAt(short index)
        {
            return mPoints[index];
        }

        internal override void CopyOwnData()
        {
            mPoints = (Point3d[])mPoints.Clone();
        }

        public override Extents3d GeometricExtents { get { return G.Of(mPoints); } }

        public override void TransformBy(Matrix3d transform)
        {
            mPoints = mPoints.Select(p => transform * p).ToArray();
            Normal = G.Unit(transform * Normal);
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            Point3dCollection pts = new Point3dCollection();
            pts.Add(mPoints[0]);
            pts.Add(mPoints[1]);
            pts.Add(mPoints[3]);
            if (G.Dist(mPoints[2], mPoints[3]) > 1e-12) pts.Add(mPoints[2]);
            wd.Geometry.Polygon(pts);
            return true;
        }
    }

    // Entities whose graphics the CAD keeps as an anonymous block (dimensions, multileaders, proxies and custom
    // objects): drawn by drawing that block, exploded into copies of its entities.
    public abstract class GraphicsBlockEntity : Entity
    {
        internal ObjectId GraphicsBlockId;

        internal BlockTableRecord GraphicsBlock { get { return GraphicsBlockId.Target as BlockTableRecord; } }

        public override Extents3d GeometricExtents
        {
            get
            {
                Extents3d? ext = GraphicsBlock?.ComputeExtents(Matrix3d.Identity);
                if (ext == null) throw new Exception("eInvalidExtents");
                return ext.Value;
            }
        }

        public override void Explode(DBObjectCollection entitySet)
        {
            BlockTableRecord btr = GraphicsBlock;
            if (btr == null) return;
            foreach (Entity e in btr.Entities)
            {
                entitySet.Add((Entity)e.Clone());
            }
        }

        public override void TransformBy(Matrix3d transform)
        {
            BlockTableRecord btr = GraphicsBlock;
            if (btr == null) return;
            // Only the entities of the graphics block are moved. For a Dimension, TextPosition is
            // left where it was, while the CAD moves a dimension's text position along with the
            // rest of it.
            foreach (Entity e in btr.Entities) e.TransformBy(transform);
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            BlockTableRecord btr = GraphicsBlock;
            if (btr != null) wd.Geometry.Draw(btr);
            return true;
        }
    }

    public abstract class Dimension : GraphicsBlockEntity
    {
        public string DimensionText { get; set; } = "";
        /// <summary>
        /// This is only whatever value was stored through the internal setter, 0 by default, and it
        /// is not recomputed when the graphics are transformed. In the CAD, the measurement is
        /// computed from the dimension's definition points.
        /// </summary>
        public double Measurement { get; internal set; }
        public ObjectId DimBlockId { get { return GraphicsBlockId; } set { GraphicsBlockId = value; } }
        public Point3d TextPosition { get; set; }
    }

    public class RotatedDimension : Dimension
    {
    }

    public class AlignedDimension : Dimension
    {
    }

    public class MLeader : GraphicsBlockEntity
    {
        protected override string DxfClassName { get { return "AcDbMLeader"; } }
    }

    public class ProxyEntity : GraphicsBlockEntity
    {
        public string OriginalClassName { get; internal set; } = "";
        public string ApplicationDescription { get; internal set; } = "";
    }

    // An object of a custom class (IcDb..., TDb...) whose application is loaded: it reports its own class name.
    internal sealed class CustomEntity : GraphicsBlockEntity
    {
        protected override string DxfClassName { get { return ClassNameOverride ?? "AcDbEntity"; } }
    }

    // A paper space viewport: its outline in paper space and the model space view it shows.
    public class Viewport : Entity
    {
        public Viewport()
        {
            ViewDirection = G.Z;
            CustomScale = 1;
            On = true;
        }

        public Point3d CenterPoint { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public Point2d ViewCenter { get; set; }
        public Point3d ViewTarget { get; set; }
        public Vector3d ViewDirection { get; set; }
        public double CustomScale { get; set; }
        public double TwistAngle { get; set; }
        public int Number { get; internal set; }
        public bool On { get; set; }

        public override Extents3d GeometricExtents
        {
            get
            {
                return G.Of(new[] { new Point3d(CenterPoint.X - Width / 2, CenterPoint.Y - Height / 2, CenterPoint.Z), new Point3d(CenterPoint.X + Width / 2, CenterPoint.Y + Height / 2, CenterPoint.Z) });
            }
        }

        public override void TransformBy(Matrix3d transform)
        {
            Vector3d w = transform * new Vector3d(Width, 0, 0);
            CenterPoint = transform * CenterPoint;
            double k = G.Len(w) / (Width == 0 ? 1 : Width);
            Width *= k;
            Height *= k;
        }

        // The CAD draws a viewport's border; the model view inside it is drawn by the viewport machinery.
        public override bool WorldDraw(WorldDraw wd)
        {
            Point3dCollection pts = new Point3dCollection();
            pts.Add(new Point3d(CenterPoint.X - Width / 2, CenterPoint.Y - Height / 2, CenterPoint.Z));
            pts.Add(new Point3d(CenterPoint.X + Width / 2, CenterPoint.Y - Height / 2, CenterPoint.Z));
            pts.Add(new Point3d(CenterPoint.X + Width / 2, CenterPoint.Y + Height / 2, CenterPoint.Z));
            pts.Add(new Point3d(CenterPoint.X - Width / 2, CenterPoint.Y + Height / 2, CenterPoint.Z));
            wd.Geometry.Polygon(pts);
            return true;
        }
    }
}
