/*
 * Merges several storey model documents, read from JSON or gzip-compressed JSON, into a deep copy
 * of the first one, which serves as the base storey (storey 0). MergeAllUgms2UgmNew1st runs a
 * fixed sequence of steps. First, each later storey is aligned to the base by moving the centre of
 * its MainWall line extent onto the base centre. Its spatiallivingroom polygons become
 * SpatialRegion objects, overlapping translated regions are clustered into rectangular projection
 * regions stored as storey 0, and each scan station lying inside a region is attached to the first
 * region that contains it. The doors, windows, lines, points and materials reachable from those
 * stations are then copied in with translated coordinates and base layer ids, and stations are
 * merged per room (masonry then plaster) and per overlapping region (concrete). The instance
 * fields carry results between these steps, which must run in this order because later steps index
 * maps by storey numbers that earlier steps create.
 */
using System;
using System.IO;
using System.Security.AccessControl;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using GCConst = Gssoft.Gscad.Constants;
using GCDatabaseServices = Gssoft.Gscad.DatabaseServices;
using GCRuntime = Gssoft.Gscad.Runtime;
using GCEditorInput = Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.DatabaseServices;
using System.Collections.Generic;
using Gssoft.Gscad.Geometry;
using static System.Math;
using Encap4Pcta;
using Dwg2Ugm.Src.Support;
using Gssoft.Gscad.Runtime;
using System.Windows.Forms;

namespace Dwg2Ugm.Src.OperateUgm
{
    /// <summary>
    /// Holds the intermediate state of one merge run; every map is filled with Dictionary.Add, so
    /// running MergeAllUgms2UgmNew1st a second time on the same instance throws on the first
    /// duplicate storey key, and a fresh instance is needed per run.
    /// </summary>
    public class UgmsCombiner
    {
        /// <summary>
        /// Parsed documents in input-file order; the list index is the storey number used as the
        /// key in every map below, and index 0 is the base document that receives all copies.
        /// </summary>
        public List<JObject> mAllStoreyUgms;
        /// <summary>
        /// Storey number to (box of MainWall line endpoints, centre of that box); entry 0 is the
        /// reference centre, and for storey s the translation into base coordinates is centre[0]
        /// minus centre[s].
        /// </summary>
        public Dictionary<int, (BBox, Point)> mStorey2BBoxMap;
        /// <summary>
        /// For storeys 1 and up, the regions read from that storey's spatiallivingroom nodes; entry
        /// 0 holds the projection rectangles built by clustering those regions. Each region's
        /// mModStations4Merge list is filled later by the station-assignment step.
        /// </summary>
        public Dictionary<int, List<SpatialRegion>> mStorey2SpatialRegionsMap;
        /// <summary>
        /// Storey number to the original ids of stations that were placed in some region; only the
        /// storey 0 list is used, to delete those stations from the output copy.
        /// </summary>
        public Dictionary<int, List<string>> mStorey2StationIdsOri4DelMap;
        /// <summary>
        /// Output of both station-merge passes, masonry-plaster groups first and then concrete
        /// groups, appended to the output scanstation array.
        /// </summary>
        public List<JObject> mAllStationsMerged4Copy;
        /// <summary>
        /// Only storeys 1 and up that have at least one assigned station get an entry in this map
        /// and the four maps below, so a storey without stations is simply absent rather than
        /// mapped to an empty list.
        /// </summary>
        public Dictionary<int, List<JObject>> mStorey2ModDoors4CopyMap;
        public Dictionary<int, List<JObject>> mStorey2ModWindows4CopyMap;
        public Dictionary<int, List<JObject>> mStorey2ModLines4CopyMap;
        public Dictionary<int, List<JObject>> mStorey2ModPoints4CopyMap;
        /// <summary>
        /// Materials are copied without any change to their content, unlike points, which are
        /// translated.
        /// </summary>
        public Dictionary<int, List<JObject>> mStorey2ModMaterials4CopyMap;
        /// <summary>
        /// Name of the layer whose lines define each storey's box and centre for alignment;
        /// changing it changes the translation applied to every upper storey.
        /// </summary>
        public static string mGivenLayerName4AlignCoor;
        /// <summary>
        /// Size tolerance read only by IsBBoxAnastomotic; 2.0 * 50 gives 100 units of allowed
        /// difference in width and in height.
        /// </summary>
        public static double mBBoxWidth_MinOffsetLim;

        static UgmsCombiner()
        {
            // Static, so the value is shared by every instance and by the static helpers that read
            // it.
            mGivenLayerName4AlignCoor = "MainWall";
            mBBoxWidth_MinOffsetLim = 2.0 * 50;
        }

        /// <summary>
        /// All collections start empty so the merge steps can call Add and ContainsKey without null
        /// checks.
        /// </summary>
        public UgmsCombiner()
        {
            mAllStoreyUgms = new List<JObject>();
            mStorey2BBoxMap = new Dictionary<int, (BBox, Point)>();
            mStorey2SpatialRegionsMap = new Dictionary<int, List<SpatialRegion>>();
            mStorey2StationIdsOri4DelMap = new Dictionary<int, List<string>>();
            mAllStationsMerged4Copy = new List<JObject>();
            mStorey2ModDoors4CopyMap = new Dictionary<int, List<JObject>>();
            mStorey2ModWindows4CopyMap = new Dictionary<int, List<JObject>>();
            mStorey2ModLines4CopyMap = new Dictionary<int, List<JObject>>();
            mStorey2ModPoints4CopyMap = new Dictionary<int, List<JObject>>();
            mStorey2ModMaterials4CopyMap = new Dictionary<int, List<JObject>>();   
        }

        /// <summary>
        /// Registered with the host CAD as the command TestMU; it runs a merge over three fixed
        /// gzip inputs and then redraws the results from the instance's maps for inspection.
        /// </summary>
        [GCRuntime.CommandMethod("TestMU")]
        public static void TestMergeUgmsFunc()
        {
            // The order of these paths fixes the storey numbers: the first becomes storey 0, the
            // base that all other storeys are aligned to and merged into.
            List<string> allUgmJson_FilePaths = new List<string>();
            allUgmJson_FilePaths.Add("C:\\Users\\Administrator\\Desktop\\1st.json.gz");
            allUgmJson_FilePaths.Add("C:\\Users\\Administrator\\Desktop\\2nd.json.gz");
            allUgmJson_FilePaths.Add("C:\\Users\\Administrator\\Desktop\\3rd.json.gz");
            // The merge writes this path uncompressed and then a second file with ".gz" appended
            // to it.
            string output_FilePath = "C:\\Users\\Administrator\\Desktop\\1st_new.json";

            // A new instance is required because the merge fills its maps with Add.
            UgmsCombiner ugmsCombiner = new UgmsCombiner();
            bool bRet = ugmsCombiner.MergeAllUgms2UgmNew1st(allUgmJson_FilePaths, output_FilePath);

            // The redraw prefix is the first input's file name cut at its first dot, so a name
            // such as a.json.gz gives a; a name with no dot makes IndexOf return -1 and Substring
            // throw.
            string dwgNameOri = Path.GetFileName(allUgmJson_FilePaths[0]);
            string postfix = dwgNameOri.Substring(0, dwgNameOri.IndexOf("."));
            // The prefix and this timestamp are joined with an underscore to name the redraw
            // outputs.
            string tmpDateTimeStr = DateTime.Now.ToString("yyyyMMdd-HHmmss");
            string fileNamePostfix = string.Format("{0}_{1}", postfix, tmpDateTimeStr);
            // Reads mAllStoreyUgms[0], which still holds the unmodified base document because the
            // merge edits only a deep clone of it.
            SupportRedraw.RedrawBBoxSpResStationsRooms(ugmsCombiner.mStorey2BBoxMap, ugmsCombiner.mStorey2SpatialRegionsMap, ugmsCombiner.mAllStoreyUgms[0], fileNamePostfix);
            // Draws, per storey, the regions together with the door, window, line and point copies
            // chosen for that storey.
            SupportRedraw.RedrawStationsBims(ugmsCombiner.mStorey2SpatialRegionsMap, 
                ugmsCombiner.mStorey2ModDoors4CopyMap, 
                ugmsCombiner.mStorey2ModWindows4CopyMap, 
                ugmsCombiner.mStorey2ModLines4CopyMap, 
                ugmsCombiner.mStorey2ModPoints4CopyMap, 
                fileNamePostfix);
        }

        /// <summary>
        /// Drives the whole merge and returns true on every path that does not throw; the output
        /// files are written only when the base document has both "layer" and "scanstation" keys.
        /// </summary>
        public bool MergeAllUgms2UgmNew1st(List<string> allUgmJson_FilePaths, string output_FilePath)
        {
            // Files whose extension is neither ".gz" nor ".json", and files with empty text, are
            // skipped without a placeholder, which shifts the storey number of every later file
            // down by one.
            mAllStoreyUgms = ReadAllUgmJson(allUgmJson_FilePaths);
            // Must run before the next call, which reads storey2BBoxMap and
            // storey2SpatialRegionsMap for every storey number, including the storey 0 projection
            // entry this call adds last.
            GetStorey2SpatialRegionsMapAndStorey2BBoxMap(mAllStoreyUgms, ref mStorey2SpatialRegionsMap, ref mStorey2BBoxMap);
            // After this call each region's mModStations4Merge holds the cloned and, for upper
            // storeys, translated stations that the copy steps below start from.
            SetSpatialRegion2ModStations4MergeMapAndGetStorey2StationIdsOri4DelMap(mAllStoreyUgms, mStorey2BBoxMap, ref mStorey2SpatialRegionsMap, ref mStorey2StationIdsOri4DelMap);
            JObject ugm1st_JObj = mAllStoreyUgms[0];
            if (ugm1st_JObj != null && ugm1st_JObj.ContainsKey("layer") && ugm1st_JObj.ContainsKey("scanstation"))
            {
                JArray layers_JArr_1st = (JArray)ugm1st_JObj["layer"];
                JArray stations_JArr_1st = (JArray)ugm1st_JObj["scanstation"];
                // Counts the base storey's masonry-plaster stations per room;
                // MergeStationsInOneRoom_MasonryPlaster uses the count to number the merged
                // station of each room.
                Dictionary<string, List<string>> roomId2StationIdsOriMap_1st = InitRoomId2StationIdsOriMap_1st(stations_JArr_1st);
                // Starts at 1 because the base storey's own elements are already present in the
                // clone made below and need no copying.
                for (int storey = 1; storey < mAllStoreyUgms.Count; storey++)
                {
                    int iStorey = storey;
                    // Same vector as in GetStorey2SpatialRegionsMapAndStorey2BBoxMap. Taking
                    // Subtract as base centre minus current centre, centres (100, 50) and (30, 20)
                    // give (70, 30), so a point at (30, 20) on this storey lands on (100, 50).
                    Vector center1stStorey2CurStorey_TransVec = mStorey2BBoxMap[0].Item2.Subtract(mStorey2BBoxMap[storey].Item2);
                    JObject ugm_JObj = mAllStoreyUgms[storey];
                    // A storey missing any of the five arrays contributes no elements, although
                    // its stations still take part in the station merges below.
                    if (ugm_JObj != null && ugm_JObj.ContainsKey("door") && ugm_JObj.ContainsKey("window") && ugm_JObj.ContainsKey("line") && ugm_JObj.ContainsKey("point") && ugm_JObj.ContainsKey("rendermaterial"))
                    {
                        JArray doors_JArr_CurStorey = (JArray)ugm_JObj["door"];
                        JArray windows_JArr_CurStorey = (JArray)ugm_JObj["window"];
                        JArray lines_JArr_CurStorey = (JArray)ugm_JObj["line"];
                        JArray points_JArr_CurStorey = (JArray)ugm_JObj["point"];
                        JArray materials_JArr_CurStorey = (JArray)ugm_JObj["rendermaterial"];
                        // Collects the stations of all this storey's regions in region order;
                        // these are the same JObject instances held by the regions, not copies.
                        List<JObject> modStations4Merge_CurStorey = ExtractModStations4MergeFromSpatialRegions_CurStorey(mStorey2SpatialRegionsMap[iStorey]);
                        if (modStations4Merge_CurStorey.Count > 0)
                        {
                            // Doors and windows are chosen first because the line, point and
                            // material selections below also follow the line and point ids stored
                            // inside the chosen doors and windows.
                            List<JObject> modDoors4Copy_CurStorey = GetModDoors4Copy_CurStorey(modStations4Merge_CurStorey, doors_JArr_CurStorey);
                            mStorey2ModDoors4CopyMap.Add(iStorey, modDoors4Copy_CurStorey);
                            List<JObject> modWindows4Copy_CurStorey = GetModWindows4Copy_CurStorey(modStations4Merge_CurStorey, windows_JArr_CurStorey);
                            mStorey2ModWindows4CopyMap.Add(iStorey, modWindows4Copy_CurStorey);
                            // Lines are relabelled with the base document's layer ids, looked up
                            // by name in layers_JArr_1st, and tagged with iStorey.
                            List<JObject> modLines4Copy_CurStorey = GetModLines4Copy_CurStorey(modStations4Merge_CurStorey, modDoors4Copy_CurStorey, modWindows4Copy_CurStorey, lines_JArr_CurStorey, layers_JArr_1st, iStorey);
                            mStorey2ModLines4CopyMap.Add(iStorey, modLines4Copy_CurStorey);
                            // Points are the only elements carrying coordinates (lines refer to
                            // them by id), so the translation is applied here alone.
                            List<JObject> modPoints4Copy_CurStorey = GetModPoints4Copy_CurStorey(modLines4Copy_CurStorey, modDoors4Copy_CurStorey, modWindows4Copy_CurStorey, points_JArr_CurStorey, center1stStorey2CurStorey_TransVec);
                            mStorey2ModPoints4CopyMap.Add(iStorey, modPoints4Copy_CurStorey);
                            // Material ids come from the lines, doors and windows already
                            // selected, so it must run after them.
                            List<JObject> modMaterials4Copy_CurStorey = GetModMaterials4Copy_CurStorey(modLines4Copy_CurStorey, modDoors4Copy_CurStorey, modWindows4Copy_CurStorey, materials_JArr_CurStorey);
                            mStorey2ModMaterials4CopyMap.Add(iStorey, modMaterials4Copy_CurStorey);
                        }
                    }
                }

                // Groups masonry-plaster stations of every storey, the base included, by their
                // room value.
                List<JObject> modStations_merged_MasonryPlaster_CurStorey = MergeStationsInOneRoom_MasonryPlaster(mStorey2SpatialRegionsMap, roomId2StationIdsOriMap_1st);
                // Groups concrete stations of each projection region with those of overlapping
                // upper-storey regions.
                List<JObject> modStations_merged_Concrete_CurStorey = MergeStationsInIntersectSpRe_Concrete(mStorey2SpatialRegionsMap);
                mAllStationsMerged4Copy.AddRange(modStations_merged_MasonryPlaster_CurStorey);
                mAllStationsMerged4Copy.AddRange(modStations_merged_Concrete_CurStorey);
                // Deep clone keeps mAllStoreyUgms[0] unchanged for the redraw, which still reads
                // the original base document.
                JObject ugmNew_JObj_1st = (JObject)mAllStoreyUgms[0].DeepClone();
                // Only base-storey ids are removed, because stations from other storeys were never
                // in the clone; those ids are replaced by the merged stations, which include the
                // base stations' clones.
                UpdateUgmStations(ugmNew_JObj_1st, mStorey2StationIdsOri4DelMap.ContainsKey(0) ? mStorey2StationIdsOri4DelMap[0] : new List<string>(), mAllStationsMerged4Copy);
                // Each target array must already exist in the base document; Add2UgmFromDic casts
                // ugmNew_JObj_1st[which] to JArray, so a missing key gives null and the first Add
                // fails with an exception.
                Add2UgmFromDic(ugmNew_JObj_1st, "door", mStorey2ModDoors4CopyMap);
                Add2UgmFromDic(ugmNew_JObj_1st, "window", mStorey2ModWindows4CopyMap);
                Add2UgmFromDic(ugmNew_JObj_1st, "line", mStorey2ModLines4CopyMap);
                Add2UgmFromDic(ugmNew_JObj_1st, "point", mStorey2ModPoints4CopyMap);
                Add2UgmFromDic(ugmNew_JObj_1st, "rendermaterial", mStorey2ModMaterials4CopyMap);
                // Appends every region of every storey, projection rectangles included, as new
                // spatiallivingroom nodes under elements.nodes of the clone.
                MergeSpatialLivingRooms2UgmNew1st(mStorey2SpatialRegionsMap, ugmNew_JObj_1st);
                // The uncompressed file is written first and then compressed to a sibling path
                // with ".gz" appended.
                WriteUgm2Json(output_FilePath, ugmNew_JObj_1st);
                Compressor.CompressGZip(output_FilePath, string.Format("{0}.gz", output_FilePath));
            }
            return true;
        }

