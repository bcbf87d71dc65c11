/*
 * Checks that an architecture drawing and a structure drawing, both UGM JSON files, each contain
 * wall lines. It then hands both paths, the output path and the alignment offsets to
 * Program.Match. IsValid4Match maps each layer to its bcTag and each line to its layer, and
 * CountLineByBcTag sums the lines on layers with the required tag. The offsets come from
 * AlignUgmsCoor.CalcAlignVecs and are truncated to integer pairs. Success is judged only by
 * whether Program.Match left a file at the output path.
 */
using Dwg2Ugm.Src.WallTypeRecognize;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.IO;

namespace Dwg2Ugm.Src.OperateUgm
{
    public class AutoVisionRecogArchi
    {
        /// <summary>
        /// Runs the matcher on fixed desktop paths and writes architectureNew.json next to them.
        /// </summary>
        public static void TestAutoVisionRecogArchiFunc()
        {
            var archi_FilePath = @"C:\Users\Administrator\Desktop\architecture.json";
            var struc_FilePath = @"C:\Users\Administrator\Desktop\structure.json";
            AutoVisionRecogArchiFunc(archi_FilePath, struc_FilePath, @"C:\Users\Administrator\Desktop\architectureNew.json");
        }

        //需满足下列条件：
        //建筑图与结构图中都必须要有墙
        //参数1：建筑图文件路径；参数2：结构图文件路径；参数3：保存路径，返回一个bool
        public static bool AutoVisionRecogArchiFunc(string archi_FilePath, string struc_FilePath, string archiNew_FilePath)
        {
            bool result = false;
            if (File.Exists(archi_FilePath) && File.Exists(struc_FilePath))
            {
                // Deleting any earlier output first keeps the File.Exists check at the end from
                // treating a leftover file as this run's success.
                if (File.Exists(archiNew_FilePath))
                {
                    //如果以前生成过ugm文件，每次生成前需要清理旧文件
                    File.Delete(archiNew_FilePath);
                }
                var archiRoot_JObj = JObject.Parse(File.ReadAllText(archi_FilePath));
                var strucRoot_JObj = JObject.Parse(File.ReadAllText(struc_FilePath));
                // Architecture needs lines on layers tagged Wall, while Structure needs lines on
                // layers tagged MainWall; either check failing skips the match.
                bool validResArchi = IsValid4Match(archiRoot_JObj, "Architecture");
                bool validResStruc = IsValid4Match(strucRoot_JObj, "Structure");
                if (validResArchi && validResStruc)
                {

                    Vector firstAlignVec = new Vector(0, 0, 0);
                    Vector secondAlignVec = new Vector(0, 0, 0);
                    AlignUgmsCoor.CalcAlignVecs(archiRoot_JObj, strucRoot_JObj, ref firstAlignVec, ref secondAlignVec);
                    // The casts truncate toward zero, so -1234.7 becomes -1234. The tuples are
                    // stored as object values in the dictionary.
                    var architectureVector = ((int)firstAlignVec.mX, (int)firstAlignVec.mY);
                    var structureVector = ((int)secondAlignVec.mX, (int)secondAlignVec.mY);
                    var autoVisionRecogArchi_dict = new Dictionary<string, object>
                    {
                        { "architecturePath", archi_FilePath },
                        { "structurePath", struc_FilePath },
                        { "savePath", archiNew_FilePath },
                        { "architectureVector", architectureVector },
                        { "structureVector", structureVector }
                    };
                    // Receives the paths and offsets only through the string keys above.
                    Program.Match(autoVisionRecogArchi_dict);
                    result = File.Exists(archiNew_FilePath);
                }
                else
                {
                    result = false;
                }

            }
            else
            {
                result = false;
            }
            return result;
        }


