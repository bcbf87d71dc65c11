// Stand-in of the GstarCAD managed API, written for this project: no DWG reader can be had, so the drawing files
// the code opens and saves (x.dwg) hold the stand-in's own plain text drawing format, one record per line:
//   KIND key=value key=value ...     values: numbers, points "x,y[,z]", text in "..." (\" \\ \n escapes)
// The format is described for users in the README, "The CAD API stand-in (stubs/Gssoft.Gscad) and its drawing file".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.Geometry;

namespace Gssoft.Gscad.DatabaseServices
{
    internal static class DrawingFile
    {
        public const string Magic = "GSCAD-DRAWING 1";
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        private static readonly Regex Token = new Regex("(\\w+)=(\"(?:[^\"\\\\]|\\\\.)*\"|\\S+)");

        private sealed class Rec
        {
            public string Kind;
            public int LineNo;
            public List<KeyValuePair<string, string>> Props = new List<KeyValuePair<string, string>>();

            public string Get(string key, string def = null)
            {
                foreach (KeyValuePair<string, string> kv in Props)
                {
                    if (string.Equals(kv.Key, key, StringComparison.OrdinalIgnoreCase)) return kv.Value;
                }
                return def;
            }

            public IEnumerable<string> All(string key)
            {
                return Props.Where(kv => string.Equals(kv.Key, key, StringComparison.OrdinalIgnoreCase)).Select(kv => kv.Value);
            }

            public double D(string key, double def = 0)
            {
                string s = Get(key);
                if (s == null) return def;
                if (!double.TryParse(s, NumberStyles.Float, Inv, out double v)) throw Bad("number expected for " + key);
                return v;
            }

            public Point3d P(string key, Point3d def)
            {
                string s = Get(key);
                return s == null ? def : ParsePoint(s, this);
            }

            public Point3d P(string key)
            {
                return P(key, Point3d.Origin);
            }

            public Vector3d V(string key, Vector3d def)
            {
                string s = Get(key);
                if (s == null) return def;
                Point3d p = ParsePoint(s, this);
                return new Vector3d(p.X, p.Y, p.Z);
            }

            public bool B(string key, bool def = false)
            {
                string s = Get(key);
                return s == null ? def : s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase) || s.Equals("yes", StringComparison.OrdinalIgnoreCase);
            }

            public Exception Bad(string message)
            {
                return new Exception("drawing file line " + LineNo + " (" + Kind + "): " + message);
            }
        }

        private static Point3d ParsePoint(string s, Rec rec)
        {
            string[] parts = s.Split(',');
            if (parts.Length < 2 || parts.Length > 3) throw rec.Bad("point x,y[,z] expected: " + s);
            double[] v = parts.Select(p => double.Parse(p, NumberStyles.Float, Inv)).ToArray();
            return new Point3d(v[0], v[1], v.Length > 2 ? v[2] : 0);
        }

        private static string Unquote(string s)
        {
            if (s.Length < 2 || s[0] != '"') return s;
            StringBuilder sb = new StringBuilder();
            for (int i = 1; i < s.Length - 1; i++)
            {
                // Escapes: \" \\ \n; any other backslash stays (MText codes such as \P).
                char next = i + 1 < s.Length - 1 ? s[i + 1] : '\0';
                if (s[i] == '\\' && (next == '"' || next == '\\' || next == 'n'))
                {
                    i++;
                    sb.Append(next == 'n' ? '\n' : next);
                }
                else sb.Append(s[i]);
            }
            return sb.ToString();
        }

        private static List<Rec> Parse(string path)
        {
            List<Rec> recs = new List<Rec>();
            string[] lines = File.ReadAllLines(path, Encoding.UTF8);
            for (int i = 0; i < lines.Length; i++)
            {
                string line = lines[i].Trim();
                if (line.Length == 0 || line.StartsWith("#")) continue;
                if (line.StartsWith("GSCAD-DRAWING")) continue;
                int sp = line.IndexOf(' ');
                Rec rec = new Rec { Kind = (sp < 0 ? line : line.Substring(0, sp)).ToUpperInvariant(), LineNo = i + 1 };
                if (sp > 0)
                {
                    foreach (Match m in Token.Matches(line.Substring(sp + 1)))
                    {
                        rec.Props.Add(new KeyValuePair<string, string>(m.Groups[1].Value, Unquote(m.Groups[2].Value)));
                    }
                }
                recs.Add(rec);
            }
            return recs;
        }

