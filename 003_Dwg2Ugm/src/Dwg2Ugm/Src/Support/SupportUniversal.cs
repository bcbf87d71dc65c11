/*
 * Static helpers for turning drawing data into model objects. They cover numeric checks, choosing
 * transformation matrices by space stage, counting characters and symbols in text, and removing
 * duplicate line segments. They also look up objects in a list of model objects, read clip
 * boundaries, filter layers and entities, compute bounding boxes, gather text from nested blocks,
 * and check which processes started this one. The methods shown keep no state of their own;
 * segment tolerances come from SupportGeoSpace, and entity class names come from ResolverImpx.
 * GetSubTextInfos hands each text to AddTextInfo2List, which boxes it with GetLdRu_BBox;
 * ClassifyTexts_ByRowOrCol groups those TextInfo records and CountCharInEachN measures the groups.
 * GetClipBdInfo_ByBrGroupCodes reaches the two native imports through GetResultBuffer and reads
 * values with GetGroupCode and GetGroupCodes.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Management;

using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.DatabaseServices.Filters;
using Gssoft.Gscad.Geometry;
using System.Security.Principal;
using Dwg2Ugm.Src.ExplodeDwg2Ugm;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Newtonsoft.Json.Linq;

namespace Dwg2Ugm.Src.Support
{
    /// <summary>
    /// 本文件为程序的支撑函数
    /// </summary>
    public static partial class SupportUniversal
    {
        /// <summary>
        /// Native import resolved by its exact exported symbol. GetResultBuffer passes a new
        /// two-element long array, which this call fills with the native entity name of objId so
        /// that GcdbEntGet can use it.
        /// </summary>
        [DllImport("gcdb.dll", EntryPoint = "?gcdbGetGdsName@@YA?AW4ErrorStatus@Gcad@@AEAY01_JVGcDbObjectId@@@Z", CallingConvention = CallingConvention.Cdecl)]
        public static extern int GcdbGetGdsName(long[] name, ObjectId objId);

        /// <summary>
        /// Takes the native name produced by GcdbGetGdsName and returns a pointer to that entity's
        /// data list; GetResultBuffer wraps the pointer in a ResultBuffer.
        /// </summary>
        [DllImport("gccore.dll", EntryPoint = "gcdbEntGet", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern IntPtr GcdbEntGet(long[] ename);

        /// <summary>
        /// False for NaN and for positive or negative infinity, true for every other value, zero
        /// and negative numbers included. IsPointValid applies it to each coordinate.
        /// </summary>
        public static bool IsDoubleValid(double num)
        {
            bool result = false;
            if (double.IsNaN(num) || double.IsInfinity(num))
                result = false;
            else
                result = true;
            return result;
        }

        /// <summary>
        /// Compares the absolute difference strictly against eps. With the default 0.001, the
        /// values 2.0 and 2.0005 are equal, while 2.0 and 2.002 are not. The test is absolute, not
        /// relative, so the same eps applies to small and large magnitudes alike.
        /// </summary>
        public static bool IsEqualTo(double first, double second, double eps = 0.001)
        {
            bool result = false;
            if (Math.Abs(first - second) < eps)
                result = true;
            return result;
        }

        /// <summary>
        /// Floor-based remainder whose result takes the sign of the divisor, unlike the C# %
        /// operator. For example, GetMod(-1, 3) = -1 - floor(-0.333)*3 = -1 - (-3) = 2, whereas -1
        /// % 3 gives -1. GetMod(7, 3) = 7 - 2*3 = 1.
        /// </summary>
        public static double GetMod(double dividend, double divisor)
        {
            double result = dividend - (Math.Floor(dividend / divisor) * divisor);
            return result;
        }

        #region 获取矩阵
        /// <summary>
        /// Matrix for the rectangular region of interest. It is identity in Ms, Ps_Vp and Ps_Ps,
        /// and in any stage not listed. Only in Ps_Ms is it the inverse of the first viewport's
        /// mVpMat_Ps2Ms.
        /// </summary>
        public static Matrix3d GetMat_4RectROI(ResolverPs ps)
        {
            Matrix3d mat = Matrix3d.Identity;
            if (ps.mSpaceStage == SpaceStage.Ms || ps.mSpaceStage == SpaceStage.Ps_Vp || ps.mSpaceStage == SpaceStage.Ps_Ps)
            {
                mat = Matrix3d.Identity;
            }
            else if (ps.mSpaceStage == SpaceStage.Ps_Ms)
            {
                // Only this stage reads mVpInfos[0], so Ps_Ms needs at least one viewport entry
                // while the other stages never touch the list.
                mat = ps.mVpInfos[0].mVpMat_Ps2Ms.Inverse();
            }
            return mat;
        }

        /// <summary>
        /// Chooses both the parameter type and the matrix used for filtering. Ms and Ps_Ms give Ms
        /// with identity, and Ps_Vp gives Ps with identity. A stage not listed keeps the defaults,
        /// Ms and identity. Only Ps_Ps looks at the region.
        /// </summary>
        public static (ParamTypeEnum, Matrix3d) GetParamTypeEnumAndMat_4Flt(ResolverPs ps, List<Point3d> rectROI)
        {
            ParamTypeEnum paramType = ParamTypeEnum.Ms;
            Matrix3d mat = Matrix3d.Identity;
            if (ps.mSpaceStage == SpaceStage.Ms)
            {
                paramType = ParamTypeEnum.Ms;
                mat = Matrix3d.Identity;
            }
            else if (ps.mSpaceStage == SpaceStage.Ps_Vp)
            {
                paramType = ParamTypeEnum.Ps;
                mat = Matrix3d.Identity;
            }
            else if (ps.mSpaceStage == SpaceStage.Ps_Ps)
            {
                // The region counts only when it holds exactly two points. Null, one point or
                // three points all take the else branch, so Ps_Ps then filters as Ps with
                // identity.
                if (rectROI != null && rectROI.Count == 2)
                {
                    paramType = ParamTypeEnum.Ms;
                    mat = ps.mVpInfos[0].mVpMat_Ps2Ms;
                }
                else
                {
                    paramType = ParamTypeEnum.Ps;
                    mat = Matrix3d.Identity;
                }
            }
            else if (ps.mSpaceStage == SpaceStage.Ps_Ms)
            {
                paramType = ParamTypeEnum.Ms;
                mat = Matrix3d.Identity;
            }
            return (paramType,mat);
        }

        /// <summary>
        /// Matrix applied when adding entities. It agrees with GetParamTypeEnumAndMat_4Flt for
        /// Ps_Ps but differs for Ps_Ms. In Ps_Ps, a two-point region gives the first viewport's
        /// mVpMat_Ps2Ms and no region gives identity. In Ps_Ms it is the reverse: identity with a
        /// region, and the inverse of mVpMat_Ps2Ms without one. Ms, Ps_Vp and stages not listed
        /// give identity.
        /// </summary>
        public static Matrix3d GetMat_4Add(ResolverPs ps, List<Point3d> rectROI)
        {
            Matrix3d mat = Matrix3d.Identity;
            if (ps.mSpaceStage == SpaceStage.Ms)
            {
                mat = Matrix3d.Identity;
            }
            else if (ps.mSpaceStage == SpaceStage.Ps_Vp)
            {
                mat = Matrix3d.Identity;
            }
            else if (ps.mSpaceStage == SpaceStage.Ps_Ps)
            {
                if (rectROI != null && rectROI.Count == 2)
                {
                    mat = ps.mVpInfos[0].mVpMat_Ps2Ms;
                }
                else
                {
                    mat = Matrix3d.Identity;
                }
            }
            else if (ps.mSpaceStage == SpaceStage.Ps_Ms)
            {
                if (rectROI != null && rectROI.Count == 2)
                {
                    mat = Matrix3d.Identity;
                }
                else
                {
                    mat = ps.mVpInfos[0].mVpMat_Ps2Ms.Inverse();
                }
            }
            return mat;
        }
        
        /// <summary>
        /// True as soon as any pattern in the set matches str; the pattern is passed first and the
        /// input second. An empty set gives false. Set order affects only how soon the loop stops,
        /// not the answer.
        /// </summary>
        public static bool WildcardsMatch(this string str, HashSet<string> wildcards, bool ignoreCase = false)
        {
            bool isMatch = false;
            foreach (string wildcard in wildcards)
            {
                bool curResult = WildcardMatch.StringExtensions.WildcardMatch(wildcard, str, ignoreCase);
                if (curResult)
                {
                    isMatch = true;
                    break;
                }
            }
            return isMatch;
        }
        #endregion 获取矩阵

        #region 其他支撑函数
        /// <summary>
        /// 将哈希表转换成列表
        /// </summary>
        /// <param name="hash"></param>
        /// <returns></returns>
        public static List<string> ConvertHashSet2List(this HashSet<string> hash)
        {
            // Copies values in the set's enumeration order. A HashSet promises no particular
            // order, so callers should not depend on it.
            List<string> list = new List<string>();
            foreach (string val in hash)
            {
                list.Add(val);
            }
            return list;
        }

        /// <summary>
        /// 将字典的 key 提取到 列表
        /// </summary>
        /// <param name="dic"></param>
        /// <returns></returns>
        public static List<string> ExtractDicKey2List(this Dictionary<string, HashSet<Entity2Matrix>> dic)
        {
            List<string> list = new List<string>();
            foreach (KeyValuePair<string, HashSet<Entity2Matrix>> kvp in dic)
            {
                list.Add(kvp.Key);
            }
            return list;
        }

        /// <summary>
        /// 为字符串集体增加缩进
        /// </summary>
        /// <param name="addIndentBefore"></param>
        /// <returns></returns>
        public static List<string> AddIndent(this List<string> addIndentBefore)
        {
            // Builds a new list and leaves the input untouched. Each line gets four leading
            // spaces, so applying it twice to the result indents by eight.
            List<string> addenedIndentAfter = new List<string>();
            for (int i = 0; i < addIndentBefore.Count; i++)
            {
                addenedIndentAfter.Add(string.Format("    {0}", addIndentBefore[i]));
            }
            return addenedIndentAfter;
        }
        #endregion 其他支撑函数

        #region 解析文件夹相关支撑函数
        /// <summary>
        /// Substring test, not a per-character test: each entry may be several characters long, and
        /// the first entry found ends the loop. An empty set gives false. When the set has entries,
        /// str must not be null because Contains is called on it.
        /// </summary>
        public static bool ContainAnyone(string str, HashSet<string> charLib)
        {
            bool result = false;
            foreach(string character in charLib)
            {
                if(str.Contains(character))
                {
                    result = true;
                    break;
                }
            }
            return result;
        }
        #endregion 解析文件夹相关支撑函数

        #region 解析图图相关支撑函数
        /// <summary>
        /// Adds the string form of each JSON array element. Repeated values collapse into one
        /// entry, so the set can be smaller than the array.
        /// </summary>
        public static HashSet<string> InitConfig(JArray config_JArr)
        {
            HashSet<string> config_HashSet = new HashSet<string>();
            for (int i = 0; i < config_JArr.Count; i++)
            {
                config_HashSet.Add(config_JArr[i].ToString());
            }
            return config_HashSet;
        }

        /// <summary>
        /// Builds a key from the local time, to the second, plus the two region corners, each
        /// coordinate cut toward zero by the int cast. rectROI needs at least two points. For
        /// corners (12.7, -3.9) and (100.2, 50.8), the key ends with "_12_-3_100_50".
        /// </summary>
        public static string GetTsROIStr(List<Point3d> rectROI)
        {
            return string.Format("{0}_{1}_{2}_{3}_{4}", DateTime.Now.ToString("yyyyMMdd-HHmmss"),
                (int)rectROI[0].X, (int)rectROI[0].Y, (int)rectROI[1].X, (int)rectROI[1].Y);
        }

        public static string UnBaseUnicode(string str)
        {
            if(str.Contains(@"\U+") == true)
            {
                System.Text.StringBuilder unicodeBytes = new System.Text.StringBuilder();
                // Splits on the literal "\U+". The first four characters of each piece after an
                // escape are one UTF-16 code unit written as four hex digits, for example
                // "\U+4E2D" → 0x4E,0x2D, and the bytes are placed little-endian for
                // Encoding.Unicode. Plain text before the first escape, and after the four hex
                // digits, is kept as it is. A piece shorter than four characters is kept literally.
                string[] hexVals = str.Split(new string[] { @"\U+" }, StringSplitOptions.None);//字符串拆分，获取字符unicode
                for (int i = 0; i < hexVals.Length; i++)
                {
                    string hex = hexVals[i];
                    // The first piece comes before any escape, so it is copied as it stands. A
                    // later piece shorter than four characters cannot hold a code, so it is copied
                    // back with its \U+ prefix restored; "a\U+12" therefore comes out unchanged.
                    if (i == 0 || hex.Length < 4)
                    {
                        unicodeBytes.Append(i == 0 ? hex : @"\U+" + hex);
                        continue;
                    }
                    // Non-hex characters among the first four throw FormatException from
                    // Convert.ToInt32, and nothing in this method catches it.
                    int first = Convert.ToInt32(hex.Substring(0, 2), 16);
                    int second = Convert.ToInt32(hex.Substring(2, 2), 16);
                    byte[] c = new byte[2];
                    // For the escape 4E2D, c[0] receives 0x2D and c[1] receives 0x4E, the low byte
                    // first, as Encoding.Unicode expects.
                    c[0] = (byte)second;
                    c[1] = (byte)first;
                    unicodeBytes.Append(System.Text.Encoding.Unicode.GetString(c));
                    unicodeBytes.Append(hex.Substring(4));
                }
                return unicodeBytes.ToString();
            }
            else
            {
                return str;
            }
        }

        /// <summary>
        /// Counts the characters of content that equal the first character of any entry in symbLib.
        /// The break stops a character from being counted twice when several entries share it. With
        /// symbLib [",", ";"] and content "a,b;;", the count is 3. Entries longer than one
        /// character are judged only by their first character.
        /// </summary>
        public static int CountSymbLib(string content, JArray symbLib)
        {
            int count = 0;
            for (int i = 0; i < content.Length; i++)
            {
                for (int k = 0; k < symbLib.Count; k++)
                {
                    char curSymb = symbLib[k].ToString()[0];
                    if (content[i] == curSymb)
                    {
                        count++;
                        break;
                    }
                }
            }
            return count;
        }

        /// <summary>
        /// Counts every position where some entry of infoLib starts, across all entries, so
        /// overlapping and repeated hits all add up. With content "aaa" and the entry "aa", the
        /// count is 2 (positions 0 and 1). With entries "ab" and "abc" in "abc" it is also 2, one
        /// hit per entry.
        /// </summary>
        public static int CountInfoLib(string content, JArray infoLib)
        {
            int count = 0;
            for (int i = 0; i < content.Length; i++)
            {
                for (int j = 0; j < infoLib.Count; j++)
                {
                    string curInfo = infoLib[j].ToString();
                    char FindChar = curInfo[0];
                    if (content[i] == FindChar)
                    {
                        // This length check keeps the Substring call below from running past the
                        // end of content.
                        if (content.Substring(i).Length >= curInfo.Length)
                        {//如果：后续长度足够
                            if (content.Substring(i, curInfo.Length) == curInfo)
                            {//判断内容与目标是否一样，即curInfo
                                count++;
                            }
                        }
                    }
                }
            }
            return count;
        }

        /// <summary>
        /// Returns one total per dictionary entry, in enumeration order: the sum of the lengths of
        /// that row's or column's texts. For {10.0: ["ab", "cde"], 20.0: [""]} it returns [5, 0].
        /// </summary>
        public static List<int> CountCharInEachN(Dictionary<double, List<string>> rowOrCol2Texts_Map)
        {
            List<int> charNum_List = new List<int>();
            foreach (KeyValuePair<double, List<string>> kvp in rowOrCol2Texts_Map)
            {
                int charNum = 0;
                for (int i = 0; i < kvp.Value.Count; i++)
                {
                    charNum = charNum + kvp.Value[i].Length;
                }
                charNum_List.Add(charNum);
            }
            return charNum_List;
        }
        #endregion 解析图图相关支撑函数

        #region 解析 Arx 相关支撑函数
        #region 解析 Geo
        /// <summary>
        /// True only when all three coordinates are finite.
        /// </summary>
        public static bool IsPointValid(Point3d point)
        {
            bool result = false;
            if (IsDoubleValid(point.X) && IsDoubleValid(point.Y) && IsDoubleValid(point.Z))
                result = true;
            return result;
        }

        /// <summary>
        /// 插入列表vertices的起点，注意: 共点！
        /// </summary>
        /// <param name="vertices"></param>
        /// <param name="vertex"></param>
        public static void Insert2ListHead(ref List<Point3d> vertices, Point3d vertex)
        {
            // Inserts at the front by shifting in place. The last point is appended a second time,
            // each earlier point moves one slot right, and vertex is written to index 0. For [A,
            // B, C], the list goes through [A, B, C, C] and [A, A, B, C] and ends as [vertex, A,
            // B, C]. vertices must hold at least one point, because its last element is read
            // first. The caller's list itself is changed.
            vertices.Add(vertices[vertices.Count - 1]);
            //让往后的点挨个向后挪一位
            for (int i = vertices.Count - 3; i >= 0; i--)
            {
                vertices[i + 1] = vertices[i];
            }
            vertices[0] = vertex; // 插入
        }

        /// <summary>
        /// Counts segments within a tolerance. Each new segment is compared with the existing keys
        /// by SupportGeoSpace.AreLineSegsEqual at mSamePoint_NearDis_MaxDisLim. The first matching
        /// key has its count raised by one and the new segment is dropped, so a key keeps the
        /// geometry of the first segment seen. Only when no key matches is the segment added with
        /// count 1.
        /// </summary>
        public static void AddLineSeg2Dic(ref Dictionary<LineSegment3d, int> lineSeg2Count_Map, LineSegment3d lineSeg)
        {
            bool isSame_LineSeg = false;
            foreach (KeyValuePair<LineSegment3d, int> kvp in lineSeg2Count_Map)
            {
                if (SupportGeoSpace.AreLineSegsEqual(kvp.Key, lineSeg, SupportGeoSpace.mSamePoint_NearDis_MaxDisLim))
                {
                    lineSeg2Count_Map[kvp.Key]++;
                    isSame_LineSeg = true;
                    break;
                }
            }
            if (isSame_LineSeg == false)
            {
                lineSeg2Count_Map.Add(lineSeg, 1);
            }
        }
        #endregion 解析 Geo

        /// <summary>
        /// Flattens the loops into des in loop order. A null des is replaced with a new list, which
        /// the ref hands back to the caller. Segments are stored as object, so des can mix segments
        /// and entities, as ConvertHatchSolidLinePoly2OnlyLine does.
        /// </summary>
        public static void AddLineSegs2List(ref List<object> des, List<List<LineSegment3d>> lineSegs)
        {
            if (des == null)
            {
                des = new List<object>();
            }
            for (int i = 0; i < lineSegs.Count; i++)
            {
                des.AddRange(lineSegs[i]);
            }
        }

        /// <summary>
        /// Each curve is reduced to the straight segment between its start and end points, with z
        /// set to 0 and both ends transformed by matrix, so an arc becomes its chord. The segment
        /// is appended only if no segment already in allLineSegs equals it within
        /// SupportGeoSpace.mSamePoint_NearDis_MaxDisLim. Duplicates within one call and duplicates
        /// of segments added by earlier calls are both dropped.
        /// </summary>
        public static void DupliCurves4_AddLineSegs2List(ref List<LineSegment3d> allLineSegs, Curve2dCollection curves, Matrix3d matrix)
        {
            for (int i = 0; i < curves.Count; i++)
            {
                Point3d curStartPoint = new Point3d(curves[i].StartPoint.X, curves[i].StartPoint.Y, 0);
                Point3d curEndPoint = new Point3d(curves[i].EndPoint.X, curves[i].EndPoint.Y, 0);
                LineSegment3d curLineSeg = new LineSegment3d(matrix * curStartPoint, matrix * curEndPoint);
                bool curFind = false;
                for (int j = 0; j < allLineSegs.Count; j++)
                {
                    if (SupportGeoSpace.AreLineSegsEqual(curLineSeg, allLineSegs[j], SupportGeoSpace.mSamePoint_NearDis_MaxDisLim) == true)
                    {
                        curFind = true;
                        break;
                    }
                }
                if (curFind == false)
                {
                    allLineSegs.Add(curLineSeg);
                }
            }
        }

        /// <summary>
        /// Sorts entities by kind. Hatches and solids are gathered with identity matrices, then
        /// merged into segment loops by ResolverHatch and ResolverSolid. Polylines are exploded
        /// into their pieces, and any other entity is passed through. Because the merges run only
        /// after the loop, onlyLine_List ends with the passed-through and exploded entities in
        /// input order, then all hatch segments, then all solid segments.
        /// </summary>
        public static void ConvertHatchSolidLinePoly2OnlyLine(ref List<object> onlyLine_List, List<Entity> hatchSolidLinePoly_List)
        {
            List<Entity2Matrix> hatch_Entity2MatrixList = new List<Entity2Matrix>();
            List<Entity2Matrix> solid_Entity2MatrixList = new List<Entity2Matrix>();
            for (int i = 0; i < hatchSolidLinePoly_List.Count; i++)
            {
                Entity curEntity = hatchSolidLinePoly_List[i];
                Hatch curHatch = curEntity as Hatch;
                Solid curSolid = curEntity as Solid;
                Polyline curPolyline = curEntity as Polyline;
                // The type checks run in the order hatch, solid, polyline, so an entity is handled
                // by the first of them it matches.
                if (curHatch != null)
                {
                    hatch_Entity2MatrixList.Add(new Entity2Matrix(curHatch, Matrix3d.Identity));
                }
                else if (curSolid != null)
                {//Solid 实体聚在一起合并成线段 LineSegments
                    solid_Entity2MatrixList.Add(new Entity2Matrix(curSolid, Matrix3d.Identity));
                }
                else if (curPolyline != null)
                {
                    try
                    {
                        DBObjectCollection dbOC = new DBObjectCollection();
                        // A polyline that explodes into nothing, or whose explode throws, is kept
                        // whole, so no input polyline is left out of the output.
                        curPolyline.Explode(dbOC);
                        if (dbOC.Count > 0)
                        {
                            for (int j = 0; j < dbOC.Count; j++)
                            {
                                onlyLine_List.Add(dbOC[j] as Entity);
                            }
                        }
                        else
                        {//为了安全，如果目标实体的 DBObjCollec 为 0，就直接保留实体
                            onlyLine_List.Add(curPolyline);
                        }
                    }
                    catch (Exception)
                    {//为了安全，如果炸开广义多段线出错，就直接保留实体
                        onlyLine_List.Add(curPolyline);
                    }
                }
                else
                {
                    onlyLine_List.Add(curEntity);
                }
            }
            List<List<LineSegment3d>> hatch_LineSegsTransLoops = ResolverHatch.MergeHatches4Get_LineSegsTrans_Loops(hatch_Entity2MatrixList);
            List<List<LineSegment3d>> solid_LineSegsTransLoops = ResolverSolid.MergeSolids4Get_LineSegsTrans_Loops(solid_Entity2MatrixList);
            AddLineSegs2List(ref onlyLine_List, hatch_LineSegsTransLoops);
            AddLineSegs2List(ref onlyLine_List, solid_LineSegsTransLoops);
        }

        /// <summary>
        /// Total number of segments across all loops; null or empty input gives 0.
        /// </summary>
        public static int CountLineSegs(List<List<LineSegment3d>> lineSegs_Loops)
        {
            int totalNum = 0;
            if(lineSegs_Loops != null && lineSegs_Loops.Count != 0)
            {
                for (int i = 0; i < lineSegs_Loops.Count; i++)
                {
                    totalNum = totalNum + lineSegs_Loops[i].Count;
                }
            }
            return totalNum;
        }
        #endregion 解析 Arx 相关支撑函数

        #region 解析 Ugm 相关支撑函数

        /// <summary>
        /// Linear search for the first model object whose runtime type is exactly UgmSdk.Layer,
        /// since a derived type fails the full-name test, and whose id equals the given one.
        /// Returns its name, or null when none matches.
        /// </summary>
        public static string GetUgmLayerName_ByUgmLayerId(List<UgmSdk.UModel> graphVertices, string ugmLayerId)
        {
            string result = null;
            for (int i = 0; i < graphVertices.Count; i++)
            {
                if (graphVertices[i].GetType().FullName == typeof(UgmSdk.Layer).FullName)
                {
                    UgmSdk.Layer curLayer = graphVertices[i] as UgmSdk.Layer;
                    if (curLayer != null && curLayer.id == ugmLayerId)
                    {
                        result = curLayer.name;
                        break;
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Mirror of the lookup above: the first exact Layer with a matching name gives its id, and
        /// null is returned otherwise. With duplicate layer names, the earliest in the list wins.
        /// </summary>
        public static string GetUgmLayerId_ByUgmLayerName(List<UgmSdk.UModel> graphVertices, string ugmLayerName)
        {
            string result = null;
            for (int i = 0; i < graphVertices.Count; i++)
            {
                if (graphVertices[i].GetType().FullName == typeof(UgmSdk.Layer).FullName)
                {
                    UgmSdk.Layer curLayer = graphVertices[i] as UgmSdk.Layer;
                    if (curLayer != null && curLayer.name == ugmLayerName)
                    {
                        result = curLayer.id;
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Uses an as-cast, so unlike the layer lookups it also accepts types derived from
        /// UgmSdk.Point. Returns the first one with a matching id, or null.
        /// </summary>
        public static UgmSdk.Point GetUgmPoint_ByUgmPointId(List<UgmSdk.UModel> graphVertices, string ugmPointId)
        {
            UgmSdk.Point result = null;
            for (int i = 0; i < graphVertices.Count; i++)
            {
                UgmSdk.Point curPoint = graphVertices[i] as UgmSdk.Point;
                if (curPoint != null && curPoint.id == ugmPointId)
                {
                    result = curPoint;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Counts arcs, circles, ellipses, lines, solids and texts on one layer. The full-name test
        /// admits only those six exact types. The else-if chain then adds each object to exactly
        /// one per-kind counter and to totalNum, so totalNum equals the sum of the six counts.
        /// Objects on other layers are ignored.
        /// </summary>
        public static ElementsInOneLayer CountInOneLayer(List<UgmSdk.UModel> graphVertices, string ugmLayerId)
        {
            int arcNum = 0;
            int circleNum = 0;
            int ellipseNum = 0;
            int lineNum = 0;
            int solidNum = 0;
            int textNum = 0;
            int totalNum = 0;
            for (int i = 0; i < graphVertices.Count; i++)
            {
                //剔除【漏一层循环】（for相应的循环只用到一次）： ugmGraphVertice.GetType().FullName == typeof(Line).FullName【由于某些错误属性共享导致Line.layer变化，结果Line两次recognize为同一个Line，导致 Line 层循环 for 2 次，与传入的次数不一致】
                if (graphVertices[i].GetType().FullName == typeof(UgmSdk.Arc).FullName ||
                        graphVertices[i].GetType().FullName == typeof(UgmSdk.Circle).FullName ||
                        graphVertices[i].GetType().FullName == typeof(UgmSdk.Ellipse).FullName ||
                        graphVertices[i].GetType().FullName == typeof(UgmSdk.Line).FullName ||
                        graphVertices[i].GetType().FullName == typeof(UgmSdk.Solid).FullName ||
                        graphVertices[i].GetType().FullName == typeof(UgmSdk.Text).FullName
                    )
                {
                    UgmSdk.Arc curArc = graphVertices[i] as UgmSdk.Arc;
                    UgmSdk.Circle curCircle = graphVertices[i] as UgmSdk.Circle;
                    UgmSdk.Ellipse curEllipse = graphVertices[i] as UgmSdk.Ellipse;
                    UgmSdk.Line curLine = graphVertices[i] as UgmSdk.Line;
                    UgmSdk.Solid curSolid = graphVertices[i] as UgmSdk.Solid;
                    UgmSdk.Text curText = graphVertices[i] as UgmSdk.Text;
                    if (curArc != null && curArc.layer == ugmLayerId)
                    {
                        arcNum = arcNum + 1;
                        totalNum = totalNum + 1;
                    }
                    else if (curCircle != null && curCircle.layer == ugmLayerId)
                    {
                        circleNum = circleNum + 1;
                        totalNum = totalNum + 1;
                    }
                    else if (curEllipse != null && curEllipse.layer == ugmLayerId)
                    {
                        ellipseNum = ellipseNum + 1;
                        totalNum = totalNum + 1;
                    }
                    else if (curLine != null && curLine.layer == ugmLayerId)
                    {
                        lineNum = lineNum + 1;
                        totalNum = totalNum + 1;
                    }
                    else if (curSolid != null && curSolid.layer == ugmLayerId)
                    {
                        solidNum = solidNum + 1;
                        totalNum = totalNum + 1;
                    }
                    else if (curText != null && curText.layer == ugmLayerId)
                    {
                        textNum = textNum + 1;
                        totalNum = totalNum + 1;
                    }
                }
            }
            return new ElementsInOneLayer(arcNum, circleNum, ellipseNum, lineNum, solidNum, textNum, totalNum);
        }
        #endregion 解析 Ugm 相关支撑函数

        #region 解析注意事项相关
        public static ClipBdInfo GetClipBdInfo_ByBrGroupCodes(Entity entity)
        {
            // Reads a block reference's clip boundary. It follows the extension dictionary to its
            // "ACAD_FILTER" dictionary and that dictionary's "SPATIAL" entry, then fetches the
            // spatial filter's raw data list through GetResultBuffer. Every group code 10 value
            // becomes a boundary vertex with z dropped. Returns null when the entity is not a
            // block reference or any link in this chain is missing. A filter with no code 10
            // values gives an empty point list.
            ClipBdInfo clipBdInfo = null;
            BlockReference curBr = entity as BlockReference;
            if (curBr != null && curBr.ExtensionDictionary != ObjectId.Null)
            {
                DBDictionary dU_DBDictA = curBr.ExtensionDictionary.GetObject(OpenMode.ForRead) as DBDictionary;
                if (dU_DBDictA != null && dU_DBDictA.Contains("ACAD_FILTER"))
                {
                    DBDictionary f_DBDictB = dU_DBDictA.GetAt("ACAD_FILTER").GetObject(OpenMode.ForRead) as DBDictionary;
                    if (f_DBDictB != null && f_DBDictB.Contains("SPATIAL"))
                    {
                        SpatialFilter spatialFilter = (f_DBDictB.GetAt("SPATIAL").GetObject(OpenMode.ForRead)) as SpatialFilter;
                        if (spatialFilter != null)
                        {
                            ResultBuffer spatialResultBuffer = GetResultBuffer(spatialFilter);
                            List<Point2d> points = new List<Point2d>();
                            List<object> groupCodes_X_Y_Z = GetGroupCodes(spatialResultBuffer, 10);
                            if (groupCodes_X_Y_Z != null && groupCodes_X_Y_Z.Count != 0)
                            {
                                for (int i = 0; i < groupCodes_X_Y_Z.Count; i++)
                                {
                                    // Each code 10 value is cast straight to Point3d, so the data
                                    // list must store those values as 3D points.
                                    Point3d curPoint = (Point3d)groupCodes_X_Y_Z[i];
                                    points.Add(new Point2d(curPoint.X, curPoint.Y));
                                }
                            }
                            bool isInvert = false;
                            // Group code 280 marks an inverted clip only when it holds an sbyte
                            // equal to 1. Any other value, another type, or a parse failure leaves
                            // the clip not inverted.
                            object groupCodes_invertFilter = GetGroupCode(spatialResultBuffer, 280);
                            if (groupCodes_invertFilter != null && groupCodes_invertFilter.GetType() == typeof(SByte))
                            {
                                try
                                {
                                    isInvert = (int.Parse(groupCodes_invertFilter.ToString()) == 1) ? true : false;
                                }
                                catch (Exception) { isInvert = false; }
                            }
                            clipBdInfo = new ClipBdInfo("", null, points, isInvert);
                        }
                    }
                }
            }
            return clipBdInfo;
        }

        /// <summary>
        /// Bridges to the native API. GcdbGetGdsName fills a two-element name from the object's id,
        /// GcdbEntGet returns the data list for that name, and ResultBuffer.Create wraps the
        /// pointer. A null object gives null.
        /// </summary>
        private static ResultBuffer GetResultBuffer(DBObject dbObj)
        {
            ResultBuffer resultBuffer = null;
            if (dbObj != null)
            {
                long[] entityObjId = new long[2];
                int code = GcdbGetGdsName(entityObjId, dbObj.ObjectId);
                IntPtr result2 = GcdbEntGet(entityObjId);
                resultBuffer = ResultBuffer.Create(result2, true);
            }
            return resultBuffer;
        }

        /// <summary>
        /// Returns the value of the first entry with the given group code, or null when rb is null
        /// or no entry has that code.
        /// </summary>
        private static object GetGroupCode(ResultBuffer rb, short typeCode)
        {
            object result = null;
            if (rb != null)
            {
                TypedValue[] tvs = rb.AsArray();//将结果缓冲区转换为 TypedValue 类型的数组。
                for (int i = 0; i < tvs.Length; i++)
                {//然后遍历数组并抽取需要的属性。
                    TypedValue Tv = tvs[i];
                    if (Tv.TypeCode == typeCode)
                    {
                        result = Tv.Value;
                        break;
                    }
                }
            }
            return result;
        }


        /// <summary>
        /// Collects every value with the given code, in buffer order. Unlike GetGroupCode it
        /// returns an empty list rather than null, so callers can loop without a null check.
        /// </summary>
        private static List<object> GetGroupCodes(ResultBuffer rb, short typeCode)
        {
            List<object> result = new List<object>();
            if (rb != null)
            {
                TypedValue[] tvs = rb.AsArray();//将结果缓冲区转换为 TypedValue 类型的数组。
                for (int i = 0; i < tvs.Length; i++)
                {//然后遍历数组并抽取需要的属性。
                    TypedValue Tv = tvs[i];
                    if (Tv.TypeCode == typeCode)
                    {
                        result.Add(Tv.Value);
                    }
                }
            }
            return result;
        }
        #endregion 解析注意事项相关

        #region 解析图图层相关
        /// <summary>
        /// A layer is valid only when it exists and is neither erased, disposed, hidden, off nor
        /// frozen. CanLayerOperate treats a layer that is off differently.
        /// </summary>
        public static bool IsLayerValid(LayerTableRecord ltr)
        {
            bool result = false;
            if (ltr == null || ltr.IsErased || ltr.IsDisposed || ltr.IsHidden || ltr.IsOff || ltr.IsFrozen)
            {
                result = false;
            }
            else
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// 判断实体是否能操作
        /// </summary>
        /// <param name="ltr"></param>
        /// <param name="entity"></param>
        /// <returns></returns>
        public static bool CanLayerOperate(LayerTableRecord ltr, Entity entity)
        {
            // Unlike IsLayerValid, a layer that is off does not reject every entity. Dimensions,
            // block references, and entities for which ResolverImpx.GetImpRxClassName returns a
            // name are still accepted on it, while other entities are rejected. Null, erased,
            // disposed, hidden and frozen layers reject all entities.
            bool result = false;
            if (ltr == null || ltr.IsErased || ltr.IsDisposed || ltr.IsHidden || ltr.IsFrozen)
            {//layer.IsFrozen 为true的情况下被发现两个问题：1）发现层关闭不彻底，还有entity；2）导出的ugm无此层。因此不能仅判断 IsClosed ，而且要加上判断IsFrozen。IsValid
                result = false;
            }
            else
            {
                if (ltr.IsOff)
                {
                    Dimension curDsb = entity as Dimension;
                    BlockReference curBr = entity as BlockReference;
                    string impRxClassName = ResolverImpx.GetImpRxClassName(entity);
                    if (curDsb != null || curBr != null || impRxClassName != null)
                        result = true;
                    else
                        result = false;
                }
                else
                {
                    result = true;
                }
            }
            return result;
        }

        public static bool IsEntityValid(Entity entity)
        {
            // True only for a non-null entity that is visible and neither erased nor disposed;
            // layer state is checked separately.
            bool result = false;
            if (entity != null && entity.Visible == true && entity.IsErased == false && entity.IsDisposed == false)
            {
                result = true;
            }
            return result;
        }
        #endregion 解析图图层相关

        #region 解析图图坐标系相关
        /// <summary>
        /// Builds a matrix that turns world coordinates into coordinates relative to the drawing's
        /// UCS. The UCS x and y directions are flattened onto the XY plane and normalised, the UCS
        /// origin maps to the world origin, and z stays on the world z axis. With origin (100, 50,
        /// 0), x direction (0, 1, 0) and y direction (-1, 0, 0), the point (100, 51, 0) maps to (1,
        /// 0, 0), one unit along the UCS x axis.
        /// </summary>
        public static Matrix3d AlignCoorSys(Database db)
        {
            Vector3d ucsxdir = new Vector3d(db.Ucsxdir.X, db.Ucsxdir.Y, 0).GetNormal();
            Vector3d ucsydir = new Vector3d(db.Ucsydir.X, db.Ucsydir.Y, 0).GetNormal();
            Matrix3d matTemp = Matrix3d.AlignCoordinateSystem(db.Ucsorg,
                                    ucsxdir, ucsydir, Vector3d.ZAxis,
                                    Point3d.Origin,
                                    Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis);
            return matTemp;
        }
        #endregion 解析图图坐标系相关

        #region 解析图图块相关
        public static List<Point3d> GetLdRu_BBox(Entity entity, Matrix3d transMatrix)
        {
            // Returns the lower-left and upper-right corners of the entity's extents, with z
            // dropped and then transformed by transMatrix, or an empty list when no extents can be
            // found. GeometricExtents is tried first. If it throws for a block reference,
            // GeometryExtentsBestFit is tried instead.
            List<Point3d> ldRu2d = new List<Point3d>();
            if (entity != null)
            {
                // The starting corners are inverted, with lower-left at the largest value and
                // upper-right at the smallest. When both lookups fail, the check below therefore
                // sees ru below ld and the result stays empty.
                Point3d ld = new Point3d(Double.MaxValue, Double.MaxValue, 0);
                Point3d ru = new Point3d(Double.MinValue, Double.MinValue, 0);
                try
                {
                    ld = new Point3d(entity.GeometricExtents.MinPoint.X, entity.GeometricExtents.MinPoint.Y, 0);
                    ru = new Point3d(entity.GeometricExtents.MaxPoint.X, entity.GeometricExtents.MaxPoint.Y, 0);
                }
                catch (Exception) 
                { //测试中确实存在诸多实体GeometricExtents有问题而获取不到bbox
                    BlockReference curBr = entity as BlockReference;
                    if (curBr != null)
                    {
                        try
                        {
                            Extents3d geoExtent3d = curBr.GeometryExtentsBestFit();
                            ld = new Point3d(geoExtent3d.MinPoint.X, geoExtent3d.MinPoint.Y, 0);
                            ru = new Point3d(geoExtent3d.MaxPoint.X, geoExtent3d.MaxPoint.Y, 0);
                        }
                        catch (Exception) { }
                    }
                }
                // Also accepts a box of zero width or height, such as the extents of a single
                // point.
                if(ru.X >= ld.X && ru.Y >= ld.Y)
                {
                    Point3d ldTrans = transMatrix * ld;
                    Point3d ruTrans = transMatrix * ru;
                    // The transformed corners go to SupportGeoSpace.GetLdRuFromPoly, whose output
                    // is returned. Callers in this file use the box only when it holds two points.
                    ldRu2d = SupportGeoSpace.GetLdRuFromPoly(new List<Point3d>() { ldTrans, ruTrans});
                }
            }
            return ldRu2d;
        }
        #endregion 解析图图块相关

        public static void AddLayerNameNewAndEntities2Dic(ref Dictionary<string, HashSet<Entity2Matrix>> result,
                                                Dictionary<string, HashSet<Entity2Matrix>> toAdd)
        {
            // Merges toAdd into result key by key; missing keys get a new set. HashSet.Add ignores
            // items equal to ones already present, so repeated Entity2Matrix values are not
            // duplicated. toAdd is left unchanged.
            foreach (KeyValuePair<string, HashSet<Entity2Matrix>> kvp_fromB in toAdd)
            {
                if (result.ContainsKey(kvp_fromB.Key) == false)
                {
                    result.Add(kvp_fromB.Key, new HashSet<Entity2Matrix>());
                }
                foreach (Entity2Matrix entity2Matrix in kvp_fromB.Value)
                {
                    result[kvp_fromB.Key].Add(entity2Matrix);
                }
            }
        }

        public static Stack<Entity> CopyStack(Stack<Entity> ori_Stack)
        {
            // Copies a stack of entities with Clone while keeping their order. ToArray lists the
            // top first, so pushing from the last array element back to the first rebuilds the
            // same order. For a stack built by pushing A, B, C, ToArray gives [C, B, A], the loop
            // pushes clones of A, B and C, and C's clone ends up on top.
            Stack<Entity> clone_Stack = new Stack<Entity>();
            Entity[] ori_Array = ori_Stack.ToArray();
            if (ori_Array != null)
            {
                for (int i = ori_Array.Length - 1; i >= 0; i--)
                {
                    clone_Stack.Push(ori_Array[i].Clone() as Entity);
                }
            }
            return clone_Stack;
        }

        /// <summary>
        /// 判断br是否包含子块参照、子行列表、子图纸，由于只是为了判断 br 是否算是带下级图签，所以只要发现该特征就直接退出，不用说包含关系（多个 or 关系）
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool BrHasSubBrDimSheet(Gssoft.Gscad.GraphicsInterface.Drawable value, double brBBox_LongOrMidLen_MinLenLim_NotROI)
        {
            // Looks only one level down: the block reference is exploded once and its pieces are
            // checked in order. A dimension, or a piece whose ResolverImpx class name is
            // "IcDbSheet", gives true at once. A nested block reference counts only when it is not
            // empty and both its width and height exceed the limit. With a limit of 50, a nested
            // block 80 wide and 30 high is ignored, while one 80 by 60 gives true. A failed
            // explode leaves the collection empty and the answer false; a value that is not a
            // block reference also gives false.
            bool result = false;
            BlockReference curBr = value as BlockReference;
            if (curBr != null)
            {
                DBObjectCollection curDBObjC = new DBObjectCollection();
                try
                {
                    curBr.Explode(curDBObjC);
                }
                catch (Exception) { }
                for (int i = 0; i < curDBObjC.Count; i++)
                {
                    Entity subEntity = curDBObjC[i] as Entity;
                    BlockReference subBr = subEntity as BlockReference;
                    Dimension subDsb = subEntity as Dimension;
                    string subSheetName = ResolverImpx.GetImpRxClassName(subEntity);
                    if (subBr != null)
                    {//子块参照执行下面判断，不是直接 return
                        if (DoesBrContainNothing(subBr) == false)
                        {
                            List<Point3d> ldRu = GetLdRu_BBox(subBr, Matrix3d.Identity);
                            if ((ldRu.Count == 2) && (Math.Abs(ldRu[1].Y - ldRu[0].Y) > brBBox_LongOrMidLen_MinLenLim_NotROI) && (Math.Abs(ldRu[1].X - ldRu[0].X) > brBBox_LongOrMidLen_MinLenLim_NotROI))
                            {//子块参照不为空、高度足够高、宽度足够宽时，才认为包含子图签，避免文字参照误判
                                result = true;
                                break;
                            }
                        }
                    }
                    else if (subDsb != null)
                    {
                        result = true;
                        break;
                    }
                    else if (subSheetName == "IcDbSheet")
                    {
                        result = true;
                        break;
                    }
                }
            }
            return result;
        }

        public static bool DoesBrContainNothing(BlockReference br)
        {
            // True for null, for a block reference that explodes into nothing, and when the
            // explode throws, since the collection then stays empty. Any exploded piece makes it
            // false.
            bool result = true;
            if (br != null)
            {
                DBObjectCollection curDBObjC = new DBObjectCollection();
                try
                {
                    br.Explode(curDBObjC);
                }
                catch (Exception) { }
                if (curDBObjC.Count != 0)
                {
                    result = false;
                }
            }
            return result;
        }

        public static List<TextInfo> GetSubTextInfos(Entity entity)
        {
            // Gathers text from an entity and everything nested in it, depth first, using an
            // explicit stack instead of recursion. Each popped entity first contributes its
            // attributes if it is a block reference, and is then exploded. MText and DBText pieces
            // are recorded. Nested block references, and pieces whose ResolverImpx class name is
            // "IcDbMText" or "IcDbText", are pushed so they are exploded in turn. The starting
            // entity is not recorded itself; only its attributes and the pieces of its explosion
            // are.
            List<TextInfo> texts = new List<TextInfo>();
            Stack<Entity> stack = new Stack<Entity>(); stack.Push(entity);
            while (stack.Count != 0)
            {
                Entity curEntity = stack.Pop();

                BlockReference curBr = curEntity as BlockReference;
                if (curBr != null)
                {
                    AttributeCollection ac = curBr.AttributeCollection;
                    for (int j = 0; j < ac.Count; j++)
                    {
                        // Attributes are opened for read through their object ids, and a null id
                        // is skipped.
                        if (ac[j] != ObjectId.Null)
                        {
                            Entity acEntity = ac[j].GetObject(OpenMode.ForRead) as Entity;
                            MText acMText = acEntity as MText;
                            DBText acDBText = acEntity as DBText;
                            if (acMText != null || acDBText != null)
                            {
                                AddTextInfo2List(ref texts, acEntity);
                            }
                        }
                    }
                }
                DBObjectCollection curDBObjC = new DBObjectCollection();
                try
                {
                    // A failed explode is ignored and yields no pieces, so the loop below does
                    // nothing for that entity.
                    curEntity.Explode(curDBObjC);
                }
                catch (Exception) { }
                for (int j = 0; j < curDBObjC.Count; j++)
                {
                    Entity subEntity = curDBObjC[j] as Entity;
                    MText subMText = subEntity as MText;
                    DBText subDBText = subEntity as DBText;
                    string subSheetName = ResolverImpx.GetImpRxClassName(curDBObjC[j]);
                    BlockReference subBr = subEntity as BlockReference;
                    if (subMText != null || subDBText != null)
                    {
                        AddTextInfo2List(ref texts, subEntity);
                    }
                    else if (subSheetName == "IcDbMText" || subSheetName == "IcDbText")
                    {
                        // The pushed entity is exploded on a later pass, so its own pieces are
                        // searched as well.
                        stack.Push(subEntity);
                    }
                    else if (subBr != null)
                    {
                        stack.Push(subEntity);
                    }
                }
            }
            return texts;
        }

        public static void AddTextInfo2List(ref List<TextInfo> textInfos, Entity entity)
        {
            // Records one text with its content, rotation and 2D box. MText is checked first and
            // supplies its Text and Rotation; otherwise DBText supplies its TextString and
            // Rotation. Null or empty content, and a text whose box cannot be found, add nothing.
            // An entity of neither kind is ignored.
            MText curMText = entity as MText;
            DBText curDBText = entity as DBText;
            if (curMText != null || curDBText != null)
            {
                string content = null;
                double rotation = 0;
                if (curMText != null)
                {
                    content = curMText.Text;
                    rotation = curMText.Rotation;
                }
                else if(curDBText != null)
                {
                    content = curDBText.TextString;
                    rotation = curDBText.Rotation;
                }
                if (content != null && content != "")
                {
                    List<Point3d> ldRu = GetLdRu_BBox(entity, Matrix3d.Identity);
                    if (ldRu.Count == 2)
                    {
                        textInfos.Add(new TextInfo(ldRu[0], ldRu[1], content, rotation));
                    }
                }
            }
        }

        /// <summary>
        /// 按行或列对文本分组（假设都是水平文本，包括修订栏、排版栏）
        /// </summary>
        /// <param name="textInfos"></param>
        /// <param name="tol"></param>
        /// <param name="rowOrCol"></param>
        /// <returns></returns>
        public static Dictionary<double, List<string>> ClassifyTexts_ByRowOrCol(List<TextInfo> textInfos, double tol, string rowOrCol)
        {
            // Groups text contents by row (center y) or by column (center x). A text joins the
            // first existing group whose key lies within tol of its center; otherwise it starts a
            // new group keyed by its own center. A key is therefore the center of its group's
            // first text and does not move as others join. With tol 1 and centers 10.0, 10.6 and
            // 11.3, the first two share key 10.0. The third differs from 10.0 by 1.3, so it starts
            // its own group even though it is only 0.7 from 10.6.
            Dictionary<double, List<string>> row2Texts_map = new Dictionary<double, List<string>>();
            for (int i = 0; i < textInfos.Count; i++)
            {
                double center_X = (textInfos[i].mLd.X + textInfos[i].mRu.X) / 2;
                double center_Y = (textInfos[i].mLd.Y + textInfos[i].mRu.Y) / 2;
                double key_RowOrCol = double.NaN;
                if(rowOrCol == "Row")
                {
                    key_RowOrCol = center_Y;
                }
                else if(rowOrCol == "Col")
                {
                    key_RowOrCol = center_X;
                }
                else
                {
                    // rowOrCol never changes, so a value other than "Row" or "Col" returns here on
                    // the first text, before any group is built; empty input returns an empty
                    // dictionary as well.
                    return new Dictionary<double, List<string>>();
                }
                double key_Enhanced = double.NaN;
                foreach (KeyValuePair<double, List<string>> kvp in row2Texts_map)
                {
                    if (double.IsNaN(key_RowOrCol) == false && Math.Abs(kvp.Key - key_RowOrCol) < tol)
                    {
                        key_Enhanced = kvp.Key;
                        break;
                    }
                }
                if (double.IsNaN(key_Enhanced))
                {
                    key_Enhanced = key_RowOrCol;
                    row2Texts_map.Add(key_RowOrCol, new List<string>());
                }
                row2Texts_map[key_Enhanced].Add(textInfos[i].mContent);
            }
            return row2Texts_map;
        }

        #region 窗口相关
        /// <summary>
        /// 判断是否以【管理员】权限运行（非【UAC 用户账户控制】）
        /// </summary>
        /// <returns></returns>
        public static bool IsAdministrator()
        {
            // True only when the current Windows identity's token is in the built-in
            // Administrators role, so a filtered, non-elevated token reports false. Any exception
            // while checking also gives false.
            bool result;
            try
            {
                WindowsIdentity current = WindowsIdentity.GetCurrent();
                WindowsPrincipal windowsPrincipal = new WindowsPrincipal(current);
                result = windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator);
            }
            catch (Exception)
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// 判断是否Pcta调用的
        /// </summary>
        /// <returns></returns>
        public static bool IsInvokeByPcta()
        {
            // Decides whether this process was started by a process with one of two given name
            // markers. This runs only when the current process name contains one of the two host
            // markers. Every running process is then scanned for a name containing one of the
            // other two markers, and WMI is asked for the children of each match. The result is
            // true when any child has the same name as the current process. Every step is logged,
            // and the log is written whatever the result.
            List<string> logContents = new List<string> { string.Format(
            $"********>> {nameof(SupportUniversal)}.{nameof(IsInvokeByPcta)}() Start <<********"),
            $"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {System.Threading.Thread.CurrentThread.ManagedThreadId}"};
            bool pctaBool = false;
            // Despite its name, parentProcess holds the current process. Below, subProcess is a
            // candidate parent and subSubProcess is one of its children.
            var parentProcess = System.Diagnostics.Process.GetCurrentProcess();
            if (parentProcess != null &&
                parentProcess.ProcessName != null &&
                (parentProcess.ProcessName.Contains("gcad") || parentProcess.ProcessName.Contains("acad"))
                )
            {
                logContents.Add($"curProcessId:{parentProcess.Id}    curProcessName:{parentProcess.ProcessName}");
                logContents.Add("========");
                var processlist = System.Diagnostics.Process.GetProcesses();
                for (int i = 0; i < processlist.Length; i++)
                {
                    System.Diagnostics.Process subProcess = processlist[i];
                    // A process that ended since the list was taken has no name any more (it throws): skipped.
                    string subProcessName = null;
                    try { subProcessName = subProcess?.ProcessName; } catch (InvalidOperationException) { }
                    if (subProcess != null && subProcessName != null &&
                        (subProcessName.Contains("PCTA") || subProcessName.Contains("VortexClient")))
                    {
                        logContents.Add($"parentProcessId:{subProcess.Id}    parentProcessName:{subProcess.ProcessName}");
                        // The WMI query selects processes whose ParentProcessID equals the
                        // candidate's id, that is, its direct children.
                        ManagementObjectSearcher mos = new ManagementObjectSearcher("Select * From Win32_Process Where ParentProcessID=" + subProcess.Id);
                        ManagementObjectCollection manageObjCollec = mos.Get();
                        logContents.Add($"manageObjCollec.Count:{manageObjCollec.Count}");
                        foreach (ManagementObject manageObj in manageObjCollec)
                        {
                            int subProcessId = Convert.ToInt32(manageObj["ProcessID"]);
                            var subSubProcess = System.Diagnostics.Process.GetProcessById(subProcessId);
                            if (subSubProcess != null && subSubProcess.ProcessName != null)
                            {
                                // The comparison is by process name, not by id. pctaBool stays
                                // true once set, and the loop continues only to log the remaining
                                // children.
                                if (subSubProcess.ProcessName == parentProcess.ProcessName)
                                {
                                    pctaBool = true;
                                }
                                logContents.Add($"    subProcessId:{subSubProcess.Id}    subProcessName:{subSubProcess.ProcessName}");
                            }
                        }
                    }
                }
            }
            logContents.Add($"IsInvokeByPcta:{pctaBool}");
            logContents.Add(string.Format($"********>> {nameof(SupportUniversal)}.{nameof(IsInvokeByPcta)}() End <<********"));
            // The gathered lines are appended to the shared application log in one call, at the
            // end.
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, logContents);
            return pctaBool;
        }
        #endregion 窗口相关
    }
}
