/*
 * Registers session-scoped CAD commands that each exercise one part of the program on its own,
 * plus static helpers that turn hatch boundaries into plain geometry. The commands read the active
 * document (its layouts, the user's selection or a prompted path), rebuild walls, doors and
 * windows from an XML file into a new drawing, compute a straight skeleton, download a drawing
 * from cloud storage, or evaluate fixed geometry cases. The hatch helpers read a hatch's loops,
 * associated polylines or pattern lines into lists of point lists. They pass those lists to
 * GenerateLinesInDwg, which writes numbered line segments into a new drawing saved at the given
 * path. No fields are shared, and the commands that touch a database open and commit their own
 * transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.DatabaseServices.Filters;
using Gssoft.Gscad.Windows;
using System.IO;
using System.Text;
using Dwg2Ugm.Src.Support;
using Dwg2Ugm.Src.CGAL;
using scan_match.Data;
using Exception = System.Exception;
using Dwg2Ugm.Src.Comm;
using static Dwg2Ugm.Src.Comm.GlobalFixedConfig;
using Dwg2Ugm.Src.ExplodeDwg2Ugm;
using static Dwg2Ugm.Src.ExplodeDwg2Ugm.ResolverImpx;
using Dwg2Ugm.Src.Trans;
using Line = Gssoft.Gscad.DatabaseServices.Line;

namespace Dwg2Ugm.Src.Sample
{
    /// <summary>
    /// Holds only static members. The CommandMethod attributes make each command callable by its
    /// global name, and CommandFlags.Session runs it in the application context rather than inside
    /// one document's command context.
    /// </summary>
    public class TestManualHatch
    {

        [CommandMethod("TestPaperSpace", CommandFlags.Session)]

        public static void TestPaperSpace()
        {
            // Walks the active drawing's layout dictionary read-only and opens each entry as a
            // Layout to read its name. Nothing is modified, so the commit only ends the
            // transaction.
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;

            // 進行交易處理
            using (Transaction transaction = db.TransactionManager.StartTransaction())
            {
                // 取得資料庫的佈局目錄
                DBDictionary layoutDict = transaction.GetObject(db.LayoutDictionaryId, OpenMode.ForRead) as DBDictionary;

                // 遍歷佈局目錄中的佈局
                foreach (DBDictionaryEntry entry in layoutDict)
                {
                    // 取得佈局物件
                    Layout layout = transaction.GetObject(entry.Value, OpenMode.ForRead) as Layout;

                    string layoutName = layout.LayoutName;
                }
                // The current layout manager is fetched after the dictionary walk and does not
                // depend on it.
                LayoutManager layoutMgr = LayoutManager.Current;

                // 提交交易
                transaction.Commit();
            }
        }

        [CommandMethod("TestCGAL",CommandFlags.Session)]
        public static void TestCGAL()
        {
            // The test outline is a 20 by 10 rectangle with a 2 by 2 notch at the top-right
            // corner. It is listed clockwise: the shoelace sum is -392, so the area is 196, which
            // is 200 minus the 4 of the notch.
            List<Vector2> points = new List<Vector2>()
            {
                new Vector2(0f, 0f),
                new Vector2(0f, 10f),
                new Vector2(18.000000f, 10.000000f),
                new Vector2(18.000000f, 8.000000f),
                new Vector2(20.000000f, 8.000000f),
                new Vector2(20.000000f, 0.000000f),
            };
            var contour = new List<List<Vector2>>{ };
            // The skeleton result exposes three edge collections, Skeleton, Spokes and Borders.
            // Each loop below copies one collection into LineSegment3d values at z = 0, using only
            // the X and Y of each edge's start and end positions.
            var skeleton = StraightSkeleton.Generate(points);
            List<LineSegment3d> lineSegs_Contour = new List<LineSegment3d>();
            foreach (var item in skeleton.Skeleton)
            {
                Point3d point3d_Start = new Point3d(item.Start.Position.X, item.Start.Position.Y, 0);
                Point3d point3d_End = new Point3d(item.End.Position.X, item.End.Position.Y, 0);
                lineSegs_Contour.Add(new LineSegment3d(point3d_Start, point3d_End));
            }
            List<LineSegment3d> lineSegs_Spokes = new List<LineSegment3d>();
            foreach (var item in skeleton.Spokes)
            {
                Point3d point3d_Start = new Point3d(item.Start.Position.X, item.Start.Position.Y, 0);
                Point3d point3d_End = new Point3d(item.End.Position.X, item.End.Position.Y, 0);
                lineSegs_Spokes.Add(new LineSegment3d(point3d_Start, point3d_End));
            }
            List<LineSegment3d> lineSegs_Borders = new List<LineSegment3d>();
            foreach (var item in skeleton.Borders)
            {
                Point3d point3d_Start = new Point3d(item.Start.Position.X, item.Start.Position.Y, 0);
                Point3d point3d_End = new Point3d(item.End.Position.X, item.End.Position.Y, 0);
                lineSegs_Borders.Add(new LineSegment3d(point3d_Start, point3d_End));
            }
            // The three lists are grouped in the fixed order skeleton, spokes, borders, and the
            // grouping stays local to this command.
            List<List<LineSegment3d>> list = new List<List<LineSegment3d>>();
            list.Add(lineSegs_Contour);
            list.Add(lineSegs_Spokes);
            list.Add(lineSegs_Borders);
        }
        [CommandMethod("TestHttp",CommandFlags.Session)]
        public static void TestHttp()
        {
            // The key request reports problems through errorMsg_UsingNormal by ref. The download
            // runs only when the returned array has at least three entries, and those first three
            // are passed on as the first three download arguments.
            Aly aLy = new Aly(AlyConfigEnum.AlyCadConfig);
            string errorMsg_UsingNormal = "";
            string[] arrayStr = aLy.GetAliyunKey(ref  errorMsg_UsingNormal);
            if (arrayStr != null && arrayStr.Length >= 3)
            {
                string errorMsgDown = "";
                string[] strObjCloud = { "dwg/2d6bd5de14f4139474163b414164efd9.dwg" };
                // The local file name is the last '/'-separated part of the object key:
                // "dwg/name.dwg" gives "name.dwg". That file is placed in the folder held by
                // GlobalFixedConfig.
                var arrayStr_ObjCloud = strObjCloud[0].Split('/');
                string nameObjCloud = arrayStr_ObjCloud[arrayStr_ObjCloud.Length - 1];
                var savePath = Path.Combine(GlobalFixedConfig.mRootDll_IsDwg2UgmDll_FolderPath, nameObjCloud);
                // Any download message comes back through errorMsgDown by ref.
                aLy.DownloadFromAly(arrayStr[0], arrayStr[1], arrayStr[2], strObjCloud[0], savePath, ref  errorMsgDown);
            }
        }
        [CommandMethod("TestXml", CommandFlags.Session)]
        public static void TestXml()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Editor editor = doc.Editor;
            // A cancelled or failed prompt returns before anything is read or created, so XmlPath
            // is only used when the status is OK.
            PromptStringOptions pStrOpts = new PromptStringOptions("XmlPath:");
            PromptResult pStrRes = editor.GetString(pStrOpts);
            string XmlPath = "";
            if (pStrRes != null && pStrRes.Status == PromptStatus.OK)
            {
                 XmlPath = pStrRes.StringResult;
            }
            else
            {
                return;
            }
            // The parsed XML supplies wallsLevel2, doors and windows, where each item's start and
            // end arrays hold X at [0] and Y at [1]. Every point is placed at z = 0.
            XML xml = new XML(XmlPath);
            List<Entity> wallLineList = new List<Entity>();
            for (int i = 0; i < xml.wallsLevel2.Count; i++)
            {
                Point3d ptStart = new Point3d(xml.wallsLevel2[i].start[0], xml.wallsLevel2[i].start[1], 0);
                Point3d ptEnd = new Point3d(xml.wallsLevel2[i].end[0], xml.wallsLevel2[i].end[1], 0);
                wallLineList.Add(new Line(ptStart, ptEnd));
            }
            List<Entity> xmlDoorLineList = new List<Entity>();
            for (int i = 0; i < xml.doors.Count; i++)
            {
                // Each door becomes three entities: the door line as given, a second line of the
                // same length starting at the door's start point in a perpendicular direction, and
                // an arc centred on the start point that joins the two.
                Point3d ptStart = new Point3d(xml.doors[i].start[0], xml.doors[i].start[1], 0);
                Point3d ptEnd = new Point3d(xml.doors[i].end[0], xml.doors[i].end[1], 0);
                LineSegment3d lineSegment3d_Door = new LineSegment3d(ptStart, ptEnd);
                Vector3d vector_Rotate = lineSegment3d_Door.Direction;
                vector_Rotate = vector_Rotate.GetPerpendicularVector();
                vector_Rotate = vector_Rotate.GetNormal();
                Vector3d vector_aim = vector_Rotate.MultiplyBy(lineSegment3d_Door.Length);
                // This constructor takes a point and a vector, so the static leaf runs from
                // ptStart to ptStart + vector_aim and has exactly the door's length, because the
                // unit perpendicular was scaled by it.
                LineSegment3d lineSegment3d_DoorStatic = new LineSegment3d(ptStart, vector_aim);
                Vector3d vectorDoor_moved = lineSegment3d_Door.EndPoint - lineSegment3d_Door.StartPoint;
                Vector3d vectorDoor_Static = lineSegment3d_DoorStatic.EndPoint - lineSegment3d_DoorStatic.StartPoint;
                // GetAngleTo only returns 0 to π, so a vector with Y ≤ 0 is mapped to 2π minus
                // that angle, giving a full-circle direction. Examples: (0,-1) gives 2π - π/2 =
                // 3π/2, and (1,0) has Y = 0 and gives 2π rather than 0.
                double angleStart_Moved = vectorDoor_moved.Y > 0 ? vectorDoor_moved.GetAngleTo(Vector3d.XAxis) : 2 * Math.PI - (vectorDoor_moved.GetAngleTo(Vector3d.XAxis));
                double angleStart_Aim = vectorDoor_Static.Y > 0 ? vectorDoor_Static.GetAngleTo(Vector3d.XAxis) : 2 * Math.PI - (vectorDoor_Static.GetAngleTo(Vector3d.XAxis));
                xmlDoorLineList.Add(new Line(lineSegment3d_Door.StartPoint, lineSegment3d_Door.EndPoint));
                xmlDoorLineList.Add(new Line(lineSegment3d_DoorStatic.StartPoint, lineSegment3d_DoorStatic.EndPoint));
                // The arc radius is the door length. Arc angles are swept counterclockwise from
                // the start angle to the end angle, so the arc runs from the door line's direction
                // to the perpendicular leaf's direction.
                xmlDoorLineList.Add(new Arc(ptStart, Vector3d.ZAxis, lineSegment3d_Door.Length, angleStart_Moved, angleStart_Aim));
            }
            List<Entity> xmlWindowLineList = new List<Entity>();
            for (int i = 0; i < xml.windows.Count; i++)
            {
                Point3d ptStart = new Point3d(xml.windows[i].start[0], xml.windows[i].start[1], 0);
                Point3d ptEnd = new Point3d(xml.windows[i].end[0], xml.windows[i].end[1], 0);
                xmlWindowLineList.Add(new Line(ptStart, ptEnd));
            }
            // The new database is built with default contents, so ModelSpace and the layer table
            // exist. It is not opened as a document, and the using block disposes it after the
            // save.
            using (Database xmlToDwgDb = new Database(true, false))
            {
                using (Transaction transaction = xmlToDwgDb.TransactionManager.StartTransaction())
                {
                    // The layer table is opened for write because three layers are added to it.
                    // The wall, door and window layers use ACI colours 2, 7 and 4.
                    LayerTable layerTable = transaction.GetObject(xmlToDwgDb.LayerTableId, OpenMode.ForWrite) as LayerTable;
                    BlockTable blockTable = transaction.GetObject(xmlToDwgDb.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord blockTableRecord = transaction.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                    LayerTableRecord xmlWallLayer = new LayerTableRecord();
                    xmlWallLayer.Name = $"Xml_Wall";
                    xmlWallLayer.Color = Gssoft.Gscad.Colors.Color.FromColorIndex(ColorMethod.ByAci, 2);
                    LayerTableRecord xmlDoorLayer = new LayerTableRecord();
                    xmlDoorLayer.Name = $"Xml_Door";
                    xmlDoorLayer.Color = Gssoft.Gscad.Colors.Color.FromColorIndex(ColorMethod.ByAci, 7);
                    LayerTableRecord xmlWindowLayer = new LayerTableRecord();
                    xmlWindowLayer.Name = $"Xml_Window";
                    xmlWindowLayer.Color = Gssoft.Gscad.Colors.Color.FromColorIndex(ColorMethod.ByAci, 4);

                    // If any Add throws, for example on a name that already exists, the remaining
                    // adds in this block are skipped and the exception is discarded. The
                    // layerTable["..."] lookups further down need each layer to be present.
                    try
                    {
                        layerTable.Add(xmlWallLayer);
                        transaction.AddNewlyCreatedDBObject(xmlWallLayer, true);
                        layerTable.Add(xmlDoorLayer);
                        transaction.AddNewlyCreatedDBObject(xmlDoorLayer, true);
                        layerTable.Add(xmlWindowLayer);
                        transaction.AddNewlyCreatedDBObject(xmlWindowLayer, true);
                    }
                    catch (Exception)
                    {

                    }
                    // Each entity is appended to ModelSpace before its layer is assigned.
                    // ColorIndex 256 is ByLayer, so the entity takes its colour from that layer.
                    for (int i = 0; i < wallLineList.Count; i++)
                    {
                        blockTableRecord.AppendEntity(wallLineList[i]);
                        wallLineList[i].LayerId = layerTable["Xml_Wall"];
                        wallLineList[i].ColorIndex = 256;
                        transaction.AddNewlyCreatedDBObject(wallLineList[i], true);
                    }
                    for (int i = 0; i < xmlDoorLineList.Count; i++)
                    {
                        blockTableRecord.AppendEntity(xmlDoorLineList[i]);
                        xmlDoorLineList[i].LayerId = layerTable["Xml_Door"];
                        xmlDoorLineList[i].ColorIndex = 256;
                        transaction.AddNewlyCreatedDBObject(xmlDoorLineList[i], true);
                    }
                    for (int i = 0; i < xmlWindowLineList.Count; i++)
                    {
                        blockTableRecord.AppendEntity(xmlWindowLineList[i]);
                        xmlWindowLineList[i].LayerId = layerTable["Xml_Window"];
                        xmlWindowLineList[i].ColorIndex = 256;
                        transaction.AddNewlyCreatedDBObject(xmlWindowLineList[i], true);
                    }
                    transaction.Commit();
                }
                // The output goes next to the XML file. A cancelled prompt returns before the XML
                // reader runs.
                string savePath = Path.Combine(Path.GetDirectoryName(XmlPath), $"RedrawXml.dwg");
                // The drawing is written only after the transaction has committed, so the saved
                // file contains all three groups.
                xmlToDwgDb.SaveAs(savePath, DwgVersion.Newest);
            }
        }
        [CommandMethod("DetectT", CommandFlags.Session)]
        public static void DetectTangent()
        {
            // DetectTangent4AutoRecog comes from the static import of ResolverImpx and returns a
            // tuple. The first three items are shown under the labels IcDbWall, IcDbColumn and
            // IcDbOpening, and the boolean Item4 chooses the dialog title.
            Database database = Application.DocumentManager.MdiActiveDocument.Database;
            var result =DetectTangent4AutoRecog(database);
            string message = $"IcDbWall: {result.Item1}\nIcDbColumn: {result.Item2}\nIcDbOpening: {result.Item3}\n";
            if (result.Item4)
            {
                System.Windows.Forms.MessageBox.Show(message, "Dwg is Tangent !");
            }
            else
            {
                System.Windows.Forms.MessageBox.Show(message, "Dwg is Not Tangent !");
            }
        }
        [CommandMethod("TestCalc", CommandFlags.Session)]
        public static void TestCalcFunc()
        {
            // The fixed segments cover four cases: 1 and 2 overlap on the X axis, 3 is parallel to
            // 1 but offset by 3 in Y, and 4 lies on the same line as 1 but is disjoint from it (11
            // to 20 against 0 to 10).
            LineSegment3d lineSegment3d_1 = new LineSegment3d(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
            LineSegment3d lineSegment3d_2 = new LineSegment3d(new Point3d(5, 0, 0), new Point3d(20, 0, 0));
            LineSegment3d lineSegment3d_3 = new LineSegment3d(new Point3d(5, 3, 0), new Point3d(20, 3, 0));
            LineSegment3d lineSegment3d_4 = new LineSegment3d(new Point3d(11, 0, 0), new Point3d(20, 0, 0));
            bool b1 = lineSegment3d_1.IsColinearTo(lineSegment3d_2);
            bool b2 = lineSegment3d_1.IsColinearTo(lineSegment3d_3);
            bool b3 = lineSegment3d_1.IsColinearTo(lineSegment3d_4);
            // Distance is measured to the bounded segment from 0 to 10. (20,2) lies past the end
            // point, so dist1 = √(10² + 2²) ≈ 10.20, and (8,2) projects inside the segment, so
            // dist2 = 2.
            double dist1 =  lineSegment3d_1.GetDistanceTo(new Point3d(20, 2, 0));
            double dist2 =  lineSegment3d_1.GetDistanceTo(new Point3d(8, 2, 0));
            Point3d ptA = new Point3d(1023446, -133999, 0);
            Point3d ptB = new Point3d(1065246, -116171, 0);
            // widthX is 41800 and the centre is (1044346, -125085). Offsetting the centre by
            // ±20900 on both axes gives a square from (1023446, -145985) to (1065246, -104185),
            // which is the same box as img_A and img_B.
            double widthX = ptB.X - ptA.X;
            Point3d ptCenter = new Point3d((ptA.X + ptB.X) / 2, (ptA.Y + ptB.Y) / 2, 0);
            Point3d ptAim = new Point3d(ptCenter.X - widthX/2, ptCenter.Y - widthX/2, 0);
            Point3d ptMove = new Point3d(ptCenter.X + widthX / 2, ptCenter.Y + widthX / 2, 0);
            Point3d move = new Point3d(1044860.4922834769, -127422.24246127982, 0);
            Point3d img_A = new Point3d(1023446, -145985, 0);
            Point3d img_B = new Point3d(1065246, -104185, 0);
            double width_World = img_B.X - img_A.X;
            double height_World = img_B.Y - img_A.Y;
            // World coordinates are scaled into the 0 to 881 range of the box. For the move point,
            // X gives (21414.49 / 41800) × 881 ≈ 451.3 and Y gives (18562.76 / 41800) × 881 ≈
            // 391.2.
            double moveX_Pixel = ((move.X - img_A.X) / width_World ) * 881;
            double moveY_Pixel = ((move.Y - img_A.Y)/height_World) * 881;
            // Subtracting from 881 inverts the Y axis, so 391.2 becomes about 489.8.
            double moveY_Pixel_Imgprocess = 881 - moveY_Pixel;
        }
        [CommandMethod("TestB", CommandFlags.Session)]
        public static void TestBFunc()
        {
            // Produces two byte views of one file. ReadAllText decodes the text, and GetBytes
            // re-encodes it as UTF-16 little-endian without a byte order mark. ReadAllBytes
            // returns the bytes exactly as stored on disk.
            string fileText = File.ReadAllText(@"C:\Users\Administrator\Desktop\new.txt");
            byte[] unicodeBytes = System.Text.Encoding.Unicode.GetBytes(fileText);
            byte[] fileBytes = File.ReadAllBytes(@"C:\Users\Administrator\Desktop\new.txt");
        }
        [CommandMethod("TestDownload", CommandFlags.Session)]
        public static void TestDownload()
        {
            // The first argument is the cloud object key and the second is the local file the
            // result is written to.
            TryEncapsulation.TryDownloadFromAly("dwg/0c636fac69b4c3e2a6f9c3cee6a30a75.dwg", @"C:\Users\Administrator\Desktop\testDownload.dwg");
        }
        [CommandMethod("TestM", CommandFlags.Session)]
        public static void TestMFunc()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor editor = doc.Editor;
            PromptSelectionOptions pso = new PromptSelectionOptions();
            // Each selected object is opened read-only and its runtime class name is shown in a
            // separate message box, one box per object.
            PromptSelectionResult psr = editor.GetSelection(pso);
            if (psr.Status == PromptStatus.OK)
            {
                SelectionSet ss = psr.Value;
                ObjectId[] selectedObjIds = ss.GetObjectIds();

                using (Transaction transaction = db.TransactionManager.StartTransaction())
                {
                    BlockTable blockTable = transaction.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord blockTableRecord = transaction.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                    LayerTable layerTable = transaction.GetObject(db.LayerTableId, OpenMode.ForRead) as LayerTable;

                    for (int i = 0; i < selectedObjIds.Length; ++i)
                    {
                        Entity entity = transaction.GetObject(selectedObjIds[i], OpenMode.ForRead) as Entity;
                        string strClass = entity.GetRXClass().Name;
                        System.Windows.Forms.MessageBox.Show(strClass, "TestRx");
                    }
                    transaction.Commit();
                }
            }


        }

        /// <summary>
        /// Works only on pattern hatch objects. Polyline loops are collected as closed point rings,
        /// and the curves of curve-based loops are gathered into one flat list across all loops.
        /// Those curves are then cut down to segments that the SupportGeoSpace helpers regroup into
        /// loops.
        /// </summary>
        public static void ResolveHatch(Hatch hatch)
        {
            if (hatch.IsHatch && hatch.HatchObjectType.HasFlag(HatchObjectType.HatchObject))
            {

                List<List<Point3d>> loops = new List<List<Point3d>>() { };
                List<Curve2d> curves = new List<Curve2d>() { }; //每一个元素代表一段直曲线
                for (int i = 0; i < hatch.NumberOfLoops; i++)
                {
                    HatchLoop hatchLoop = hatch.GetLoopAt(i);
                    if (hatchLoop.IsPolyline && hatchLoop.Polyline != null)
                    {
                        var polyLine = hatchLoop.Polyline;
                        // Text-box loops are skipped. An open polyline loop is kept only when it
                        // has more than 3 vertices, while closed loops are kept at any size.
                        if (!hatchLoop.LoopType.HasFlag(HatchLoopTypes.Textbox) && (!hatchLoop.LoopType.HasFlag(HatchLoopTypes.NotClosed) || polyLine.Count > 3))
                        {
                            List<Point3d> blockPts = new List<Point3d>();
                            for (int j = 0; j < polyLine.Count; j++)
                            {
                                var pt = polyLine[j].Vertex;
                                blockPts.Add(new Point3d(pt.X, pt.Y, 0));
                            }
                            if (blockPts.Count != 0)
                            {
                                // Appends the first point when the ring is not already closed.
                                // Vertex bulges are not read, so arc spans become straight edges
                                // between vertices.
                                if (blockPts[0] != blockPts[blockPts.Count - 1])
                                {
                                    blockPts.Add(new Point3d(blockPts[0].X, blockPts[0].Y, 0));
                                }
                                loops.Add(blockPts);
                            }
                        }
                    }
                    if (hatchLoop.Curves != null)
                    {
                        var curves2d = hatchLoop.Curves;
                        // This check runs independently of the polyline branch above. It skips
                        // text-box loops and open loops with two curves or fewer, and continue
                        // moves straight to the next loop.
                        if (hatchLoop.LoopType.HasFlag(HatchLoopTypes.Textbox) || (hatchLoop.LoopType.HasFlag(HatchLoopTypes.NotClosed) && curves2d.Count <= 2)) { continue; }
                        for (int j = 0; j < curves2d.Count; j++)
                        {
                            curves.Add(curves2d[j]);
                        }
                    }
                }
                if (curves.Count > 0)
                {
                    List<LineSegment3d> lineSegment3ds = new List<LineSegment3d>();
                    for (int i = 0; i < curves.Count; i++)
                    {
                        // Each curve is reduced to the chord between its start and end points, so
                        // an arc edge turns into a single straight segment at z = 0.
                        Point3d pointStart = new Point3d(curves[i].StartPoint.X, curves[i].StartPoint.Y, 0);
                        Point3d pointEnd = new Point3d(curves[i].EndPoint.X, curves[i].EndPoint.Y, 0);
                        lineSegment3ds.Add(new LineSegment3d(pointStart, pointEnd));
                    }
                    // Short and overlapping segments are removed first, and the remaining
                    // scattered segments are then assembled into loops. Both results stay local to
                    // this method.
                    var lineSegments_Deleted = SupportGeoSpace.DeleteLineSegs_ShortOverlaped(lineSegment3ds);
                    var contourLines = SupportGeoSpace.GetLineSegs_Loops_FromScatter(lineSegments_Deleted);
                }
            }
        }
        /// <summary>
        /// Explodes the entity up to three nested levels. A failed explode at any level is
        /// swallowed and leaves that level's collection empty, so its branch simply yields nothing.
        /// Exploded pieces are not added to any database.
        /// </summary>
        public static void ExlodeNest(Entity entity)
        {
            if (entity != null)
            {
                DBObjectCollection dBObjectCollection_1 = new DBObjectCollection();
                try
                {
                    entity.Explode(dBObjectCollection_1);
                }
                catch (Exception)
                {

                }
                for (int i = 0; i < dBObjectCollection_1.Count; i++)
                {
                    DBObjectCollection dBObjectCollection_2 = new DBObjectCollection();
                    if (dBObjectCollection_1[i] is Entity entity_1)
                    {
                        try
                        {
                            entity_1.Explode(dBObjectCollection_2);
                        }
                        catch (Exception)
                        {

                        }
                        for (int j = 0; j < dBObjectCollection_2.Count; j++)
                        {
                            DBObjectCollection dBObjectCollection_3 = new DBObjectCollection();
                            if (dBObjectCollection_2[j] is Entity entity_2)
                            {
                                try
                                {
                                    entity_2.Explode(dBObjectCollection_3);
                                }
                                catch (Exception)
                                {

                                }
                                for (int k = 0; k < dBObjectCollection_3.Count; k++)
                                {
                                    if (dBObjectCollection_3[k] is Entity entity_3)
                                    {

                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        public static void GenerateContourLinesFromHatch(Entity entity)
        {
            // The order of the checks decides the case. A non-solid pattern hatch goes to the loop
            // extraction, a gradient stops there, and a solid fill goes to the same loop
            // extraction. Any other combination does nothing.
            if (entity is Hatch hatch && hatch != null)
            {
                if (hatch.IsHatch && !hatch.IsSolidFill && hatch.HatchObjectType.HasFlag(HatchObjectType.HatchObject))
                {
                    GenerateContourLinesFromLoops(hatch);
                    return;
                }
                if (hatch.IsGradient && hatch.HatchObjectType.HasFlag(HatchObjectType.GradientObject))
                {
                    return;
                }
                if (hatch.IsHatch && hatch.IsSolidFill)//先在这里判断是不是纯色填充，是的话取Loops轮廓曲线。
                {
                    GenerateContourLinesFromLoops(hatch);
                    return;
                }
            }
        }

        /// <summary>
        /// Turns each hatch loop into a single list of points. Polyline loops give their vertices
        /// with bulges ignored. Curve-based loops are chained by endpoints, and all lists are
        /// written to one drawing.
        /// </summary>
        public static void GenerateContourLinesFromLoops(Hatch hatch)
        {
            if (hatch.NumberOfLoops > 0)
            {
                List<List<Point3d>> loops = new List<List<Point3d>>() { };
                for (int i = 0; i < hatch.NumberOfLoops; i++)
                {
                    HatchLoop hatchLoop = hatch.GetLoopAt(i);
                    if (hatchLoop == null) { continue; }
                    List<Point3d> curvePoints = new List<Point3d>() { };
                    if (hatchLoop.IsPolyline && hatchLoop.Polyline != null && hatchLoop.Polyline.Count != 0)
                    {
                        var polyLine = hatchLoop.Polyline;
                        for (int j = 0; j < polyLine.Count; j++)
                        {
                            var pt = polyLine[j].Vertex;
                            Point3d pt_3d = new Point3d(pt.X, pt.Y, 0);
                            curvePoints.Add(pt_3d);
                        }
                    }
                    else if (hatchLoop.Curves != null && hatchLoop.Curves.Count != 0)
                    {
                        var curves2d = hatchLoop.Curves;
                        for (int j = 0; j < curves2d.Count; j++)
                        {
                            var curve = curves2d[j];
                            Point3d ptStart = new Point3d(curve.StartPoint.X, curve.StartPoint.Y, 0);
                            Point3d ptEnd = new Point3d(curve.EndPoint.X, curve.EndPoint.Y, 0);
                            // The first curve adds both of its endpoints. A later curve adds only
                            // its end point when its start lies within 0.01 of the last stored
                            // point, and otherwise adds both endpoints. Example: (0,0)-(5,0) then
                            // (5,0)-(5,5) gives three points, but a second curve starting at
                            // (5,0.5) gives four.
                            if (j == 0)
                            {
                                curvePoints.Add(ptStart);
                                curvePoints.Add(ptEnd);
                            }
                            else if (j > 0)
                            {
                                if (ptStart.DistanceTo(curvePoints[curvePoints.Count - 1]) < 0.01)
                                {
                                    curvePoints.Add(ptEnd);
                                }
                                else
                                {
                                    curvePoints.Add(ptStart);
                                    curvePoints.Add(ptEnd);
                                }
                            }
                        }
                    }
                    // Every loop that yields points is collected.
                    if (curvePoints.Count > 0)
                    {
                        loops.Add(curvePoints);
                    }
                }
                // Unlike ResolveHatch, the loops are not explicitly closed here.
                // GenerateLinesInDwg connects only consecutive points in each list.
                GenerateLinesInDwg(@"C:\Users\devuser\Desktop\Test\pointsLoop.dwg", loops);
            }

        }

        public static void GenerateContourLinesFromAssociative(Hatch hatch)
        {
            // ObjectId.GetObject below relies on the top transaction, so a transaction must
            // already be open on the hatch's database before this runs.
            if (hatch.Associative && hatch.GetAssociatedObjectIds().Count > 0)
            {
                var objIds = hatch.GetAssociatedObjectIds();
                List<List<Point3d>> loops = new List<List<Point3d>>() { };
                for (int i = 0; i < objIds.Count; i++)
                {
                    var entity = objIds[i].GetObject(OpenMode.ForRead) as Entity;
                    // Only associated Polyline boundaries are used, and other entity types are
                    // skipped. A closed polyline gets its first vertex appended so the final edge
                    // is drawn; bulges are not followed.
                    var poly = entity as Polyline;
                    List<Point3d> curvePoints = new List<Point3d>() { };
                    if (poly != null)
                    {
                        for (int j = 0; j < poly.NumberOfVertices; j++)
                        {
                            curvePoints.Add(poly.GetPoint3dAt(j));
                        }
                        if (poly.Closed)
                        {
                            curvePoints.Add(poly.GetPoint3dAt(0));
                        }
                        loops.Add(curvePoints);
                    }

                }
                GenerateLinesInDwg(@"C:\Users\devuser\Desktop\Test\pointsAssociative.dwg", loops);
            }
        }
        public static void GeneratePatternLines(Hatch hatch)
        {
            if (hatch.NumberOfHatchLines > 0)
            {
                // Each hatch line is a Line2d with PointOnLine and Direction. The end offset
                // multiplies each direction component by the direction's length and by 30, so
                // length enters twice. A unit direction gives a 30-unit segment, while (3,4),
                // which has length 5, gives an offset of (450,600) and a segment 750 long.
                var lines2D = hatch.GetHatchLinesData();
                List<List<Point3d>> loops = new List<List<Point3d>>() { };
                for (int i = 0; i < lines2D.Count; i++)
                {
                    var line2d = lines2D[i];
                    Point3d ptStart = new Point3d(line2d.PointOnLine.X, line2d.PointOnLine.Y, 0);
                    Point3d ptEnd = new Point3d(line2d.PointOnLine.X + line2d.Direction.X * (line2d.Direction.Length) * 30, line2d.PointOnLine.Y + line2d.Direction.Y * (line2d.Direction.Length) * 30, 0);
                    List<Point3d> curvePoints = new List<Point3d>() { };
                    curvePoints.Add(ptStart);
                    curvePoints.Add(ptEnd);
                    loops.Add(curvePoints);
                }
                GenerateLinesInDwg(@"C:\Users\devuser\Desktop\Test\pointsPattern.dwg", loops);
            }
        }
        public static void GeneratePatternLines2(Hatch hatch)
        {

            if (hatch.NumberOfHatchLines > 0)
            {
                // Collects the PointOnLine of every hatch line into one list. GenerateLinesInDwg
                // then joins them in order as a single chain. It writes to the same path as
                // GeneratePatternLines, so whichever runs later produces the file at that path.
                var lines2D = hatch.GetHatchLinesData();
                List<List<Point3d>> loops = new List<List<Point3d>>() { };
                List<Point3d> curvePoints = new List<Point3d>() { };
                for (int i = 0; i < lines2D.Count; i++)
                {
                    var line2d = lines2D[i];
                    Point3d ptStart = new Point3d(line2d.PointOnLine.X, line2d.PointOnLine.Y, 0);
                    curvePoints.Add(ptStart);
                }
                loops.Add(curvePoints);
                GenerateLinesInDwg(@"C:\Users\devuser\Desktop\Test\pointsPattern.dwg", loops);
            }
        }
        /// <summary>
        /// Writes one line per pair of consecutive points in each list and labels the start of each
        /// line with a running number in text of height 30. After each list, one more label is
        /// placed on its last point. The counter continues across lists: a 3-point list uses labels
        /// 0, 1 and 2, and the next list starts at 3.
        /// </summary>
        public static void GenerateLinesInDwg(string path, List<List<Point3d>> points)
        {
            // The database is created with default contents, so ModelSpace exists, and it is not
            // tied to any open document.
            Database dwg = new Database(true, true);
            using (var tr = dwg.TransactionManager.StartTransaction())
            {
                BlockTable bt = tr.GetObject(dwg.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                int Strnum = 0;
                for (int i = 0; i < points.Count; i++)
                {
                    Point2dCollection point2Ds = new Point2dCollection();
                    for (int j = 0; j < points[i].Count - 1; j++)
                    {
                        Line line = new Line(points[i][j], points[i][j + 1]);
                        DBText text = new DBText
                        {
                            TextString = Convert.ToString(Strnum)
                        };
                        Strnum++;
                        text.Position = points[i][j];
                        text.Height = 30;
                        btr.AppendEntity(line);
                        tr.AddNewlyCreatedDBObject(line, true);
                        btr.AppendEntity(text);
                        tr.AddNewlyCreatedDBObject(text, true);
                        point2Ds.Add(new Point2d(points[i][j].X, points[i][j].Y));
                    }
                    // Each inner list must contain at least one point. An empty list makes
                    // indexLast -1 and the index lookup throws. A single-point list draws no lines
                    // and only gets its final label.
                    int indexLast = points[i].Count - 1;
                    point2Ds.Add(new Point2d(points[i][indexLast].X, points[i][indexLast].Y));
                    // One zero bulge is supplied for each vertex, so every edge of the hatch loop
                    // is straight.
                    DoubleCollection doubles1 = new DoubleCollection();
                    for (int j2 = 0; j2 < points[i].Count; j2++)
                    {
                        doubles1.Add(0);
                    }
                    Hatch hatch = new Hatch();
                    hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
                    hatch.AppendLoop(HatchLoopTypes.External, point2Ds, doubles1);
                    DBText text2 = new DBText()
                    {
                        TextString = Convert.ToString(Strnum)
                    };
                    Strnum++;
                    text2.Position = points[i][points[i].Count - 1];
                    text2.Height = 30;
                    btr.AppendEntity(text2);
                    tr.AddNewlyCreatedDBObject(text2, true);
                }
                tr.Commit();
            }
            // The drawing is saved only after the commit, so all appended lines and labels are
            // included in the file.
            dwg.SaveAs(path, DwgVersion.Newest);
        }
    }
}