        public static void Read(Database db, string path)
        {
            string first = File.ReadLines(path).FirstOrDefault() ?? "";
            if (!first.StartsWith("GSCAD-DRAWING")) throw new Exception("eBadDwgHeader: " + path + " is not a drawing of this stand-in (first line must be \"" + Magic + "\")");
            List<Rec> recs = Parse(path);
            BlockTable bt = db.BlockTable;
            // First the named things entities refer to: layers, linetypes, text styles, blocks.
            foreach (Rec r in recs)
            {
                switch (r.Kind)
                {
                    case "LAYER":
                        {
                            string name = r.Get("name") ?? throw r.Bad("name missing");
                            LayerTableRecord ltr = db.LayerTable.GetRecordId(name).Target as LayerTableRecord;
                            if (ltr == null)
                            {
                                ltr = new LayerTableRecord { Name = name };
                                SetHandle(ltr, r);
                                db.LayerTable.Add(ltr);
                            }
                            ltr.Color = ParseColor(r.Get("color", "7"), r);
                            ltr.IsOff = r.B("off");
                            ltr.IsFrozen = r.B("frozen");
                            ltr.IsLocked = r.B("locked");
                            ltr.LinetypeName = r.Get("linetype", "Continuous");
                            if (r.Get("lineweight") != null) ltr.LineWeight = (LineWeight)(int)r.D("lineweight");
                            break;
                        }
                    case "LINETYPE":
                    case "STYLE":
                        {
                            string name = r.Get("name") ?? throw r.Bad("name missing");
                            SymbolTable table = r.Kind == "LINETYPE" ? (SymbolTable)db.LinetypeTable : db.TextStyleTable;
                            if (!table.Has(name))
                            {
                                SymbolTableRecord rec = r.Kind == "LINETYPE" ? (SymbolTableRecord)new LinetypeTableRecord() : new TextStyleTableRecord();
                                rec.Name = name;
                                SetHandle(rec, r);
                                table.Add(rec);
                            }
                            if (table.GetRecordId(name).Target is TextStyleTableRecord ts)
                            {
                                ts.FileName = r.Get("font", ts.FileName);
                                ts.XScale = r.D("widthfactor", ts.XScale);
                                ts.TextSize = r.D("height", ts.TextSize);
                            }
                            break;
                        }
                    case "BLOCK":
                        {
                            string name = r.Get("name") ?? throw r.Bad("name missing");
                            BlockTableRecord btr = bt.GetRecordId(name).Target as BlockTableRecord;
                            if (btr == null)
                            {
                                btr = new BlockTableRecord { Name = name };
                                SetHandle(btr, r);
                                bt.Add(btr);
                            }
                            btr.Origin = r.P("origin");
                            break;
                        }
                }
            }
            // Then the header, layouts and entities, each entity into the block it stands in (model space outside
            // any BLOCK ... ENDBLOCK).
            BlockTableRecord current = null;
            BlockReference lastInsert = null;
            Dictionary<BlockTableRecord, int> paperViewports = new Dictionary<BlockTableRecord, int>();
            foreach (Rec r in recs)
            {
                switch (r.Kind)
                {
                    case "LAYER":
                    case "LINETYPE":
                    case "STYLE":
                        break;
                    case "HEADER":
                        if (r.Get("extmin") != null) db.Extmin = r.P("extmin");
                        if (r.Get("extmax") != null) db.Extmax = r.P("extmax");
                        db.Ucsorg = r.P("ucsorg", db.Ucsorg);
                        db.Ucsxdir = r.V("ucsxdir", db.Ucsxdir);
                        db.Ucsydir = r.V("ucsydir", db.Ucsydir);
                        break;
                    case "LAYOUT":
                        {
                            string name = r.Get("name") ?? throw r.Bad("name missing");
                            ObjectId btrId = bt.GetRecordId(r.Get("block") ?? throw r.Bad("block missing"));
                            if (btrId.IsNull) throw r.Bad("no block " + r.Get("block"));
                            DBDictionary layouts = (DBDictionary)db.LayoutDictionaryId.Target;
                            if (layouts.Contains(name)) ((Layout)layouts.GetAt(name).Target).BlockTableRecordId = btrId;
                            else db.AddLayout(name, btrId, (int)r.D("taborder", layouts.Count));
                            break;
                        }
                    case "BLOCK":
                        current = (BlockTableRecord)bt.GetRecordId(r.Get("name")).Target;
                        lastInsert = null;
                        break;
                    case "ENDBLOCK":
                        current = null;
                        lastInsert = null;
                        break;
                    case "ATTRIB":
                        {
                            if (lastInsert == null) throw r.Bad("ATTRIB must follow an INSERT");
                            AttributeReference att = new AttributeReference();
                            ReadText(att, r);
                            att.Tag = r.Get("tag", "");
                            att.Invisible = r.B("invisible");
                            ReadCommon(db, att, r);
                            lastInsert.AttributeCollection.AppendAttribute(att);
                            ReadXData(att, r);
                            break;
                        }
                    default:
                        {
                            Entity e = ReadEntity(db, r);
                            BlockTableRecord owner = current ?? (BlockTableRecord)db.ModelSpaceId.Target;
                            ReadCommon(db, e, r);
                            owner.AppendEntity(e);
                            ReadXData(e, r);
                            // Viewports in a paper space are numbered from 2 in file order (1 is the layout's own
                            // paper space view, which the file does not hold), unless number= says otherwise.
                            if (e is Viewport vp) vp.Number = r.Get("number") != null ? (int)r.D("number") : owner.Name.StartsWith(BlockTableRecord.PaperSpace, StringComparison.OrdinalIgnoreCase) ? (paperViewports[owner] = (paperViewports.TryGetValue(owner, out int n) ? n : 1) + 1) : 0;
                            lastInsert = e as BlockReference;
                            if (lastInsert != null && r.Get("clip") != null) AddClip(db, lastInsert, r);
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Unlike a DWG read, which keeps every stored handle, a handle that is already taken in
        /// the database is not kept. AddObject then gives the next free number, so such an object
        /// gets a different handle after reading.
        /// </summary>
        private static void SetHandle(DBObject obj, Rec r)
        {
            string h = r.Get("handle");
            if (h != null) obj.PresetHandle = long.Parse(h, NumberStyles.HexNumber, Inv);
        }

        private static Color ParseColor(string s, Rec r)
        {
            string[] rgb = s.Split(',');
            if (rgb.Length == 3) return Color.FromRgb(byte.Parse(rgb[0], Inv), byte.Parse(rgb[1], Inv), byte.Parse(rgb[2], Inv));
            short aci = short.Parse(s, Inv);
            return Color.FromColorIndex(aci == 256 ? ColorMethod.ByLayer : aci == 0 ? ColorMethod.ByBlock : ColorMethod.ByAci, aci);
        }

        private static void ReadCommon(Database db, Entity e, Rec r)
        {
            SetHandle(e, r);
            string layer = r.Get("layer", "0");
            if (!db.LayerTable.Has(layer)) db.LayerTable.Add(new LayerTableRecord { Name = layer });
            e.Layer = layer;
            e.Color = ParseColor(r.Get("color", "256"), r);
            e.Linetype = r.Get("linetype", "ByLayer");
            if (r.Get("lineweight") != null) e.LineWeight = (LineWeight)(int)r.D("lineweight");
            e.Visible = !r.B("invisible") || e is AttributeReference;
        }

        // XData: xdata="1001:APP;1000:text;1070:5;1040:2.5;1010:1,2,3" (group code: value).
        private static void ReadXData(DBObject obj, Rec r)
        {
            string x = r.Get("xdata");
            if (x == null) return;
            ResultBuffer rb = new ResultBuffer();
            foreach (string item in x.Split(';'))
            {
                int colon = item.IndexOf(':');
                if (colon < 0) throw r.Bad("xdata item code:value expected: " + item);
                short code = short.Parse(item.Substring(0, colon), Inv);
                string v = item.Substring(colon + 1);
                object value;
                if (code >= 1010 && code <= 1013) value = ParsePoint(v, r);
                else if (code >= 1040 && code <= 1042) value = double.Parse(v, Inv);
                else if (code == 1070) value = short.Parse(v, Inv);
                else if (code == 1071) value = int.Parse(v, Inv);
                else value = v;
                rb.Add(new TypedValue(code, value));
            }
            obj.XData = rb;
        }

        private static void AddClip(Database db, BlockReference br, Rec r)
        {
            List<Point2d> pts = r.Get("clip").Split(';').Select(p => { Point3d q = ParsePoint(p, r); return new Point2d(q.X, q.Y); }).ToList();
            br.CreateExtensionDictionary();
            DBDictionary ext = (DBDictionary)br.ExtensionDictionary.Target;
            DBDictionary filters = new DBDictionary();
            ext.SetAt("ACAD_FILTER", filters);
            Filters.SpatialFilter filter = new Filters.SpatialFilter();
            filter.SetPoints(pts, r.B("clipinverted"));
            filters.SetAt("SPATIAL", filter);
        }

        private static void ReadText(DBText t, Rec r)
        {
            t.Position = r.P("pos");
            t.AlignmentPoint = r.P("align", t.Position);
            t.Height = r.D("height", 2.5);
            t.Rotation = r.D("rotation") * Math.PI / 180;
            t.WidthFactor = r.D("widthfactor", 1);
            t.Oblique = r.D("oblique");
            t.TextString = r.Get("text", "");
            t.Normal = r.V("normal", G.Z);
            t.TextStyleName = r.Get("style", "Standard");
        }

        private static BulgeVertexCollection ParseVertices(string s, Rec r)
        {
            BulgeVertexCollection vs = new BulgeVertexCollection();
            foreach (string item in s.Split(';'))
            {
                string[] p = item.Split(',');
                if (p.Length < 2) throw r.Bad("vertex x,y[,bulge] expected: " + item);
                vs.Add(new BulgeVertex(new Point2d(double.Parse(p[0], Inv), double.Parse(p[1], Inv)), p.Length > 2 ? double.Parse(p[2], Inv) : 0));
            }
            return vs;
        }

        private static List<Point3d> ParsePoints(string s, Rec r)
        {
            return (s ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(p => ParsePoint(p, r)).ToList();
        }

        private static ObjectId GraphicsBlock(Database db, Rec r)
        {
            string name = r.Get("block");
            if (name == null) return ObjectId.Null;
            ObjectId id = db.BlockTable.GetRecordId(name);
            if (id.IsNull) throw r.Bad("no block " + name);
            return id;
        }

        private static Entity ReadEntity(Database db, Rec r)
        {
            switch (r.Kind)
            {
                case "LINE":
                    return new Line(r.P("start"), r.P("end")) { Normal = r.V("normal", G.Z), Thickness = r.D("thickness") };
                case "CIRCLE":
                    return new Circle(r.P("center"), r.V("normal", G.Z), r.D("radius"));
                case "ARC":
                    return new Arc(r.P("center"), r.V("normal", G.Z), r.D("radius"), r.D("start") * Math.PI / 180, r.D("end") * Math.PI / 180);
                case "ELLIPSE":
                    return new Ellipse(r.P("center"), r.V("normal", G.Z), r.V("major", new Vector3d(1, 0, 0)), r.D("ratio", 1), r.D("start") * Math.PI / 180, r.D("end", 360) * Math.PI / 180);
                case "POLYLINE":
                case "LWPOLYLINE":
                    {
                        Polyline pl = new Polyline { Normal = r.V("normal", G.Z), Elevation = r.D("elevation"), Closed = r.B("closed"), ConstantWidth = r.D("width") };
                        BulgeVertexCollection vs = ParseVertices(r.Get("vertices") ?? throw r.Bad("vertices missing"), r);
                        for (int i = 0; i < vs.Count; i++) pl.AddVertexAt(i, vs[i].Vertex, vs[i].Bulge, pl.ConstantWidth, pl.ConstantWidth);
                        return pl;
                    }
                case "TEXT":
                    {
                        DBText t = new DBText();
                        ReadText(t, r);
                        return t;
                    }
                case "ATTDEF":
                    {
                        AttributeDefinition t = new AttributeDefinition();
                        ReadText(t, r);
                        t.Tag = r.Get("tag", "");
                        t.Prompt = r.Get("prompt", "");
                        t.Constant = r.B("constant");
                        t.Invisible = r.B("invisible");
                        return t;
                    }
                case "MTEXT":
                    return new MText { Location = r.P("pos"), Contents = r.Get("text", ""), TextHeight = r.D("height", 2.5), Width = r.D("width"), Rotation = r.D("rotation") * Math.PI / 180, Normal = r.V("normal", G.Z), TextStyleName = r.Get("style", "Standard") };
                case "INSERT":
                    {
                        ObjectId btr = db.BlockTable.GetRecordId(r.Get("block") ?? throw r.Bad("block missing"));
                        if (btr.IsNull) throw r.Bad("no block " + r.Get("block"));
                        BlockReference br = new BlockReference(r.P("pos"), btr) { Rotation = r.D("rotation") * Math.PI / 180, Normal = r.V("normal", G.Z) };
                        // scale=k (all three), x,y (z = 1) or x,y,z
                        double[] k = (r.Get("scale") ?? "1").Split(',').Select(v => double.Parse(v, Inv)).ToArray();
                        br.ScaleX = k[0];
                        br.ScaleY = k.Length > 1 ? k[1] : k[0];
                        br.ScaleZ = k.Length > 2 ? k[2] : k.Length > 1 ? 1 : k[0];
                        return br;
                    }
                case "HATCH":
                    {
                        Hatch h = new Hatch { Normal = r.V("normal", G.Z), Elevation = r.D("elevation"), PatternScale = r.D("scale", 1), PatternAngle = r.D("angle") * Math.PI / 180 };
                        h.SetHatchPattern(HatchPatternType.PreDefined, r.Get("pattern", "SOLID"));
                        h.IsGradient = r.B("gradient");
                        h.Associative = false;
                        foreach (string loop in r.All("loop"))
                        {
                            int colon = loop.IndexOf(':');
                            HatchLoopTypes type = colon < 0 ? HatchLoopTypes.External : (HatchLoopTypes)Enum.Parse(typeof(HatchLoopTypes), loop.Substring(0, colon).Replace('|', ','), true);
                            h.AppendLoop(type, ParseVertices(colon < 0 ? loop : loop.Substring(colon + 1), r));
                        }
                        h.EvaluateHatch(false);
                        return h;
                    }
                case "SOLID":
                    {
                        Point3d p3 = r.P("p3");
                        return new Solid(r.P("p1"), r.P("p2"), p3, r.P("p4", p3)) { Normal = r.V("normal", G.Z) };
                    }
                case "SPLINE":
                    {
                        Spline sp = new Spline();
                        sp.mPoints = ParsePoints(r.Get("points"), r);
                        return sp;
                    }
                case "LEADER":
                    {
                        Leader l = new Leader();
                        l.mPoints = ParsePoints(r.Get("points"), r);
                        return l;
                    }
                case "DIMENSION":
                    {
                        Dimension d = r.Get("type", "rotated").Equals("aligned", StringComparison.OrdinalIgnoreCase) ? (Dimension)new AlignedDimension() : new RotatedDimension();
                        d.DimBlockId = GraphicsBlock(db, r);
                        d.DimensionText = r.Get("text", "");
                        d.Measurement = r.D("measurement");
                        d.TextPosition = r.P("textpos");
                        return d;
                    }
                case "MLEADER":
                    return new MLeader { GraphicsBlockId = GraphicsBlock(db, r) };
                case "PROXY":
                    return new ProxyEntity { GraphicsBlockId = GraphicsBlock(db, r), OriginalClassName = r.Get("class", ""), ApplicationDescription = r.Get("app", "") };
                case "CUSTOM":
                    return new CustomEntity { GraphicsBlockId = GraphicsBlock(db, r), ClassNameOverride = r.Get("class") ?? throw r.Bad("class missing") };
                case "VIEWPORT":
                    {
                        Point3d vc = r.P("viewcenter");
                        return new Viewport { CenterPoint = r.P("center"), Width = r.D("width"), Height = r.D("height"), ViewCenter = new Point2d(vc.X, vc.Y), ViewTarget = r.P("target"), ViewDirection = r.V("viewdir", G.Z), CustomScale = r.D("scale", 1), TwistAngle = r.D("twist") * Math.PI / 180, On = !r.B("off") };
                    }
                default:
                    throw r.Bad("unknown record");
            }
        }

        // ---- writing ----

        private static string N(double v) { return v.ToString("R", Inv); }
        private static string Pt(Point3d p) { return N(p.X) + "," + N(p.Y) + "," + N(p.Z); }
        private static string Vc(Vector3d v) { return N(v.X) + "," + N(v.Y) + "," + N(v.Z); }
        private static string Q(string s) { return "\"" + (s ?? "").Replace("\\", "\\\\").Replace("\"", "\\\"").Replace("\n", "\\n") + "\""; }
        private static string Deg(double rad) { return N(rad * 180 / Math.PI); }

        private static string ColorText(EntityColor c)
        {
            return c.IsByColor ? c.Red + "," + c.Green + "," + c.Blue : c.ColorIndex.ToString(Inv);
        }

        /// <summary>
        /// Only these are written: linetypes other than the three defaults, text styles, layers,
        /// blocks with their entities, and the layout list. No other dictionaries are written, and
        /// no extension dictionary entries apart from a block reference's clip, whereas a DWG save
        /// keeps every object. The second line holds the save time, so two saves of the same
        /// drawing differ.
        /// </summary>
        public static void Write(Database db, string path)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine(Magic);
            sb.AppendLine("# written by the Gssoft.Gscad stand-in (" + DateTime.Now.ToString("s", Inv) + ")");
            sb.AppendLine("HEADER extmin=" + Pt(db.Extmin) + " extmax=" + Pt(db.Extmax) + " ucsorg=" + Pt(db.Ucsorg) + " ucsxdir=" + Vc(db.Ucsxdir) + " ucsydir=" + Vc(db.Ucsydir));
            foreach (LinetypeTableRecord lt in db.LinetypeTable.Records)
            {
                if (!new[] { "ByBlock", "ByLayer", "Continuous" }.Contains(lt.Name)) sb.AppendLine("LINETYPE name=" + Q(lt.Name) + " handle=" + lt.Handle);
            }
            foreach (TextStyleTableRecord ts in db.TextStyleTable.Records)
            {
                sb.AppendLine("STYLE name=" + Q(ts.Name) + " handle=" + ts.Handle + " font=" + Q(ts.FileName) + " widthfactor=" + N(ts.XScale) + " height=" + N(ts.TextSize));
            }
            foreach (LayerTableRecord l in db.LayerTable.Records)
            {
                sb.AppendLine("LAYER name=" + Q(l.Name) + " handle=" + l.Handle + " color=" + ColorText(l.EntityColor) + (l.IsOff ? " off=1" : "") + (l.IsFrozen ? " frozen=1" : "") + (l.IsLocked ? " locked=1" : "") + " linetype=" + Q(l.LinetypeName) + " lineweight=" + (int)l.LineWeight);
            }
            List<BlockTableRecord> blocks = db.BlockTable.Records.Cast<BlockTableRecord>().ToList();
            // Blocks are written before the spaces that insert them.
            foreach (BlockTableRecord btr in blocks.Where(b => !b.IsLayout).Concat(blocks.Where(b => b.IsLayout)))
            {
                bool ms = btr.Name.Equals(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase);
                if (!ms) sb.AppendLine("BLOCK name=" + Q(btr.Name) + " handle=" + btr.Handle + " origin=" + Pt(btr.Origin));
                else sb.AppendLine("BLOCK name=" + Q(btr.Name) + " handle=" + btr.Handle);
                foreach (Entity e in btr.Entities) WriteEntity(sb, e);
                sb.AppendLine("ENDBLOCK");
            }
            foreach (DBDictionaryEntry entry in (DBDictionary)db.LayoutDictionaryId.Target)
            {
                Layout layout = (Layout)entry.Value.Target;
                BlockTableRecord btr = layout.BlockTableRecordId.Target as BlockTableRecord;
                if (btr != null) sb.AppendLine("LAYOUT name=" + Q(layout.LayoutName) + " block=" + Q(btr.Name) + " taborder=" + layout.TabOrder);
            }
            File.WriteAllText(path, sb.ToString(), new UTF8Encoding(false));
        }

        private static string XDataText(DBObject obj)
        {
            ResultBuffer rb = obj.XData;
            if (rb == null) return "";
            return " xdata=" + Q(string.Join(";", rb.AsArray().Select(tv => tv.TypeCode + ":" + (tv.Value is Point3d p ? Pt(p) : tv.Value is double d ? N(d) : Convert.ToString(tv.Value, Inv)))));
        }

        private static void WriteEntity(StringBuilder sb, Entity e)
        {
            string common = " handle=" + e.Handle + " layer=" + Q(e.Layer) + " color=" + ColorText(e.EntityColor) + (e.Linetype != "ByLayer" ? " linetype=" + Q(e.Linetype) : "") + (e.LineWeight != LineWeight.ByLayer ? " lineweight=" + (int)e.LineWeight : "") + (e.Visible ? "" : " invisible=1") + XDataText(e);
            string body;
            switch (e)
            {
                case Line l:
                    body = "LINE start=" + Pt(l.StartPoint) + " end=" + Pt(l.EndPoint) + " normal=" + Vc(l.Normal);
                    break;
                case Circle c:
                    body = "CIRCLE center=" + Pt(c.Center) + " radius=" + N(c.Radius) + " normal=" + Vc(c.Normal);
                    break;
                case Arc a:
                    body = "ARC center=" + Pt(a.Center) + " radius=" + N(a.Radius) + " start=" + Deg(a.StartAngle) + " end=" + Deg(a.EndAngle) + " normal=" + Vc(a.Normal);
                    break;
                case Ellipse el:
                    body = "ELLIPSE center=" + Pt(el.Center) + " major=" + Vc(el.MajorAxis) + " ratio=" + N(el.RadiusRatio) + " start=" + Deg(el.StartAngle) + " end=" + Deg(el.EndAngle == el.StartAngle ? el.StartAngle + 2 * Math.PI : el.EndAngle) + " normal=" + Vc(el.Normal);
                    break;
                case Polyline pl:
                    body = "POLYLINE vertices=" + string.Join(";", Enumerable.Range(0, pl.NumberOfVertices).Select(i => N(pl.GetPoint2dAt(i).X) + "," + N(pl.GetPoint2dAt(i).Y) + "," + N(pl.GetBulgeAt(i)))) + (pl.Closed ? " closed=1" : "") + " elevation=" + N(pl.Elevation) + " normal=" + Vc(pl.Normal) + (pl.ConstantWidth != 0 ? " width=" + N(pl.ConstantWidth) : "");
                    break;
                case AttributeDefinition ad:
                    body = "ATTDEF" + TextProps(ad) + " tag=" + Q(ad.Tag) + " prompt=" + Q(ad.Prompt) + (ad.Constant ? " constant=1" : "") + (ad.Invisible ? " invisible=1" : "");
                    break;
                case DBText t:
                    body = "TEXT" + TextProps(t);
                    break;
                case MText mt:
                    body = "MTEXT pos=" + Pt(mt.Location) + " text=" + Q(mt.Contents) + " height=" + N(mt.TextHeight) + " width=" + N(mt.Width) + " rotation=" + Deg(mt.Rotation) + " normal=" + Vc(mt.Normal) + " style=" + Q(mt.TextStyleName);
                    break;
                case BlockReference br:
                    body = "INSERT block=" + Q(br.Name) + " pos=" + Pt(br.Position) + " scale=" + N(br.ScaleX) + "," + N(br.ScaleY) + "," + N(br.ScaleZ) + " rotation=" + Deg(br.Rotation) + " normal=" + Vc(br.Normal);
                    if (br.ExtensionDictionary.Target is DBDictionary ext && ext.Contains("ACAD_FILTER") && ext.GetAt("ACAD_FILTER").Target is DBDictionary f && f.Contains("SPATIAL") && f.GetAt("SPATIAL").Target is Filters.SpatialFilter sf)
                    {
                        body += " clip=" + string.Join(";", sf.Points.Select(p => N(p.X) + "," + N(p.Y))) + (sf.Inverted ? " clipinverted=1" : "");
                    }
                    break;
                case Hatch h:
                    body = "HATCH pattern=" + Q(h.PatternName) + " scale=" + N(h.PatternScale) + " angle=" + Deg(h.PatternAngle) + " elevation=" + N(h.Elevation) + " normal=" + Vc(h.Normal) + (h.IsGradient ? " gradient=1" : "")
                        + string.Concat(h.mLoops.Select(lp => " loop=" + (lp.LoopType & ~HatchLoopTypes.Polyline).ToString().Replace(", ", "|") + ":" + string.Join(";", lp.Polyline.mItems.Select(v => N(v.Vertex.X) + "," + N(v.Vertex.Y) + "," + N(v.Bulge))))).Replace("Default:", "");
                    break;
                case Solid s:
                    body = "SOLID p1=" + Pt(s.GetPointAt(0)) + " p2=" + Pt(s.GetPointAt(1)) + " p3=" + Pt(s.GetPointAt(2)) + " p4=" + Pt(s.GetPointAt(3)) + " normal=" + Vc(s.Normal);
                    break;
                case Spline sp:
                    body = "SPLINE points=" + string.Join(";", sp.mPoints.Select(Pt));
                    break;
                case Leader ld:
                    body = "LEADER points=" + string.Join(";", ld.mPoints.Select(Pt));
                    break;
                case Dimension d:
                    body = "DIMENSION type=" + (d is AlignedDimension ? "aligned" : "rotated") + GraphicsBlockText(d) + " text=" + Q(d.DimensionText) + " measurement=" + N(d.Measurement) + " textpos=" + Pt(d.TextPosition);
                    break;
                case MLeader ml:
                    body = "MLEADER" + GraphicsBlockText(ml);
                    break;
                case ProxyEntity px:
                    body = "PROXY class=" + Q(px.OriginalClassName) + " app=" + Q(px.ApplicationDescription) + GraphicsBlockText(px);
                    break;
                case CustomEntity ce:
                    body = "CUSTOM class=" + Q(ce.ClassNameOverride) + GraphicsBlockText(ce);
                    break;
                case Viewport vp:
                    body = "VIEWPORT center=" + Pt(vp.CenterPoint) + " width=" + N(vp.Width) + " height=" + N(vp.Height) + " viewcenter=" + N(vp.ViewCenter.X) + "," + N(vp.ViewCenter.Y) + " target=" + Pt(vp.ViewTarget) + " viewdir=" + Vc(vp.ViewDirection) + " scale=" + N(vp.CustomScale) + " twist=" + Deg(vp.TwistAngle) + (vp.On ? "" : " off=1") + " number=" + vp.Number;
                    break;
                // Entity types not handled above are left out of the file without any error,
                // unlike a DWG save.
                default:
                    return;
            }
            sb.AppendLine(body + common);
            if (e is BlockReference bref)
            {
                foreach (AttributeReference att in bref.Attributes)
                {
                    // Of the common properties, attribute lines carry only handle, layer, color
                    // and xdata. Linetype, lineweight and visibility are not written, so on
                    // reading they fall back to ReadCommon's defaults.
                    sb.AppendLine("ATTRIB" + TextProps(att) + " tag=" + Q(att.Tag) + (att.Invisible ? " invisible=1" : "") + " handle=" + att.Handle + " layer=" + Q(att.Layer) + " color=" + ColorText(att.EntityColor) + XDataText(att));
                }
            }
        }

        private static string GraphicsBlockText(GraphicsBlockEntity e)
        {
            return e.GraphicsBlock != null ? " block=" + Q(e.GraphicsBlock.Name) : "";
        }

        private static string TextProps(DBText t)
        {
            return " pos=" + Pt(t.Position) + " align=" + Pt(t.AlignmentPoint) + " height=" + N(t.Height) + " rotation=" + Deg(t.Rotation) + " widthfactor=" + N(t.WidthFactor) + (t.Oblique != 0 ? " oblique=" + N(t.Oblique) : "") + " text=" + Q(t.TextString) + " normal=" + Vc(t.Normal) + " style=" + Q(t.TextStyleName);
        }
    }
}
