/*
 * Compares two UGM JSON snapshots, one taken before an edit and one after, and writes a JSON
 * report of which element ids changed. DiffUgmsTool reads and parses both files into the shared
 * static fields mUgmBefore_JObj and mUgmAfter_JObj. DiffAllAfter2Before and DiffBimAfter2Before
 * then read those fields, so they only work after that parsing step. For each of ten element
 * kinds, the report lists ids repeated within each snapshot and ids that differ between them,
 * pairing elements by id and handing each pair to a kind-specific IsEqual_ method. Those methods
 * compare properties as JSON text, except coordinates, which go through the Point class and count
 * as equal within mDisOffset.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Windows.Forms;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Dwg2Ugm.Src.OperateUgm
{
    public class DiffUgms
    {
        /// <summary>
        /// Parsed before and after snapshots, assigned by DiffUgmsTool and read by the diff
        /// methods; they stay null until that call, and each later call replaces them.
        /// </summary>
        public static JObject mUgmBefore_JObj = null;
        public static JObject mUgmAfter_JObj = null;
        /// <summary>
        /// Distance threshold for IsEqual_Coordinate: two coordinates match only when
        /// Point.DistanceTo returns strictly less than this value.
        /// </summary>
        public static double mDisOffset = 0.1;

        /// <summary>
        /// 修改ugm时，以修改前的ugm记录为修改前的ugm1.json，修改后的ugm记录为修改后的ugm2.json
        /// ugm修改前后是应该只有需要修改的部分发生变化，而其他未修改的部分是应该保持一致的
        /// 此工具用于对ugm修改前后进行对比，检测有哪些构件的哪些属性发生了什么样的变化
        /// </summary>
        public static void TestDiffTool()
        {
            // Fixed input and output paths; the call below reads the first two files and writes
            // the report to the third, replacing any file already there.
            string ugmBefore_FilePath = @"C:\Users\Administrator\Desktop\1st.json";
            string ugmAfter_FilePath = @"C:\Users\Administrator\Desktop\1st_new.json";
            string diffResult_FilePath = @"C:\Users\Administrator\Desktop\diff.json";

            DiffUgmsTool(ugmBefore_FilePath, ugmAfter_FilePath, diffResult_FilePath);
        }

        /// <summary>
        /// 修改ugm时，以修改前的ugm记录为修改前的ugm1.json，修改后的ugm记录为修改后的ugm2.json
        /// ugm修改前后是应该只有需要修改的部分发生变化，而其他未修改的部分是应该保持一致的
        /// 此工具用于对ugm修改前后进行对比，检测有哪些构件的哪些属性发生了什么样的变化
        /// </summary>
        public static void DiffUgmsTool(string ugmBefore_FilePath, string ugmAfter_FilePath, string diffResult_FilePath)
        {
            // ugm 修改前后的记录
            string ugmBefore_Json = File.ReadAllText(ugmBefore_FilePath);
            string ugmAfter_Json = File.ReadAllText(ugmAfter_FilePath);

            // JObject.Parse throws if either text is not a JSON object at its root. The results go
            // into static fields because DiffAllAfter2Before takes no parameters and reads them
            // from there.
            mUgmBefore_JObj = JObject.Parse(ugmBefore_Json);
            mUgmAfter_JObj = JObject.Parse(ugmAfter_Json);

            // 获取ugm 修改前后的重复的id记录
            JObject dupIdsBefore_JObj = GetAllDuplicateIds(mUgmBefore_JObj);
            // Each snapshot is scanned on its own for repeated ids; the diff below pairs elements
            // by id and does not use these lists.
            JObject dupIdsAfter_JObj = GetAllDuplicateIds(mUgmAfter_JObj);

            // ugm修改后相对于修改前哪些构件发生变化
            JObject diffAfter2Before_JObj = DiffAllAfter2Before();

            // The report has three top-level keys, and JObject.ToString writes it as indented
            // JSON.
            JObject diffResult_JObj = new JObject();
            diffResult_JObj.Add("DupIds_Before", dupIdsBefore_JObj);
            diffResult_JObj.Add("DupIds_After", dupIdsAfter_JObj);
            diffResult_JObj.Add("DiffA2B", diffAfter2Before_JObj);

            string diffResult_Json = diffResult_JObj.ToString();
            File.WriteAllText(diffResult_FilePath, diffResult_Json);
        }

        /// <summary>
        /// ugm修改后相对于修改前哪些构件发生变化
        /// </summary>
        public static JObject DiffAllAfter2Before()
        {
            // Each kind's key carries the number of ids found for it, for example "door_2" for two
            // door ids, so readers must match keys by prefix rather than by exact name.
            JObject diffAfter2Before_JObj = new JObject();

            // Every kind must exist as an array in both snapshots; a missing one casts to a null
            // array and DiffBimAfter2Before throws on its Count.
            JArray pointDiff_JArr = DiffBimAfter2Before("point");
            JArray lineDiff_JArr = DiffBimAfter2Before("line");
            JArray rendermaterialDiff_JArr = DiffBimAfter2Before("rendermaterial");
            JArray layerDiff_JArr = DiffBimAfter2Before("layer");
            JArray windowDiff_JArr = DiffBimAfter2Before("window");
            JArray doorDiff_JArr = DiffBimAfter2Before("door");
            JArray roomDiff_JArr = DiffBimAfter2Before("room");
            JArray drywallDiff_JArr = DiffBimAfter2Before("drywall");
            JArray mainwallDiff_JArr = DiffBimAfter2Before("mainwall");
            JArray scanstationDiff_JArr = DiffBimAfter2Before("scanstation");

            diffAfter2Before_JObj.Add($"point_{pointDiff_JArr.Count}", pointDiff_JArr);
            diffAfter2Before_JObj.Add($"line_{lineDiff_JArr.Count}", lineDiff_JArr);
            diffAfter2Before_JObj.Add($"rendermaterial_{rendermaterialDiff_JArr.Count}", rendermaterialDiff_JArr);
            diffAfter2Before_JObj.Add($"layer_{layerDiff_JArr.Count}", layerDiff_JArr);
            diffAfter2Before_JObj.Add($"window_{windowDiff_JArr.Count}", windowDiff_JArr);
            diffAfter2Before_JObj.Add($"door_{doorDiff_JArr.Count}", doorDiff_JArr);
            diffAfter2Before_JObj.Add($"room_{roomDiff_JArr.Count}", roomDiff_JArr);
            diffAfter2Before_JObj.Add($"drywall_{drywallDiff_JArr.Count}", drywallDiff_JArr);
            diffAfter2Before_JObj.Add($"mainwall_{mainwallDiff_JArr.Count}", mainwallDiff_JArr);
            diffAfter2Before_JObj.Add($"scanstation_{scanstationDiff_JArr.Count}", scanstationDiff_JArr);

            return diffAfter2Before_JObj;
        }

        /// <summary>
        /// Returns ids of one kind that differ between the snapshots: changed elements, elements
        /// only in the after snapshot and elements only in the before snapshot, all in one flat
        /// array with nothing marking which case applied.
        /// </summary>
        public static JArray DiffBimAfter2Before(string bim)
        {
            JArray bimDiff_JArr = new JArray();

            // Both arrays come from the static snapshots, so DiffUgmsTool must have parsed them
            // first; every element needs an id property, or the null lookup makes ToString throw.
            JArray bimAfter_JArr = (JArray)mUgmAfter_JObj[bim];
            JArray bimBefore_JArr = (JArray)mUgmBefore_JObj[bim];

            // 以构件的id为基准进行对比
            Dictionary<string, bool> idAfter_Map = new Dictionary<string, bool>();
            // A true value means the id has not been paired yet; because keys are ids, repeated
            // ids within one array share one entry, and only the first element carrying that id
            // can be paired.
            Dictionary<string, bool> idBefore_Map = new Dictionary<string, bool>();

            for (int i = 0; i < bimAfter_JArr.Count; i++)
            {
                string id = bimAfter_JArr[i]["id"].ToString();
                idAfter_Map[id] = true;
            }

            for (int j = 0; j < bimBefore_JArr.Count; j++)
            {
                string id = bimBefore_JArr[j]["id"].ToString();
                idBefore_Map[id] = true;
            }

            // Pairs each after element with the first before element that has the same id, while
            // both ids are unpaired and both elements declare this kind in definition. Example:
            // after [A,B,C], before [A,B,D], with B edited: A matches and is dropped, B is added
            // as changed, C finds no partner and is added, and D is added later as deleted, giving
            // [B,C,D].
            for (int i = 0; i < bimAfter_JArr.Count; i++)
            {
                bool isFind = false;
                string idAfter = bimAfter_JArr[i]["id"].ToString();

                for (int j = 0; j < bimBefore_JArr.Count; j++)
                {
                    string idBefore = bimBefore_JArr[j]["id"].ToString();

                    // Clearing the flags after a pairing makes this test fail for any later
                    // element with the same id, so each id is paired at most once. An element
                    // whose definition is not this kind never pairs and ends up reported as added
                    // or deleted.
                    if (idAfter == idBefore &&
                        bimAfter_JArr[i]["definition"].ToString() == bim &&
                        bimBefore_JArr[j]["definition"].ToString() == bim &&
                        idAfter_Map[idAfter] &&
                        idBefore_Map[idBefore])
                    {
                        // Stays false for a kind with no case below, so such a pair would be
                        // reported as changed; each of the ten kinds passed by DiffAllAfter2Before
                        // has a case, and the casts require both elements to be JSON objects.
                        bool isEqual = false;

                        // 判断修改后的构件是否与修改前的构件相同
                        switch (bim)
                        {
                            case "point":
                                isEqual = IsEqual_point((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "line":
                                isEqual = IsEqual_line((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "rendermaterial":
                                isEqual = IsEqual_rendermaterial((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "layer":
                                isEqual = IsEqual_layer((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "window":
                                isEqual = IsEqual_window((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "door":
                                isEqual = IsEqual_door((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "room":
                                isEqual = IsEqual_room((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "drywall":
                                isEqual = IsEqual_drywall((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "mainwall":
                                isEqual = IsEqual_mainwall((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;

                            case "scanstation":
                                isEqual = IsEqual_scanstation((JObject)bimAfter_JArr[i], (JObject)bimBefore_JArr[j]);
                                break;
                        }

                        // Both ids are marked as paired in either branch, which keeps the before
                        // element out of the deleted list built at the end.
                        if (isEqual == true)
                        {
                            // 这个构件的修改是ok的
                            idAfter_Map[idAfter] = false;
                            idBefore_Map[idBefore] = false;
                            isFind = true;
                            // Stops scanning once an equal partner is found; the changed branch
                            // does not break, but its cleared flags stop later same-id before
                            // entries from pairing.
                            break;
                        }
                        else
                        {
                            // 这个构件的修改是有问题的
                            bimDiff_JArr.Add(idAfter);
                            idAfter_Map[idAfter] = false;
                            idBefore_Map[idBefore] = false;
                            isFind = true;
                        }
                    }
                }

                // Reached when no before element paired: a new id, an id already used by an
                // earlier after element with the same id, or a definition mismatch. The id is then
                // reported as added.
                if (isFind == false)
                {
                    // 这个构件为新增的构件
                    bimDiff_JArr.Add(idAfter);
                    idAfter_Map[idAfter] = false;
                }
            }

            // 处理map中遗漏的此bim构件
            foreach (KeyValuePair<string, bool> item in idAfter_Map)
            {
                if (item.Value == true)
                {
                    // 这个构件为新增的构件
                    bimDiff_JArr.Add(item.Key);
                }
            }
            // Before ids still flagged true were never paired, so they are reported as deleted, in
            // the dictionary's enumeration order.
            foreach (KeyValuePair<string, bool> item in idBefore_Map)
            {
                if (item.Value == true)
                {
                    // 这个构件为删除的构件
                    bimDiff_JArr.Add(item.Key);
                }
            }

            return bimDiff_JArr;
        }

        /// <summary>
        /// 判断修改后的点是否与修改前的点相同
        /// </summary>
        public static bool IsEqual_point(JObject pointAfter_JObj, JObject pointBefore_JObj)
        {
            bool isEqual = false;

            // value and name must match as exact text, while location is compared with the
            // distance tolerance. A missing property reads as null and makes ToString or the
            // coordinate lookup throw.
            if (pointAfter_JObj["value"].ToString() == pointBefore_JObj["value"].ToString() &&
                pointAfter_JObj["name"].ToString() == pointBefore_JObj["name"].ToString() &&
                IsEqual_Coordinate((JArray)pointAfter_JObj["location"], (JArray)pointBefore_JObj["location"]))
            {
                isEqual = true;
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的线是否与修改前的线相同
        /// </summary>
        public static bool IsEqual_line(JObject lineAfter_JObj, JObject lineBefore_JObj)
        {
            bool isEqual = false;

            // start and end are compared by their exact JSON text with no distance tolerance,
            // unlike a point's location, so any textual difference in them counts as a change.
            if (lineAfter_JObj["value"].ToString() == lineBefore_JObj["value"].ToString() &&
                lineAfter_JObj["name"].ToString() == lineBefore_JObj["name"].ToString() &&
                lineAfter_JObj["start"].ToString() == lineBefore_JObj["start"].ToString() &&
                lineAfter_JObj["end"].ToString() == lineBefore_JObj["end"].ToString() &&
                lineAfter_JObj["material"].ToString() == lineBefore_JObj["material"].ToString() &&
                lineAfter_JObj["layer"].ToString() == lineBefore_JObj["layer"].ToString())
            {
                isEqual = true;
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的材质是否与修改前的材质相同
        /// </summary>
        public static bool IsEqual_rendermaterial(JObject rendermaterialAfter_JObj, JObject rendermaterialBefore_JObj)
        {
            bool isEqual = false;

            // Every property is compared by exact text; if color holds an array or object, its
            // whole JSON text, including element order, must match.
            if (rendermaterialAfter_JObj["value"].ToString() == rendermaterialBefore_JObj["value"].ToString() &&
                rendermaterialAfter_JObj["name"].ToString() == rendermaterialBefore_JObj["name"].ToString() &&
                rendermaterialAfter_JObj["lineType"].ToString() == rendermaterialBefore_JObj["lineType"].ToString() &&
                rendermaterialAfter_JObj["lineWeight"].ToString() == rendermaterialBefore_JObj["lineWeight"].ToString() &&
                rendermaterialAfter_JObj["transparency"].ToString() == rendermaterialBefore_JObj["transparency"].ToString() &&
                rendermaterialAfter_JObj["color"].ToString() == rendermaterialBefore_JObj["color"].ToString())
            {
                isEqual = true;
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的图层是否与修改前的图层相同
        /// </summary>
        public static bool IsEqual_layer(JObject layerAfter_JObj, JObject layerBefore_JObj)
        {
            bool isEqual = false;

            // Beyond matching value, name and type, a layer only counts as unchanged when both its
            // name and its type are names accepted by IsBimLayer, so an identical layer with any
            // other name or type is still reported. Checking only the after values is enough
            // because they must already equal the before ones.
            if (layerAfter_JObj["value"].ToString() == layerBefore_JObj["value"].ToString() &&
                layerAfter_JObj["name"].ToString() == layerBefore_JObj["name"].ToString() &&
                layerAfter_JObj["type"].ToString() == layerBefore_JObj["type"].ToString() &&
                IsBimLayer(layerAfter_JObj["name"].ToString()) &&
                IsBimLayer(layerAfter_JObj["type"].ToString()))
            {
                isEqual = true;
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的窗是否与修改前的窗相同
        /// </summary>
        public static bool IsEqual_window(JObject windowAfter_JObj, JObject windowBefore_JObj)
        {
            bool isEqual = false;

            // _id and updatedAt are part of the test, so a window whose only change is its
            // updatedAt text is still reported. data is compared entry by entry, and lines as an
            // array of arrays, both in order.
            if (windowAfter_JObj["name"].ToString() == windowBefore_JObj["name"].ToString() &&
                windowAfter_JObj["room"].ToString() == windowBefore_JObj["room"].ToString() &&
                windowAfter_JObj["material"].ToString() == windowBefore_JObj["material"].ToString() &&
                windowAfter_JObj["_id"].ToString() == windowBefore_JObj["_id"].ToString() &&
                windowAfter_JObj["updatedAt"].ToString() == windowBefore_JObj["updatedAt"].ToString() &&
                IsEqual_Arr((JArray)windowAfter_JObj["data"], (JArray)windowBefore_JObj["data"]) &&
                IsEqual_ArrArr((JArray)windowAfter_JObj["lines"], (JArray)windowBefore_JObj["lines"]))
            {
                isEqual = true;
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的门是否与修改前的门相同
        /// </summary>
        public static bool IsEqual_door(JObject doorAfter_JObj, JObject doorBefore_JObj)
        {
            bool isEqual = false;

            // Same checks as IsEqual_window, property for property.
            if (doorAfter_JObj["name"].ToString() == doorBefore_JObj["name"].ToString() &&
                doorAfter_JObj["room"].ToString() == doorBefore_JObj["room"].ToString() &&
                doorAfter_JObj["material"].ToString() == doorBefore_JObj["material"].ToString() &&
                doorAfter_JObj["_id"].ToString() == doorBefore_JObj["_id"].ToString() &&
                doorAfter_JObj["updatedAt"].ToString() == doorBefore_JObj["updatedAt"].ToString() &&
                IsEqual_Arr((JArray)doorAfter_JObj["data"], (JArray)doorBefore_JObj["data"]) &&
                IsEqual_ArrArr((JArray)doorAfter_JObj["lines"], (JArray)doorBefore_JObj["lines"]))
            {
                isEqual = true;
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的房间是否与修改前的房间相同
        /// </summary>
        public static bool IsEqual_room(JObject roomAfter_JObj, JObject roomBefore_JObj)
        {
            bool isEqual = false;

            // points is a list of coordinate pairs compared by index with the distance tolerance,
            // so the same outline listed from a different starting vertex counts as changed.
            if (roomAfter_JObj["name"].ToString() == roomBefore_JObj["name"].ToString() &&
                roomAfter_JObj["bim"].ToString() == roomBefore_JObj["bim"].ToString() &&
                roomAfter_JObj["mergeNum"].ToString() == roomBefore_JObj["mergeNum"].ToString() &&
                roomAfter_JObj["_id"].ToString() == roomBefore_JObj["_id"].ToString() &&
                roomAfter_JObj["updatedAt"].ToString() == roomBefore_JObj["updatedAt"].ToString() &&
                IsEqual_Coordinates((JArray)roomAfter_JObj["points"], (JArray)roomBefore_JObj["points"]))
            {
                // apartment is optional. If both rooms have it, apartment and template must match,
                // and template must then exist in both; if only one has it, the room counts as
                // changed; if neither has it, template is not read.
                if (roomAfter_JObj.ContainsKey("apartment") &&
                    roomBefore_JObj.ContainsKey("apartment"))
                {
                    if (roomAfter_JObj["apartment"].ToString() == roomBefore_JObj["apartment"].ToString() &&
                        roomAfter_JObj["template"].ToString() == roomBefore_JObj["template"].ToString())
                    {
                        isEqual = true;
                    }
                    else
                    {
                        isEqual = false;
                    }
                }
                else if (!roomAfter_JObj.ContainsKey("apartment") &&
                    !roomBefore_JObj.ContainsKey("apartment"))
                {
                    isEqual = true;
                }
                else
                {
                    isEqual = false;
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的隔断墙是否与修改前的隔断墙相同
        /// </summary>
        public static bool IsEqual_drywall(JObject drywallAfter_JObj, JObject drywallBefore_JObj)
        {
            bool isEqual = false;

            // Unlike windows and doors, material is not part of the test for a dry wall.
            if (drywallAfter_JObj["name"].ToString() == drywallBefore_JObj["name"].ToString() &&
                drywallAfter_JObj["room"].ToString() == drywallBefore_JObj["room"].ToString() &&
                drywallAfter_JObj["_id"].ToString() == drywallBefore_JObj["_id"].ToString() &&
                drywallAfter_JObj["updatedAt"].ToString() == drywallBefore_JObj["updatedAt"].ToString() &&
                IsEqual_Arr((JArray)drywallAfter_JObj["data"], (JArray)drywallBefore_JObj["data"]) &&
                IsEqual_ArrArr((JArray)drywallAfter_JObj["lines"], (JArray)drywallBefore_JObj["lines"]))
            {
                // original is optional, and a missing property reads as null from the indexer. If
                // both are present, their text must match; if both are absent, the walls count as
                // equal; if only one is present, the wall counts as changed.
                if (drywallAfter_JObj["original"] != null &&
                    drywallBefore_JObj["original"] != null)
                {
                    if (drywallAfter_JObj["original"].ToString() == drywallBefore_JObj["original"].ToString())
                    {
                        isEqual = true;
                    }
                    else
                    {
                        isEqual = false;
                    }
                }
                else if (drywallAfter_JObj["original"] == null &&
                    drywallBefore_JObj["original"] == null)
                {
                    isEqual = true;
                }
                else
                {
                    isEqual = false;
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的主墙是否与修改前的主墙相同
        /// </summary>
        public static bool IsEqual_mainwall(JObject mainwallAfter_JObj, JObject mainwallBefore_JObj)
        {
            bool isEqual = false;

            // Same checks as IsEqual_drywall, without the optional original property.
            if (mainwallAfter_JObj["name"].ToString() == mainwallBefore_JObj["name"].ToString() &&
                mainwallAfter_JObj["room"].ToString() == mainwallBefore_JObj["room"].ToString() &&
                mainwallAfter_JObj["_id"].ToString() == mainwallBefore_JObj["_id"].ToString() &&
                mainwallAfter_JObj["updatedAt"].ToString() == mainwallBefore_JObj["updatedAt"].ToString() &&
                IsEqual_Arr((JArray)mainwallAfter_JObj["data"], (JArray)mainwallBefore_JObj["data"]) &&
                IsEqual_ArrArr((JArray)mainwallAfter_JObj["lines"], (JArray)mainwallBefore_JObj["lines"]))
            {
                isEqual = true;
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断修改后的扫描站点是否与修改前的扫描站点相同
        /// </summary>
        public static bool IsEqual_scanstation(JObject scanstationAfter_JObj, JObject scanstationBefore_JObj)
        {
            bool isEqual = false;

            // stage is compared in full before its length is used below, so the after count read
            // there also holds for the before station.
            if (scanstationAfter_JObj["name"].ToString() == scanstationBefore_JObj["name"].ToString() &&
                scanstationAfter_JObj["_id"].ToString() == scanstationBefore_JObj["_id"].ToString() &&
                scanstationAfter_JObj["updatedAt"].ToString() == scanstationBefore_JObj["updatedAt"].ToString() &&
                IsEqual_Arr((JArray)scanstationAfter_JObj["stage"], (JArray)scanstationBefore_JObj["stage"]) &&
                IsEqual_Coordinate((JArray)scanstationAfter_JObj["point"], (JArray)scanstationBefore_JObj["point"]))
            {
                // The stage length decides how much more is compared: with one entry only
                // mainwalls, with two also room, drywalls, windows and doors. Any other length,
                // including zero, makes the station count as changed.
                if (((JArray)scanstationAfter_JObj["stage"]).Count == 1 &&
                    IsEqual_Arr((JArray)scanstationAfter_JObj["mainwalls"], (JArray)scanstationBefore_JObj["mainwalls"]))
                {
                    isEqual = true;
                }
                else if (((JArray)scanstationAfter_JObj["stage"]).Count == 2 &&
                    scanstationAfter_JObj["room"].ToString() == scanstationBefore_JObj["room"].ToString() &&
                    IsEqual_Arr((JArray)scanstationAfter_JObj["mainwalls"], (JArray)scanstationBefore_JObj["mainwalls"]) &&
                    IsEqual_Arr((JArray)scanstationAfter_JObj["drywalls"], (JArray)scanstationBefore_JObj["drywalls"]) &&
                    IsEqual_Arr((JArray)scanstationAfter_JObj["windows"], (JArray)scanstationBefore_JObj["windows"]) &&
                    IsEqual_Arr((JArray)scanstationAfter_JObj["doors"], (JArray)scanstationBefore_JObj["doors"]))
                {
                    isEqual = true;
                }
                else
                {
                    isEqual = false;
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        // 获取ugm中所有的重复的id记录
        public static JObject GetAllDuplicateIds(JObject ugm_JObj)
        {
            JObject dupIds_JObj = new JObject();

            // Each kind must be an array in the given snapshot, or GetBimDuplicateIds throws on
            // its Count.
            JArray dupPointsIds = GetBimDuplicateIds(ugm_JObj, "point");
            JArray dupLinesIds = GetBimDuplicateIds(ugm_JObj, "line");
            JArray dupRendermaterialsIds = GetBimDuplicateIds(ugm_JObj, "rendermaterial");
            JArray dupLayersIds = GetBimDuplicateIds(ugm_JObj, "layer");
            JArray dupWindowsIds = GetBimDuplicateIds(ugm_JObj, "window");
            JArray dupDoorsIds = GetBimDuplicateIds(ugm_JObj, "door");
            JArray dupRoomsIds = GetBimDuplicateIds(ugm_JObj, "room");
            JArray dupDrywallsIds = GetBimDuplicateIds(ugm_JObj, "drywall");
            JArray dupMainwallsIds = GetBimDuplicateIds(ugm_JObj, "mainwall");
            JArray dupScanstationIds = GetBimDuplicateIds(ugm_JObj, "scanstation");

            // Keys carry the count of repeated ids per kind, for example "line_0" when no line id
            // repeats.
            dupIds_JObj.Add($"point_{dupPointsIds.Count}", dupPointsIds);
            dupIds_JObj.Add($"line_{dupLinesIds.Count}", dupLinesIds);
            dupIds_JObj.Add($"rendermaterial_{dupRendermaterialsIds.Count}", dupRendermaterialsIds);
            dupIds_JObj.Add($"layer_{dupLayersIds.Count}", dupLayersIds);
            dupIds_JObj.Add($"window_{dupWindowsIds.Count}", dupWindowsIds);
            dupIds_JObj.Add($"door_{dupDoorsIds.Count}", dupDoorsIds);
            dupIds_JObj.Add($"room_{dupRoomsIds.Count}", dupRoomsIds);
            dupIds_JObj.Add($"drywall_{dupDrywallsIds.Count}", dupDrywallsIds);
            dupIds_JObj.Add($"mainwall_{dupMainwallsIds.Count}", dupMainwallsIds);
            dupIds_JObj.Add($"scanstation", dupScanstationIds);

            return dupIds_JObj;
        }

        // 获取ugm中某个构件的所有的重复的id记录
        public static JArray GetBimDuplicateIds(JObject ugm_JObj, string bim)
        {
            // The HashSet holds ids seen so far, and each later sighting of a seen id is appended.
            // An id present three times therefore appears twice in the result, and an id present
            // once not at all.
            JArray bimArr = (JArray)ugm_JObj[bim];
            HashSet<string> idsHashSet = new HashSet<string>();
            JArray dupIds = new JArray();

            for (int i = 0; i < bimArr.Count; i++)
            {
                string id = bimArr[i]["id"].ToString();

                if (idsHashSet.Contains(id) == false)
                {
                    idsHashSet.Add(id);
                    continue;
                }

                dupIds.Add(id);
            }

            return dupIds;
        }

        // 判断2个坐标是否相同(z坐标默认是0)
        public static bool IsEqual_Coordinate(JArray coorAfter_JArr, JArray coorBefore_JArr)
        {
            bool isEqual = false;

            // Only the first two entries are read, so any third component is ignored and both
            // points get z 0. Each entry must parse as a number or double.Parse throws, and an
            // array with fewer than two entries makes the index throw.
            double coorAfterX = double.Parse(coorAfter_JArr[0].ToString());
            double coorAfterY = double.Parse(coorAfter_JArr[1].ToString());
            Point coorAfter_Point = new Point(coorAfterX, coorAfterY, 0);

            double coorBeforeX = double.Parse(coorBefore_JArr[0].ToString());
            double coorBeforeY = double.Parse(coorBefore_JArr[1].ToString());
            Point coorBefore_Point = new Point(coorBeforeX, coorBeforeY, 0);

            // DistanceTo divides the squared sum by 3. With the 0.1 threshold, points differing
            // only in x by 0.15 give sqrt(0.0225/3) ≈ 0.087 and count as equal, while a difference
            // of 0.2 gives ≈ 0.115 and does not.
            if (coorAfter_Point.DistanceTo(coorBefore_Point) < mDisOffset)
            {
                isEqual = true;
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        // 判断2组坐标是否相同
        public static bool IsEqual_Coordinates(JArray coorsAfter_JArr, JArray coorsBefore_JArr)
        {
            // Pairs are compared by index, so counts must match and order matters; two empty
            // arrays count as equal because the loop never runs.
            bool isEqual = true;

            if (coorsAfter_JArr.Count == coorsBefore_JArr.Count)
            {
                for (int i = 0; i < coorsAfter_JArr.Count; i++)
                {
                    if (IsEqual_Coordinate((JArray)coorsAfter_JArr[i], (JArray)coorsBefore_JArr[i]) == false)
                    {
                        isEqual = false;
                        break;
                    }
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        // 判断lines中2个数组是否相同
        public static bool IsEqual_ArrArr(JArray linesAfter_JArr, JArray linesBefore_JArr)
        {
            // Each inner element must itself be an array, since it is cast to JArray before
            // IsEqual_Arr compares it entry by entry; empty outer arrays count as equal.
            bool isEqual = true;

            if (linesAfter_JArr.Count == linesBefore_JArr.Count)
            {
                for (int i = 0; i < linesAfter_JArr.Count; i++)
                {
                    if (IsEqual_Arr((JArray)linesAfter_JArr[i], (JArray)linesBefore_JArr[i]) == false)
                    {
                        isEqual = false;
                        break;
                    }
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        // 判断2个数组是否相同
        public static bool IsEqual_Arr(JArray subBimAfter_JArr, JArray subBimBefore_JArr)
        {
            // Entries are compared by their JSON text, so nested objects must match in content and
            // property order. A string "1" and a number 1 both give the text 1 and compare equal.
            bool isEqual = true;

            if (subBimAfter_JArr.Count == subBimBefore_JArr.Count)
            {
                for (int i = 0; i < subBimAfter_JArr.Count; i++)
                {
                    if (subBimAfter_JArr[i].ToString() != subBimBefore_JArr[i].ToString())
                    {
                        isEqual = false;
                        break;
                    }
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        /// <summary>
        /// 判断图层信息是否是bim的图层信息
        /// </summary>
        public static bool IsBimLayer(string bimLayer)
        {
            // The match is exact and case-sensitive against eleven fixed names, so "mainwall" or a
            // name with extra spaces is rejected.
            bool isBimlayer = false;

            if (bimLayer == "MainWall" || bimLayer == "DryWall" || bimLayer == "Door" || bimLayer == "Window" ||
                bimLayer == "Column" || bimLayer == "Beam" || bimLayer == "Room" || bimLayer == "Elevator" ||
                bimLayer == "Stair" || bimLayer == "Floor" || bimLayer == "Ceiling")
            {
                isBimlayer = true;
            }
            else
            {
                isBimlayer = false;
            }

            return isBimlayer;
        }
    }

    /// <summary>
    /// Mutable 3D point with public coordinate fields; here it serves the distance check in
    /// IsEqual_Coordinate.
    /// </summary>
    public class Point
    {
        public double mX;
        public double mY;
        public double mZ;
        public Point()
        {
            mX = 0.0;
            mY = 0.0;
            mZ = 0.0;
        }

        public Point(double _x, double _y, double _z)
        {
            mX = _x;
            mY = _y;
            mZ = _z;
        }

        /// <summary>
        /// Copy constructor; a null argument throws when its fields are read.
        /// </summary>
        public Point(Point _point)
        {
            mX = _point.mX;
            mY = _point.mY;
            mZ = _point.mZ;
        }

        /// <summary>
        /// Returns this point minus the argument as a vector; a null argument yields the zero
        /// vector instead of throwing.
        /// </summary>
        public Vector Subtract(Point _point)
        {
            Vector vector = new Vector(0.0, 0.0, 0.0);

            if (_point != null)
            {
                double x = this.mX - _point.mX;
                double y = this.mY - _point.mY;
                double z = this.mZ - _point.mZ;

                vector = new Vector(x, y, z);
            }

            return vector;
        }

        /// <summary>
        /// Returns a new point moved by the vector and leaves this point unchanged; a null vector
        /// yields an unmoved copy.
        /// </summary>
        public Point Plus(Vector _vector)
        {
            Point point = new Point(this.mX, this.mY, this.mZ);

            if (_vector != null)
            {
                double x = this.mX + _vector.mX;
                double y = this.mY + _vector.mY;
                double z = this.mZ + _vector.mZ;

                point = new Point(x, y, z);
            }

            return point;
        }

        /// <summary>
        /// Returns the root of the mean of the squared coordinate differences, which is the
        /// straight-line distance divided by the square root of 3. For (0,0,0) and (3,0,0) it gives
        /// sqrt(9/3) ≈ 1.732 rather than 3; a null argument throws.
        /// </summary>
        public double DistanceTo(Point _point)
        {
            double x2 = (this.mX - _point.mX) * (this.mX - _point.mX);
            double y2 = (this.mY - _point.mY) * (this.mY - _point.mY);
            double z2 = (this.mZ - _point.mZ) * (this.mZ - _point.mZ);

            double dis = Math.Sqrt((x2 + y2 + z2) / 3.0);
            return dis;
        }
    }

    /// <summary>
    /// Plain three-component holder returned by Point.Subtract and taken by Point.Plus, with no
    /// operations of its own.
    /// </summary>
    public class Vector
    {
        public double mX;
        public double mY;
        public double mZ;
        public Vector()
        {
            mX = 0.0;
            mY = 0.0;
            mZ = 0.0;
        }

        public Vector(double _x, double _y, double _z)
        {
            mX = _x;
            mY = _y;
            mZ = _z;
        }

        /// <summary>
        /// Copy constructor; a null argument throws when its fields are read.
        /// </summary>
        public Vector(Vector _vector)
        {
            mX = _vector.mX;
            mY = _vector.mY;
            mZ = _vector.mZ;
        }
    }
}