        /// <summary>从指定SpatialRegion中提取mModStations4Merge</summary>
        /// <param name="spatialRegions_CurStorey">指定SpatialRegion</param>
        /// <returns>提取mModStations4Merge</returns>
        public static List<JObject> ExtractModStations4MergeFromSpatialRegions_CurStorey(List<SpatialRegion> spatialRegions_CurStorey)
        {
            // Flattens the per-region station lists in region order then list order; a null region
            // list gives an empty result rather than an exception.
            List<JObject> modStations4Merge = new List<JObject>();
            if (spatialRegions_CurStorey != null)
            {
                for (int i = 0; i < spatialRegions_CurStorey.Count; i++)
                {
                    for (int j = 0; j < spatialRegions_CurStorey[i].mModStations4Merge.Count; j++)
                    {
                        JObject modStation = spatialRegions_CurStorey[i].mModStations4Merge[j];
                        modStations4Merge.Add(modStation);
                    }
                }
            }
            return modStations4Merge;
        }

        /// <summary>获取给定DoorId对应的Door元素</summary>
        /// <param name="doorId">给定DoorId</param>
        /// <param name="doors_JArr">给定Ugm中Door元素</param>
        /// <returns>Door元素</returns>
        public static JObject GetDoorByDoorId(string doorId, JArray doors_JArr)
        {
            // Linear scan comparing the string form of each "id"; the first match wins, and the
            // original element is returned, so callers DeepClone it before changing any property.
            JObject door = null;
            if (doorId != null && doors_JArr != null)
            {
                for (int i = 0; i < doors_JArr.Count; i++)
                {
                    JObject tmpDoor = (JObject)doors_JArr[i];
                    if (tmpDoor != null && tmpDoor.ContainsKey("id"))
                    {
                        if (tmpDoor["id"].ToString() == doorId)
                        {
                            door = tmpDoor;
                            break;
                        }
                    }
                }
            }
            return door;
        }

        /// <summary>获取给定WindowId对应的Window元素</summary>
        /// <param name="windowId">给定WindowId</param>
        /// <param name="windows_JArr">给定Ugm中Window元素</param>
        /// <returns>Window元素</returns>
        public static JObject GetWindowByWindowId(string windowId, JArray windows_JArr)
        {
            // Same scan as GetDoorByDoorId; an id held as a number matches its string form, e.g.
            // 12 matches "12".
            JObject window = null;
            if (windowId != null && windows_JArr != null)
            {
                for (int i = 0; i < windows_JArr.Count; i++)
                {
                    JObject tmpWindow = (JObject)windows_JArr[i];
                    if (tmpWindow != null && tmpWindow.ContainsKey("id"))
                    {
                        if (tmpWindow["id"].ToString() == windowId)
                        {
                            window = tmpWindow;
                            break;
                        }
                    }
                }
            }
            return window;
        }

        /// <summary>获取给定lineId对应的Line元素</summary>
        /// <param name="lineId">给定lineId</param>
        /// <param name="lines_JArr">给定Ugm中Line元素</param>
        /// <returns>Line元素</returns>
        public static JObject GetLineByLineId(string lineId, JArray lines_JArr)
        {
            // Every referenced line id triggers one full scan of the array, so the cost grows with
            // references times lines; null when no entry has the id.
            JObject line = null;
            if (lineId != null && lines_JArr != null)
            {
                for (int i = 0; i < lines_JArr.Count; i++)
                {
                    JObject tmpLine = (JObject)lines_JArr[i];
                    if (tmpLine != null && tmpLine.ContainsKey("id"))
                    {
                        if (tmpLine["id"].ToString() == lineId)
                        {
                            line = tmpLine;
                            break;
                        }
                    }
                }
            }
            return line;
        }

        /// <summary>获取给定pointId对应的Point元素</summary>
        /// <param name="pointId">给定pointId</param>
        /// <param name="points_JArr">给定Ugm中Point元素</param>
        /// <returns>Point元素</returns>
        public static JObject GetPointByPointId(string pointId, JArray points_JArr)
        {
            // Used both to gather copies and to compute storey boxes; entries without "id" are
            // passed over rather than causing an error.
            JObject point = null;
            if (pointId != null && points_JArr != null)
            {
                for (int i = 0; i < points_JArr.Count; i++)
                {
                    JObject tmpPoint = (JObject)points_JArr[i];
                    if (tmpPoint != null && tmpPoint.ContainsKey("id"))
                    {
                        if (tmpPoint["id"].ToString() == pointId)
                        {
                            point = tmpPoint;
                            break;
                        }
                    }
                }
            }
            return point;
        }

        /// <summary>获取给定materialId对应的Material元素</summary>
        /// <param name="materialId">给定materialId</param>
        /// <param name="materials_JArr">给定Ugm中Material元素</param>
        /// <returns>Material元素</returns>
        public static JObject GetMaterialByMaterialId(string materialId, JArray materials_JArr)
        {
            // Returns null for an unknown id, which callers treat as skip without adding the id to
            // their dedupe set.
            JObject material = null;
            if (materialId != null && materials_JArr != null)
            {
                for (int i = 0; i < materials_JArr.Count; i++)
                {
                    JObject tmpMatrial = (JObject)materials_JArr[i];
                    if (tmpMatrial != null && tmpMatrial.ContainsKey("id"))
                    {
                        if (tmpMatrial["id"].ToString() == materialId)
                        {
                            material = tmpMatrial;
                            break;
                        }
                    }
                }
            }
            return material;
        }

        /// <summary>初始化Dictionary(鍵值對为RoomId对应该Room中stationIds_ori，只处理1st层楼)</summary>
        /// <param name="stations_JArr_1st">1st层楼Ugm中所有Station</param>
        /// <returns>Dictionary(roomId,stationIds)</returns>
        public static Dictionary<string, List<string>> InitRoomId2StationIdsOriMap_1st(JArray stations_JArr_1st)
        {
            // Only stations whose stage array is exactly ["masonry", "plaster"] in that order are
            // counted. For example, stations A and B in room R1 give R1 mapped to [A, B], so the
            // merged station of R1 is later numbered with 2 + 1.
            Dictionary<string, List<string>> roomId2StationIdsOriMap_1st = new Dictionary<string, List<string>>();
            if (stations_JArr_1st != null)
            {
                for (int i = 0; i < stations_JArr_1st.Count; i++)
                {
                    JObject station_JObj = (JObject)stations_JArr_1st[i];
                    if (station_JObj != null && station_JObj.ContainsKey("stage") && station_JObj.ContainsKey("room") && station_JObj.ContainsKey("id"))
                    {
                        JArray stage_JArr = (JArray)station_JObj["stage"];
                        JValue room_JVal = (JValue)station_JObj["room"];
                        JValue id_JVal = (JValue)station_JObj["id"];
                        // A stage array with extra entries, other order or only one value leaves
                        // the station out of the count.
                        if (stage_JArr.Count == 2 && stage_JArr[0].ToString() == "masonry" && stage_JArr[1].ToString() == "plaster")
                        {
                            string roomId = room_JVal.ToString();
                            string stationId = id_JVal.ToString();
                            // The list is created on the first station of a room, so every room
                            // key present has at least one id.
                            if (!roomId2StationIdsOriMap_1st.ContainsKey(roomId)) { roomId2StationIdsOriMap_1st.Add(roomId, new List<string>()); }
                            roomId2StationIdsOriMap_1st[roomId].Add(stationId);
                        }
                    }
                }
            }
            return roomId2StationIdsOriMap_1st;
        }

