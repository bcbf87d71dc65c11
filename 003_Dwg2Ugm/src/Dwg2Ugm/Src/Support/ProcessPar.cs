/*
 * Reads a JSON parameter file and turns it into a list of DrawingParUnified work items. Each item
 * carries a clipping rectangle, a tracking id, a request source, a drawing type and a space name,
 * plus the DWG path and output folder. ResolvePar accepts two layouts: a multi-region form with
 * outPath and regions, which yields Small items, and a flat form with the region keys at top
 * level, which yields one Big item. Each region goes through ResolveRegion, which calls
 * ResolveRectUserInput for its corner points. The constructor fills the per-region fields, and
 * SetOtherAttr then sets the type and paths; parsing is logged with the thread id.
 */
using System.IO;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using Gssoft.Gscad.Geometry;
using Dwg2Ugm.Src.Init;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Comm;
using System.Threading;

namespace Dwg2Ugm.Src.Support
{
    // 范围类型
    public class DrawingParUnified
    {
        /// <summary>
        /// Default only; ResolvePar always overwrites it through SetOtherAttr.
        /// </summary>
        public ParTypeEnum mParTypeEnum = ParTypeEnum.Big;  // parJson_par类型
        public string mDwg_FilePath = "";                   // cad路径
        public string mOutput_FolerPath = "";               // 输出路径
        /// <summary>
        /// Holds whatever ResolveRectUserInput returned: two corner points when well formed,
        /// otherwise fewer or none.
        /// </summary>
        public List<Point3d> mRectUserInput = new List<Point3d>();  // 裁剪边界
        public string mRowId = "";                          // 区域跟踪id

        public string mReqSrc = "";         // 请求来源
        public string mDrawingType = "";    // 图纸类型
        public string mSpaceName = "";      // 图纸空间名称
        
        public DrawingParUnified(List<Point3d> _rectUserInput, string _rowId,
            string _reqSrc, string _drawingType, string _spaceName)
        {
            // The caller's list reference is stored as is, not copied.
            mRectUserInput = _rectUserInput;
            mRowId = _rowId;
            mReqSrc = _reqSrc;
            mDrawingType = _drawingType;
            mSpaceName = _spaceName;
        }

        /// <summary>
        /// Sets the fields that do not come from the region JSON, so it is called after
        /// construction.
        /// </summary>
        public void SetOtherAttr(ParTypeEnum _parTypeEnum, string _dwg_FilePath, string _output_FolderPath)
        {
            mParTypeEnum = _parTypeEnum;
            mDwg_FilePath = _dwg_FilePath;
            mOutput_FolerPath = _output_FolderPath;
        }
    }

    // pcta请求参数处理
    public class SupportPctaPar
    {
        // 解析 pcta par(生成范围)
        public static List<DrawingParUnified> ResolvePar(string parJson_FilePath)
        {
            // The start entry is tagged with the managed thread id so entries from concurrent
            // calls can be told apart in the shared log.
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"parJson_FilePath: {parJson_FilePath}", "********>> ResolvePar() Start! <<********" });

            string parJson_Str = "";
            List<DrawingParUnified> result_List = new List<DrawingParUnified>();

