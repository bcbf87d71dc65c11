/*
 * Writes diagnostic drawings from recognition results. These include storey bounding boxes,
 * spatial regions and their stations, room outlines, UGM graph geometry, filtered structural line
 * loops, axis labels and compass symbols. Each drawing routine creates its own in-memory CAD
 * database, adds layers and entities to it inside transactions, and saves it as a .dwg file under
 * the configured data folder. When that save throws, a line goes to the shared log instead. Layers
 * are created per drawn group with a running counter in their names and an ACI color derived from
 * that counter, while entities use color index 256 (ByLayer) so they show their layer's color.
 * AddEntitiesAndBtrBr packs a group into a named block definition plus one model-space reference,
 * and the JSON helpers resolve station, wall, door and window ids through line objects and point
 * objects to coordinates.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.Geometry;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.OperateUgm;
using Dwg2Ugm.Src.ExplodeDwg2Ugm;
using Newtonsoft.Json.Linq;
using Dwg2Ugm.Src.Log;
using Line = Gssoft.Gscad.DatabaseServices.Line;

namespace Dwg2Ugm.Src.Support
{
    /// <summary>
    /// Has no fields and every member is static, so calls share nothing but the static
    /// configuration they read. Each call writes one file whose name is fixed by the method plus
    /// redrawDwg_FileNameSuffix. Two calls of the same method with the same suffix therefore target
    /// the same path.
    /// </summary>
    public class SupportRedraw
    {
        /// <summary>
        /// 绘制各楼层 BBox、SpResStations、Rooms
        /// </summary>
        /// <param name="storey2BBox_Map"></param>
        /// <param name="storey2SpatialRegions_Map"></param>
        /// <param name="ugm_JObj_1st"></param>
        /// <param name="redrawDwg_FileNameSuffix"></param>
        public static void RedrawBBoxSpResStationsRooms(Dictionary<int, (BBox bBox, OperateUgm.Point basePoint)> storey2BBox_Map, Dictionary<int, List<SpatialRegion>> storey2SpatialRegions_Map, JObject ugm_JObj_1st, string redrawDwg_FileNameSuffix)
        {
            // Draws three groups into one drawing: one closed rectangle per storey box directly in
            // model space, one block per non-null spatial region, and one hatched block per entry
            // of ugm_JObj_1st["room"]. The true argument builds a default drawing, which is why
            // the layer table and model space can be opened right away.
            using (Database dbRedraw = new Database(true, false))
            {
                // A single transaction covers all three groups. An exception while drawing leaves
                // the method before SaveAs, so no file is written in that case.
                using (Transaction transRedraw = dbRedraw.TransactionManager.StartTransaction())
                {
                    // Both tables are opened for write because new layers and block definitions
                    // are added to them. Model space is opened for write so entities can be
                    // appended.
                    LayerTable ltRedraw = transRedraw.GetObject(dbRedraw.LayerTableId, OpenMode.ForWrite) as LayerTable;
                    BlockTable btRedraw = transRedraw.GetObject(dbRedraw.BlockTableId, OpenMode.ForWrite) as BlockTable;
                    BlockTableRecord msRedraw = transRedraw.GetObject(btRedraw[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    // These counters run across all three groups and are never reset, so every
                    // layer and block name in this drawing carries a distinct number.
                    int countLtr = 0;
                    int countBtr = 0;

                    /// 绘制 BBox
                    foreach (var item in storey2BBox_Map)
                    {
                        int storey_BBox = item.Key;
                        BBox bBox = item.Value.bBox;

                        // The pre-increment numbers the first layer 1. For example, storey 3 as
                        // the first entry gives "Ltr-1$$BBox_Storey-3", and GenLtr colors it ACI
                        // 1.
                        string ltrName = $"Ltr-{++countLtr}$$BBox_Storey-{storey_BBox}";
                        LayerTableRecord ltrBBox = GenLtr(ltrName, countLtr);
                        // A failed Add is swallowed. The Has check below then decides whether the
                        // polyline gets this layer or keeps its default one.
                        try
                        {
                            ltRedraw.Add(ltrBBox);
                            transRedraw.AddNewlyCreatedDBObject(ltrBBox, true);
                        }
                        catch (Exception) { }

                        // The corners go around the rectangle: with min (0,0) and max (10,5) the
                        // vertices are (0,0), (0,5), (10,5), (10,0), and Closed adds the edge back
                        // to (0,0).
                        Point2d point2ds_0 = new Point2d(bBox.mMin.mX, bBox.mMin.mY);
                        Point2d point2ds_1 = new Point2d(bBox.mMin.mX, bBox.mMax.mY);
                        Point2d point2ds_2 = new Point2d(bBox.mMax.mX, bBox.mMax.mY);
                        Point2d point2ds_3 = new Point2d(bBox.mMax.mX, bBox.mMin.mY);

                        Polyline polyBBox = new Polyline();
                        polyBBox.AddVertexAt(0, point2ds_0, 0, 0, 0);
                        polyBBox.AddVertexAt(1, point2ds_1, 0, 0, 0);
                        polyBBox.AddVertexAt(2, point2ds_2, 0, 0, 0);
                        polyBBox.AddVertexAt(3, point2ds_3, 0, 0, 0);
                        polyBBox.Closed = true;
                        if (ltRedraw.Has(ltrName))
                        {
                            polyBBox.LayerId = ltRedraw[ltrName];
                            polyBBox.SetLayerId(ltRedraw[ltrName], false);
                        }
                        // Color index 256 is ByLayer, so the rectangle shows the counter-based
                        // color of its storey layer.
                        polyBBox.ColorIndex = 256;

                        // The entity is first owned by model space and only then registered with
                        // the transaction, which is the order the database API expects for new
                        // objects.
                        msRedraw.AppendEntity(polyBBox);
                        transRedraw.AddNewlyCreatedDBObject(polyBBox, true);
                    }

                    /// 绘制 SpResStations
                    foreach (var item in storey2SpatialRegions_Map)
                    {
                        int storey_Sp_S = item.Key;
                        List<SpatialRegion> sps_Storey = item.Value;

                        for (int m = 0; m < sps_Storey.Count; m++)
                        {
                            var sp_Storey = sps_Storey[m];
                            // Null entries are skipped without consuming a layer or block number.
                            if (sp_Storey != null)
                            {
                                // Each region gets its own layer. Two regions on storey 2 drawn
                                // fifth and sixth become "Ltr-5$$SpRes_Stations_Storey-2" and
                                // "Ltr-6$$SpRes_Stations_Storey-2".
                                string ltrName = $"Ltr-{++countLtr}$$SpRes_Stations_Storey-{storey_Sp_S}";
                                LayerTableRecord ltrSpStations = GenLtr(ltrName, countLtr);
                                try
                                {
                                    ltRedraw.Add(ltrSpStations);
                                    transRedraw.AddNewlyCreatedDBObject(ltrSpStations, true);
                                }
                                catch (Exception) { }

                                // These entities are created outside any database. They stay
                                // unowned until AddEntitiesAndBtrBr appends them to the block
                                // definition.
                                List<Entity> entities4Redraw = new List<Entity>();

                                // vs and vsTrans must each hold at least one vertex, because the
                                // connecting line reads index 0 of both. The two polylines are
                                // left open since Closed is not set.
                                var vs = sp_Storey.mVertices;
                                var vsTrans = sp_Storey.mVerticesTrans;
                                var mods = sp_Storey.mModStations4Merge;

                                Polyline polylineVs = new Polyline();
                                for (int p = 0; p < vs.Count; p++)
                                {
                                    polylineVs.AddVertexAt(p, new Point2d(vs[p].mX, vs[p].mY), 0, 0, 0);
                                }
                                Polyline polylineVsTrans = new Polyline();
                                for (int p = 0; p < vsTrans.Count; p++)
                                {
                                    polylineVsTrans.AddVertexAt(p, new Point2d(vsTrans[p].mX, vsTrans[p].mY), 0, 0, 0);
                                }

                                // The line joins the first original vertex to the first
                                // transformed vertex, so it shows where the region was moved to.
                                Line line = new Line();
                                line.StartPoint = new Point3d(vs[0].mX, vs[0].mY, 0);
                                line.EndPoint = new Point3d(vsTrans[0].mX, vsTrans[0].mY, 0);

                                entities4Redraw.Add(polylineVs);
                                entities4Redraw.Add(polylineVsTrans);
                                entities4Redraw.Add(line);

                                // Only stations with a "point" array are marked. Elements 0 and 1
                                // are parsed as x and y with double.Parse, which follows the
                                // current culture, and each point becomes a circle of radius 20
                                // drawing units.
                                for (int n = 0; n < mods.Count; n++)
                                {
                                    var mod = mods[n];
                                    if (mod != null && mod.ContainsKey("point"))
                                    {
                                        double x = double.Parse(mod["point"][0].ToString());
                                        double y = double.Parse(mod["point"][1].ToString());
                                        Point3d pt = new Point3d(x, y, 0);
                                        entities4Redraw.Add(new Circle(pt, Vector3d.ZAxis, 20));
                                    }
                                }

                                // The group is handed to AddEntitiesAndBtrBr, which sets layer and
                                // color and builds the block and its reference. If the block name
                                // is rejected, the whole group is dropped.
                                string btrName = $"Btr-{++countBtr}$$SpRes_Stations_Storey-{storey_Sp_S}";
                                AddEntitiesAndBtrBr(transRedraw, ltRedraw, ltrName, btRedraw, btrName, entities4Redraw, msRedraw);
                            }
                        }
                    }

                    /// 绘制 Rooms
                    if (ugm_JObj_1st.ContainsKey("room"))
                    {
                        // All rooms share this one layer, while each room becomes its own block.
                        // The cast below throws if "room" holds something other than an array.
                        string ltrName = $"Ltr-{++countLtr}$$Rooms1st";
                        LayerTableRecord ltrRooms = GenLtr(ltrName, countLtr);
                        try
                        {
                            ltRedraw.Add(ltrRooms);
                            transRedraw.AddNewlyCreatedDBObject(ltrRooms, true);
                        }
                        catch (Exception) { }

                        JArray jArray_Room = (JArray)ugm_JObj_1st["room"];
                        for (int n = 0; n < jArray_Room.Count; n++)
                        {
                            JObject jObj_Room = (JObject)jArray_Room[n];
                            // Rooms lacking "points" or "name" are skipped silently and consume no
                            // block number.
                            if (jObj_Room != null && jObj_Room.ContainsKey("points") && jObj_Room.ContainsKey("name"))
                            {
                                JArray jArray_Room_Pts = (JArray)jObj_Room["points"];
                                JValue jValue_RoomName = (JValue)jObj_Room["name"];

                                Point2dCollection point2DsR = new Point2dCollection();
                                DoubleCollection bulgesR = new DoubleCollection();
                                for (int p = 0; p < jArray_Room_Pts.Count; p++)
                                {
                                    // Each point is a JSON array whose first two elements are x
                                    // and y. Null entries are skipped without adding a bulge, so
                                    // the point and bulge collections keep the same length.
                                    JArray jArray_RoomPt = (JArray)jArray_Room_Pts[p];
                                    if (jArray_RoomPt != null)
                                    {
                                        double x = double.Parse(jArray_RoomPt[0].ToString());
                                        double y = double.Parse(jArray_RoomPt[1].ToString());

                                        point2DsR.Add(new Point2d(x, y));
                                        bulgesR.Add(0.0);
                                    }
                                }
                                // Rooms with no usable points produce nothing. Otherwise the first
                                // point is appended again so the boundary closes: points A, B, C
                                // become A, B, C, A with four zero bulges, meaning all edges are
                                // straight.
                                if (point2DsR.Count > 0)
                                {
                                    point2DsR.Add(new Point2d(point2DsR[0].X, point2DsR[0].Y));
                                    bulgesR.Add(0.0);

                                    // The hatch takes the single loop as its external boundary and
                                    // uses the predefined ANSI31 pattern at scale 100.
                                    // EvaluateHatch(false) computes the pattern lines before the
                                    // hatch is stored.
                                    Hatch hatchRoom = new Hatch();
                                    hatchRoom.AppendLoop(HatchLoopTypes.External, point2DsR, bulgesR);
                                    hatchRoom.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31");
                                    hatchRoom.PatternScale = 100;
                                    hatchRoom.EvaluateHatch(false);

                                    // The outline polyline reuses the already-closed point list,
                                    // so its last vertex coincides with its first instead of
                                    // Closed being set.
                                    Polyline poly = new Polyline();
                                    for (int p = 0; p < point2DsR.Count; p++)
                                    {
                                        poly.AddVertexAt(p, new Point2d(point2DsR[p].X, point2DsR[p].Y), 0, 0, 0);
                                    }
                                    List<Entity> entities4Redraw = new List<Entity> { hatchRoom, poly };

                                    // The room name goes into the block name. AddEntitiesAndBtrBr
                                    // turns slashes and backslashes into '-', and any other
                                    // character the block table refuses makes the Add fail, so
                                    // that room is skipped.
                                    string btrName = $"Btr-{++countBtr}$$Rooms1st_RoomName-{jValue_RoomName.ToString()}";
                                    AddEntitiesAndBtrBr(transRedraw, ltRedraw, ltrName, btRedraw, btrName, entities4Redraw, msRedraw);
                                }
                            }
                        }
                    }

                    // Commit must come before the transaction is disposed at the end of the using
                    // block; otherwise every added layer, block and entity would be rolled back
                    // before SaveAs.
                    transRedraw.Commit();
                }

                // For suffix "A01" this gives RedrawBBoxSpResStationsRooms_A01.dwg inside
                // GlobalFixedConfig.mDwg2UgmData_FolderPath.
                string saveFilePath = $"{GlobalFixedConfig.mDwg2UgmData_FolderPath}\\RedrawBBoxSpResStationsRooms_{redrawDwg_FileNameSuffix}.dwg";
                try
                {
                    // Saves in the AC1032 DWG format. Any exception here is caught and only logged
                    // together with the managed thread id, so the caller cannot tell from the
                    // return whether a file was written.
                    dbRedraw.SaveAs(saveFilePath, DwgVersion.AC1032);
                }
                catch (Exception)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"Save failed: {saveFilePath}" });
                }
            }
        }

        /// <summary>
        /// 绘制入口 Entities 与 BR
        /// </summary>
        /// <param name="transactionRedraw"></param>
        /// <param name="layerTable"></param>
        /// <param name="ltrName"></param>
        /// <param name="blockTable"></param>
        /// <param name="btrName"></param>
        /// <param name="entities4Redraw"></param>
        /// <param name="modelSpace"></param>
        public static void AddEntitiesAndBtrBr(Transaction transactionRedraw, LayerTable layerTable, string ltrName, BlockTable blockTable, string btrName, List<Entity> entities4Redraw, BlockTableRecord modelSpace)
        {
            // Must run inside the caller's transaction with the block table already open for
            // write; both callers in this class open it that way. Slashes and backslashes in
            // btrName become '-', so "Btr-3$$Rooms1st_RoomName-A/B" is stored as
            // "Btr-3$$Rooms1st_RoomName-A-B".
            BlockTableRecord btrRedraw = new BlockTableRecord();
            btrRedraw.Name = btrName.Replace("/", "-").Replace("\\", "-");
            // If the block table refuses the record, for example because the name is a duplicate
            // or not allowed, the method returns before touching any entity. None of the entities
            // then enter the database.
            try
            {
                blockTable.Add(btrRedraw);
                transactionRedraw.AddNewlyCreatedDBObject(btrRedraw, true);
            }
            catch (Exception) { return; }

            // An empty list still yields an empty block definition and a reference to it in model
            // space.
            for (int n = 0; n < entities4Redraw.Count; n++)
            {
                // ltrName is used unchanged for the lookup. It matches the layer GenLtr created
                // because the callers build these names from integers and fixed text, which GenLtr
                // leaves as they are.
                if (layerTable.Has(ltrName))
                {
                    entities4Redraw[n].LayerId = layerTable[ltrName];
                    entities4Redraw[n].SetLayerId(layerTable[ltrName], false);
                }
                entities4Redraw[n].ColorIndex = 256;

                // Entities go into the block definition, not model space, so their coordinates are
                // block-local.
                btrRedraw.AppendEntity(entities4Redraw[n]);
                transactionRedraw.AddNewlyCreatedDBObject(entities4Redraw[n], true);
            }

            // The reference is inserted at the block's own Origin, so the block-to-world mapping
            // is the identity and every entity appears at the coordinates it was created with.
            BlockReference brRedarw = new BlockReference(btrRedraw.Origin, btrRedraw.Id);
            if (layerTable.Has(ltrName))
            {
                brRedarw.LayerId = layerTable[ltrName];
                brRedarw.SetLayerId(layerTable[ltrName], false);
            }
            // The reference also gets the layer and ByLayer color, so the inserted block shows in
            // its layer color.
            brRedarw.ColorIndex = 256;

            modelSpace.AppendEntity(brRedarw);
            transactionRedraw.AddNewlyCreatedDBObject(brRedarw, true);
        }

        /// <summary>
        /// 绘制各楼层 Bims
        /// </summary>
        /// <param name="storey2SpatialRegions_Map"></param>
        /// <param name="storey2ModDoors4Copy_Map"></param>
        /// <param name="storey2ModWindows4Copy_Map"></param>
        /// <param name="storey2ModLines4Copy_Map"></param>
        /// <param name="storey2ModPoints4Copy_Map"></param>
        /// <param name="redrawDwg_FileNameSuffix"></param>
        public static void RedrawStationsBims(Dictionary<int, List<SpatialRegion>> storey2SpatialRegions_Map, Dictionary<int, List<JObject>> storey2ModDoors4Copy_Map, Dictionary<int, List<JObject>> storey2ModWindows4Copy_Map, Dictionary<int, List<JObject>> storey2ModLines4Copy_Map, Dictionary<int, List<JObject>> storey2ModPoints4Copy_Map, string redrawDwg_FileNameSuffix)
        {
            // For every non-null station of every non-null region on storeys with key above 0,
            // this draws a block on its own layer. Each block holds a radius-20 circle at the
            // station point plus lines for the station's main walls, dry walls, doors and windows.
            // Storeys with key 0 or below are skipped entirely.
            using (Database dbRedraw = new Database(true, false))
            {
                using (Transaction transRedraw = dbRedraw.TransactionManager.StartTransaction())
                {
                    LayerTable ltRedraw = transRedraw.GetObject(dbRedraw.LayerTableId, OpenMode.ForWrite) as LayerTable;
                    BlockTable btRedraw = transRedraw.GetObject(dbRedraw.BlockTableId, OpenMode.ForWrite) as BlockTable;
                    BlockTableRecord msRedraw = transRedraw.GetObject(btRedraw[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    int countLtr = 0;
                    int countBtr = 0;

                    // Only storey keys from the region map drive the loop. Storeys present only in
                    // the copy maps are not drawn.
                    foreach (var item in storey2SpatialRegions_Map)
                    {
                        if (item.Key > 0)
                        {
                            int storey_Sp = item.Key;
                            List<SpatialRegion> sps_Storey = item.Value;

                            // Every positive storey in the region map must also be a key of all
                            // four copy maps. Otherwise the Dictionary indexer throws
                            // KeyNotFoundException and the method ends before saving.
                            List<JObject> modDoors_Storey = storey2ModDoors4Copy_Map[storey_Sp];
                            List<JObject> modWindows_Storey = storey2ModWindows4Copy_Map[storey_Sp];
                            List<JObject> modLines_Storey = storey2ModLines4Copy_Map[storey_Sp];
                            List<JObject> modPoints_Storey = storey2ModPoints4Copy_Map[storey_Sp];

                            for (int m = 0; m < sps_Storey.Count; m++)
                            {
                                var sp_Storey = sps_Storey[m];
                                if (sp_Storey != null)
                                {
                                    // Stations in mModStations4Merge are JSON objects. Null
                                    // stations are skipped without taking a layer or block number.
                                    var mods = sp_Storey.mModStations4Merge;
                                    for (int n = 0; n < mods.Count; n++)
                                    {
                                        var mod = mods[n];
                                        if (mod != null)
                                        {
                                            // Layers are numbered per station, not per region. A
                                            // storey with two regions of three stations each
                                            // therefore uses six layer numbers and six blocks.
                                            string ltrName = $"Ltr-{++countLtr}$$StationBims_Storey-{storey_Sp}";
                                            LayerTableRecord ltrBim = GenLtr(ltrName, countLtr);
                                            try
                                            {
                                                ltRedraw.Add(ltrBim);
                                                transRedraw.AddNewlyCreatedDBObject(ltrBim, true);
                                            }
                                            catch (Exception) { }

                                            // Stations without "name" are labelled "Null" in their
                                            // block name.
                                            string name = null;
                                            List<Entity> entities4Redraw = new List<Entity>();
                                            if (mod.ContainsKey("name"))
                                            {
                                                name = mod["name"].ToString();
                                            }
                                            // The point marker follows the same rule as in
                                            // RedrawBBoxSpResStationsRooms: elements 0 and 1 of
                                            // "point" become the center of a radius-20 circle.
                                            if (mod.ContainsKey("point"))
                                            {
                                                double x = double.Parse(mod["point"][0].ToString());
                                                double y = double.Parse(mod["point"][1].ToString());
                                                Point3d pt = new Point3d(x, y, 0);
                                                entities4Redraw.Add(new Circle(pt, Vector3d.ZAxis, 20));
                                            }
                                            // Wall and opening lines are drawn only when all four
                                            // keys are present. A station missing any of them gets
                                            // just its point circle, and a station with neither
                                            // still produces an empty block and reference.
                                            if (mod.ContainsKey("mainwalls") && mod.ContainsKey("drywalls") && mod.ContainsKey("doors") && mod.ContainsKey("windows"))
                                            {
                                                JArray mainWalls = (JArray)mod["mainwalls"];
                                                JArray dryWalls = (JArray)mod["drywalls"];
                                                JArray doors = (JArray)mod["doors"];
                                                JArray windows = (JArray)mod["windows"];

                                                // Walls list line ids directly. Doors and windows
                                                // list opening ids, which GetOpeningsFromStations
                                                // first resolves against the storey's door or window
                                                // objects before their lines are collected.
                                                List<Line> lines4AddFromMainWalls = GetLines4AddFromWalls(mainWalls, modLines_Storey, modPoints_Storey);
                                                List<Line> lines4AddFromDryWalls = GetLines4AddFromWalls(dryWalls, modLines_Storey, modPoints_Storey);
                                                List<JObject> doors4Add = GetOpeningsFromStations(doors, modDoors_Storey);
                                                List<Line> lines4AddFromDoors = GetLines4AddFromOpenings(doors4Add, modLines_Storey, modPoints_Storey);
                                                List<JObject> windows4Add = GetOpeningsFromStations(windows, modWindows_Storey);
                                                List<Line> lines4AddFromWindows = GetLines4AddFromOpenings(windows4Add, modLines_Storey, modPoints_Storey);

                                                // The lines form one flat list in the order main
                                                // walls, dry walls, doors, windows, so the block
                                                // keeps no grouping between them.
                                                entities4Redraw.AddRange(lines4AddFromMainWalls);
                                                entities4Redraw.AddRange(lines4AddFromDryWalls);
                                                entities4Redraw.AddRange(lines4AddFromDoors);
                                                entities4Redraw.AddRange(lines4AddFromWindows);
                                            }

                                            // For example, the fourth block overall for a station
                                            // named "S1" on storey 2 becomes
                                            // "Btr-4$$StationBims-S1_Storey-2".
                                            string btrName = $"Btr-{++countBtr}$$StationBims-{(name == null ? "Null" : name)}_Storey-{storey_Sp}";
                                            AddEntitiesAndBtrBr(transRedraw, ltRedraw, ltrName, btRedraw, btrName, entities4Redraw, msRedraw);
                                        }
                                    }
                                }
                            }
                        }
                    }

                    transRedraw.Commit();
                }

                // The file prefix is RedrawStationsBims. As elsewhere, a failing SaveAs is logged
                // and not rethrown.
                string saveFilePath = $"{GlobalFixedConfig.mDwg2UgmData_FolderPath}\\RedrawStationsBims_{redrawDwg_FileNameSuffix}.dwg";
                try
                {
                    dbRedraw.SaveAs(saveFilePath, DwgVersion.AC1032);
                }
                catch (Exception)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"Save failed: {saveFilePath}" });
                }
            }
        }

        /// <summary>
        /// 生成 Ltr
        /// </summary>
        /// <param name="ltrName"></param>
        /// <param name="countLtr"></param>
        /// <returns></returns>
        public static LayerTableRecord GenLtr(string ltrName, int countLtr)
        {
            // Builds a layer record that is not yet attached; the caller must add it to the layer
            // table and register it with the transaction. The color index is countLtr modulo 255,
            // so 1 gives 1, 254 gives 254, and 256 gives 1, cycling colors through the ACI palette
            // as layer numbers grow.
            LayerTableRecord ltrRedraw = new LayerTableRecord();
            string ltrNameValid = ltrName;
            // Only slashes and backslashes are replaced, so "A/B\C" becomes "A-B-C". Other
            // characters pass unchanged.
            if (ltrName.Contains("/") || ltrName.Contains("\\"))
            {
                ltrNameValid = ltrName.Replace("/", "-").Replace("\\", "-");
            }
            short ci = (short)(countLtr % 255);
            ltrRedraw.Name = ltrNameValid;
            ltrRedraw.Color = Color.FromColorIndex(ColorMethod.ByAci, ci);

            return ltrRedraw;
        }

        /// <summary>
        /// 稀释 Openings 开口
        /// </summary>
        /// <param name="openingIds_JArr"></param>
        /// <param name="openings"></param>
        /// <returns></returns>
        public static List<JObject> GetOpeningsFromStations(JArray openingIds_JArr, List<JObject> openings)
        {
            // Returns the opening objects whose "id" matches each entry of openingIds_JArr, in the
            // order of that array. For each id only the first matching opening is taken. An
            // unmatched id adds nothing, and an id repeated in the array adds the same object
            // twice. A null array or list yields an empty list, and the cost is ids times openings
            // comparisons.
            List<JObject> openings4Add = new List<JObject>();
            if (openingIds_JArr != null && openings != null)
            {
                for (int n = 0; n < openingIds_JArr.Count; n++)
                {
                    // The cast assumes each element is a plain value; a nested array or object
                    // there would throw InvalidCastException.
                    JValue jV = (JValue)openingIds_JArr[n];
                    if (jV != null)
                    {
                        for (int m = 0; m < openings.Count; m++)
                        {
                            JObject jO = openings[m];
                            // Ids are compared by their ToString text, so a numeric 5 in the array
                            // matches an opening whose id is the string "5".
                            if (jO != null && jO.ContainsKey("id") && jO["id"].ToString() == jV.ToString())
                            {
                                openings4Add.Add(jO);
                                break;
                            }
                        }
                    }
                }
            }
            return openings4Add;
        }

        /// <summary>
        /// 获取开口对应的 Line4Add
        /// </summary>
        /// <param name="openings"></param>
        /// <param name="lines"></param>
        /// <param name="points"></param>
        /// <returns></returns>
        private static List<Line> GetLines4AddFromOpenings(List<JObject> openings, List<JObject> lines, List<JObject> points)
        {
            // Collects lines for each opening from two optional keys. "data" lists line ids, which
            // are looked up in lines and then resolved through their start and end point ids.
            // "lines" lists [startPointId, endPointId] pairs, which are resolved directly against
            // points. An opening with both keys contributes lines from each, and any entry that
            // cannot be resolved is skipped.
            List<Line> lines4Add = new List<Line>();
            if (openings != null && lines != null && points != null)
            {
                for (int n = 0; n < openings.Count; n++)
                {
                    JObject opening = openings[n];
                    if (opening != null)
                    {
                        if (opening.ContainsKey("data"))
                        {
                            // The value of "data" must be an array of plain values. Other token
                            // types make the casts throw.
                            JArray jArray = (JArray)opening["data"];
                            for (int m = 0; m < jArray.Count; m++)
                            {
                                JValue jV = (JValue)jArray[m];
                                if (jV != null)
                                {
                                    // The "data" path is the same chain GetLines4AddFromWalls
                                    // uses: line id, then line object, then its "start" and "end"
                                    // point objects, then a Line.
                                    JObject line = GetJObjById(lines, jV.ToString());
                                    if (line != null)
                                    {
                                        if (line.ContainsKey("start") && line.ContainsKey("end"))
                                        {
                                            JObject startP = GetJObjById(points, line["start"].ToString());
                                            JObject endP = GetJObjById(points, line["end"].ToString());
                                            if (startP != null && endP != null)
                                            {
                                                Line line4Add = GetLine4AddFromStartEndPoint(startP, endP);
                                                if (line4Add != null)
                                                {
                                                    lines4Add.Add(line4Add);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        if (opening.ContainsKey("lines"))
                        {
                            JArray jArray = (JArray)opening["lines"];
                            for (int m = 0; m < jArray.Count; m++)
                            {
                                // Each pair needs at least two elements: element 0 is the start
                                // point id and element 1 the end point id. A shorter array throws
                                // when indexed.
                                JArray sePoints = (JArray)jArray[m];
                                if (sePoints != null)
                                {
                                    // Here the point ids come straight from the pair, with no
                                    // intermediate line object, so no lines list entry is
                                    // involved.
                                    JObject startP = GetJObjById(points, sePoints[0].ToString());
                                    JObject endP = GetJObjById(points, sePoints[1].ToString());
                                    if (startP != null && endP != null)
                                    {
                                        Line line4Add = GetLine4AddFromStartEndPoint(startP, endP);
                                        if (line4Add != null)
                                        {
                                            lines4Add.Add(line4Add);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return lines4Add;
        }

        /// <summary>
        /// 获取 Wall 对应的 Lines4Add
        /// </summary>
        /// <param name="walls_LineIds_JArr"></param>
        /// <param name="lines"></param>
        /// <param name="points"></param>
        /// <returns></returns>
        private static List<Line> GetLines4AddFromWalls(JArray walls_LineIds_JArr, List<JObject> lines, List<JObject> points)
        {
            // Each entry of the wall array is a line id. It is looked up in lines, and that line's
            // "start" and "end" ids are looked up in points. Entries that fail at any step are
            // dropped, so the result can be shorter than the id array.
            List<Line> lines4Add = new List<Line>();
            if (walls_LineIds_JArr != null && lines != null && points != null)
            {
                for (int n = 0; n < walls_LineIds_JArr.Count; n++)
                {
                    JValue jV = (JValue)walls_LineIds_JArr[n];
                    if (jV != null)
                    {
                        JObject line = GetJObjById(lines, jV.ToString());
                        if (line != null)
                        {
                            if (line.ContainsKey("start") && line.ContainsKey("end"))
                            {
                                // Both endpoints must resolve; a line with only one known point
                                // yields nothing.
                                JObject startP = GetJObjById(points, line["start"].ToString());
                                JObject endP = GetJObjById(points, line["end"].ToString());
                                if (startP != null && endP != null)
                                {
                                    Line line4Add = GetLine4AddFromStartEndPoint(startP, endP);
                                    if (line4Add != null)
                                    {
                                        lines4Add.Add(line4Add);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return lines4Add;
        }

        /// <summary>
        /// 获取 Line4Add 从首尾点共轴线中
        /// </summary>
        /// <param name="startP_JObj"></param>
        /// <param name="endP_JObj"></param>
        /// <returns></returns>
        private static Line GetLine4AddFromStartEndPoint(JObject startP_JObj, JObject endP_JObj)
        {
            // Reads elements 0 and 1 of each point's "location" as x and y and builds a line at z
            // = 0. For example, locations [0,0] and [3000,0] give a 3000-unit horizontal line.
            // Returns null when either object or its "location" is missing, and every caller here
            // checks for that.
            Line line4Add = null;
            if (startP_JObj != null && endP_JObj != null && startP_JObj.ContainsKey("location") && endP_JObj.ContainsKey("location"))
            {
                // double.Parse uses the current culture and throws on text it cannot read, which
                // ends the whole drawing routine.
                double startX = double.Parse(startP_JObj["location"][0].ToString());
                double startY = double.Parse(startP_JObj["location"][1].ToString());
                double endX = double.Parse(endP_JObj["location"][0].ToString());
                double endY = double.Parse(endP_JObj["location"][1].ToString());
                Point3d startP = new Point3d(startX, startY, 0);
                Point3d endP = new Point3d(endX, endY, 0);
                line4Add = new Line(startP, endP);
            }
            return line4Add;
        }

        /// <summary>
        /// 获取 JObj 根据传入 id
        /// </summary>
        /// <param name="jObjs"></param>
        /// <param name="id"></param>
        /// <returns></returns>
        private static JObject GetJObjById(List<JObject> jObjs, string id)
        {
            // Linear search returning the first object whose "id" text equals id. It returns null
            // when nothing matches or when the list or id is null, and duplicate ids in the list
            // resolve to the earliest entry.
            JObject result = null;
            if (jObjs != null && id != null)
            {
                for (int n = 0; n < jObjs.Count; n++)
                {
                    JObject jO = jObjs[n];
                    if (jO != null && jO.ContainsKey("id") && jO["id"].ToString() == id)
                    {
                        result = jO;
                        break;
                    }
                }
            }
            return result;
        }
        #region -> 绘制 Struc, Archi, UGM 误识别情况

        /// <summary>
        /// 绘制 Struc, Archi, Ugm 情况
        /// </summary>
        /// <param name="drawingType"></param>
        /// <param name="redrawInfo"></param>
        /// <param name="serializer"></param>
        /// <param name="redrawDwg_FileNameSuffix"></param>
        public static void Redraw_StrucOrArchi_Encap(DrawingType drawingType, RedrawAutoRecogDrawingInfo redrawInfo, ResolverSerializerCs serializer, string redrawDwg_FileNameSuffix)
        {
            // Nothing is drawn when redrawInfo is null. Only structure drawings get the two extra
            // structural files (unfiltered entities and filtered loops). Every drawing type then
            // gets a UGM file whose name embeds drawingType's ToString text.
            if (redrawInfo != null)
            {
                if (drawingType == DrawingType.Structure)
                {
                    Redraw_Struc_NotFlt(redrawInfo.mLayerNameNew2Entities_Map_NotFlt, redrawDwg_FileNameSuffix);
                    Redraw_Struc_Flt(redrawInfo.mLinesPolysInfo_List, redrawInfo.mHatchesSolidsInfo, redrawDwg_FileNameSuffix);
                }
                // The UGM redraw uses the vertex list reached through serializer, so serializer
                // and its nested members must be non-null whenever redrawInfo is.
                Redraw_StrucOrArchi_Ugm(redrawInfo.mLayerNameNew2BcTag_Map, serializer.UgmSerializer.graph.Vertices, drawingType.ToString(), redrawDwg_FileNameSuffix);
            }
        }

        /// <summary>
        /// 绘制 Ugm
        /// </summary>
        /// <param name="layerNameNew2BcTag_Map"></param>
        /// <param name="graphVertices"></param>
        /// <param name="strucArchi">Structure 或 Architectural</param>
        /// <param name="redrawDwg_FileNameSuffix"></param>
        private static void Redraw_StrucOrArchi_Ugm(Dictionary<string, string> layerNameNew2BcTag_Map, List<UgmSdk.UModel> graphVertices, string strucArchi, string redrawDwg_FileNameSuffix)
        {
            // A null or empty layer map produces no file at all.
            if (layerNameNew2BcTag_Map == null || layerNameNew2BcTag_Map.Count == 0) { return; }

            // ugmLayerId2Name maps UGM layer ids to names for layers listed in the map.
            // ugmLayerName2LtrNameValid_Map maps those names to the CAD layer names actually
            // created below.
            Dictionary<string, string> ugmLayerId2Name = new Dictionary<string, string>();
            Dictionary<string, string> ugmLayerName2LtrNameValid_Map = new Dictionary<string, string>();

            for (int n = 0; n < graphVertices.Count; n++)
            {
                // Types are matched by comparing FullName exactly, so only objects whose runtime
                // type is exactly the UGM class count as that kind; derived types fall through.
                if (graphVertices[n].GetType().FullName == typeof(UgmSdk.Layer).FullName)
                {
                    UgmSdk.Layer layerUgm = graphVertices[n] as UgmSdk.Layer;
                    if (layerUgm != null)
                    {
                        // A layer is kept only if its name is in the map and neither its id nor
                        // its name has been recorded yet. When several UGM layers share one name,
                        // only the first one found is drawn, and elements on the others are
                        // ignored.
                        if (layerNameNew2BcTag_Map.ContainsKey(layerUgm.name) && !ugmLayerId2Name.ContainsKey(layerUgm.id) && !ugmLayerId2Name.ContainsValue(layerUgm.name))
                        {
                            ugmLayerId2Name.Add(layerUgm.id, layerUgm.name);
                        }
                    }
                }
            }

            // The UGM drawing is built in a fresh database independent of the two structural files
            // written before it.
            using (Database dbRedraw = new Database(true, false))
            {
                using (Transaction transRedraw = dbRedraw.TransactionManager.StartTransaction())
                {
                    LayerTable ltRedraw = transRedraw.GetObject(dbRedraw.LayerTableId, OpenMode.ForWrite) as LayerTable;
                    // The block table is opened only for reading, because entities go straight
                    // into model space and no blocks are created here.
                    BlockTable btRedraw = transRedraw.GetObject(dbRedraw.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msRedraw = transRedraw.GetObject(btRedraw[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    int countLtr = 0;
                    // One CAD layer is made per map entry, whether or not any UGM layer with that
                    // name was found, so unused layers can appear in the file.
                    foreach (var item in layerNameNew2BcTag_Map)
                    {
                        LayerTableRecord ltrRedraw = new LayerTableRecord();

                        string ltrName = CutOutName(item.Key);
                        // The increment is postfix, so the first entry is named
                        // "Ltr0_{tag}_{name}". Its color is computed after the increment, giving
                        // index 1. The name part is the last 40 characters of the original layer
                        // name.
                        string nameNew = $"Ltr{countLtr++}_{item.Value}_{ltrName}";
                        string ltrNameValid = nameNew;
                        if (nameNew.Contains("/") || nameNew.Contains("\\"))
                        {
                            ltrNameValid = nameNew.Replace("/", "-").Replace("\\", "-");
                        }
                        short ci = (short)(countLtr % 255);
                        ltrRedraw.Name = ltrNameValid;
                        ltrRedraw.Color = Color.FromColorIndex(ColorMethod.ByAci, ci);
                        try
                        {
                            ltRedraw.Add(ltrRedraw);
                            transRedraw.AddNewlyCreatedDBObject(ltrRedraw, true);
                            // The mapping is recorded only when Add succeeds, so elements of a
                            // layer whose Add failed are left on the default layer below.
                            ugmLayerName2LtrNameValid_Map.Add(item.Key, ltrNameValid);
                        }
                        catch (Exception) { }
                    }

                    // Converts each line, solid, arc, circle or text vertex whose layer id was
                    // kept above into a CAD entity. Referenced point ids are looked up in the same
                    // vertex list, and their location[0] and location[1] become x and y at z = 0.
                    for (int n = 0; n < graphVertices.Count; n++)
                    {
                        string ltrNameValid = null;
                        Entity ugm2Entity = null;
                        if (graphVertices[n].GetType().FullName == typeof(UgmSdk.Line).FullName)
                        {
                            UgmSdk.Line line = graphVertices[n] as UgmSdk.Line;
                            if (line != null)
                            {
                                if (ugmLayerId2Name.ContainsKey(line.layer))
                                {
                                    // Start and end ids go through
                                    // SupportUniversal.GetUgmPoint_ByUgmPointId, and the result's
                                    // location is indexed directly.
                                    UgmSdk.Point ptS = SupportUniversal.GetUgmPoint_ByUgmPointId(graphVertices, line.start);
                                    UgmSdk.Point ptE = SupportUniversal.GetUgmPoint_ByUgmPointId(graphVertices, line.end);

                                    Point3d startP = new Point3d(ptS.location[0], ptS.location[1], 0);
                                    Point3d endP = new Point3d(ptE.location[0], ptE.location[1], 0);

                                    ltrNameValid = ugmLayerId2Name[line.layer];
                                    ugm2Entity = new Line(startP, endP);
                                }
                            }
                        }
                        else if (graphVertices[n].GetType().FullName == typeof(UgmSdk.Solid).FullName)
                        {
                            UgmSdk.Solid solid = graphVertices[n] as UgmSdk.Solid;
                            if (solid != null)
                            {
                                if (ugmLayerId2Name.ContainsKey(solid.layer))
                                {
                                    // A solid becomes a hatch with one external loop through its
                                    // vertices in stored order. Every bulge is 0, so all edges are
                                    // straight.
                                    Point2dCollection point2Ds = new Point2dCollection();
                                    DoubleCollection bulges = new DoubleCollection();
                                    for (int m = 0; m < solid.vertices.Count; m++)
                                    {
                                        UgmSdk.Point pt = SupportUniversal.GetUgmPoint_ByUgmPointId(graphVertices, solid.vertices[m]);
                                        point2Ds.Add(new Point2d(pt.location[0], pt.location[1]));
                                        bulges.Add(0);
                                    }
                                    Hatch hatchSolid = new Hatch();
                                    hatchSolid.AppendLoop(HatchLoopTypes.External, point2Ds, bulges);
                                    hatchSolid.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31");

                                    ltrNameValid = ugmLayerId2Name[solid.layer];
                                    ugm2Entity = hatchSolid;
                                }
                            }
                        }
                        else if (graphVertices[n].GetType().FullName == typeof(UgmSdk.Arc).FullName)
                        {
                            UgmSdk.Arc arc = graphVertices[n] as UgmSdk.Arc;
                            if (arc != null)
                            {
                                if (ugmLayerId2Name.ContainsKey(arc.layer))
                                {
                                    UgmSdk.Point pt = SupportUniversal.GetUgmPoint_ByUgmPointId(graphVertices, arc.center);
                                    Point3d center = new Point3d(pt.location[0], pt.location[1], 0);

                                    ltrNameValid = ugmLayerId2Name[arc.layer];
                                    // Radius and start and end angles are passed through
                                    // unchanged. The CAD Arc constructor reads the angles as
                                    // radians, counterclockwise from the X axis.
                                    ugm2Entity = new Arc(center, Vector3d.ZAxis, arc.radius, arc.start_angle, arc.end_angle);
                                }
                            }
                        }
                        else if (graphVertices[n].GetType().FullName == typeof(UgmSdk.Circle).FullName)
                        {
                            UgmSdk.Circle circle = graphVertices[n] as UgmSdk.Circle;
                            if (circle != null)
                            {
                                if (ugmLayerId2Name.ContainsKey(circle.layer))
                                {
                                    // Circles keep their radius and take their center from the
                                    // referenced point.
                                    UgmSdk.Point pt = SupportUniversal.GetUgmPoint_ByUgmPointId(graphVertices, circle.center);
                                    Point3d center = new Point3d(pt.location[0], pt.location[1], 0);

                                    ltrNameValid = ugmLayerId2Name[circle.layer];
                                    ugm2Entity = new Gssoft.Gscad.DatabaseServices.Circle(center, Vector3d.ZAxis, circle.radius);
                                }
                            }
                        }
                        else if (graphVertices[n].GetType().FullName == typeof(UgmSdk.Text).FullName)
                        {
                            UgmSdk.Text text = graphVertices[n] as UgmSdk.Text;
                            if (text != null)
                            {
                                if (ugmLayerId2Name.ContainsKey(text.layer))
                                {
                                    UgmSdk.Point pt = SupportUniversal.GetUgmPoint_ByUgmPointId(graphVertices, text.insert);
                                    Point3d instPt = new Point3d(pt.location[0], pt.location[1], 0);

                                    // Content, height and rotation are copied as given; DBText
                                    // reads Rotation in radians.
                                    DBText txt = new DBText();
                                    txt.TextString = text.content;
                                    txt.Height = text.height;
                                    txt.Position = instPt;
                                    txt.Rotation = text.rotation;

                                    ltrNameValid = ugmLayerId2Name[text.layer];
                                    ugm2Entity = txt;
                                }
                            }
                        }

                        // Vertices of other kinds, or on layers not kept, leave both values null
                        // and are skipped.
                        if (ltrNameValid != null && ugm2Entity != null)
                        {
                            msRedraw.AppendEntity(ugm2Entity);
                            // ltrNameValid here holds the UGM layer name and is translated to the
                            // CAD layer created above. For example, UGM layer "S-WALL" with tag
                            // "T" as the first map entry ends on "Ltr0_T_S-WALL".
                            if (ugmLayerName2LtrNameValid_Map.ContainsKey(ltrNameValid))
                            {
                                string ltrNameValid4Set = ugmLayerName2LtrNameValid_Map[ltrNameValid];
                                if (ltRedraw.Has(ltrNameValid4Set))
                                {
                                    ugm2Entity.LayerId = ltRedraw[ltrNameValid4Set];
                                    ugm2Entity.SetLayerId(ltRedraw[ltrNameValid4Set], false);
                                }
                            }
                            // ByLayer color, so each entity shows its layer's counter-based color.
                            ugm2Entity.ColorIndex = 256;
                            transRedraw.AddNewlyCreatedDBObject(ugm2Entity, true);
                            /// 不可见导致无法绘制出 patten 图案
                            if (ugm2Entity as Hatch != null)
                            {
                                (ugm2Entity as Hatch).PatternScale = 250;
                                (ugm2Entity as Hatch).EvaluateHatch(false);
                            }
                        }
                    }

                    transRedraw.Commit();
                }

                // For strucArchi "Structure" and suffix "X", the file is RedrawStructureUgm_X.dwg
                // in the data folder.
                string strucArchiPng = $"Redraw{strucArchi}Ugm";
                string saveFilePath = $"{GlobalFixedConfig.mDwg2UgmData_FolderPath}\\{strucArchiPng}_{redrawDwg_FileNameSuffix}.dwg";
                try
                {
                    dbRedraw.SaveAs(saveFilePath, DwgVersion.AC1032);
                }
                catch (Exception)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"Save failed: {saveFilePath}" });
                }
            }
        }

        /// <summary>
        /// 绘制过滤的 Lines
        /// </summary>
        /// <param name="redrawLinePoly_List"></param>
        /// <param name="hatchesSolidsInfo"></param>
        /// <param name="redrawDwg_FileNameSuffix"></param>
        private static void Redraw_Struc_Flt(List<LinesPolysInfo> redrawLinePoly_List, HatchesSolidsInfo hatchesSolidsInfo, string redrawDwg_FileNameSuffix)
        {
            // Stops without writing a file only when there are no line or polyline infos and also
            // no hatch or solid info. This routine opens no transaction itself: each loop is drawn
            // and committed in its own transaction by Redraw_LineSegs_Loop on this one database,
            // which is then saved once.
            if ((redrawLinePoly_List == null || redrawLinePoly_List.Count == 0) && hatchesSolidsInfo == null) { return; }

            using (Database dbRedraw = new Database(true, false))
            {
                // One counter runs across every group. Redraw_LineSegs_Loop derives each layer's
                // color from the number after "Ltr", so every name built here must keep the
                // "Ltr{number}_" prefix.
                int countLtr = 0;

                if (redrawLinePoly_List != null && redrawLinePoly_List.Count > 0)
                {
                    for (int m = 0; m < redrawLinePoly_List.Count; m++)
                    {
                        LinesPolysInfo linePolysInfo = redrawLinePoly_List[m];

                        string ltrName = linePolysInfo.mLayerNameNew;
                        // Infos without a layer name are skipped entirely and consume no counter
                        // value.
                        if (ltrName != null)
                        {
                            string ltrNameCutOut = CutOutName(ltrName);

                            /// 同长重合线片段
                            List<LineSegment3d> lineSegs_DeleteShort = linePolysInfo.mLineSegs_DeleteShort;
                            // The duplicated-segment layer is created even when its list is empty.
                            // For example, the first info with 12 segments on layer "WALL" gives
                            // "Ltr0_LineSegsCount12_Duplicated_WALL".
                            string ltrName2Rd_Dup = $"Ltr{countLtr++}_LineSegsCount{lineSegs_DeleteShort.Count}_Duplicated_{ltrNameCutOut}";
                            Redraw_LineSegs_Loop(dbRedraw, lineSegs_DeleteShort, ltrName2Rd_Dup);

                            List<List<LineSegment3d>> lineSegs_Loops_LineNotClosedPoly = linePolysInfo.mLineSegs_Loops_LineNotClosedPoly;
                            // Each unclosed-polyline loop gets its own layer, with that loop's
                            // segment count in the name.
                            for (int n = 0; n < lineSegs_Loops_LineNotClosedPoly.Count; n++)
                            {
                                string ltrName2Rd_LineNotClosedPoly = $"Ltr{countLtr++}_LineSegsCount{lineSegs_Loops_LineNotClosedPoly[n].Count}_Closed_{ltrNameCutOut}";
                                Redraw_LineSegs_Loop(dbRedraw, lineSegs_Loops_LineNotClosedPoly[n], ltrName2Rd_LineNotClosedPoly);
                            }
                        }
                    }
                }

                // Hatch and solid loop layers carry no source layer name, only the counter and
                // segment count, as in "Ltr7_LineSegsCount4_Hatch".
                if (hatchesSolidsInfo != null)
                {
                    List<List<LineSegment3d>> lineSegs_Loops_Hatch = hatchesSolidsInfo.mLineSegs_Loops_Hatch;
                    for (int n = 0; n < lineSegs_Loops_Hatch.Count; n++)
                    {
                        string ltrName2Rd_Hatch = $"Ltr{countLtr++}_LineSegsCount{lineSegs_Loops_Hatch[n].Count}_Hatch";
                        Redraw_LineSegs_Loop(dbRedraw, lineSegs_Loops_Hatch[n], ltrName2Rd_Hatch);
                    }

                    List<List<LineSegment3d>> lineSegs_Loops_Solid = hatchesSolidsInfo.mLineSegs_Loops_Solid;
                    for (int n = 0; n < lineSegs_Loops_Solid.Count; n++)
                    {
                        string ltrName2Rd_Solid = $"Ltr{countLtr++}_LineSegsCount{lineSegs_Loops_Solid[n].Count}_Solid";
                        Redraw_LineSegs_Loop(dbRedraw, lineSegs_Loops_Solid[n], ltrName2Rd_Solid);
                    }
                }
                // Saved once after all loops are committed; a failed save is only logged.
                string saveFilePath = $"{GlobalFixedConfig.mDwg2UgmData_FolderPath}\\RedrawStrucFlt_{redrawDwg_FileNameSuffix}.dwg";
                try
                {
                    dbRedraw.SaveAs(saveFilePath, DwgVersion.AC1032);
                }
                catch (Exception)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"Save failed: {saveFilePath}" });
                }
            }
        }

        /// <summary>
        /// 裁剪名称
        /// </summary>
        /// <param name="nameOld"></param>
        /// <returns></returns>
        private static string CutOutName(string nameOld)
        {
            // Names longer than 40 characters keep only their last 40, so a 55-character name
            // loses its first 15; shorter names come back unchanged. nameOld must be non-null
            // because its Length is read.
            string nameCutOut = nameOld;
            if (nameOld.Length > 40)
            {
                nameCutOut = nameOld.Substring(nameOld.Length - 40);
            }
            return nameCutOut;
        }

        /// <summary>
        /// 绘制 LineSegs
        /// </summary>
        /// <param name="dbRedraw"></param>
        /// <param name="lineSegs_Loop"></param>
        /// <param name="ltrName"></param>
        private static void Redraw_LineSegs_Loop(Database dbRedraw, List<LineSegment3d> lineSegs_Loop, string ltrName)
        {
            // Adds one layer, plus one model-space line per segment, in a transaction of its own
            // and commits it. Everything from one call is therefore in the database before the
            // next call starts.
            using (Transaction transRedraw = dbRedraw.TransactionManager.StartTransaction())
            {
                // The tables are reopened on every call because each call uses a separate
                // transaction.
                LayerTable ltRedraw = transRedraw.GetObject(dbRedraw.LayerTableId, OpenMode.ForWrite) as LayerTable;
                BlockTable btRedraw = transRedraw.GetObject(dbRedraw.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord msRedraw = transRedraw.GetObject(btRedraw[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                // Layer names are sanitized the same way as in GenLtr.
                LayerTableRecord ltrRedraw = new LayerTableRecord();
                string ltrNameValid = ltrName;
                if (ltrName.Contains("/") || ltrName.Contains("\\"))
                {
                    ltrNameValid = ltrName.Replace("/", "-").Replace("\\", "-");
                }
                // Color defaults to 1. For names starting with "Ltr", the characters between "Ltr"
                // and the first '_' are parsed, so "Ltr12_LineSegsCount4_Hatch" becomes "Ltr12",
                // then "12", then color 12. int.Parse throws if those characters are not a number,
                // which the callers' "Ltr{n}_" format prevents.
                short ci = 1;
                if (ltrName.StartsWith("Ltr"))
                {
                    string substr = ltrName.Split('_')[0].Substring(3);
                    int nSub = int.Parse(substr);
                    ci = (short)(nSub % 255);
                }
                ltrRedraw.Name = ltrNameValid;
                ltrRedraw.Color = Color.FromColorIndex(ColorMethod.ByAci, ci);
                // A rejected layer is ignored. The Has check below then leaves the lines on the
                // default layer.
                try
                {
                    ltRedraw.Add(ltrRedraw);
                    transRedraw.AddNewlyCreatedDBObject(ltrRedraw, true);
                }
                catch (Exception) { }

                // Segments are drawn one by one as lines, not joined into a polyline, and keep
                // their 3D start and end points as given.
                for (int n = 0; n < lineSegs_Loop.Count; n++)
                {
                    Line line = new Line(lineSegs_Loop[n].StartPoint, lineSegs_Loop[n].EndPoint);
                    msRedraw.AppendEntity(line);
                    if (ltRedraw.Has(ltrNameValid))
                    {
                        line.LayerId = ltRedraw[ltrNameValid];
                        line.SetLayerId(ltRedraw[ltrNameValid], false);
                    }
                    line.ColorIndex = 256;
                    transRedraw.AddNewlyCreatedDBObject(line, true);
                }

                transRedraw.Commit();
            }
        }

        /// <summary>
        /// 绘制 Struc 未过滤
        /// </summary>
        /// <param name="layerNameNew2Entities_Map_NotFlt"></param>
        /// <param name="redrawDwg_FileNameSuffix"></param>
        private static void Redraw_Struc_NotFlt(Dictionary<string, HashSet<Entity2Matrix>> layerNameNew2Entities_Map_NotFlt, string redrawDwg_FileNameSuffix)
        {
            // Draws every source entity of the unfiltered structural map on one layer per map key,
            // after mapping it with the matrix stored beside it. Hatches and solids become ANSI31
            // hatches, and lines and polylines become mapped lines and polylines; all other entity
            // types are skipped.
            if (layerNameNew2Entities_Map_NotFlt == null || layerNameNew2Entities_Map_NotFlt.Count == 0) { return; }

            using (Database dbRedraw = new Database(true, false))
            {
                using (Transaction transRedraw = dbRedraw.TransactionManager.StartTransaction())
                {
                    LayerTable ltRedraw = transRedraw.GetObject(dbRedraw.LayerTableId, OpenMode.ForWrite) as LayerTable;
                    BlockTable btRedraw = transRedraw.GetObject(dbRedraw.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msRedraw = transRedraw.GetObject(btRedraw[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    int countLtr = 0;
                    // Layers follow the map's enumeration order, so the counter numbers them in
                    // that order.
                    foreach (var item in layerNameNew2Entities_Map_NotFlt)
                    {
                        LayerTableRecord ltrRedraw = new LayerTableRecord();

                        string ltrName = CutOutName(item.Key);
                        // For example, the first key "S-COL" gives "Ltr0_MainWall_S-COL", colored
                        // 1.
                        string ltrName2Rd = $"Ltr{countLtr++}_MainWall_{ltrName}";
                        string ltrNameValid = ltrName2Rd;
                        if (ltrName2Rd.Contains("/") || ltrName2Rd.Contains("\\"))
                        {
                            ltrNameValid = ltrName2Rd.Replace("/", "-").Replace("\\", "-");
                        }
                        short ci = (short)(countLtr % 255);
                        ltrRedraw.Name = ltrNameValid;
                        ltrRedraw.Color = Color.FromColorIndex(ColorMethod.ByAci, ci);
                        try
                        {
                            ltRedraw.Add(ltrRedraw);
                            transRedraw.AddNewlyCreatedDBObject(ltrRedraw, true);
                        }
                        catch (Exception) { }

                        // Each item pairs a source entity with the matrix used to place it; the
                        // source entity is only read, never appended.
                        foreach (var hash in item.Value)
                        {
                            Matrix3d matrix3d = hash.mMatrix;
                            Entity entity = hash.mEntity;

                            // The 'as' casts pick at most one branch, because these four entity
                            // types are distinct. An entity matching none of them leaves
                            // entityTrans null.
                            Hatch hatch = entity as Hatch;
                            Solid solid = entity as Solid;
                            Line line = entity as Line;
                            Polyline poly = entity as Polyline;

                            Entity entityTrans = null;
                            if (hatch != null)
                            {
                                // The hatch and solid helpers take the whole pair, because their
                                // loops come from the resolver classes rather than from applying
                                // the matrix here.
                                entityTrans = Generate_HatchTrans_FromHatch_Struc(ltRedraw, ltrNameValid, hash);
                            }
                            else if (solid != null)
                            {
                                entityTrans = Generate_HatchTrans_FromSolid_Struc(ltRedraw, ltrNameValid, hash);
                            }
                            else if (line != null)
                            {
                                entityTrans = Generate_LineTrans_Struc(ltRedraw, ltrNameValid, matrix3d, line);
                            }
                            else if (poly != null)
                            {
                                entityTrans = Generate_PolyTrans_Struc(ltRedraw, ltrNameValid, matrix3d, poly);
                            }

                            // Any non-null result is appended as returned, including a hatch that
                            // ended up with no loops.
                            if (entityTrans != null)
                            {
                                msRedraw.AppendEntity(entityTrans);
                                transRedraw.AddNewlyCreatedDBObject(entityTrans, true);
                            }
                        }
                    }

                    transRedraw.Commit();
                }

                string saveFilePath = $"{GlobalFixedConfig.mDwg2UgmData_FolderPath}\\RedrawStrucNotFlt_{redrawDwg_FileNameSuffix}.dwg";
                try
                {
                    dbRedraw.SaveAs(saveFilePath, DwgVersion.AC1032);
                }
                catch (Exception)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"Save failed: {saveFilePath}" });
                }
            }
        }

        /// <summary>
        /// 生成 Hatch 变换 From Hatch
        /// </summary>
        /// <param name="layerTable"></param>
        /// <param name="ltrNameValid"></param>
        /// <param name="hatch2Mat"></param>
        /// <returns></returns>
        private static Hatch Generate_HatchTrans_FromHatch_Struc(LayerTable layerTable, string ltrNameValid, Entity2Matrix hatch2Mat)
        {
            // Each loop returned by ResolverHatch for this pair is rebuilt as an external loop
            // with straight edges (all bulges 0), using only X and Y; empty loops are skipped.
            // Layer and ByLayer color are set before the ANSI31 pattern at scale 250 is evaluated.
            Hatch hatchTrans = new Hatch();

            List<List<Point3d>> point3ds_Loops = ResolverHatch.ResolveHatch4Get_VerticesTrans_Loops(hatch2Mat);
            for (int n = 0; n < point3ds_Loops.Count; n++)
            {
                if (point3ds_Loops[n].Count > 0)
                {
                    Point2dCollection point2Ds = new Point2dCollection();
                    DoubleCollection bulges = new DoubleCollection();
                    for (int m = 0; m < point3ds_Loops[n].Count; m++)
                    {
                        point2Ds.Add(new Point2d(point3ds_Loops[n][m].X, point3ds_Loops[n][m].Y));
                        bulges.Add(0);
                    }
                    hatchTrans.AppendLoop(HatchLoopTypes.External, point2Ds, bulges);
                }
            }
            if (layerTable.Has(ltrNameValid))
            {
                hatchTrans.LayerId = layerTable[ltrNameValid];
                hatchTrans.SetLayerId(layerTable[ltrNameValid], false);
            }
            hatchTrans.ColorIndex = 256;
            hatchTrans.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31");
            hatchTrans.PatternScale = 250;
            hatchTrans.EvaluateHatch(false);
            return hatchTrans;
        }

        /// <summary>
        /// 生成 Hatch 变换 From Solid
        /// </summary>
        /// <param name="layerTable"></param>
        /// <param name="ltrNameValid"></param>
        /// <param name="solid2Mat"></param>
        /// <returns></returns>
        private static Hatch Generate_HatchTrans_FromSolid_Struc(LayerTable layerTable, string ltrNameValid, Entity2Matrix solid2Mat)
        {
            // Works like the hatch version but for the single loop ResolverSolid returns. When
            // that loop is empty, the hatch is returned without a loop, layer or pattern.
            Hatch hatchTrans = new Hatch();

            List<Point3d> point3ds_Loop = ResolverSolid.ResolveSolid4Get_VerticesTrans_Loop(solid2Mat);
            if (point3ds_Loop.Count > 0)
            {
                Point2dCollection point2Ds = new Point2dCollection();
                DoubleCollection bulges = new DoubleCollection();
                for (int m = 0; m < point3ds_Loop.Count; m++)
                {
                    point2Ds.Add(new Point2d(point3ds_Loop[m].X, point3ds_Loop[m].Y));
                    bulges.Add(0);
                }
                hatchTrans.AppendLoop(HatchLoopTypes.External, point2Ds, bulges);
                if (layerTable.Has(ltrNameValid))
                {
                    hatchTrans.LayerId = layerTable[ltrNameValid];
                    hatchTrans.SetLayerId(layerTable[ltrNameValid], false);
                }
                hatchTrans.ColorIndex = 256;
                hatchTrans.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31");
                hatchTrans.PatternScale = 250;
                hatchTrans.EvaluateHatch(false);
            }

            return hatchTrans;
        }

        /// <summary>
        /// 生成 Line 变换
        /// </summary>
        /// <param name="layerTable"></param>
        /// <param name="ltrNameValid"></param>
        /// <param name="mat"></param>
        /// <param name="line"></param>
        /// <returns></returns>
        private static Line Generate_LineTrans_Struc(LayerTable layerTable, string ltrNameValid, Matrix3d mat, Line line)
        {
            // The source z is dropped before the matrix is applied, so the matrix acts on the
            // line's plan projection. For example, (0,0,5)-(10,0,5) under a translation of
            // (100,50,0) becomes (100,50,0)-(110,50,0).
            Point3d startP = new Point3d(line.StartPoint.X, line.StartPoint.Y, 0);
            Point3d endP = new Point3d(line.EndPoint.X, line.EndPoint.Y, 0);
            Point3d startTrans = mat * startP;
            Point3d endTrans = mat * endP;

            Line lineTrans = new Line(startTrans, endTrans);
            // Layer and color are set here, but appending to model space is left to the caller.
            if (layerTable.Has(ltrNameValid))
            {
                lineTrans.LayerId = layerTable[ltrNameValid];
                lineTrans.SetLayerId(layerTable[ltrNameValid], false);
            }
            lineTrans.ColorIndex = 256;
            return lineTrans;
        }

        /// <summary>
        /// 生成 Polyline 变换
        /// </summary>
        /// <param name="layerTable"></param>
        /// <param name="ltrNameValid"></param>
        /// <param name="mat"></param>
        /// <param name="poly"></param>
        /// <returns></returns>
        private static Polyline Generate_PolyTrans_Struc(LayerTable layerTable, string ltrNameValid, Matrix3d mat, Polyline poly)
        {
            // Each vertex is flattened to z = 0, mapped, and stored by its X and Y only. Bulges
            // and widths are written as 0, so every segment is straight, and Closed is copied from
            // the source.
            Polyline polyTrans = new Polyline();

            for (int n = 0; n < poly.NumberOfVertices; n++)
            {
                Point3d polyP = poly.GetPoint3dAt(n);
                Point3d polyP3d = new Point3d(polyP.X, polyP.Y, 0);
                Point3d polyPTrans = mat * polyP3d;
                polyTrans.AddVertexAt(n, new Point2d(polyPTrans.X, polyPTrans.Y), 0, 0, 0);
            }
            if (layerTable.Has(ltrNameValid))
            {
                polyTrans.LayerId = layerTable[ltrNameValid];
                polyTrans.SetLayerId(layerTable[ltrNameValid], false);
            }
            polyTrans.ColorIndex = 256;
            polyTrans.Closed = poly.Closed;

            return polyTrans;
        }

        #endregion

        #region -> 绘制自动识别出的轴网与图标验证

        #region -> 轴网、轴标、图标识别验证绘制

        /// <summary>
        /// 绘制轴标对应的轴网线
        /// </summary>
        /// <param name="axLabel2AxLineSeg_Map"></param>
        /// <param name="redrawDwg_FileNameSuffix"></param>
        public static void Redraw_AxLabel2AxLineSeg(Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map, string redrawDwg_FileNameSuffix)
        {
            /// 相同轴标线段过滤
            Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_New = ResolverAxisSetPar.Flt_AxLabel2AxLineSeg_Map_Stri(axLabel2AxLineSeg_Map, ResolverAxisGrid.mSamePoint_NearDis_MaxDisLim_Ax, ResolverAxisGrid.mSameCircle_SmallRadDiff_MaxRadDiffLim_Ax);

            // Only the filtered map is drawn. For each label left in it, a layer of its own holds
            // three entities: a circle of the label's radius at its location, its index text at
            // that height, and the axis line segment it maps to.
            using (Database dbRedraw = new Database(true, false))
            {
                using (Transaction transRedraw = dbRedraw.TransactionManager.StartTransaction())
                {
                    LayerTable ltRedraw = transRedraw.GetObject(dbRedraw.LayerTableId, OpenMode.ForWrite) as LayerTable;
                    BlockTable btRedraw = transRedraw.GetObject(dbRedraw.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msRedraw = transRedraw.GetObject(btRedraw[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    int countLtr = 0;
                    // Layers follow the filtered map's enumeration order.
                    foreach (var item in axLabel2AxLineSeg_Map_New)
                    {
                        LayerTableRecord ltrRedraw = new LayerTableRecord();

                        // For example, the first label "A" gives layer "Ltr0_A", colored 1 because
                        // the color uses the counter after its increment.
                        string ltrName = $"Ltr{countLtr++}_{item.Key.mIndex}";
                        string ltrNameValid = ltrName;
                        if (ltrName.Contains("/") || ltrName.Contains("\\"))
                        {
                            ltrNameValid = ltrName.Replace("/", "-").Replace("\\", "-");
                        }
                        short ci = (short)(countLtr % 255);
                        ltrRedraw.Name = ltrNameValid;
                        ltrRedraw.Color = Color.FromColorIndex(ColorMethod.ByAci, ci);
                        try
                        {
                            ltRedraw.Add(ltrRedraw);
                            transRedraw.AddNewlyCreatedDBObject(ltrRedraw, true);
                        }
                        catch (Exception) { }

                        Circle circle = new Circle(item.Key.mLoc, Vector3d.ZAxis, item.Key.mCircleRadius);
                        // The entities are bound to the new record's ObjectId, which the record
                        // receives when the layer table accepts it above.
                        circle.LayerId = ltrRedraw.ObjectId;
                        circle.SetLayerId(ltrRedraw.ObjectId, false);
                        circle.ColorIndex = 256;

                        DBText dbTxt = new DBText();
                        dbTxt.Position = item.Key.mLoc;
                        dbTxt.TextString = item.Key.mIndex;
                        dbTxt.Height = item.Key.mCircleRadius;
                        dbTxt.LayerId = ltrRedraw.ObjectId;
                        dbTxt.SetLayerId(ltrRedraw.ObjectId, false);
                        dbTxt.ColorIndex = 256;

                        // The axis segment keeps its 3D start and end points unchanged.
                        Line line = new Line(item.Value.StartPoint, item.Value.EndPoint);
                        line.LayerId = ltrRedraw.ObjectId;
                        line.SetLayerId(ltrRedraw.ObjectId, false);
                        line.ColorIndex = 256;

                        // All three entities are appended before any is registered with the
                        // transaction, matching the owner-first order used throughout.
                        msRedraw.AppendEntity(circle);
                        msRedraw.AppendEntity(dbTxt);
                        msRedraw.AppendEntity(line);
                        transRedraw.AddNewlyCreatedDBObject(circle, true);
                        transRedraw.AddNewlyCreatedDBObject(dbTxt, true);
                        transRedraw.AddNewlyCreatedDBObject(line, true);
                    }

                    transRedraw.Commit();
                }

                // Written as RedrawAxis_{suffix}.dwg; a failed save is only logged.
                string saveFilePath = $"{GlobalFixedConfig.mDwg2UgmData_FolderPath}\\RedrawAxis_{redrawDwg_FileNameSuffix}.dwg";
                try
                {
                    dbRedraw.SaveAs(saveFilePath, DwgVersion.AC1032);
                }
                catch (Exception)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"Save failed: {saveFilePath}" });
                }
            }
        }

        /// <summary>
        /// 绘制 Compass 图标
        /// </summary>
        /// <param name="comps"></param>
        /// <param name="redrawDwg_FileNameSuffix"></param>
        public static void Redraw_Compass(List<ResolverCompass> comps, string redrawDwg_FileNameSuffix)
        {
            // comps must be non-null. An empty list still produces an empty drawing file.
            using (Database dbRedraw = new Database(true, false))
            {
                using (Transaction transRedraw = dbRedraw.TransactionManager.StartTransaction())
                {
                    LayerTable ltRedraw = transRedraw.GetObject(dbRedraw.LayerTableId, OpenMode.ForWrite) as LayerTable;
                    BlockTable btRedraw = transRedraw.GetObject(dbRedraw.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msRedraw = transRedraw.GetObject(btRedraw[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    // Each compass gets layer "Ltr{n}", colored (n+10) % 255, so compass 0 is
                    // color 10 and compass 245 wraps to 0.
                    for (int n = 0; n < comps.Count; n++)
                    {
                        LayerTableRecord ltrRedraw = new LayerTableRecord();
                        string ltrName = $"Ltr{n}";
                        string ltrNameValid = ltrName;
                        if (ltrName.Contains("/") || ltrName.Contains("\\"))
                        {
                            ltrNameValid = ltrName.Replace("/", "-").Replace("\\", "-");
                        }
                        short ci = (short)((n + 10) % 255);
                        ltrRedraw.Name = ltrNameValid;
                        ltrRedraw.Color = Color.FromColorIndex(ColorMethod.ByAci, ci);
                        try
                        {
                            ltRedraw.Add(ltrRedraw);
                            transRedraw.AddNewlyCreatedDBObject(ltrRedraw, true);
                        }
                        catch (Exception) { }

                        // The circle copies the recognised compass circle's center and radius.
                        Circle circle = new Circle(comps[n].mCircle.Center, Vector3d.ZAxis, comps[n].mCircle.Radius);
                        circle.LayerId = ltrRedraw.ObjectId;
                        circle.SetLayerId(ltrRedraw.ObjectId, false);
                        circle.ColorIndex = 256;

                        DBText dbTxt = new DBText();
                        dbTxt.Position = comps[n].mText.mLoc;
                        // The recognised text is placed at its own location, with height equal to
                        // the circle radius.
                        dbTxt.TextString = comps[n].mText.mContent;
                        dbTxt.Height = comps[n].mCircle.Radius;
                        dbTxt.LayerId = ltrRedraw.ObjectId;
                        dbTxt.SetLayerId(ltrRedraw.ObjectId, false);
                        dbTxt.ColorIndex = 256;

                        DBText dbTxtAngle = new DBText();
                        dbTxtAngle.Position = comps[n].mCircle.Center;
                        // Only the second item of CalcCompDirAngle's result is shown, formatted to
                        // three decimals, so 1.5708 prints as "1.571", at the circle center and
                        // half the radius high.
                        var angle = comps[n].CalcCompDirAngle();
                        dbTxtAngle.TextString = angle.Item2.ToString("f3");
                        dbTxtAngle.Height = comps[n].mCircle.Radius / 2;
                        dbTxtAngle.LayerId = ltrRedraw.ObjectId;
                        dbTxtAngle.SetLayerId(ltrRedraw.ObjectId, false);
                        dbTxtAngle.ColorIndex = 256;

                        // The direction line copies the recognised segment's endpoints as they
                        // are.
                        Line line = new Line(comps[n].mLineSeg.StartPoint, comps[n].mLineSeg.EndPoint);
                        line.LayerId = ltrRedraw.ObjectId;
                        line.SetLayerId(ltrRedraw.ObjectId, false);
                        line.ColorIndex = 256;

                        msRedraw.AppendEntity(circle);
                        msRedraw.AppendEntity(dbTxt);
                        msRedraw.AppendEntity(dbTxtAngle);
                        msRedraw.AppendEntity(line);
                        transRedraw.AddNewlyCreatedDBObject(circle, true);
                        transRedraw.AddNewlyCreatedDBObject(dbTxt, true);
                        transRedraw.AddNewlyCreatedDBObject(dbTxtAngle, true);
                        transRedraw.AddNewlyCreatedDBObject(line, true);
                    }

                    transRedraw.Commit();
                }

                // Written as RedrawComp_{suffix}.dwg; a failed save is only logged.
                string saveFilePath = $"{GlobalFixedConfig.mDwg2UgmData_FolderPath}\\RedrawComp_{redrawDwg_FileNameSuffix}.dwg";
                try
                {
                    dbRedraw.SaveAs(saveFilePath, DwgVersion.AC1032);
                }
                catch (Exception)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", $"Save failed: {saveFilePath}" });
                }
            }
        }

        #endregion

        #endregion
    }
}