        /// <summary>获得存储每层楼SpatialRegion的Dictionary</summary>
        /// <param name="allStoreyUgms">所有层楼Ugm</param>
        /// <param name="storey2SpatialRegionsMap">每层楼SpatialRegions的Dictionary</param>
        /// <param name="storey2BBoxMap">每层楼BBox和中心点Dictionary</param>
        public static void GetStorey2SpatialRegionsMapAndStorey2BBoxMap(List<JObject> allStoreyUgms, 
            ref Dictionary<int, List<SpatialRegion>> storey2SpatialRegionsMap, ref Dictionary<int, (BBox, Point)> storey2BBoxMap)
        {
            // Collects regions of storeys 1 and up, in storey order then node order; these are the
            // inputs to the clustering below.
            List<SpatialRegion> all_SpatialRegions_Ori = new List<SpatialRegion>();
            // The base storey receives only its box and centre here; its region entry is the
            // projection list added at the very end of this method.
            JObject ugm1st_JObj = allStoreyUgms[0];
            if (ugm1st_JObj != null)
            {
                // The base box comes from the lines on mGivenLayerName4AlignCoor, and its centre
                // is the target every other storey is moved onto.
                BBox bBox4Stor_1st = CalcBBoxOfLinesOnGivenLayerName(mGivenLayerName4AlignCoor, ugm1st_JObj);
                Point center4Storey_1st = GeometrySupporter.GetCenterOfBBox(bBox4Stor_1st);
                storey2BBoxMap.Add(0, (bBox4Stor_1st, center4Storey_1st));
                for (int storey = 1; storey < allStoreyUgms.Count; storey++)
                {
                    JObject ugm_JObj = allStoreyUgms[storey];
                    if (ugm_JObj != null)
                    {
                        BBox bBox4Stor = CalcBBoxOfLinesOnGivenLayerName(mGivenLayerName4AlignCoor, ugm_JObj);
                        Point center4Storey = GeometrySupporter.GetCenterOfBBox(bBox4Stor);
                        storey2BBoxMap.Add(storey, (bBox4Stor, center4Storey));
                        // Vector that moves this storey's centre onto the base centre; the region
                        // vertices are kept both untranslated and translated.
                        Vector center1stStorey2CurStorey_TransVec = center4Storey_1st.Subtract(center4Storey);
                        List<SpatialRegion> spatialRegions_CurStorey = GetSpatialRegions_CurStorey(ugm_JObj, center1stStorey2CurStorey_TransVec);
                        // Key storey is added once per non-null document, so a storey number may
                        // only appear here once.
                        storey2SpatialRegionsMap.Add(storey, spatialRegions_CurStorey);
                        all_SpatialRegions_Ori.AddRange(spatialRegions_CurStorey);
                    }
                }
            }
            // Parallel flags to all_SpatialRegions_Ori marking which regions already belong to a
            // cluster.
            List<bool> usedFlag = new List<bool>();
            for (int i = 0; i < all_SpatialRegions_Ori.Count; i++)
            {
                usedFlag.Add(false);
            }
            // Cluster map from a merged box to the indexes of its member regions; the key is
            // replaced whenever the box grows.
            Dictionary<BBox, List<int>> mergedBBox2SpatialRegionsIdxsMap = new Dictionary<BBox, List<int>>();
            // Each pass marks exactly one region as used, either by seeding a new cluster or by
            // joining an existing one, so the loop ends after as many passes as there are regions;
            // zero regions skip it.
            while (!AllUsed(usedFlag))
            {
                BBox mergedBBoxIntersectFound = null;
                int firstIntersectSpatialRegionIdx = -1;
                // Looks for the first cluster, in dictionary order, that has any unused region
                // whose translated box intersects it; both loops stop at the first hit.
                foreach (KeyValuePair<BBox, List<int>> kvp1 in mergedBBox2SpatialRegionsIdxsMap)
                {
                    for (int i = 0; i < all_SpatialRegions_Ori.Count; i++)
                    {
                        if (!usedFlag[i])
                        {
                            if (GeometrySupporter.RectsHaveIntersection(kvp1.Key, all_SpatialRegions_Ori[i].mBBoxTrans))
                            {
                                mergedBBoxIntersectFound = kvp1.Key;
                                firstIntersectSpatialRegionIdx = i;
                                break;
                            }
                        }
                    }
                    if (mergedBBoxIntersectFound != null && firstIntersectSpatialRegionIdx != -1)
                    {
                        break;
                    }
                }
                // No unused region touches any cluster, so the first unused region starts a new
                // cluster with a copy of its own box.
                if (mergedBBoxIntersectFound == null && firstIntersectSpatialRegionIdx == -1)
                {
                    for (int i = 0; i < all_SpatialRegions_Ori.Count; i++)
                    {
                        if (!usedFlag[i])
                        {
                            mergedBBox2SpatialRegionsIdxsMap.Add(new BBox(all_SpatialRegions_Ori[i].mBBoxTrans), new List<int>() { i });
                            usedFlag[i] = true;
                            break;
                        }
                    }
                }
                else
                {
                    // The region joins the cluster. Example: cluster [0,10]x[0,10] and region
                    // [5,15]x[0,10] give [0,15]x[0,10] with both indexes; a later region
                    // [20,30]x[0,10] touches neither and seeds its own cluster.
                    BBox mergedBBoxNew = GeometrySupporter.CalcBBoxUnionFromBBoxs(mergedBBoxIntersectFound, all_SpatialRegions_Ori[firstIntersectSpatialRegionIdx].mBBoxTrans);
                    List<int> srIdxsOld = mergedBBox2SpatialRegionsIdxsMap[mergedBBoxIntersectFound];
                    List<int> srIdxsNew = new List<int>();
                    srIdxsNew.AddRange(srIdxsOld);
                    srIdxsNew.Add(firstIntersectSpatialRegionIdx);
                    // The grown box is added under a new key and the old key is removed after the
                    // foreach has ended, so the dictionary is not changed while being enumerated.
                    // Two clusters that come to overlap only after growing are not joined to each
                    // other.
                    mergedBBox2SpatialRegionsIdxsMap.Add(mergedBBoxNew, srIdxsNew);
                    mergedBBox2SpatialRegionsIdxsMap.Remove(mergedBBoxIntersectFound);
                    usedFlag[firstIntersectSpatialRegionIdx] = true;
                }
            }
            // Each cluster becomes one rectangular region in base coordinates.
            List<SpatialRegion> spatialRegions_Projection = new List<SpatialRegion>();
            foreach (KeyValuePair<BBox, List<int>> kvp1 in mergedBBox2SpatialRegionsIdxsMap)
            {
                List<Point> mergedBBoxTrans_BoundingPoints = new List<Point>();
                // Five corners, the first repeated at the end, describe a closed rectangle; the
                // same list serves as both the original and the translated vertices, since the box
                // is already in base coordinates.
                mergedBBoxTrans_BoundingPoints.Add(new Point(kvp1.Key.mMin.mX, kvp1.Key.mMin.mY, 0.0));
                mergedBBoxTrans_BoundingPoints.Add(new Point(kvp1.Key.mMin.mX, kvp1.Key.mMax.mY, 0.0));
                mergedBBoxTrans_BoundingPoints.Add(new Point(kvp1.Key.mMax.mX, kvp1.Key.mMax.mY, 0.0));
                mergedBBoxTrans_BoundingPoints.Add(new Point(kvp1.Key.mMax.mX, kvp1.Key.mMin.mY, 0.0));
                mergedBBoxTrans_BoundingPoints.Add(new Point(kvp1.Key.mMin.mX, kvp1.Key.mMin.mY, 0.0));
                // The id lists the member region ids in join order, e.g. members r1 and r2 give
                // projection_r1_r2.
                string newSpReId = "projection";
                for (int i = 0; i < kvp1.Value.Count; i++)
                {
                    newSpReId += string.Format("_{0}", all_SpatialRegions_Ori[kvp1.Value[i]].mSpReId);
                }
                spatialRegions_Projection.Add(new SpatialRegion(newSpReId, mergedBBoxTrans_BoundingPoints, mergedBBoxTrans_BoundingPoints));
            }
            // Storey 0 holds the projections; station assignment and the concrete merge treat them
            // as the base storey's regions.
            storey2SpatialRegionsMap.Add(0, spatialRegions_Projection);
        }

        /// <summary>所有SpatialRegion均被使用</summary>
        /// <param name="usedFlag">所有SpatialRegion是否被使用</param>
        /// <returns>所有SpatialRegion是否被使用</returns>
        public static bool AllUsed(List<bool> usedFlag)
        {
            // Returns true for an empty list, which lets the clustering loop be skipped when there
            // are no regions.
            bool allUsed = true;
            for (int i = 0; i < usedFlag.Count; i++)
            {
                if (!usedFlag[i]) { allUsed = false; break; }
            }
            return allUsed;
        }