            // A null or empty path or a missing file leaves the result empty, but the end log is
            // still written.
            if (parJson_FilePath != null && parJson_FilePath != "" && File.Exists(parJson_FilePath))
            {
                parJson_Str = File.ReadAllText(parJson_FilePath);
                if (parJson_Str != null && parJson_Str != "")
                {
                    // Malformed JSON or a non-object root makes Parse throw, which is not caught
                    // here, so the end log is skipped.
                    JObject parAll_JObj = JObject.Parse(parJson_Str);
                    if (parAll_JObj != null)
                    {
                        // mDwgFileFullPath
                        string mDwgFileFullPath = "";
                        // dwgFileFullPath is optional; it stays "" when absent or not a scalar,
                        // and every item produced gets the same value.
                        if (parAll_JObj.ContainsKey("dwgFileFullPath"))
                        {
                            if (parAll_JObj["dwgFileFullPath"] is JValue mDwgFileFullPathJson)
                            {
                                mDwgFileFullPath = mDwgFileFullPathJson.ToString();
                            }
                        }

                        // regions
                        if (parAll_JObj.ContainsKey("outPath") && parAll_JObj.ContainsKey("regions"))
                        {
                            // When both outPath and regions exist, this branch wins even if the
                            // flat keys are also present. If outPath is not a scalar or regions is
                            // not an array, the result stays empty and the flat branch is not
                            // tried.
                            if (parAll_JObj["outPath"] is JValue mOutPath_Json)
                            {
                                // regions
                                if (parAll_JObj["regions"] is JArray regions_JArr)
                                {
                                    string outPath = mOutPath_Json.ToString();
                                    // An empty outPath discards every region.
                                    if (outPath != "")
                                    {
                                        for (int i = 0; i < regions_JArr.Count; i++)
                                        {
                                            // Non-object entries and regions rejected by
                                            // ResolveRegion are dropped, so result positions can
                                            // differ from JSON array positions.
                                            if (regions_JArr[i] is JObject region_JObj)
                                            {
                                                // region
                                                DrawingParUnified region = ResolveRegion(region_JObj);
                                                if (region != null)
                                                {
                                                    // Each region is marked Small and shares the
                                                    // top-level DWG path and output folder.
                                                    region.SetOtherAttr(ParTypeEnum.Small, mDwgFileFullPath, outPath);
                                                    result_List.Add(region);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        else if(parAll_JObj.ContainsKey("rectUserInput") && parAll_JObj.ContainsKey("rowId") &&
                            parAll_JObj.ContainsKey("reqSrc") && parAll_JObj.ContainsKey("drawingType") && parAll_JObj.ContainsKey("psMsName"))
                        {
                            // region
                            DrawingParUnified region = ResolveRegion(parAll_JObj);
                            if (region != null)
                            {
                                // The flat form yields one Big item with an empty output folder.
                                region.SetOtherAttr(ParTypeEnum.Big, mDwgFileFullPath, "");
                                result_List.Add(region);
                            }
                        }
                    }
                }
            }

            // The raw file text is logged in full; it is "" when the file was not read.
            List<string> tmpStr_List = new List<string>() { $"ThreadId: {Thread.CurrentThread.ManagedThreadId}", "par_Str:", parJson_Str, "========" };
            for (int i = 0; i < result_List.Count; i++)
            {
                if (result_List[i] != null)
                {
                    string str = "Null";
                    // Only a two-point rectangle is printed, e.g. corners (0,0,0) and (10,5,0)
                    // give "[0,0,0],[10,5,0]"; any other count prints "Null".
                    if (result_List[i].mRectUserInput.Count == 2)
                    {
                        str = $"[{result_List[i].mRectUserInput[0].X},{result_List[i].mRectUserInput[0].Y},{result_List[i].mRectUserInput[0].Z}]," +
                            $"[{result_List[i].mRectUserInput[1].X},{result_List[i].mRectUserInput[1].Y},{result_List[i].mRectUserInput[1].Z}]";
                    }
                    // i is the index in the result list, not in the JSON regions array.
                    tmpStr_List.Add( $"Task{i}: ");
                    tmpStr_List.Add( $"mParTypeEnum: {result_List[i].mParTypeEnum.ToString()}");
                    tmpStr_List.Add( $"mDwg_FilePath: {result_List[i].mDwg_FilePath}");
                    tmpStr_List.Add( $"mOutput_FolerPath: {result_List[i].mOutput_FolerPath}");
                    tmpStr_List.Add( $"mRectUserInput: {str}");
                    tmpStr_List.Add( $"mRowId: {result_List[i].mRowId}");
                    tmpStr_List.Add($"mReqSrc: {result_List[i].mReqSrc}");
                    tmpStr_List.Add($"mDrawingType: {result_List[i].mDrawingType}");
                    tmpStr_List.Add($"mPsMsName: {result_List[i].mSpaceName}");
                    tmpStr_List.Add("========");
                }
            }
            tmpStr_List.Add("********>> ResolvePar() End! <<********");
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, tmpStr_List);

            return result_List;
        }

        // 解析 Region
        public static DrawingParUnified ResolveRegion(JObject region_JObj)
        {
            // Stays null unless all five keys exist and reqSrc, drawingType and psMsName are
            // non-empty scalars.
            DrawingParUnified drawingParUnified = null;

            // Key presence alone is checked here; the value types are checked below.
            if (region_JObj != null && region_JObj.ContainsKey("rectUserInput") && region_JObj.ContainsKey("rowId") &&
                region_JObj.ContainsKey("reqSrc") && region_JObj.ContainsKey("drawingType") && region_JObj.ContainsKey("psMsName"))
            {
                // rectUserInput
                JArray rectUserInput_JArr = region_JObj["rectUserInput"] as JArray;
                // rowId
                JValue rowId_JValue = region_JObj["rowId"] as JValue;
                // reqSrc
                JValue reqSrc_JValue = region_JObj["reqSrc"] as JValue;
                // drawingType
                JValue drawingType_JValue = region_JObj["drawingType"] as JValue;
                // psMsName
                JValue psMsName_JValue = region_JObj["psMsName"] as JValue;

                // rectUserInput
                List<Point3d> rectUserInput_List = ResolveRectUserInput(rectUserInput_JArr);
                // rowId
                string rowId = "";
                // reqSrc
                string reqSrc = "";
                // drawingType
                string drawingType = "";
                // psMsName
                string psMsName = "";

                // rowId is optional in effect: if its value is not a scalar, it stays "" and the
                // region is still accepted.
                if (rowId_JValue != null)
                {
                    rowId = rowId_JValue.ToString();
                }
                // These three are read together, so if any one is not a scalar, all stay "" and
                // the check below rejects the region.
                if (reqSrc_JValue != null && drawingType_JValue != null && psMsName_JValue != null)
                {
                    reqSrc = reqSrc_JValue.ToString();
                    drawingType = drawingType_JValue.ToString();
                    psMsName = psMsName_JValue.ToString();
                }

                // The rectangle is not validated here, so a region with a malformed or missing
                // rectangle is still accepted with a short or empty point list.
                if (reqSrc != "" && drawingType != "" && psMsName != "")
                {
                    drawingParUnified = new DrawingParUnified(rectUserInput_List, rowId, reqSrc, drawingType, psMsName);
                }
            }

            return drawingParUnified;
        }

        // 解析 rectUserInput
        public static List<Point3d> ResolveRectUserInput(JArray rectUserInput_JArr)
        {
            // An empty list is returned for null input or any count other than two corners.
            List<Point3d> rectUserInput_List = new List<Point3d>();

            // rectUserInput
            if (rectUserInput_JArr != null && rectUserInput_JArr.Count == 2)
            {
                for (int j = 0; j < rectUserInput_JArr.Count; j++)
                {
                    // A corner that is not an array of exactly three scalars is skipped, so the
                    // list can end up with only one point.
                    if (rectUserInput_JArr[j] is JArray rectUserInputItem_JArr)
                    {
                        if (rectUserInputItem_JArr.Count == 3)
                        {
                            if (rectUserInputItem_JArr[0] is JValue x_JValue &&
                                rectUserInputItem_JArr[1] is JValue y_JValue &&
                                rectUserInputItem_JArr[2] is JValue z_JValue)
                            {
                                // Text that is not a number, such as an empty or null value, makes
                                // double.Parse throw, and neither this method nor the callers here
                                // catch it.
                                double x = double.Parse(x_JValue.ToString());
                                double y = double.Parse(y_JValue.ToString());
                                double z = double.Parse(z_JValue.ToString());
                                rectUserInput_List.Add(new Point3d(x, y, z));
                            }
                        }
                    }
                }
            }

            return rectUserInput_List;
        }
    }
}