        /// <summary>
        /// 目的：
        /// 判断建筑图/结构图是否能够完成对墙体的识别功能
        /// 入参说明：
        /// 1、root_JObj：UGM图的根节点
        /// 2、drawingType：图的类型（建筑图/结构图）
        /// </summary>
        public static bool IsValid4Match(JObject root_JObj, string drawingType)
        {
            // Key：线所在图层的BCTag标记；
            // Value：属于BCTag标记的所有图层名集合
            Dictionary<string, List<string>> bcTag2LayerIdsMap = new Dictionary<string, List<string>>(); 
            // Key：线所在图层的图层名（唯一）；
            // Value：属于图层的所有线的ID集合
            Dictionary<string, List<string>> layerId2LineIdsMap = new Dictionary<string, List<string>>();
            //step#1 遍历节点集，求：图层集、线集、属于图层的属性映射集合、属于线的属性映射集合
            if (root_JObj != null && root_JObj.ContainsKey("elements"))
            {
                // Both maps are filled in one pass over the nodes, so it does not matter whether a
                // layer appears before or after its lines.
                var mNode_JObj = root_JObj["elements"] as JObject;
                if (mNode_JObj != null && mNode_JObj.ContainsKey("nodes"))//UGM中有节点集
                {
                    var nodes_JArr = mNode_JObj["nodes"] as JArray;
                    for (int i = 0; i < nodes_JArr.Count; i++)
                    {
                        var node_JObj = nodes_JArr[i] as JObject;
                        if (node_JObj != null && node_JObj.ContainsKey("data"))
                        {
                            var nodeData_JObj = node_JObj["data"] as JObject;
                            if (nodeData_JObj != null && nodeData_JObj.ContainsKey("definition"))
                            {
                                // Layer nodes with no bcTag, or with bcTag None, are not recorded.
                                // Each recorded layer id is filed under its tag, and one tag may
                                // collect several layers.
                                if (nodeData_JObj["definition"].ToString() == "Layer" && nodeData_JObj.ContainsKey("bcTag") &&
                                    nodeData_JObj["bcTag"].ToString() != "None")//图层节点且具有非None的简单信息
                                {
                                    string bcTag = nodeData_JObj["bcTag"].ToString();
                                    string layerId = nodeData_JObj["id"].ToString();
                                    if (!bcTag2LayerIdsMap.ContainsKey(bcTag))
                                    {
                                        bcTag2LayerIdsMap.Add(bcTag, new List<string>());
                                    }
                                    bcTag2LayerIdsMap[bcTag].Add(layerId);
                                }
                                else if (nodeData_JObj["definition"].ToString() == "Line")//墙体分析求的是线
                                {
                                    // Lines are grouped by their layer field, which
                                    // CountLineByBcTag later compares against the layer ids
                                    // gathered above.
                                    string layer = nodeData_JObj["layer"].ToString();
                                    string lineId = nodeData_JObj["id"].ToString();
                                    if (!layerId2LineIdsMap.ContainsKey(layer))
                                    {
                                        layerId2LineIdsMap.Add(layer, new List<string>());
                                    }
                                    layerId2LineIdsMap[layer].Add(lineId);
                                }
                            }
                        }
                    }
                }
            }
            //step#2 根据入参判断非None的特定tag标记的分层所包含的线总数
            //step#2.1 建筑图要求非None的bcTag标记为Wall
            //step#2.2 结构图要求非None的bcTag标记为MainWall
            int count = 0;
            bool result = false;
            // Any other drawingType leaves count at 0, so the result is false.
            if (drawingType == "Architecture")
            {
                count = CountLineByBcTag(bcTag2LayerIdsMap, layerId2LineIdsMap, "Wall");
            }
            else if (drawingType == "Structure")
            {
                count = CountLineByBcTag(bcTag2LayerIdsMap, layerId2LineIdsMap, "MainWall");
            }
            if (count > 0)
            {
                result = true;
            }
            return result;
        }
        /// <summary>
        /// Sums the line counts of every layer filed under bcTag. Example: Wall maps to layers L1
        /// and L2 holding 3 and 2 lines, giving 5. A tag absent from the map gives 0.
        /// </summary>
        public static int CountLineByBcTag(Dictionary<string, List<string>> bcTag2LayerIdsMap, Dictionary<string, List<string>> layerId2LineIdsMap, string bcTag)
        {
            //统计线总数->若无Wall、MainWall线，报false
            var lineCount = 0;
            foreach (KeyValuePair<string, List<string>> dictEle in bcTag2LayerIdsMap)
            {
                if (dictEle.Key == bcTag)
                {
                    foreach (KeyValuePair<string, List<string>> line_dictEle in layerId2LineIdsMap)
                    {
                        if (dictEle.Value.Contains(line_dictEle.Key))
                        {
                            lineCount += line_dictEle.Value.Count;
                        }
                    }
                }
            }
            return lineCount;
        }

    }
}