        /// <summary>计算给定层楼的所有SpatialRegion并转到给定BBox</summary>
        /// <param name="ugm_JObj_CurStorey">给定层楼Ugm</param>
        /// <param name="transVec">平移向量</param>
        /// <returns>给定层楼的所有SpatialRegion</returns>
        public static List<SpatialRegion> GetSpatialRegions_CurStorey(JObject ugm_JObj_CurStorey, Vector transVec)
        {
            // Builds one region per spatiallivingroom node, keeping untranslated vertices next to
            // vertices moved by transVec. For example, vertex [2, 3, 5] with vector (70, 30) gives
            // original (2, 3, 0) and translated (72, 33, 0); the z value is dropped.
            List<SpatialRegion> spatialRegions_CurStorey = new List<SpatialRegion>();
            if (ugm_JObj_CurStorey != null && transVec != null)
            {
                if (ugm_JObj_CurStorey.ContainsKey("elements"))
                {
                    JObject elements_JObj = (JObject)ugm_JObj_CurStorey["elements"];
                    if (elements_JObj != null)
                    {
                        if (elements_JObj.ContainsKey("nodes"))
                        {
                            JArray nodes_JArr = (JArray)elements_JObj["nodes"];
                            if (nodes_JArr != null)
                            {
                                for (int i = 0; i < nodes_JArr.Count; i++)
                                {
                                    JObject node_JObj = (JObject)nodes_JArr[i];
                                    // Nodes lacking any of definition, id or vertices, or whose
                                    // definition is not exactly "spatiallivingroom", are ignored.
                                    if (node_JObj != null && node_JObj.ContainsKey("definition") && node_JObj.ContainsKey("id") && node_JObj.ContainsKey("vertices")
                                        && node_JObj["definition"] != null && node_JObj["id"] != null && node_JObj["vertices"] != null
                                        && node_JObj["definition"].ToString() == "spatiallivingroom")
                                    {
                                        string spReId = node_JObj["id"].ToString();
                                        JArray vertices_rm_JArr = (JArray)node_JObj["vertices"];
                                        List<Point> spReBoundingPointCoords_rmOri = new List<Point>();
                                        List<Point> spReBoundingPointCoords_rm = new List<Point>();
                                        for (int j = 0; j < vertices_rm_JArr.Count; j++)
                                        {
                                            JArray xyArr = (JArray)vertices_rm_JArr[j];
                                            // Only three-value vertices are read; entries of other
                                            // lengths are skipped without notice, which can leave
                                            // a region with fewer vertices than the node lists.
                                            if (xyArr != null && xyArr.Count == 3)
                                            {
                                                // The values are parsed from their string form, so
                                                // non-numeric text makes double.Parse throw.
                                                double x = double.Parse(xyArr[0].ToString());
                                                double y = double.Parse(xyArr[1].ToString());
                                                double z = 0.0;
                                                Point pointOri = new Point(x, y, z);
                                                Point pointTransed = pointOri.Plus(transVec);
                                                spReBoundingPointCoords_rmOri.Add(pointOri);
                                                spReBoundingPointCoords_rm.Add(pointTransed);
                                            }
                                        }
                                        // When two nodes share an id, only the first becomes a
                                        // region.
                                        if (-1 == SearchSpatialRegionBySpReId(spReId, spatialRegions_CurStorey))
                                        {
                                            spatialRegions_CurStorey.Add(new SpatialRegion(spReId, spReBoundingPointCoords_rmOri, spReBoundingPointCoords_rm));
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return spatialRegions_CurStorey;
        }

        /// <summary>寻找具有给定SpReId的SpatialRegion</summary>
        /// <param name="spReId">给定SpReId</param>
        /// <param name="spatialRegions">所有存在SpatialRegion</param>
        /// <returns>索引</returns>
        public static int SearchSpatialRegionBySpReId(string spReId, List<SpatialRegion> spatialRegions)
        {
            int idx = -1;
            if (spReId != null && spatialRegions != null)
            {
                for (int i = 0; i < spatialRegions.Count; i++)
                {
                    if (spatialRegions[i].mSpReId == spReId)
                    {
                        idx = i;
                        break;
                    }
                }
            }
            return idx;
        }

        /// <summary>并设置Dictionary(鍵值為问题Station的Ugm,值為问题Station對應的StationOri),并设置storey2StationIdsOri4DelMap</summary>
        /// <param name="allStoreyUgms">所有层楼Ugm</param>
        /// <param name="storey2BBoxMap">每层楼BBox和中心点Dictionary</param>
        /// <param name="storey2SpatialRegionsMap">每层楼SpatialRegions的Dictionary</param>
        /// <param name="storey2StationIdsOri4DelMap">每层楼待删除原始StationId的Dictionary</param>
        public static void SetSpatialRegion2ModStations4MergeMapAndGetStorey2StationIdsOri4DelMap(List<JObject> allStoreyUgms, 
            Dictionary<int, (BBox, Point)> storey2BBoxMap, ref Dictionary<int, List<SpatialRegion>> storey2SpatialRegionsMap, ref Dictionary<int, List<string>> storey2StationIdsOri4DelMap)
        {
            // Does nothing unless all four arguments are non-null.
            if (allStoreyUgms != null && storey2BBoxMap != null && storey2SpatialRegionsMap != null && storey2StationIdsOri4DelMap != null)
            {
                JArray rooms_JArr_original = null;
                // Fallback value written into the bim of concrete stations moved up from upper
                // storeys; it is replaced by the bim value of the base document's first room when
                // that room has one.
                string bim_unknown = "null_unknown";
                JObject ugm1st_JObj = allStoreyUgms[0];
                if (ugm1st_JObj != null && ugm1st_JObj.ContainsKey("room"))
                {
                    rooms_JArr_original = (JArray)ugm1st_JObj["room"];
                    // Reads element 0 of the base room array, so that array needs at least one
                    // room for this step to succeed.
                    JObject tmpRoom_JObj = (JObject)rooms_JArr_original[0];
                    if (tmpRoom_JObj != null && tmpRoom_JObj.ContainsKey("bim"))
                    {
                        bim_unknown = tmpRoom_JObj["bim"].ToString();
                    }
                }
                // Includes storey 0, whose stations are tested against the projection rectangles;
                // for storey 0 the vector is the base centre minus itself.
                for (int storey = 0; storey < allStoreyUgms.Count; storey++)
                {
                    // Needs a box entry for every storey number, which
                    // GetStorey2SpatialRegionsMapAndStorey2BBoxMap adds for every non-null
                    // document.
                    Vector center1stStorey2CurStorey_TransVec = storey2BBoxMap[0].Item2.Subtract(storey2BBoxMap[storey].Item2);
                    JObject ugm_JObj = allStoreyUgms[storey];
                    if (ugm_JObj != null && ugm_JObj.ContainsKey("scanstation"))
                    {
                        JArray allStations_JArr = (JArray)ugm_JObj["scanstation"];
                        // A station, once placed in a region, is skipped for all later regions, so
                        // it is attached to at most one region: the first in list order that
                        // contains it.
                        List<bool> usedStationFlags = new List<bool>();
                        for (int i = 0; i < allStations_JArr.Count; i++)
                        {
                            usedStationFlags.Add(false);
                        }
                        for (int srs_idx = 0; srs_idx < storey2SpatialRegionsMap[storey].Count; srs_idx++)
                        {
                            for (int station_idx = 0; station_idx < allStations_JArr.Count; station_idx++)
                            {
                                if (!usedStationFlags[station_idx])
                                {
                                    JObject stationOri_JObj = (JObject)allStations_JArr[station_idx];
                                    if (stationOri_JObj != null && stationOri_JObj.ContainsKey("id") && stationOri_JObj.ContainsKey("point"))
                                    {
                                        string stationIdOri = stationOri_JObj["id"].ToString();
                                        // Only x and y are read from "point", so the array needs
                                        // at least two numeric entries.
                                        double xOri = double.Parse(stationOri_JObj["point"][0].ToString());
                                        double yOri = double.Parse(stationOri_JObj["point"][1].ToString());
                                        Point pointOri = new Point(xOri, yOri, 0.0);
                                        Point pointTrans = pointOri.Plus(center1stStorey2CurStorey_TransVec);
                                        // Containment is tested with the untranslated point
                                        // against the untranslated vertices, so both sides are in
                                        // this storey's own coordinates; for storey 0 the
                                        // projection vertices are already base coordinates.
                                        if (GeometrySupporter.IsPointWithinPolyline(pointOri, storey2SpatialRegionsMap[storey][srs_idx].mVertices))
                                        {
                                            // The station is cloned, so rewriting coordinates,
                                            // room and ids never touches the source document.
                                            JObject merge_station = (JObject)stationOri_JObj.DeepClone();
                                            // Base-storey stations are kept as they are; only
                                            // upper-storey stations are moved and relabelled.
                                            if (storey != 0)
                                            {
                                                // An upper-storey station lacking any of these four
                                                // keys is still attached below, but keeps its
                                                // original coordinates and ids.
                                                if (merge_station.ContainsKey("point") && merge_station.ContainsKey("stage") && merge_station.ContainsKey("id") && merge_station.ContainsKey("_id"))
                                                {
                                                    // Moves the station into base coordinates; the
                                                    // point's third entry, if any, is left unchanged.
                                                    merge_station["point"][0] = pointTrans.mX;
                                                    merge_station["point"][1] = pointTrans.mY;
                                                    JArray stage_JArr = (JArray)merge_station["stage"];
                                                    if (stage_JArr.Count == 2 && stage_JArr[0].ToString() == "masonry" && stage_JArr[1].ToString() == "plaster")
                                                    {
                                                        if (merge_station.ContainsKey("room"))
                                                        {
                                                            // The translated point is matched against the base
                                                            // document's room polygons; the first room that
                                                            // contains it wins.
                                                            string roomId = PointInWhichRoomId(pointTrans, rooms_JArr_original);
                                                            if (roomId != null && roomId != "")
                                                            {
                                                                merge_station["room"] = roomId;
                                                                // A matched station gets the base room id and an id
                                                                // prefixed with it, e.g. room R5 and station S2 give
                                                                // R5_S2 for both id and _id.
                                                                string stationNew = roomId + "_" + stationIdOri;
                                                                merge_station["id"] = stationNew;
                                                                merge_station["_id"] = stationNew;
                                                            }
                                                            else
                                                            {
                                                                // Without a matching base room, the station keeps
                                                                // its original ids and its room becomes the literal
                                                                // null_unknown, which later groups it with other
                                                                // unmatched masonry-plaster stations.
                                                                merge_station["room"] = "null_unknown";
                                                            }
                                                        }
                                                    }
                                                    else if (stage_JArr.Count == 1 && stage_JArr[0].ToString() == "concrete")
                                                    {
                                                        if (merge_station.ContainsKey("bim"))
                                                        {
                                                            merge_station["bim"] = bim_unknown;
                                                        }
                                                    }
                                                }
                                            }
                                            // Upper-storey stations are attached to their own
                                            // storey's regions, not to the projection regions.
                                            storey2SpatialRegionsMap[storey][srs_idx].mModStations4Merge.Add(merge_station);
                                            if (!storey2StationIdsOri4DelMap.ContainsKey(storey))
                                            {
                                                storey2StationIdsOri4DelMap.Add(storey, new List<string>());
                                            }
                                            // The original id, not the rewritten one, is recorded;
                                            // only the storey 0 list is read later, to remove base
                                            // stations before their merged versions are added.
                                            storey2StationIdsOri4DelMap[storey].Add(stationIdOri);
                                            usedStationFlags[station_idx] = true;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>给定点在原始Ugm中对应的Room</summary>
        /// <param name="point">给定点</param>
        /// <param name="rooms_JArr">原始Ugm中Rooms</param>
        /// <returns>给定点在原始Ugm中对应的Room</returns>
        public static string PointInWhichRoomId(Point point, JArray rooms_JArr)
        {
            // Returns the id of the first room, in array order, whose point polygon contains the
            // given point, or null when none does or when the arguments are null.
            string roomId = null;
            if (point != null && rooms_JArr != null)
            {
                for (int i = 0; i < rooms_JArr.Count; i++)
                {
                    JObject room_JObj = (JObject)rooms_JArr[i];
                    if (room_JObj != null && room_JObj.ContainsKey("points") && room_JObj.ContainsKey("id"))
                    {
                        JArray points_JArr = (JArray)room_JObj["points"];
                        JValue id_JVal = (JValue)room_JObj["id"];
                        if (points_JArr != null && id_JVal != null)
                        {
                            // Each room vertex needs at least x and y; a third value is ignored
                            // and z is set to 0.
                            List<Point> roomBoundingPointCoords = new List<Point>();
                            for (int j = 0; j < points_JArr.Count; j++)
                            {
                                JArray xyArr = (JArray)points_JArr[j];
                                if (xyArr != null)
                                {
                                    double x = double.Parse(xyArr[0].ToString());
                                    double y = double.Parse(xyArr[1].ToString());
                                    roomBoundingPointCoords.Add(new Point(x, y, 0.0));
                                }
                            }
                            if (GeometrySupporter.IsPointWithinPolyline(point, roomBoundingPointCoords))
                            {
                                roomId = id_JVal.ToString();
                                break;
                            }
                        }
                    }
                }
            }
            return roomId;
        }

        /// <summary>获取mModStations4Merge中涉及的Door</summary>
        /// <param name="modStations4Merge_CurStorey">给定层楼中mModStations4Merge</param>
        /// <param name="doors_JArr_CurStorey">给定层楼中Ugm所有Door</param>
        /// <returns>mModStations4Merge中涉及的Door</returns>
        public static List<JObject> GetModDoors4Copy_CurStorey(List<JObject> modStations4Merge_CurStorey, JArray doors_JArr_CurStorey)
        {
            // Copies each door named by a masonry-plaster station once per storey, setting its
            // room to that station's room. Example: S1 in R1 lists d1 and d2, and S2 in R2 lists
            // d2, giving d1 in R1 and d2 in R1; the later reference from S2 is ignored.
            List<JObject> modDoors4Merge_CurStorey = new List<JObject>();
            HashSet<string> doorIdsFromMod4MergeAlreadyFound_CurStorey = new HashSet<string>();
            if (modStations4Merge_CurStorey != null && doors_JArr_CurStorey != null)
            {
                for (int i = 0; i < modStations4Merge_CurStorey.Count; i++)
                {
                    JObject modStation4Merge_CurStorey = modStations4Merge_CurStorey[i];
                    if (modStation4Merge_CurStorey != null && modStation4Merge_CurStorey.ContainsKey("stage") && modStation4Merge_CurStorey.ContainsKey("room") && modStation4Merge_CurStorey.ContainsKey("doors"))
                    {
                        JArray stage_JArr = (JArray)modStation4Merge_CurStorey["stage"];
                        JValue room_JVal = (JValue)modStation4Merge_CurStorey["room"];
                        JArray doors_JArr = (JArray)modStation4Merge_CurStorey["doors"];
                        // Stations with any other stage, including concrete, contribute no doors.
                        if (stage_JArr != null && stage_JArr.Count == 2 && stage_JArr[0].ToString() == "masonry" && stage_JArr[1].ToString() == "plaster" &&
                            room_JVal != null && doors_JArr != null)
                        {
                            string roomStr = room_JVal.ToString();
                            for (int j = 0; j < doors_JArr.Count; j++)
                            {
                                JValue door_JVal = (JValue)doors_JArr[j];
                                if (door_JVal != null)
                                {
                                    string doorId = door_JVal.ToString();
                                    if (!doorIdsFromMod4MergeAlreadyFound_CurStorey.Contains(doorId))
                                    {
                                        JObject door_JObj_ori = GetDoorByDoorId(doorId, doors_JArr_CurStorey);
                                        if (door_JObj_ori != null)
                                        {
                                            // The clone is what gets the new room and is later
                                            // added to the output; the storey document keeps its
                                            // original door.
                                            JObject door_JObj_copy_merge = (JObject)door_JObj_ori.DeepClone();
                                            door_JObj_copy_merge["room"] = roomStr;
                                            modDoors4Merge_CurStorey.Add(door_JObj_copy_merge);
                                            doorIdsFromMod4MergeAlreadyFound_CurStorey.Add(doorId);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return modDoors4Merge_CurStorey;
        }

        /// <summary>获取mModStations4Merge中涉及的Window</summary>
        /// <param name="modStations4Merge_CurStorey">给定层楼中mModStations4Merge</param>
        /// <param name="windows_JArr_CurStorey">给定层楼中Ugm所有Window</param>
        /// <returns>mModStations4Merge中涉及的Window</returns>
        public static List<JObject> GetModWindows4Copy_CurStorey(List<JObject> modStations4Merge_CurStorey, JArray windows_JArr_CurStorey)
        {
            // Same rule as GetModDoors4Copy_CurStorey: masonry-plaster stations only, each window
            // id once, and the first referencing station decides the window's room.
            List<JObject> modWindows4Merge_CurStorey = new List<JObject>();
            HashSet<string> windowIdsFromMod4MergeAlreadyFound_CurStorey = new HashSet<string>();
            if (modStations4Merge_CurStorey != null && windows_JArr_CurStorey != null)
            {
                for (int i = 0; i < modStations4Merge_CurStorey.Count; i++)
                {
                    JObject modStation4Merge_CurStorey = modStations4Merge_CurStorey[i];
                    if (modStation4Merge_CurStorey != null && modStation4Merge_CurStorey.ContainsKey("stage") && modStation4Merge_CurStorey.ContainsKey("room") && modStation4Merge_CurStorey.ContainsKey("windows"))
                    {
                        JArray stage_JArr = (JArray)modStation4Merge_CurStorey["stage"];
                        JValue room_JVal = (JValue)modStation4Merge_CurStorey["room"];
                        JArray windows_JArr = (JArray)modStation4Merge_CurStorey["windows"];
                        if (stage_JArr != null && stage_JArr.Count == 2 && stage_JArr[0].ToString() == "masonry" && stage_JArr[1].ToString() == "plaster" && 
                            room_JVal != null && windows_JArr != null)
                        {
                            string roomStr = room_JVal.ToString();
                            for (int j = 0; j < windows_JArr.Count; j++)
                            {
                                JValue window_JVal = (JValue)windows_JArr[j];
                                if (window_JVal != null)
                                {
                                    string windowId = window_JVal.ToString();
                                    if (!windowIdsFromMod4MergeAlreadyFound_CurStorey.Contains(windowId))
                                    {
                                        JObject window_JObj_ori = GetWindowByWindowId(windowId, windows_JArr_CurStorey);
                                        if (window_JObj_ori != null)
                                        {
                                            JObject window_JObj_copy_merge = (JObject)window_JObj_ori.DeepClone();
                                            window_JObj_copy_merge["room"] = roomStr;
                                            modWindows4Merge_CurStorey.Add(window_JObj_copy_merge);
                                            windowIdsFromMod4MergeAlreadyFound_CurStorey.Add(windowId);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return modWindows4Merge_CurStorey;
        }

        /// <summary>获取mModStations4Merge中涉及的Line</summary>
        /// <param name="modStations4Merge_CurStorey">给定层楼中mModStations4Merge</param>
        /// <param name="modDoors4Copy_CurStorey">给定层楼中modDoors4Merge</param>
        /// <param name="modWindows4Copy_CurStorey">给定层楼中modWindows4Merge</param>
        /// <param name="lines_JArr_CurStorey">给定层楼中Ugm所有Lines元素</param>
        /// <param name="layers_JArr_1st">1st Ugm中Layers元素</param>
        /// <param name="storey">given storey</param>
        /// <returns>mModStations4Merge中涉及的Line</returns>
        public static List<JObject> GetModLines4Copy_CurStorey(List<JObject> modStations4Merge_CurStorey, 
            List<JObject> modDoors4Copy_CurStorey, List<JObject> modWindows4Copy_CurStorey, JArray lines_JArr_CurStorey, JArray layers_JArr_1st, int storey)
        {
            // One shared id set across four passes means a line reached from several sources is
            // copied once, under the layer of the first pass that finds it, in the order main
            // walls, dry walls, doors, windows.
            List<JObject> modLines4Merge_CurStorey = new List<JObject>();
            if (modStations4Merge_CurStorey != null && modDoors4Copy_CurStorey != null && modWindows4Copy_CurStorey != null && lines_JArr_CurStorey != null && layers_JArr_1st != null)
            {
                HashSet<string> lineIdsFromMod4Merge_Dupli_Mainwalls_Drywalls_Doors_Windows_CurStorey = new HashSet<string>();
                // Layer ids come from the base document by exact name; when a name is missing the
                // id is null and that pass returns an empty list through its null check.
                string mainWallLayerIdRef = GetLayerIdByLayerName("MainWall", layers_JArr_1st);
                string dryWallLayerIdRef = GetLayerIdByLayerName("DryWall", layers_JArr_1st);
                string doorLayerIdRef = GetLayerIdByLayerName("Door", layers_JArr_1st);
                string windowLayerIdRef = GetLayerIdByLayerName("Window", layers_JArr_1st);
                List<JObject> modLinesFromMod4Merge_Mainwalls_CurStorey = GetModLines4CopyByModStations4Merge_CurStorey(modStations4Merge_CurStorey, lines_JArr_CurStorey, ref lineIdsFromMod4Merge_Dupli_Mainwalls_Drywalls_Doors_Windows_CurStorey, mainWallLayerIdRef, "mainwalls");
                List<JObject> modLinesFromMod4Merge_Drywalls_CurStorey = GetModLines4CopyByModStations4Merge_CurStorey(modStations4Merge_CurStorey, lines_JArr_CurStorey, ref lineIdsFromMod4Merge_Dupli_Mainwalls_Drywalls_Doors_Windows_CurStorey, dryWallLayerIdRef, "drywalls");
                List<JObject> modLinesFromMod4Merge_Doors_CurStorey = GetModLines4CopyByBims_CurStorey(modDoors4Copy_CurStorey, lines_JArr_CurStorey, ref lineIdsFromMod4Merge_Dupli_Mainwalls_Drywalls_Doors_Windows_CurStorey, doorLayerIdRef);
                List<JObject> modLinesFromMod4Merge_Windows_CurStorey = GetModLines4CopyByBims_CurStorey(modWindows4Copy_CurStorey, lines_JArr_CurStorey, ref lineIdsFromMod4Merge_Dupli_Mainwalls_Drywalls_Doors_Windows_CurStorey, windowLayerIdRef);
                modLines4Merge_CurStorey.AddRange(modLinesFromMod4Merge_Mainwalls_CurStorey);
                modLines4Merge_CurStorey.AddRange(modLinesFromMod4Merge_Drywalls_CurStorey);
                modLines4Merge_CurStorey.AddRange(modLinesFromMod4Merge_Doors_CurStorey);
                modLines4Merge_CurStorey.AddRange(modLinesFromMod4Merge_Windows_CurStorey);
                // The copied lines are tagged with a capitalised Storey key holding the source
                // storey number; only the copies carry it.
                for (int i = 0; i < modLines4Merge_CurStorey.Count; i++)
                {
                    modLines4Merge_CurStorey[i]["Storey"] = storey;
                }
            }
            return modLines4Merge_CurStorey;
        }

        /// <summary>获取mModStations4Merge中涉及的Line</summary>
        /// <param name="modStations4Merge_CurStorey">给定层楼中mModStations4Merge</param>
        /// <param name="lines_JArr_CurStorey">给定层楼中Ugm所有Lines元素</param>
        /// <param name="lineIds4Copy_Dupli">重复lineIds</param>
        /// <param name="layerId_1st">Layer的id(1st层楼)</param>
        /// <param name="layerNameFlag">生成用于拷贝到merge Ugm中相应Layerd的idLayer的id的键</param>
        /// <returns>mModStations4Merge中涉及的Line</returns>
        public static List<JObject> GetModLines4CopyByModStations4Merge_CurStorey(List<JObject> modStations4Merge_CurStorey,
            JArray lines_JArr_CurStorey, ref HashSet<string> lineIds4Copy_Dupli, string layerId_1st, string layerNameFlag)
        {
            // Unlike the door and window selection, this reads the id list under layerNameFlag
            // from every station regardless of stage, so concrete stations' main walls are copied
            // too.
            List<JObject> modLines4Copy_CurStorey = new List<JObject>();
            if (modStations4Merge_CurStorey != null && lines_JArr_CurStorey != null && lineIds4Copy_Dupli != null && layerId_1st != null && layerNameFlag != null)
            {
                for (int i = 0; i < modStations4Merge_CurStorey.Count; i++)
                {
                    JObject modStation4Merge_CurStorey = modStations4Merge_CurStorey[i];
                    if (modStation4Merge_CurStorey != null && modStation4Merge_CurStorey.ContainsKey(layerNameFlag))
                    {
                        JArray mainwalls_JArr = (JArray)modStation4Merge_CurStorey[layerNameFlag];
                        if (mainwalls_JArr != null)
                        {
                            for (int j = 0; j < mainwalls_JArr.Count; j++)
                            {
                                JValue mainwall_JVal = (JValue)mainwalls_JArr[j];
                                if (mainwall_JVal != null)
                                {
                                    string lineId = mainwall_JVal.ToString();
                                    // The shared set holds ids already copied by earlier passes,
                                    // so a line listed by several stations or categories is cloned
                                    // only once.
                                    if (!lineIds4Copy_Dupli.Contains(lineId))
                                    {
                                        JObject mainwall_JObj_ori = GetLineByLineId(lineId, lines_JArr_CurStorey);
                                        if (mainwall_JObj_ori != null)
                                        {
                                            JObject mainwall_JObj_copy_merge = (JObject)mainwall_JObj_ori.DeepClone();
                                            // The copy is relabelled to the base layer id so it
                                            // lands on the matching base layer after the merge.
                                            mainwall_JObj_copy_merge["layer"] = layerId_1st;
                                            modLines4Copy_CurStorey.Add(mainwall_JObj_copy_merge);
                                            lineIds4Copy_Dupli.Add(lineId);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return modLines4Copy_CurStorey;
        }

        /// <summary>获取物体模型所涉及的Line</summary>
        /// <param name="modBims4Copy_CurStorey">给定层楼涉及到的ModBims(仅doors或windows)</param>
        /// <param name="lines_JArr_CurStorey">给定层楼中Ugm所有Lines元素</param>
        /// <param name="lineIds4Copy_Dupli">重复lineIds</param>
        /// <param name="layerId_1st">Layer的id(1st层楼)</param>
        /// <returns>物体模型所涉及的Line</returns>
        public static List<JObject> GetModLines4CopyByBims_CurStorey(List<JObject> modBims4Copy_CurStorey,
            JArray lines_JArr_CurStorey, ref HashSet<string> lineIds4Copy_Dupli, string layerId_1st)
        {
            // Reads line ids from each door or window copy's "data" array; lines already taken by
            // the wall passes keep their wall layer.
            List<JObject> modLines4Copy_CurStorey = new List<JObject>();
            if (modBims4Copy_CurStorey != null && lines_JArr_CurStorey != null && lineIds4Copy_Dupli != null && layerId_1st != null)
            {
                for (int i = 0; i < modBims4Copy_CurStorey.Count; i++)
                {
                    JObject modBim4Merge_CurStorey = modBims4Copy_CurStorey[i];
                    if (modBim4Merge_CurStorey != null && modBim4Merge_CurStorey.ContainsKey("data"))
                    {
                        JArray data_JArr = (JArray)modBim4Merge_CurStorey["data"];
                        if (data_JArr != null)
                        {
                            for (int j = 0; j < data_JArr.Count; j++)
                            {
                                JValue lineId_JVal = (JValue)data_JArr[j];
                                if (lineId_JVal != null)
                                {
                                    string lineId = lineId_JVal.ToString();
                                    if (!lineIds4Copy_Dupli.Contains(lineId))
                                    {
                                        JObject line_JObj_ori = GetLineByLineId(lineId, lines_JArr_CurStorey);
                                        if (line_JObj_ori != null)
                                        {
                                            JObject line_JObj_copy_merge = (JObject)line_JObj_ori.DeepClone();
                                            // Relabelled to the base Door or Window layer id
                                            // passed in by GetModLines4Copy_CurStorey.
                                            line_JObj_copy_merge["layer"] = layerId_1st;
                                            modLines4Copy_CurStorey.Add(line_JObj_copy_merge);
                                            lineIds4Copy_Dupli.Add(lineId);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return modLines4Copy_CurStorey;
        }

        /// <summary>获取指定层中mModStations4Merge出现的Door/Window/Line而涉及的Point(扣除与MainWalls/DryWalls重复的)</summary>
        /// <param name="modLines4Copy_CurStorey">已涉及到的Line</param>
        /// <param name="modDoors4Copy_CurStorey">已涉及到的Door</param>
        /// <param name="modWindows4Copy_CurStorey">已涉及到的Window</param>
        /// <param name="points_JArr_CurStorey">存储所有Points的数组</param>
        /// <param name="transVec">平移向量</param>
        /// <returns>指定层楼中mModStations4Merge出现的Door/Window/Line而涉及的Point</returns>
        public static List<JObject> GetModPoints4Copy_CurStorey(List<JObject> modLines4Copy_CurStorey, List<JObject> modDoors4Copy_CurStorey, List<JObject> modWindows4Copy_CurStorey, JArray points_JArr_CurStorey, Vector transVec)
        {
            // A single point-id set is shared by the three passes, in the order lines, doors,
            // windows, so a point used by several elements is copied and translated exactly once.
            List<JObject> modPoints4Copy_CurStorey = new List<JObject>();
            if (modLines4Copy_CurStorey != null && modDoors4Copy_CurStorey != null && modWindows4Copy_CurStorey != null && points_JArr_CurStorey != null && transVec != null)
            {
                HashSet<string> pointIds4Copy_Dupli = new HashSet<string>();
                List<JObject> modPoints4CopyByModLines4Copy_CurStorey = GetModPoints4CopyByModLines4Copy_CurStorey(modLines4Copy_CurStorey, points_JArr_CurStorey, ref pointIds4Copy_Dupli, transVec);
                List<JObject> modPoints4CopyByModDoors4Copy_CurStorey = GetModPoints4CopyByBims_CurStorey(modDoors4Copy_CurStorey, points_JArr_CurStorey, ref pointIds4Copy_Dupli, transVec);
                List<JObject> modPoints4CopyByModWindows4Copy_CurStorey = GetModPoints4CopyByBims_CurStorey(modWindows4Copy_CurStorey, points_JArr_CurStorey, ref pointIds4Copy_Dupli, transVec);
                modPoints4Copy_CurStorey.AddRange(modPoints4CopyByModLines4Copy_CurStorey);
                modPoints4Copy_CurStorey.AddRange(modPoints4CopyByModDoors4Copy_CurStorey);
                modPoints4Copy_CurStorey.AddRange(modPoints4CopyByModWindows4Copy_CurStorey);
            }
            return modPoints4Copy_CurStorey;
        }
        
        /// <summary>获取mModStations4Merge中涉及的Line中的Point</summary>
        /// <param name="modLines4Copy_CurStorey">给定层楼中ModLines4Copy</param>
        /// <param name="points_JArr_CurStorey">给定层楼中Ugm所有Points元素</param>
        /// <param name="pointIds4Copy_Dupli">重复pointIds</param>
        /// <param name="transVec">平移向量</param>
        /// <returns>mModStations4Merge中涉及的Line中的Point</returns>
        public static List<JObject> GetModPoints4CopyByModLines4Copy_CurStorey(List<JObject> modLines4Copy_CurStorey, JArray points_JArr_CurStorey, ref HashSet<string> pointIds4Copy_Dupli, Vector transVec)
        {
            // Collects the start and end points of each copied line; a point id whose lookup or
            // translation fails is not added to the set, so a later reference retries it.
            List<JObject> modPoints4Merge_CurStorey = new List<JObject>();
            if (modLines4Copy_CurStorey != null && points_JArr_CurStorey != null && pointIds4Copy_Dupli != null && transVec != null)
            {
                for (int i = 0; i < modLines4Copy_CurStorey.Count; i++)
                {
                    JObject modLine_CurStorey = modLines4Copy_CurStorey[i];
                    if (modLine_CurStorey.ContainsKey("start"))
                    {
                        JValue pointIdStart_JVal = (JValue)modLine_CurStorey["start"];
                        if (pointIdStart_JVal != null)
                        {
                            string pointIdStart = pointIdStart_JVal.ToString();
                            if (!pointIds4Copy_Dupli.Contains(pointIdStart))
                            {
                                JObject pointStart_JObj_ori = GetPointByPointId(pointIdStart, points_JArr_CurStorey);
                                if (pointStart_JObj_ori != null)
                                {
                                    // The translated copy replaces the original coordinates; the
                                    // lookup result itself is left unchanged.
                                    JObject pointStart_JObj_copy_merge = GetModPoint4CopyByTrans(pointStart_JObj_ori, transVec);
                                    if (pointStart_JObj_copy_merge != null)
                                    {
                                        modPoints4Merge_CurStorey.Add(pointStart_JObj_copy_merge);
                                        pointIds4Copy_Dupli.Add(pointIdStart);
                                    }
                                }
                            }
                        }
                    }
                    if (modLine_CurStorey.ContainsKey("end"))
                    {
                        JValue pointIdEnd_JVal = (JValue)modLine_CurStorey["end"];
                        if (pointIdEnd_JVal != null)
                        {
                            string pointIdEnd = pointIdEnd_JVal.ToString();
                            if (!pointIds4Copy_Dupli.Contains(pointIdEnd))
                            {
                                JObject pointEnd_JObj_ori = GetPointByPointId(pointIdEnd, points_JArr_CurStorey);
                                if (pointEnd_JObj_ori != null)
                                {
                                    JObject pointEnd_JObj_copy_merge = GetModPoint4CopyByTrans(pointEnd_JObj_ori, transVec);
                                    if (pointEnd_JObj_copy_merge != null)
                                    {
                                        modPoints4Merge_CurStorey.Add(pointEnd_JObj_copy_merge);
                                        pointIds4Copy_Dupli.Add(pointIdEnd);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return modPoints4Merge_CurStorey;
        }

        /// <summary>获取物体模型所涉及的Line所对应的Point</summary>
        /// <param name="modBims4Copy_CurStorey">给定层楼涉及到的ModBims(仅doors或windows)</param>
        /// <param name="points_JArr_CurStorey">给定层楼中Ugm所有Points元素</param>
        /// <param name="pointIds4Copy_Dupli">重复pointIds</param>
        /// <param name="transVec">平移向量</param>
        /// <returns>物体模型所涉及的Line所对应的Point</returns>
        public static List<JObject> GetModPoints4CopyByBims_CurStorey(List<JObject> modBims4Copy_CurStorey, JArray points_JArr_CurStorey, ref HashSet<string> pointIds4Copy_Dupli, Vector transVec)
        {
            // A door or window's "lines" is an array of point-id arrays; every id in every inner
            // array is collected.
            List<JObject> modPoints4Merge_CurStorey = new List<JObject>();
            if (modBims4Copy_CurStorey != null && points_JArr_CurStorey != null && pointIds4Copy_Dupli != null && transVec != null)
            {
                for (int i = 0; i < modBims4Copy_CurStorey.Count; i++)
                {
                    JObject modBim_CurStorey = modBims4Copy_CurStorey[i];
                    if (modBim_CurStorey != null && modBim_CurStorey.ContainsKey("lines"))
                    {
                        JArray lines_JArr = (JArray)modBim_CurStorey["lines"];
                        if (lines_JArr != null)
                        {
                            for (int j = 0; j < lines_JArr.Count; j++)
                            {
                                JArray linePoints_JArr = (JArray)lines_JArr[j];
                                if (linePoints_JArr != null)
                                {
                                    for (int k = 0; k < linePoints_JArr.Count; k++)
                                    {
                                        JValue pointId_JVal = (JValue)linePoints_JArr[k];
                                        if (pointId_JVal != null)
                                        {
                                            string pointId = pointId_JVal.ToString();
                                            if (!pointIds4Copy_Dupli.Contains(pointId))
                                            {
                                                JObject point_JObj_ori = GetPointByPointId(pointId, points_JArr_CurStorey);
                                                if (point_JObj_ori != null)
                                                {
                                                    JObject point_JObj_copy_merge = GetModPoint4CopyByTrans(point_JObj_ori, transVec);
                                                    if (point_JObj_copy_merge != null)
                                                    {
                                                        modPoints4Merge_CurStorey.Add(point_JObj_copy_merge);
                                                        pointIds4Copy_Dupli.Add(pointId);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return modPoints4Merge_CurStorey;
        }

        /// <summary>获取modPoint_CurStorey并通过Trans转换后作为拷贝之用的point_copy_merge</summary>
        /// <param name="point_JObj">modPoint</param>
        /// <param name="transVec">平移向量</param>
        /// <returns>转换后作为拷贝之用的point_copy_merge</returns>
        public static JObject GetModPoint4CopyByTrans(JObject point_JObj, Vector transVec)
        {
            // Returns a clone whose location has x and y moved by transVec and z set to 0.
            // Example: location [10, 4, 2.5] with (70, 30) becomes [80, 34, 0]. Returns null when
            // the location cannot be read.
            JObject point_copy_merge = null;
            if (point_JObj != null && transVec != null)
            {
                Point simplePointOri = GenSimplePoint(point_JObj);
                if (simplePointOri != null)
                {
                    Point simplePointTrans = simplePointOri.Plus(transVec);
                    point_copy_merge = (JObject)point_JObj.DeepClone();
                    point_copy_merge["location"][0] = simplePointTrans.mX;
                    point_copy_merge["location"][1] = simplePointTrans.mY;
                    point_copy_merge["location"][2] = 0;
                }
            }
            return point_copy_merge;
        }

        /// <summary>生成简单点</summary>
        /// <param name="point_JObj">"location"属性</param>
        /// <returns>简单点</returns>
        public static Point GenSimplePoint(JObject point_JObj)
        {
            // Requires "location" to hold exactly three values and builds a point from the first
            // two, with z fixed at 0; otherwise returns null.
            Point point = null;
            if (point_JObj != null && point_JObj.ContainsKey("location"))
            {
                JArray xyzArr = (JArray)point_JObj["location"];
                if (xyzArr != null && xyzArr.Count == 3)
                {
                    JValue x_JVal = (JValue)xyzArr[0];
                    JValue y_JVal = (JValue)xyzArr[1];
                    if (x_JVal != null && y_JVal != null)
                    {
                        double x = double.Parse(x_JVal.ToString());
                        double y = double.Parse(y_JVal.ToString());
                        point = new Point(x, y, 0.0);
                    }
                }
            }
            return point;
        }


        /// <summary>获取mModStations4Merge中涉及的Line/Door/Window所对应的Material</summary>
        /// <param name="modLines4Copy_CurStorey">给定层楼中ModLines4Copy</param>
        /// <param name="modDoors4Copy_CurStorey">给定层楼中ModDoors4Copy</param>
        /// <param name="modWindows4Copy_CurStorey">给定层楼中ModWindows4Copy</param>
        /// <param name="materials_JArr_CurStorey">给定层楼中Ugm所有Materials元素</param>
        /// <returns>mModStations4Merge中涉及的Material</returns>
        public static List<JObject> GetModMaterials4Copy_CurStorey(List<JObject> modLines4Copy_CurStorey, List<JObject> modDoors4Copy_CurStorey, List<JObject> modWindows4Copy_CurStorey, JArray materials_JArr_CurStorey)
        {
            // Material ids are deduplicated across lines, doors and windows by one shared set, in
            // that order; materials are cloned without any change to their content.
            List<JObject> modMaterials4Merge_CurStorey = new List<JObject>();
            if (modLines4Copy_CurStorey != null && modDoors4Copy_CurStorey != null && modWindows4Copy_CurStorey != null && materials_JArr_CurStorey != null)
            {
                HashSet<string> materialIds4Copy_Dupli = new HashSet<string>();
                List<JObject> modMaterialsFromMod4Merge_Mainwalls_Drywalls_CurStorey = GetModMaterials4CopyByModLines4Copy_CurStorey(modLines4Copy_CurStorey, materials_JArr_CurStorey, ref materialIds4Copy_Dupli);
                List<JObject> modLinesFromMod4Merge_Doors_CurStorey = GetModMaterials4CopyByBims_CurStorey(modDoors4Copy_CurStorey, materials_JArr_CurStorey, ref materialIds4Copy_Dupli);
                List<JObject> modLinesFromMod4Merge_Windows_CurStorey = GetModMaterials4CopyByBims_CurStorey(modWindows4Copy_CurStorey, materials_JArr_CurStorey, ref materialIds4Copy_Dupli);
                modMaterials4Merge_CurStorey.AddRange(modMaterialsFromMod4Merge_Mainwalls_Drywalls_CurStorey);
                modMaterials4Merge_CurStorey.AddRange(modLinesFromMod4Merge_Doors_CurStorey);
                modMaterials4Merge_CurStorey.AddRange(modLinesFromMod4Merge_Windows_CurStorey);
            }
            return modMaterials4Merge_CurStorey;
        }

        /// <summary>获取mModStations4Merge中涉及的Material</summary>
        /// <param name="modLines4Copy_CurStorey">给定层楼中ModLines4Copy</param>
        /// <param name="materials_JArr_CurStorey">给定层楼中Ugm所有Materials元素</param>
        /// <param name="materialIds4Copy_Dupli">重复materialIds</param>
        /// <returns>mModStations4Merge中涉及的Material</returns>
        public static List<JObject> GetModMaterials4CopyByModLines4Copy_CurStorey(List<JObject> modLines4Copy_CurStorey, JArray materials_JArr_CurStorey, ref HashSet<string> materialIds4Copy_Dupli)
        {
            // Each copied line names at most one material under "material"; a line without one
            // contributes nothing.
            List<JObject> modMaterials4Merge_CurStorey = new List<JObject>();
            if (modLines4Copy_CurStorey != null && materials_JArr_CurStorey != null && materialIds4Copy_Dupli != null)
            {
                for (int i = 0; i < modLines4Copy_CurStorey.Count; i++)
                {
                    JObject modLine_CurStorey = modLines4Copy_CurStorey[i];
                    if (modLine_CurStorey.ContainsKey("material"))
                    {
                        JValue materialId_JVal = (JValue)modLine_CurStorey["material"];
                        if (materialId_JVal != null)
                        {
                            string materialId = materialId_JVal.ToString();
                            if (!materialIds4Copy_Dupli.Contains(materialId))
                            {
                                JObject material_JObj_ori = GetMaterialByMaterialId(materialId, materials_JArr_CurStorey);
                                if (material_JObj_ori != null)
                                {
                                    JObject material_JObj_copy_merge = (JObject)material_JObj_ori.DeepClone();
                                    modMaterials4Merge_CurStorey.Add(material_JObj_copy_merge);
                                    materialIds4Copy_Dupli.Add(materialId);
                                }
                            }
                        }
                    }
                }
            }
            return modMaterials4Merge_CurStorey;
        }

        /// <summary>获取房屋模型所涉及的Material</summary>
        /// <param name="modBims4Copy_CurStorey">给定层楼涉及到的ModBims(仅doors或windows)</param>
        /// <param name="materials_JArr_CurStorey">给定层楼中Ugm所有Materials元素</param>
        /// <param name="materialIds4Copy_Dupli">重复materialIds</param>
        /// <returns>房屋模型所涉及的Material</returns>
        public static List<JObject> GetModMaterials4CopyByBims_CurStorey(List<JObject> modBims4Copy_CurStorey, JArray materials_JArr_CurStorey, ref HashSet<string> materialIds4Copy_Dupli)
        {
            // Reads the single "material" id of each door or window copy.
            List<JObject> modMaterials4Merge_CurStorey = new List<JObject>();
            if (modBims4Copy_CurStorey != null && materials_JArr_CurStorey != null && materialIds4Copy_Dupli != null)
            {
                for (int i = 0; i < modBims4Copy_CurStorey.Count; i++)
                {
                    JObject modBim_CurStorey = modBims4Copy_CurStorey[i];
                    if (modBim_CurStorey != null && modBim_CurStorey.ContainsKey("material"))
                    {
                        JValue materialId_JVal = (JValue)modBim_CurStorey["material"];
                        if (materialId_JVal != null)
                        {
                            string materialId = materialId_JVal.ToString();
                            if (!materialIds4Copy_Dupli.Contains(materialId))
                            {
                                JObject material_JObj_ori = GetMaterialByMaterialId(materialId, materials_JArr_CurStorey);
                                if (material_JObj_ori != null)
                                {
                                    JObject material_JObj_copy_merge = (JObject)material_JObj_ori.DeepClone();
                                    modMaterials4Merge_CurStorey.Add(material_JObj_copy_merge);
                                    materialIds4Copy_Dupli.Add(materialId);
                                }
                            }
                        }
                    }
                }
            }
            return modMaterials4Merge_CurStorey;
        }

        /// <summary>在同一Room中的omModStations4Merge合并为一个MergedStation(masonry-plaster)</summary>
        /// <param name="storey2SpatialRegionsMap">Dictionary(键值为楼层Storey，键值为该楼层的SpatialRegions)</param>
        /// <param name="roomId2StationIdsOriMap_1st">Dictionary(键值為roomid,值為該room原本通過masonry-plaster檢測的stationId)(1st层楼)</param>
        /// <returns>合并后的Station</returns>
        public static List<JObject> MergeStationsInOneRoom_MasonryPlaster(Dictionary<int, List<SpatialRegion>> storey2SpatialRegionsMap, Dictionary<string, List<string>> roomId2StationIdsOriMap_1st)
        {
            // Groups every masonry-plaster station of every storey by its room string and returns
            // one station per group. The first station in a group is cloned, and the wall, door
            // and window ids of the others are appended to it. Its point becomes the average of
            // the group's points.
            List<JObject> modStations_merged = new List<JObject>();
            if (storey2SpatialRegionsMap != null && roomId2StationIdsOriMap_1st != null)
            {
                Dictionary<string, List<JObject>> roomId2StationsMap = new Dictionary<string, List<JObject>>();
                
                // Enumeration covers storey 0, whose projection regions hold the base stations
                // with their original rooms, and the upper storeys, whose stations carry base room
                // ids or null_unknown.
                foreach (KeyValuePair<int, List<SpatialRegion>> kvp in storey2SpatialRegionsMap)
                {
                    for (int i = 0; i < kvp.Value.Count; i++)
                    {
                        for (int j = 0; j < kvp.Value[i].mModStations4Merge.Count; j++)
                        {
                            JObject station = kvp.Value[i].mModStations4Merge[j];
                            if (station != null && station.ContainsKey("stage") && station.ContainsKey("room"))
                            {
                                JArray stage_JArr = (JArray)station["stage"];
                                JValue room_JVal = (JValue)station["room"];
                                string roomStr = room_JVal.ToString();
                                if (stage_JArr.Count == 2 && stage_JArr[0].ToString() == "masonry" && stage_JArr[1].ToString() == "plaster")
                                {
                                    if (!roomId2StationsMap.ContainsKey(roomStr)) { roomId2StationsMap.Add(roomStr, new List<JObject>()); }
                                    roomId2StationsMap[roomStr].Add(station);
                                }
                            }
                        }
                    }
                }
                foreach (KeyValuePair<string, List<JObject>> kvp in roomId2StationsMap)
                {
                    double x_center = 0.0;
                    double y_center = 0.0;
                    JObject station_merged = null;
                    for (int i = 0; i < kvp.Value.Count; i++)
                    {
                        JObject station_bims4Merge = kvp.Value[i];
                        if (station_bims4Merge != null)
                        {
                            if (station_merged == null)
                            {
                                // The clone is edited, so the station objects held by the regions
                                // keep their own lists.
                                station_merged = (JObject)station_bims4Merge.DeepClone();
                            }
                            else
                            {
                                // A later station lacking any of these five keys adds none of its
                                // ids, though its point still counts toward the average below.
                                if (station_bims4Merge.ContainsKey("mainwalls") && station_bims4Merge.ContainsKey("drywalls") && station_bims4Merge.ContainsKey("doors") && station_bims4Merge.ContainsKey("windows") && station_bims4Merge.ContainsKey("point"))
                                {
                                    Copy(station_merged, "mainwalls", (JArray)station_bims4Merge["mainwalls"]);
                                    Copy(station_merged, "drywalls", (JArray)station_bims4Merge["drywalls"]);
                                    Copy(station_merged, "doors", (JArray)station_bims4Merge["doors"]);
                                    Copy(station_merged, "windows", (JArray)station_bims4Merge["windows"]);
                                }
                            }
                            if (station_bims4Merge.ContainsKey("point"))
                            {
                                x_center += double.Parse(station_bims4Merge["point"][0].ToString());
                                y_center += double.Parse(station_bims4Merge["point"][1].ToString());
                            }
                        }
                    }
                    if (station_merged.ContainsKey("id") && station_merged.ContainsKey("_id") && roomId2StationIdsOriMap_1st.ContainsKey(kvp.Key))
                    {
                        // Numbered after the base room's original masonry-plaster stations, e.g.
                        // room R5 with 2 of them gives R5003 through format D3. Rooms absent from
                        // the base count, such as null_unknown, keep the first station's id.
                        string mergedStationId = kvp.Key + (roomId2StationIdsOriMap_1st[kvp.Key].Count + 1).ToString("D3");
                        station_merged["id"] = mergedStationId;
                        station_merged["_id"] = mergedStationId;
                    }
                    if (station_merged.ContainsKey("point"))
                    {
                        // Divides by the group size, e.g. points (0, 0) and (4, 2) give (2, 1); a
                        // single-station group yields a clone at that station's own point.
                        station_merged["point"][0] = x_center / kvp.Value.Count;
                        station_merged["point"][1] = y_center / kvp.Value.Count;
                    }
                    modStations_merged.Add(station_merged);
                }
            }
            return modStations_merged;
        }


        /// <summary>收集station_bims4Merge中的指定键值的信息到station_merged中</summary>
        /// <param name="stationMerged4Copy_JObj">合并后的Station</param>
        /// <param name="layerNameFlag">指定键值</param>
        /// <param name="station_bims4Merge_JArr">给定Station中键值为layerNameFlag的数组</param>
        public static void Copy(JObject stationMerged4Copy_JObj, string layerNameFlag, JArray station_bims4Merge_JArr)
        {
            // Appends each element's string form to the target array with no duplicate check, e.g.
            // ["w1"] plus ["w1", "w2"] gives ["w1", "w1", "w2"]; numeric ids become strings. The
            // target key must already hold an array.
            for (int i = 0; i < station_bims4Merge_JArr.Count; i++)
            {
                ((JArray)stationMerged4Copy_JObj[layerNameFlag]).Add((JValue)station_bims4Merge_JArr[i].ToString());
            }
        }

        /// <summary>在相交的SpatialRegion中合并采集站(concrete)</summary>
        /// <param name="storey2SpatialRegionsMap">Dictionary(键值为楼层Storey，键值为该楼层的SpatialRegions)</param>
        /// <returns>合并后的采集站</returns>
        public static List<JObject> MergeStationsInIntersectSpRe_Concrete(Dictionary<int, List<SpatialRegion>> storey2SpatialRegionsMap)
        {
            // Builds one merged concrete station per projection region. It joins the region's
            // concrete stations with those of every not-yet-used upper-storey region whose
            // translated box overlaps it. Each region, and therefore each station, joins at most
            // one group.
            List<JObject> modStations_merged = new List<JObject>();
            if (storey2SpatialRegionsMap != null)
            {
                Dictionary<SpatialRegion, bool> used_SpReIds = new Dictionary<SpatialRegion, bool>();
                foreach (KeyValuePair<int, List<SpatialRegion>> kvp in storey2SpatialRegionsMap)
                {
                    for (int i = 0; i < kvp.Value.Count; i++)
                    {
                        // Keyed by the region itself, because two storey files may use the same
                        // region id.
                        used_SpReIds.Add(kvp.Value[i], false);
                    }
                }
                // Only storey 0 regions start groups, and they are visited in list order, so an
                // upper region overlapping several projections joins the first one.
                for (int i = 0; i < storey2SpatialRegionsMap[0].Count; i++)
                {
                    SpatialRegion spRe_1st = storey2SpatialRegionsMap[0][i];
                    if (!used_SpReIds[spRe_1st])
                    {
                        used_SpReIds[spRe_1st] = true;
                        List<JObject> sameSpatialRegionStationBeam = new List<JObject>();
                        for (int j = 0; j < spRe_1st.mModStations4Merge.Count; j++)
                        {
                            JObject station_JObj = spRe_1st.mModStations4Merge[j];
                            if (station_JObj != null && station_JObj.ContainsKey("stage"))
                            {
                                JArray stage_JArr = (JArray)station_JObj["stage"];
                                if (stage_JArr.Count == 1 && stage_JArr[0].ToString() == "concrete")
                                {
                                    sameSpatialRegionStationBeam.Add(station_JObj);
                                }
                            }
                        }
                        foreach (KeyValuePair<int, List<SpatialRegion>> kvp in storey2SpatialRegionsMap)
                        {
                            // Storey 0 regions are never added to another projection's group; each
                            // starts its own group.
                            if (kvp.Key == 0)
                            {
                                continue;
                            }
                            for (int j = 0; j < kvp.Value.Count; j++)
                            {
                                SpatialRegion spRe_other = kvp.Value[j];
                                if (!used_SpReIds[spRe_other])
                                {
                                    if (GeometrySupporter.RectsHaveIntersection(spRe_1st.mBBoxTrans, spRe_other.mBBoxTrans))
                                    {
                                        used_SpReIds[spRe_other] = true;
                                        for (int k = 0; k < spRe_other.mModStations4Merge.Count; k++)
                                        {
                                            JObject station_JObj = spRe_other.mModStations4Merge[k];
                                            if (station_JObj != null && station_JObj.ContainsKey("stage"))
                                            {
                                                JArray stage_JArr = (JArray)station_JObj["stage"];
                                                if (stage_JArr.Count == 1 && stage_JArr[0].ToString() == "concrete")
                                                {
                                                    sameSpatialRegionStationBeam.Add(station_JObj);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        // The first station is cloned as the result; later stations add only their
                        // main-wall ids, so dry walls, doors and windows come from the first
                        // station alone.
                        JObject stationMerged = null;
                        string stationId_merged = "";
                        double x_center_stationMerged = 0.0;
                        double y_center_stationMerged = 0.0;
                        for (int j = 0; j < sameSpatialRegionStationBeam.Count; j++)
                        {
                            JObject station_JObj = sameSpatialRegionStationBeam[j];
                            if (station_JObj != null)
                            {
                                if (stationMerged == null)
                                {
                                    stationMerged = (JObject)station_JObj.DeepClone();
                                }
                                else
                                {
                                    if (station_JObj.ContainsKey("mainwalls"))
                                    {
                                        JArray mainWalls_JArr = (JArray)station_JObj["mainwalls"];
                                        for (int k = 0; k < mainWalls_JArr.Count; k++)
                                        {
                                            ((JArray)stationMerged["mainwalls"]).Add(mainWalls_JArr[k].ToString());
                                        }
                                    }
                                }
                                // Ids are concatenated in group order, and the point sums feed the
                                // average below.
                                if (station_JObj.ContainsKey("id") && station_JObj.ContainsKey("point"))
                                {
                                    stationId_merged += string.Format("{0}_", station_JObj["id"].ToString());
                                    x_center_stationMerged += double.Parse(station_JObj["point"][0].ToString());
                                    y_center_stationMerged += double.Parse(station_JObj["point"][1].ToString());
                                }
                            }
                        }
                        // A group with no concrete stations produces no output station.
                        if (stationMerged != null)
                        {
                            if (stationMerged.ContainsKey("id") && stationMerged.ContainsKey("_id") && stationMerged.ContainsKey("point"))
                            {
                                // The id lists every member id followed by merged, e.g. s1 and s2
                                // give s1_s2_merged; the point is the mean over the group size.
                                stationId_merged = stationId_merged + "merged";
                                stationMerged["id"] = stationId_merged;
                                stationMerged["_id"] = stationId_merged;
                                stationMerged["point"][0] = x_center_stationMerged / sameSpatialRegionStationBeam.Count;
                                stationMerged["point"][1] = y_center_stationMerged / sameSpatialRegionStationBeam.Count;
                            }
                            modStations_merged.Add(stationMerged);
                        }
                    }
                }
            }
            return modStations_merged;
        }


        /// <summary>根据给定层楼原始Ugm及其对应图层构建与BBox</summary>
        /// <param name="layerName">给定图层名</param>
        /// <param name="ugm_JObj">给定图层对应的原始Ugm</param>
        /// <returns>与BBox</returns>
        public static BBox CalcBBoxOfLinesOnGivenLayerName(string layerName, JObject ugm_JObj)
        {
            // Gathers the start and end points of every line whose "layer" equals the id of the
            // named layer, then builds one box around all of them. Returns null when the arguments
            // are null, the required arrays are missing, or the name matches no layer.
            BBox bBox = null;
            if (layerName != null && ugm_JObj != null)
            {
                List<Point> Points = new List<Point>();
                if (ugm_JObj.ContainsKey("layer"))
                {
                    JArray layers_JArr = (JArray)ugm_JObj["layer"];
                    if (layers_JArr != null && ugm_JObj.ContainsKey("line") && ugm_JObj.ContainsKey("point"))
                    {
                        JArray line_JArr = (JArray)ugm_JObj["line"];
                        JArray point_JArr = (JArray)ugm_JObj["point"];
                        if (line_JArr != null && point_JArr != null)
                        {
                            string layerIdFound = GetLayerIdByLayerName(layerName, layers_JArr);
                            // An empty or missing layer id skips the scan entirely, leaving the
                            // box null.
                            if (layerIdFound != null && layerIdFound != "")
                            {
                                for (int i = 0; i < line_JArr.Count; i++)
                                {
                                    JObject line_JObj = (JObject)line_JArr[i];
                                    if (line_JObj != null && line_JObj.ContainsKey("layer") && line_JObj.ContainsKey("start") && line_JObj.ContainsKey("end") &&
                                        line_JObj["layer"].ToString() == layerIdFound)
                                    {
                                        // Both endpoints must resolve to readable three-value
                                        // locations; otherwise the line adds neither point.
                                        string pointIdStart = line_JObj["start"].ToString();
                                        string pointIdEnd = line_JObj["end"].ToString();
                                        JObject pointStart_JObj = GetPointByPointId(pointIdStart, point_JArr);
                                        JObject pointEnd_JObj = GetPointByPointId(pointIdEnd, point_JArr);
                                        if (pointStart_JObj != null && pointEnd_JObj != null)
                                        {
                                            Point pointStart = GenSimplePoint(pointStart_JObj);
                                            Point pointEnd = GenSimplePoint(pointEnd_JObj);
                                            if (pointStart != null && pointEnd != null)
                                            {
                                                Points.Add(pointStart);
                                                Points.Add(pointEnd);
                                            }
                                        }
                                    }
                                }
                                bBox = GeometrySupporter.CalcBBoxFromPoints(Points);
                            }
                        }
                    }
                }
            }
            return bBox;
        }

        /// <summary>根据图层名获得图层Id</summary>
        /// <param name="layerName">给定图层名</param>
        /// <param name="layers_JArr">给定Ugm中所有图层</param>
        /// <returns>图层Id</returns>
        public static string GetLayerIdByLayerName(string layerName, JArray layers_JArr)
        {
            // Returns the id of the first entry whose definition is "layer" and whose name matches
            // exactly, case-sensitively, or null when none matches.
            string layer = null;
            if (layerName != null && layers_JArr != null)
            {
                for (int i = 0; i < layers_JArr.Count; i++)
                {
                    JObject tmpLayer = (JObject)layers_JArr[i];
                    if (tmpLayer != null && tmpLayer.ContainsKey("definition") && tmpLayer.ContainsKey("name") && tmpLayer.ContainsKey("id"))
                    {
                        if (tmpLayer["definition"].ToString() == "layer" && tmpLayer["name"].ToString() == layerName)
                        {
                            layer = tmpLayer["id"].ToString();
                            break;
                        }
                    }
                }
            }
            return layer;
        }

        /// <summary>判断两BBox是否邻接</summary>
        /// <param name="bBox_1st">1st层楼BBox</param>
        /// <param name="bBox">给定BBox</param>
        /// <returns>两BBox尺寸差是否均不超过mBBoxWidth_MinOffsetLim</returns>
        public static bool IsBBoxAnastomotic(BBox bBox_1st, BBox bBox)
        {
            // Compares only sizes, not positions: true when width and height each differ by at
            // most mBBoxWidth_MinOffsetLim. Example: 1000 by 800 against 1080 by 700 gives
            // differences 80 and 100, which is true because 100 is not greater than the limit.
            bool bRet = false;
            double BBox_dim_x_diff = Abs((bBox_1st.mMax.mX - bBox_1st.mMin.mX) - (bBox.mMax.mX - bBox.mMin.mX));
            double BBox_dim_y_diff = Abs((bBox_1st.mMax.mY - bBox_1st.mMin.mY) - (bBox.mMax.mY - bBox.mMin.mY));
            if (Abs(BBox_dim_y_diff) > mBBoxWidth_MinOffsetLim ||
                Abs(BBox_dim_x_diff) > mBBoxWidth_MinOffsetLim)
            {
                bRet = false;
            }
            else
            {
                bRet = true;
            }
            return bRet;
        }

        /// <summary>删除mergeNew Ugm中的原始Station并加入合并后的Station</summary>
        /// <param name="ugmNew_JObj">mergeNew Ugm</param>
        /// <param name="stationIdsOri4Del">待删除的原始StationId</param>
        /// <param name="allStationsMerged4Copy">合并后的Station</param>
        public static void UpdateUgmStations(JObject ugmNew_JObj, List<string> stationIdsOri4Del, List<JObject> allStationsMerged4Copy)
        {
            // Removes, for each listed id, the first scanstation with that id, then appends the
            // merged stations. Example: deleting a and b from [a, c, b] leaves [c] before the
            // merged stations are added. Every scanstation entry must carry "id" for the
            // comparison to succeed.
            if (ugmNew_JObj != null && stationIdsOri4Del != null && allStationsMerged4Copy != null)
            {
                if (ugmNew_JObj.ContainsKey("scanstation"))
                {
                    JArray scanstations_JArr = (JArray)ugmNew_JObj["scanstation"];
                    for (int i = 0; i < stationIdsOri4Del.Count; i++)
                    {
                        for (int j = 0; j < scanstations_JArr.Count; j++)
                        {
                            if (stationIdsOri4Del[i] == scanstations_JArr[j]["id"].ToString())
                            {
                                // Break after RemoveAt avoids stepping past the shifted element
                                // and limits each id to one removal.
                                scanstations_JArr.RemoveAt(j);
                                break;
                            }
                        }
                    }
                    for (int i = 0; i < allStationsMerged4Copy.Count; i++)
                    {
                        JObject station_JObj = allStationsMerged4Copy[i];
                        if (station_JObj != null)
                        {
                            ((JArray)ugmNew_JObj["scanstation"]).Add(station_JObj);
                        }
                    }
                }
            }
        }

        /// <summary>指定模式的Ugm附加到mergeNew Ugm中</summary>
        /// <param name="ugmNew_JObj">mergeNew Json对象</param>
        /// <param name="which">指定的哪种模式</param>
        /// <param name="storey2ModBims4CopyMap">Dictionary(storey, ModDoors/ModWindows/ModLines4Copy/ModPoints4Copy)</param>
        public static void Add2UgmFromDic(JObject ugmNew_JObj, string which, Dictionary<int, List<JObject>> storey2ModBims4CopyMap)
        {
            // Appends every list of the map, in the dictionary's enumeration order of storeys, to
            // the base array named by which; the base document must already have that key as an
            // array.
            if (ugmNew_JObj != null && which != null && storey2ModBims4CopyMap != null)
            {
                foreach (KeyValuePair<int, List<JObject>> kvp in storey2ModBims4CopyMap)
                {
                    for (int i = 0; i < kvp.Value.Count; i++)
                    {
                        JObject modBim4Merge = kvp.Value[i];
                        if (modBim4Merge != null)
                        {
                            ((JArray)ugmNew_JObj[which]).Add(modBim4Merge);
                        }
                    }
                }
            }
        }

        /// <summary>依据拷贝之用的SpatialRegions修改mergeNew Ugm</summary>
        /// <param name="storey2SpatialRegionsMap">Dictionary(键值为楼层Storey，键值为该楼层的SpatialRegions)</param>
        /// <param name="ugmNew_JObj_1st">mergeNew Ugm</param>
        public static void MergeSpatialLivingRooms2UgmNew1st(Dictionary<int, List<SpatialRegion>> storey2SpatialRegionsMap, JObject ugmNew_JObj_1st)
        {
            // Gives every region a fresh id Spatial_0, Spatial_1 and so on, numbered across all
            // storeys in map order. It writes the region's translated vertices with z 0 and
            // records its source storey under storey, so storey 0 entries are the projection
            // rectangles.
            int spareUUID = 0;
            foreach (KeyValuePair<int, List<SpatialRegion>> kvp in storey2SpatialRegionsMap)
            {
                for (int i = 0; i < kvp.Value.Count; i++)
                {
                    // Post-increment makes the first id Spatial_0, and ids never repeat within one
                    // call.
                    string newSpReId = string.Format("Spatial_{0}", spareUUID++);
                    JObject spatialLivingRoom_copy = new JObject();
                    spatialLivingRoom_copy["component"] = new JArray();
                    spatialLivingRoom_copy["vertices"] = new JArray();
                    spatialLivingRoom_copy["definition"] = "spatiallivingroom";
                    spatialLivingRoom_copy["id"] = newSpReId;
                    spatialLivingRoom_copy["value"] = newSpReId;
                    spatialLivingRoom_copy["name"] = newSpReId;
                    spatialLivingRoom_copy.Add("storey", kvp.Key);
                    // mVerticesTrans holds base coordinates, so each room lines up with the
                    // elements copied into the base document.
                    for (int j = 0; j < kvp.Value[i].mVerticesTrans.Count; j++)
                    {
                        JArray xyArr = new JArray() { kvp.Value[i].mVerticesTrans[j].mX, kvp.Value[i].mVerticesTrans[j].mY, 0 };
                        ((JArray)spatialLivingRoom_copy["vertices"]).Add(xyArr);
                    }
                    ((JArray)ugmNew_JObj_1st["elements"]["nodes"]).Add(spatialLivingRoom_copy);
                }
            }
        }

    #region SupportFunc
        /// <summary>把指定的所有Json文件读入为Array</summary>
        /// <param name="allUgmJson_FilePaths">指定Json文件路径</param>
        /// <returns>存储Ugm的Array</returns>
        public static List<JObject> ReadAllUgmJson(List<string> allUgmJson_FilePaths)
        {
            // Picks the reader by the text after the last dot: ".gz" files are first decompressed
            // to the same path without ".gz" (a.json.gz becomes a.json), which is then read. The
            // comparison is case-sensitive, and a path with no dot makes Substring(-1) throw.
            List<JObject> allStoreyUgms = new List<JObject>();
            if (allUgmJson_FilePaths != null)
            {
                for (int i = 0; i < allUgmJson_FilePaths.Count; i++)
                {
                    string jsonFilePath = allUgmJson_FilePaths[i];
                    int dotIndex = jsonFilePath.LastIndexOf('.');
                    string extString = jsonFilePath.Substring(dotIndex);
                    string jsonText = null;
                    if (extString == ".gz")
                    {
                        string ungzedFilePath = jsonFilePath.Substring(0, dotIndex);
                        Compressor.DecompressGZip(jsonFilePath, ungzedFilePath);
                        jsonText = File.ReadAllText(ungzedFilePath);
                    }
                    else if (extString == ".json")
                    {
                        jsonText = File.ReadAllText(jsonFilePath);
                    }
                    else
                    {
                        // Unrecognised files add no entry, so the list can be shorter than the
                        // input and later files take lower storey numbers.
                        continue;
                    }
                    if (jsonText != null && jsonText != "")
                    {
                        JObject ugm_JObj = JObject.Parse(jsonText);
                        allStoreyUgms.Add(ugm_JObj);
                    }
                }
            }
            return allStoreyUgms;
        }

        /// <summary>Json对象写入指定Json文件</summary>
        /// <param name="path">指定Json文件</param>
        /// <param name="jObj">指定Json对象</param>
        public static void WriteUgm2Json(string path, JObject jObj)
        {
            // JToken.ToString writes indented JSON, and File.WriteAllText replaces any existing
            // file at the path.
            string jsonText = jObj.ToString();
            File.WriteAllText(path, jsonText);
        }

    #endregion
    }

}
