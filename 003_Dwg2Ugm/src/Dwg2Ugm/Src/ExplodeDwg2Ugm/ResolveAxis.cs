/*
 * Turns circle-and-text axis bubbles and drawing line segments into ordered sets of grid lines.
 * GetAxLabelsMerged_FromSingleCircleText pairs each circle with the single text inside it to make
 * AxisLabel objects. RelateAxLabel2AxLineSeg then links each label to the segment leaving its
 * circle, following chains of joined segments when needed, and GetAxDir picks the grid direction
 * by a majority of parallel segments. The two Flt_ methods drop repeated label-segment pairs, and
 * building a ResolverAxisSetPar keeps only segments parallel to the chosen axis, keeps one label
 * per index and sorts them by line coordinate. Duplicate_AxSetsPar drops repeated sets, and
 * CalcVec takes one X-parallel and one Y-parallel set and gives the shift that moves their first
 * grid crossing to the origin.
 */
using System;
using System.Collections.Generic;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;
using Dwg2Ugm.Src.Support;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// 简化文字类
    /// </summary>
    public class SimpleText
    {
        public string mContent;
        /// <summary>
        /// Position of the text, tested against circles to decide which bubble the text belongs to.
        /// </summary>
        public Point3d mLoc;
        public SimpleText(string _content, Point3d _loc)
        {
            mContent = _content;
            mLoc = _loc;
        }
    }

    /// <summary>
    /// 轴网标志类
    /// </summary>
    public class AxisLabel
    {
        /// <summary>
        /// Axis name taken from the bubble text; labels with equal strings count as the same axis
        /// when the sets are filtered and sorted.
        /// </summary>
        public string mIndex;
        /// <summary>
        /// Center of the bubble circle, not the position of the text.
        /// </summary>
        public Point3d mLoc;
        /// <summary>
        /// Bubble circle radius, used to test whether a segment end lies on the circle.
        /// </summary>
        public double mCircleRadius;

        public AxisLabel(string _index, Point3d _loc, double _circleRadius)
        {
            mIndex = _index;
            mLoc = _loc;
            mCircleRadius = _circleRadius;
        }
    }

    /// <summary>
    /// 解析后的轴网信息类
    /// </summary>
    public class ResolverAxisSetPar
    {
        /// <summary>
        /// Label-to-segment pairs kept by the second constructor: only segments parallel to this
        /// set's axis.
        /// </summary>
        public Dictionary<AxisLabel, LineSegment3d> mAxLabel2AxLineSeg_Map;
        /// <summary>
        /// Direction of the grid lines in this set; Par2X lines are placed by their Y coordinate,
        /// any other value by X.
        /// </summary>
        public AxisDir mAxDir;
        /// <summary>
        /// One entry per distinct label index, holding the label and the constant coordinate of its
        /// line (start Y for Par2X, start X otherwise), sorted ascending by that coordinate.
        /// </summary>
        public List<(AxisLabel, double)> mAxLabelFlt2AxParLine_List;
        /// <summary>
        /// True when at least one label survived filtering; the default constructor leaves it
        /// false.
        /// </summary>
        public bool mResolveSuccess;

        public ResolverAxisSetPar()
        {
            mAxLabel2AxLineSeg_Map = new Dictionary<AxisLabel, LineSegment3d>();
            mAxDir = AxisDir.None;
            mAxLabelFlt2AxParLine_List = new List<(AxisLabel, double)>();
            mResolveSuccess = false;
        }

        public ResolverAxisSetPar(AxisDir _axDir, Dictionary<AxisLabel, LineSegment3d> _axLabel2AxLineSeg_Map_Scatter)
        {
            mAxDir = _axDir;

            LineSegment3d refAxLineSeg;
            // Segments are tested against the X axis only for Par2X; every other direction, None
            // included, tests against the Y axis, so a None set still keeps Y-parallel segments.
            if (mAxDir == AxisDir.Par2X)
            {
                refAxLineSeg = SupportGeoSpace.mXAxis;
            }
            else
            {
                refAxLineSeg = SupportGeoSpace.mYAxis;
            }

            mAxLabel2AxLineSeg_Map = new Dictionary<AxisLabel, LineSegment3d>();
            foreach (var item in _axLabel2AxLineSeg_Map_Scatter)
            {
                // Segments that are not parallel are dropped here, so Flt_Map2List reads a line's
                // position from its start point alone.
                if (item.Value.IsParallelTo(refAxLineSeg, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim))
                {
                    mAxLabel2AxLineSeg_Map.Add(item.Key, item.Value);
                }
            }

            // Order matters: deduplication builds the list and only then does Sort_List order it.
            Flt_Map2List();

            // Any exception thrown while sorting is caught and the list keeps the order it had
            // reached; success below depends only on how many entries there are.
            try
            {
                Sort_List();
            }
            catch (Exception)
            {
            }

            if (mAxLabelFlt2AxParLine_List.Count > 0)
            {
                mResolveSuccess = true;
            }
            else
            {
                mResolveSuccess = false;
            }
        }

        /// <summary>
        /// 根据字典获取列表
        /// </summary>
        private void Flt_Map2List()
        {
            // A fresh list replaces the field at the end, so a second call does not append to
            // earlier results.
            List<(AxisLabel, double)> axLabelFlt2AxParLine_List = new List<(AxisLabel, double)>();

            if (mAxLabel2AxLineSeg_Map.Count > 0)
            {
                foreach (var item in mAxLabel2AxLineSeg_Map)
                {
                    // Linear scan for an entry with the same index string; -1 means this index is
                    // new.
                    int indexOfRepeat = -1;//重合值
                    for (int i = 0; i < axLabelFlt2AxParLine_List.Count; i++)
                    {
                        if (item.Key.mIndex == axLabelFlt2AxParLine_List[i].Item1.mIndex)
                        {
                            indexOfRepeat = i;
                            break;
                        }
                    }

                    // For X-parallel lines the Y of the start point locates the line; for any
                    // other direction, the X.
                    double axParLineCoordinate;
                    if (mAxDir == AxisDir.Par2X)
                    {
                        axParLineCoordinate = item.Value.StartPoint.Y;
                    }
                    else
                    {
                        axParLineCoordinate = item.Value.StartPoint.X;
                    }

                    if (indexOfRepeat == -1)
                    {
                        axLabelFlt2AxParLine_List.Add((item.Key, axParLineCoordinate));
                    }
                    else
                    {
                        // On a repeated index the bubble further left wins for X-parallel lines:
                        // two labels "A" at X = 100 and X = 50 leave the one at 50, with its own
                        // line coordinate. On equal X the earlier entry stays.
                        if ((mAxDir == AxisDir.Par2X) && item.Key.mLoc.X < axLabelFlt2AxParLine_List[indexOfRepeat].Item1.mLoc.X)
                        {
                            axLabelFlt2AxParLine_List[indexOfRepeat] = (item.Key, axParLineCoordinate);
                        }
                        // For Y-parallel lines the lower bubble (smaller Y) wins; with
                        // AxisDir.None neither test applies and the first entry stays.
                        if ((mAxDir == AxisDir.Par2Y) && item.Key.mLoc.Y < axLabelFlt2AxParLine_List[indexOfRepeat].Item1.mLoc.Y)
                        {
                            axLabelFlt2AxParLine_List[indexOfRepeat] = (item.Key, axParLineCoordinate);
                        }
                    }
                }
            }

            mAxLabelFlt2AxParLine_List = axLabelFlt2AxParLine_List;
        }

        /// <summary>
        /// 根据标志坐标排序列表
        /// </summary>
        private void Sort_List()
        {
            // Selection sort on the line coordinate, done in place on the same list object; for
            // example coordinates 3000, 0, 6000 become 0, 3000, 6000.
            List<(AxisLabel, double)> axLabelFlt2AxParLine_List = mAxLabelFlt2AxParLine_List;
            for (int i = 0; i < axLabelFlt2AxParLine_List.Count; i++)
            {
                int minValueIndex = i;
                double minValue = axLabelFlt2AxParLine_List[i].Item2;
                for (int j = i + 1; j < axLabelFlt2AxParLine_List.Count; j++)
                {
                    double curValue = axLabelFlt2AxParLine_List[j].Item2;
                    if (curValue < minValue)
                    {
                        minValueIndex = j;
                        minValue = curValue;
                    }
                }
                // The strict comparison above picks the first of several equal minima, and the
                // swap only happens when a smaller value lies further on.
                if (minValueIndex != i)
                {
                    (AxisLabel, double) temp = axLabelFlt2AxParLine_List[minValueIndex];
                    axLabelFlt2AxParLine_List[minValueIndex] = axLabelFlt2AxParLine_List[i];
                    axLabelFlt2AxParLine_List[i] = temp;
                }
            }

            mAxLabelFlt2AxParLine_List = axLabelFlt2AxParLine_List;
        }

        /// <summary>
        /// 从单圆文字搜集轴网标志
        /// </summary>
        /// <param name="axLabelCircles"></param>
        /// <param name="axLabelTexts"></param>
        /// <param name="pointOnCircle_NearDis_MaxDisLim"></param>
        /// <returns></returns>
        public static List<AxisLabel> GetAxLabelsMerged_FromSingleCircleText(List<Circle> axLabelCircles, List<SimpleText> axLabelTexts, double pointOnCircle_NearDis_MaxDisLim)
        {
            //搜集文字是否被搜集对应
            List<bool> axLabelTexts_CheckList = new List<bool>();
            // One flag per text; a text claimed by a circle is not offered to later circles.
            for (int i = 0; i < axLabelTexts.Count; i++)
            {
                axLabelTexts_CheckList.Add(false);
            }

            //搜集【圆】被对应的【所有文字】
            Dictionary<Circle, List<SimpleText>> axLabelCircles_AxLabelTextsDic = new Dictionary<Circle, List<SimpleText>>();
            // Circles are visited in list order, so a text inside overlapping circles goes to the
            // earliest of them.
            for (int i = 0; i < axLabelCircles.Count; i++)
            {
                for (int j = 0; j < axLabelTexts.Count; j++)
                {
                    if (axLabelTexts_CheckList[j] == false)
                    {
                        //文字位于圆内则添加
                        if (SupportGeoSpace.IsPointInsideCircle(axLabelTexts[j].mLoc, axLabelCircles[i].Center, axLabelCircles[i].Radius, pointOnCircle_NearDis_MaxDisLim) == true)
                        {
                            // Only circles that hold at least one text become keys, so empty
                            // circles never reach the result.
                            if (axLabelCircles_AxLabelTextsDic.ContainsKey(axLabelCircles[i]) == false)//初始化键
                            {
                                axLabelCircles_AxLabelTextsDic.Add(axLabelCircles[i], new List<SimpleText>());
                            }
                            axLabelCircles_AxLabelTextsDic[axLabelCircles[i]].Add(axLabelTexts[j]);

                            axLabelTexts_CheckList[j] = true;
                        }
                    }
                }
            }

            //搜集【单个文字】被对应的【圆】
            List<AxisLabel> axLabels = new List<AxisLabel>();
            foreach (var circleTextsKVP in axLabelCircles_AxLabelTextsDic)
            {
                //每个圆仅对应一个文字，才认可这个圆作为轴网标志（按理说不可能有2个以上，仅对应一个的通常就是目标）
                if (circleTextsKVP.Value.Count == 1)
                {
                    // The label takes the text string but the circle's center and radius. Circles
                    // holding two or more texts are dropped, and those texts stay claimed.
                    axLabels.Add(new AxisLabel(circleTextsKVP.Value[0].mContent, circleTextsKVP.Key.Center, circleTextsKVP.Key.Radius));
                }
            }
            return axLabels;
        }

        /// <summary>
        /// 获取轴网线类型
        /// </summary>
        /// <param name="axLabel2AxLineSeg_Map_Scatter"></param>
        /// <param name="lineSegsPar_ManyRatioPar_MinRatioParLim"></param>
        /// <returns></returns>
        public static AxisDir GetAxDir(Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Scatter, double lineSegsPar_ManyRatioPar_MinRatioParLim)
        {
            AxisDir axDir = AxisDir.None;

            // Only the segments take part in the vote; the labels are not used.
            List<LineSegment3d> lineSegs = new List<LineSegment3d>();
            foreach (var labelAxesKVP in axLabel2AxLineSeg_Map_Scatter)
            {
                lineSegs.Add(labelAxesKVP.Value);
            }

            // An empty map gives AxisDir.None.
            if (lineSegs.Count != 0)
            {
                //获取轴线方向（根据多数线）
                double lineSegsAllCount = lineSegs.Count;
                int linesegsParXCount = 0;
                int linesegsParYCount = 0;
                // A segment is tested against X first and against Y only if it is not X-parallel,
                // so no segment counts twice.
                for (int i = 0; i < lineSegs.Count; i++)
                {
                    if (lineSegs[i].IsParallelTo(SupportGeoSpace.mXAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim) == true)
                    {
                        linesegsParXCount++;
                    }
                    else if (lineSegs[i].IsParallelTo(SupportGeoSpace.mYAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim) == true)
                    {
                        linesegsParYCount++;
                    }
                }
                // The count is a double, so this is a real ratio and the test is strict, with X
                // checked first. For example, 10 segments with 7 X-parallel and a threshold of 0.6
                // give 0.7 > 0.6, so Par2X. If neither share passes, the result stays None.
                if (linesegsParXCount / lineSegsAllCount > lineSegsPar_ManyRatioPar_MinRatioParLim)
                {
                    axDir = AxisDir.Par2X;
                }
                else if (linesegsParYCount / lineSegsAllCount > lineSegsPar_ManyRatioPar_MinRatioParLim)
                {
                    axDir = AxisDir.Par2Y;
                }
            }

            return axDir;
        }

        /// <summary>
        /// 关联轴网标志和轴网线的起点
        /// </summary>
        /// <param name="axLabels">轴网标志</param>
        /// <param name="axLineSegs_Par">平行的轴线列表</param>
        /// <param name="axLineSegs_NotPar">不平行的轴线列表</param>
        /// <param name="samePoint_NearDis_MaxDisLim"></param>
        /// <param name="pointOnCircle_NearDis_MaxDisLim"></param>
        /// <param name="axGridType"></param>
        /// <returns></returns>
        public static Dictionary<AxisLabel, LineSegment3d> RelateAxLabel2AxLineSeg(List<AxisLabel> axLabels, List<LineSegment3d> axLineSegs_Par, List<LineSegment3d> axLineSegs_NotPar, double samePoint_NearDis_MaxDisLim, double pointOnCircle_NearDis_MaxDisLim, string axGridType)
        {
            //轴线合成
            List<LineSegment3d> axLineSegsAll = new List<LineSegment3d>();
            // Parallel segments come first, so index j in axLineSegs_Par is also index j in
            // axLineSegsAll.
            axLineSegsAll.AddRange(axLineSegs_Par);
            axLineSegsAll.AddRange(axLineSegs_NotPar);

            //轴线是否被搜集对应（搜集过的独立轴线需避免重复搜集对应）过的标识列
            List<bool> nonPar_axLineSegs_CheckList = new List<bool>();
            // There are two claim lists: one for the parallel pass and one covering every segment
            // for the chain pass. A parallel segment claimed in the first pass is therefore still
            // unclaimed for the second.
            List<bool> par_axLineSegs_CheckList = new List<bool>();
            for (int i = 0; i < axLineSegsAll.Count; i++)
            {
                nonPar_axLineSegs_CheckList.Add(false);
            }
            for (int i = 0; i < axLineSegs_Par.Count; i++)
            {
                par_axLineSegs_CheckList.Add(false);
            }

            //搜集：【轴网标志】对应的【轴线起点】
            Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map = new Dictionary<AxisLabel, LineSegment3d>();
            // Labels are matched in list order, and a segment claimed by an earlier label is
            // skipped for later ones.
            for (int i = 0; i < axLabels.Count; i++)
            {
                // AxisLabel has no equality override, so this skips only a second occurrence of
                // the same object, not another label that has the same index.
                if (axLabel2AxLineSeg_Map.ContainsKey(axLabels[i]) == false)
                {
                    //【轴网标志】在别的函数中作为【键】，以此防止除了index以外，其他参数类型的不同引起的问题，因此此处另作判定
                    #region 搜集平行的轴线，不可省略
                    List<int> singleAxLabel_ParLineSegsIndex = new List<int>();
                    for (int j = 0; j < axLineSegs_Par.Count; j++)
                    {
                        if (par_axLineSegs_CheckList[j] == false)//未搜集过的平行轴线
                        {
                            // Gives the segment's far end (the one outside the circle) when its
                            // other end lies on the circle, otherwise a NaN point.
                            Point3d validAxLineSegTerm = IsLineSegTermOnAxLabel(axLabels[i], axLineSegs_Par[j], pointOnCircle_NearDis_MaxDisLim);
                            if (SupportUniversal.IsPointValid(validAxLineSegTerm))
                            {
                                par_axLineSegs_CheckList[j] = true;
                                singleAxLabel_ParLineSegsIndex.Add(j);
                            }
                        }
                    }
                    // Every matching parallel segment has already been marked as claimed,
                    // including when two or more make the label ambiguous and it is skipped.
                    if (singleAxLabel_ParLineSegsIndex.Count > 1)//平行轴线（大于1条）起始端就跟轴标同位置，应查图修正，忽略
                    {
                        continue;
                    }
                    else if (singleAxLabel_ParLineSegsIndex.Count == 1)//【轴标的平行的轴线】的list中为1个，则关联之
                    {
                        axLabel2AxLineSeg_Map.Add(axLabels[i], axLineSegs_Par[singleAxLabel_ParLineSegsIndex[0]]);
                    }
                    else if (singleAxLabel_ParLineSegsIndex.Count == 0)//【轴标的平行的轴线】的list中不为1个，则才搜集对应的非平行轴线
                    {
                        #endregion

                        #region 供下段代码使用
                        // NaN means no end has been found yet; each match in the loop below
                        // overwrites it.
                        Point3d axLineSegTerm = new Point3d(double.NaN, double.NaN, double.NaN);
                        List<int> singleAxLabel_SingleLineSegIndex = new List<int>();
                        #endregion

                        #region 搜集非平行的【轴标的轴线】
                        // This pass scans all segments, parallel ones included, using the flags
                        // that cover every segment.
                        for (int j = 0; j < axLineSegsAll.Count; j++)
                        {
                            if (nonPar_axLineSegs_CheckList[j] == false)//未搜集过的非平行轴线
                            {
                                Point3d validAxLineSegTerm = IsLineSegTermOnAxLabel(axLabels[i], axLineSegsAll[j], pointOnCircle_NearDis_MaxDisLim);
                                if (SupportUniversal.IsPointValid(validAxLineSegTerm))
                                {
                                    nonPar_axLineSegs_CheckList[j] = true;
                                    singleAxLabel_SingleLineSegIndex.Add(j);
                                    // Keeps the far end of the matched segment, the point where
                                    // the chain search starts.
                                    axLineSegTerm = validAxLineSegTerm;
                                }
                            }
                        }
                        #endregion

                        #region 遍搜【已搜集过的轴线】，并把查迄的轴线添加到轴标对应轴线
                        // With two or more matches the label is skipped, and those segments stay
                        // claimed.
                        if (singleAxLabel_SingleLineSegIndex.Count > 1)//非平行轴线（大于1条）起始端就跟轴标同位置，应查图修正，忽略
                        {
                            continue;
                        }
                        else if (singleAxLabel_SingleLineSegIndex.Count == 1)//【轴标的平行的轴线】的list中为1个，则开始寻求整段轴线，然后最终关联之
                        {
                            int finalLineSegIndex = -1;
                            // par2XY follows the chain until it reaches an X- or Y-parallel
                            // segment, while notPar2XY follows it to its last segment. Any other
                            // string leaves the index at -1.
                            if (axGridType == "par2XY")
                            {
                                // The search marks each segment it visits in the all-segments
                                // flags, even when it then fails, so later labels cannot claim
                                // those segments.
                                finalLineSegIndex = SearchFinal_LineSegPar(axLineSegsAll, ref nonPar_axLineSegs_CheckList, axLineSegTerm, samePoint_NearDis_MaxDisLim);
                            }
                            else if (axGridType == "notPar2XY")
                            {
                                finalLineSegIndex = SearchFinal_LineSeg(axLineSegsAll, ref nonPar_axLineSegs_CheckList, axLineSegTerm, samePoint_NearDis_MaxDisLim);
                            }
                            // When the chain search fails, or axGridType matches neither string,
                            // the label keeps the segment that touches its circle.
                            if (finalLineSegIndex != -1)
                            {
                                axLabel2AxLineSeg_Map.Add(axLabels[i], axLineSegsAll[finalLineSegIndex]);
                            }
                            else
                            {
                                axLabel2AxLineSeg_Map.Add(axLabels[i], axLineSegsAll[singleAxLabel_SingleLineSegIndex[0]]);
                            }
                        }
                        else if (singleAxLabel_SingleLineSegIndex.Count == 0)//轴标的轴线不存在，执行下条
                        {
                            continue;
                        }
                        #endregion
                    }
                }
            }

            // Labels with no touching segment, or with an ambiguous match, are absent from the
            // result.
            return axLabel2AxLineSeg_Map;
        }

        /// <summary>
        /// 搜寻最近且【最长】的轴线
        /// </summary>
        /// <param name="axlineSegs"></param>
        /// <param name="usedFlag"></param>
        /// <param name="curSegTerm"></param>
        /// <param name="tol"></param>
        /// <param name="cirRadius"></param>
        /// <returns></returns>
        public static int SearchNearestLongLineSeg(List<LineSegment3d> axlineSegs, ref List<bool> usedFlag, Point3d curSegTerm, double tol, double cirRadius)
        {
            // lastIndex is the result; singleDirectIndex remembers the latest segment reached
            // through a unique match.
            int lastIndex = -1;
            int singleDirectIndex = -1;
            // Each round either marks at least one segment as used or breaks, so the loop runs at
            // most one round more than there are segments.
            while (true)
            {
                Point3d curNewTerm = new Point3d(double.NaN, double.NaN, double.NaN);
                List<int> candiSegIndex = new List<int>();
                // usedFlag must be at least as long as axlineSegs. Matches are marked as used at
                // once, even in a round that then aborts.
                for (int i = 0; i < axlineSegs.Count; i++)
                {
                    //未搜集过的轴线
                    if (usedFlag[i] == false)
                    {
                        //若轴线的起点与当前“起点或终点”重合，则另一端为轴线终点
                        if (axlineSegs[i].StartPoint.DistanceTo(curSegTerm) <= tol)
                        {
                            usedFlag[i] = true;
                            candiSegIndex.Add(i);
                            curNewTerm = axlineSegs[i].EndPoint;
                        }
                        //若轴线的终点与当前“起点或终点”重合，则另一端为轴线起点
                        else if (axlineSegs[i].EndPoint.DistanceTo(curSegTerm) <= tol)
                        {
                            usedFlag[i] = true;
                            candiSegIndex.Add(i);
                            curNewTerm = axlineSegs[i].StartPoint;
                        }
                    }
                }

                // Two or more segments at the same end make the walk ambiguous, and the whole
                // search returns -1 even if earlier steps succeeded.
                if (candiSegIndex.Count > 1)//没有轴线或有多条轴线与轴标的轴线终点或起点重合（第2，3种情况的时候是其他独立的轴线），应查图修正，忽略
                {
                    lastIndex = -1;
                    break;
                }
                else if (candiSegIndex.Count == 1)//找到1条轴线与轴标的轴线终点或起点重合
                {
                    //检查另一端点是否合理，合理则继续搜寻，计入；不合理则跳出
                    if (SupportUniversal.IsPointValid(curNewTerm) == true)
                    {
                        // Moves to the other end of the segment and repeats. For example, from P0
                        // with a segment P0–P1, then a segment P1–P2 and nothing at P2, the search
                        // returns the index of P1–P2.
                        singleDirectIndex = candiSegIndex[0];
                        curSegTerm = curNewTerm;
                    }
                    else
                    {
                        lastIndex = -1;
                        break;
                    }
                }
                else if (candiSegIndex.Count == 0)
                {
                    // The chain has ended: return the last segment walked, or -1 when nothing
                    // touched the starting point.
                    if (singleDirectIndex != -1)
                    {
                        lastIndex = singleDirectIndex;
                    }
                    else
                    {
                        lastIndex = -1;
                    }
                    break;
                }
            }
            return lastIndex;
        }

        /// <summary>
        /// 判断线段终点是否在轴标上（适用平行的轴线，且需要先遍搜平行的轴线，再遍搜其他轴线）
        /// </summary>
        /// <param name="axLabel"></param>
        /// <param name="lineSeg"></param>
        /// <param name="pointOnCircle_NearDis_MaxDisLim"></param>
        /// <returns></returns>
        private static Point3d IsLineSegTermOnAxLabel(AxisLabel axLabel, LineSegment3d lineSeg, double pointOnCircle_NearDis_MaxDisLim)
        {
            // A NaN point is the no-match result, and callers test it with
            // SupportUniversal.IsPointValid.
            Point3d pointOnAxLabel = new Point3d(double.NaN, double.NaN, double.NaN);

            // Z is dropped from the label and both segment ends, so the test is made in the XY
            // plane.
            Point3d axLabelLoc = new Point3d(axLabel.mLoc.X, axLabel.mLoc.Y, 0);
            double axLabel_CircleRadius = axLabel.mCircleRadius;
            Point3d axLineSeg_StartPoint = new Point3d(lineSeg.StartPoint.X, lineSeg.StartPoint.Y, 0);
            Point3d axLineSeg_EndPoint = new Point3d(lineSeg.EndPoint.X, lineSeg.EndPoint.Y, 0);

            // Exactly one end must be on the circle and the other outside it. Both ends on the
            // circle, both outside, or an end inside all give the NaN result.
            if (SupportGeoSpace.IsPointOnCircle(axLineSeg_StartPoint, axLabelLoc, axLabel_CircleRadius, pointOnCircle_NearDis_MaxDisLim) == true && SupportGeoSpace.IsPointOutsideCircle(axLineSeg_EndPoint, axLabelLoc, axLabel_CircleRadius, pointOnCircle_NearDis_MaxDisLim) == true)
            {
                // Returns the far end, the one outside the circle, not the end that lies on it.
                pointOnAxLabel = new Point3d(axLineSeg_EndPoint.X, axLineSeg_EndPoint.Y, 0);
            }
            else if (SupportGeoSpace.IsPointOnCircle(axLineSeg_EndPoint, axLabelLoc, axLabel_CircleRadius, pointOnCircle_NearDis_MaxDisLim) == true && SupportGeoSpace.IsPointOutsideCircle(axLineSeg_StartPoint, axLabelLoc, axLabel_CircleRadius, pointOnCircle_NearDis_MaxDisLim) == true)
            {
                pointOnAxLabel = new Point3d(axLineSeg_StartPoint.X, axLineSeg_StartPoint.Y, 0);
            }

            return pointOnAxLabel;
        }

        /// <summary>
        /// 搜寻轴网线（平行轴线终点的搜金子塔模型）
        /// </summary>
        /// <param name="axLineSegs"></param>
        /// <param name="usedFlag"></param>
        /// <param name="lineSeg_CurTerm"></param>
        /// <param name="samePoint_NearDis_MaxDisLim"></param>
        /// <returns></returns>
        private static int SearchFinal_LineSegPar(List<LineSegment3d> axLineSegs, ref List<bool> usedFlag, Point3d lineSeg_CurTerm, double samePoint_NearDis_MaxDisLim)
        {
            // Walks joined segments like SearchFinal_LineSeg, but returns the first segment
            // reached that is parallel to the X or Y axis.
            int lastIndex = -1;
            while (true)
            {
                Point3d curNewTerm = new Point3d(double.NaN, double.NaN, double.NaN);
                List<int> candiSegIndex = new List<int>();
                for (int i = 0; i < axLineSegs.Count; i++)
                {
                    //未搜集过的轴线
                    if (usedFlag[i] == false)
                    {
                        //若轴线的起点与当前“起点或终点”重合，则另一端为轴线终点
                        if (axLineSegs[i].StartPoint.DistanceTo(lineSeg_CurTerm) <= samePoint_NearDis_MaxDisLim)
                        {
                            //停止搜索条件：新的轴线为平行轴线
                            usedFlag[i] = true;
                            curNewTerm = axLineSegs[i].EndPoint;
                            candiSegIndex.Add(i);
                        }
                        //若轴线的终点与当前“起点或终点”重合，则另一端为轴线起点
                        else if (axLineSegs[i].EndPoint.DistanceTo(lineSeg_CurTerm) <= samePoint_NearDis_MaxDisLim)
                        {
                            usedFlag[i] = true;
                            curNewTerm = axLineSegs[i].StartPoint;
                            candiSegIndex.Add(i);
                        }
                    }
                }

                if (candiSegIndex.Count > 1)//没有轴线或有多条轴线与轴标的轴线终点或起点重合，应查图修正，忽略
                {
                    lastIndex = -1;
                    break;
                }
                else if (candiSegIndex.Count == 1)//找到1条轴线与轴标的轴线终点或起点重合
                {
                    //检查另一端点是否合理，合理则继续搜寻，计入；不合理则跳出
                    if (SupportUniversal.IsPointValid(curNewTerm) == true)
                    {
                        // The first X- or Y-parallel segment ends the search and is the result;
                        // the slanted segments before it only lead the way to it.
                        if ((axLineSegs[candiSegIndex[0]].IsParallelTo(SupportGeoSpace.mXAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim)) || axLineSegs[candiSegIndex[0]].IsParallelTo(SupportGeoSpace.mYAxis, SupportGeoSpace.mLineSegPar_MostTolPar_MaxTolParLim))//是平行的轴线，则遍搜结束
                        {
                            lastIndex = candiSegIndex[0];
                            break;
                        }
                        else
                        {
                            // A slanted segment: the walk continues from its other end.
                            lineSeg_CurTerm = curNewTerm;
                        }
                    }
                    else
                    {
                        lastIndex = -1;
                        break;
                    }
                }
                else if (candiSegIndex.Count == 0)
                {
                    // Unlike SearchFinal_LineSeg, a dead end reached without finding a parallel
                    // segment returns -1.
                    lastIndex = -1;
                    break;
                }
            }
            return lastIndex;
        }

        /// <summary>
        /// 搜寻轴网线（任意轴线终点的搜金子塔模型）
        /// </summary>
        /// <param name="axLineSegs"></param>
        /// <param name="usedFlag"></param>
        /// <param name="lineSeg_CurTerm"></param>
        /// <param name="samePoint_NearDis_MaxDisLim"></param>
        /// <returns></returns>
        private static int SearchFinal_LineSeg(List<LineSegment3d> axLineSegs, ref List<bool> usedFlag, Point3d lineSeg_CurTerm, double samePoint_NearDis_MaxDisLim)
        {
            // Same walk as SearchNearestLongLineSeg: returns the last segment of a chain in which
            // each step had exactly one unused segment touching the current end.
            int lastIndex = -1, singleDirectIndex = -1;
            while (true)
            {
                Point3d curNewTerm = new Point3d(double.NaN, double.NaN, double.NaN);
                List<int> candiSegIndex = new List<int>();
                for (int i = 0; i < axLineSegs.Count; i++)
                {
                    //未搜集过的轴线
                    if (usedFlag[i] == false)
                    {
                        //若轴线的起点与当前“起点或终点”重合，则另一端为轴线终点
                        if (axLineSegs[i].StartPoint.DistanceTo(lineSeg_CurTerm) <= samePoint_NearDis_MaxDisLim)
                        {
                            usedFlag[i] = true;
                            curNewTerm = axLineSegs[i].EndPoint;
                            candiSegIndex.Add(i);
                        }
                        //若轴线的终点与当前“起点或终点”重合，则另一端为轴线起点
                        else if (axLineSegs[i].EndPoint.DistanceTo(lineSeg_CurTerm) <= samePoint_NearDis_MaxDisLim)
                        {
                            usedFlag[i] = true;
                            curNewTerm = axLineSegs[i].StartPoint;
                            candiSegIndex.Add(i);
                        }
                    }
                }

                // Ambiguity at any step voids the whole chain, even after earlier successful
                // steps.
                if (candiSegIndex.Count > 1)//没有轴线或有多条轴线与轴标的轴线终点或起点重合，应查图修正，忽略
                {
                    lastIndex = -1;
                    break;
                }
                else if (candiSegIndex.Count == 1)//找到1条轴线与轴标的轴线终点或起点重合
                {
                    //检查另一端点是否合理，合理则继续搜寻，计入；不合理则跳出
                    if (SupportUniversal.IsPointValid(curNewTerm) == true)
                    {
                        // Moving to the other end means the next round looks only for segments
                        // joined there.
                        lineSeg_CurTerm = curNewTerm;
                        singleDirectIndex = candiSegIndex[0];
                    }
                    else
                    {
                        lastIndex = -1;
                        break;
                    }
                }
                else if (candiSegIndex.Count == 0)
                {
                    // Dead end: the result is the last segment walked, or -1 if the start point
                    // touched nothing.
                    if (singleDirectIndex != -1)
                    {
                        lastIndex = singleDirectIndex;
                    }
                    else
                    {
                        lastIndex = -1;
                    }
                    break;
                }
            }
            return lastIndex;
        }

        /// <summary>
        /// 过滤轴标-轴线中宽松重复项
        /// </summary>
        /// <param name="axLabel2AxLineSeg_Map_Ori"></param>
        /// <param name="samePoint_NearDis_MaxDisLim"></param>
        /// <param name="sameCircle_SmallRadDiff_MaxRadDiffLim"></param>
        /// <returns></returns>
        public static Dictionary<AxisLabel, LineSegment3d> Flt_AxLabel2AxLineSeg_Map_Stri(Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Ori, double samePoint_NearDis_MaxDisLim, double sameCircle_SmallRadDiff_MaxRadDiffLim)
        {
            // Keeps the first of each group of near-equal pairs, in the order the input dictionary
            // enumerates them.
            Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Flt = new Dictionary<AxisLabel, LineSegment3d>();

            foreach (var item in axLabel2AxLineSeg_Map_Ori)
            {
                // Dictionary keys cannot be null, so only the segment check can filter an entry
                // here.
                if ((item.Key != null) && (item.Value != null))
                {
                    bool anyRepeat = false;
                    foreach (var curItem in axLabel2AxLineSeg_Map_Flt)
                    {
                        if ((curItem.Key != null) && (curItem.Value != null))
                        {
                            // A pair counts as a repeat only when both the labels and the segments
                            // match within tolerance, so the same label with a different segment
                            // is kept.
                            if (AreAxLabelsEqual(item.Key, curItem.Key, samePoint_NearDis_MaxDisLim, sameCircle_SmallRadDiff_MaxRadDiffLim) == true && SupportGeoSpace.AreLineSegsEqual(item.Value, curItem.Value, samePoint_NearDis_MaxDisLim) == true)
                            {
                                anyRepeat = true;
                                break;
                            }
                            else
                            {
                                anyRepeat = false;
                            }
                        }
                        else
                        {
                            anyRepeat = false;
                        }
                    }
                    if (anyRepeat == false)
                    {
                        axLabel2AxLineSeg_Map_Flt.Add(item.Key, item.Value);
                    }
                }
            }

            return axLabel2AxLineSeg_Map_Flt;
        }

        /// <summary>
        /// 过滤轴标-轴线中特定项（松散，采取按轴线坐标系X值最小来处理）
        /// </summary>
        /// <param name="axLabel2AxLineSeg_Map_Ori"></param>
        /// <returns></returns>
        public static Dictionary<AxisLabel, LineSegment3d> Flt_AxLabel2AxLineSeg_Map_Loose(Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Ori)
        {
            // Keeps one pair per label index: the one whose bubble has the smallest X, whatever
            // the grid direction.
            Dictionary<AxisLabel, LineSegment3d> axLabel2AxLineSeg_Map_Flt = new Dictionary<AxisLabel, LineSegment3d>();

            foreach (var item in axLabel2AxLineSeg_Map_Ori)
            {
                //过滤空值
                if ((item.Key != null) && (item.Value != null))
                {
                    //过滤重复值
                    AxisLabel repeatItem = null;
                    foreach (var curItem in axLabel2AxLineSeg_Map_Flt)
                    {
                        if ((curItem.Key != null) && (curItem.Value != null))
                        {
                            // Matching is by index string only; position and radius play no part.
                            if (item.Key.mIndex == curItem.Key.mIndex)
                            {
                                repeatItem = curItem.Key;
                                break;
                            }
                        }
                    }

                    //无“重复值”则添加，不管“重复值”不存在，或“重复值”已由原始字典添加，以确保对应的第一组【轴标-轴线】能够收录于过滤后的字典
                    if (repeatItem == null)
                    {
                        axLabel2AxLineSeg_Map_Flt.Add(item.Key, item.Value);
                    }
                    else
                    {
                        //判别“重复值”是在过滤后的字典中的坐标最小值
                        if (item.Key.mLoc.X < repeatItem.mLoc.X)
                        {
                            // For example, label "1" at X = 500 followed by "1" at X = 200: the
                            // first is removed and the second kept. On equal X the earlier one
                            // stays.
                            axLabel2AxLineSeg_Map_Flt.Remove(repeatItem);
                            axLabel2AxLineSeg_Map_Flt.Add(item.Key, item.Value);
                        }
                    }

                }
            }

            return axLabel2AxLineSeg_Map_Flt;
        }

        /// <summary>
        /// 检查轴标是否相同
        /// </summary>
        /// <param name="first"></param>
        /// <param name="second"></param>
        /// <param name="samePoint_NearDis_MaxDisLim"></param>
        /// <param name="sameCircle_SmallRadDiff_MaxRadDiffLim"></param>
        /// <returns></returns>
        private static bool AreAxLabelsEqual(AxisLabel first, AxisLabel second, double samePoint_NearDis_MaxDisLim, double sameCircle_SmallRadDiff_MaxRadDiffLim)
        {
            bool result = false;
            if (first != null && second != null)
            {
                // Index strings must match exactly, and the distance and the radius difference
                // must each be strictly below their tolerance. A null argument gives false.
                if (first.mIndex == second.mIndex && first.mLoc.DistanceTo(second.mLoc) < samePoint_NearDis_MaxDisLim && Math.Abs(first.mCircleRadius - second.mCircleRadius) < sameCircle_SmallRadDiff_MaxRadDiffLim)
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// 过滤轴网-平行线组重复项
        /// </summary>
        /// <param name="axSetsPar_Ori"></param>
        /// <param name="samePoint_NearDis_MaxDisLim"></param>
        /// <param name="sameAxParLine_SmallDiff_MaxDiffLim"></param>
        /// <returns></returns>
        public static List<ResolverAxisSetPar> Duplicate_AxSetsPar(List<ResolverAxisSetPar> axSetsPar_Ori, double samePoint_NearDis_MaxDisLim, double sameAxParLine_SmallDiff_MaxDiffLim)
        {
            // Keeps the first of each group of equal sets and preserves the input order; each set
            // is compared with every set kept so far.
            List<ResolverAxisSetPar> axsetsParDulicated = new List<ResolverAxisSetPar>();
            for (int i = 0; i < axSetsPar_Ori.Count; i++)
            {
                bool repeat = false;
                for (int j = 0; j < axsetsParDulicated.Count; j++)
                {
                    if (AreAxSetsParEqual(axSetsPar_Ori[i], axsetsParDulicated[j], samePoint_NearDis_MaxDisLim, sameAxParLine_SmallDiff_MaxDiffLim) == true)
                    {
                        repeat = true;
                        break;
                    }
                }
                if (repeat == false)
                {
                    axsetsParDulicated.Add(axSetsPar_Ori[i]);
                }
            }
            return axsetsParDulicated;
        }
        /// <summary>
        /// 检查平行的轴网是否相同
        /// </summary>
        /// <param name="first"></param>
        /// <param name="second"></param>
        /// <param name="samePoint_NearDis_MaxDisLim"></param>
        /// <param name="sameAxParLine_SmallDiff_MaxDiffLim"></param>
        /// <returns></returns>
        private static bool AreAxSetsParEqual(ResolverAxisSetPar first, ResolverAxisSetPar second, double samePoint_NearDis_MaxDisLim, double sameAxParLine_SmallDiff_MaxDiffLim)
        {
            // Starts true and any failed test clears it; null arguments give false.
            bool result = true;
            if (first != null && second != null)
            {
                // Sets with direction None are never equal, not even to each other. The counts
                // must match because entries are compared position by position.
                if (first.mAxDir != AxisDir.None && first.mAxDir == second.mAxDir && first.mAxLabelFlt2AxParLine_List.Count == second.mAxLabelFlt2AxParLine_List.Count)
                {
                    // Relies on both lists being sorted, so that matching entries share a
                    // position; two empty lists with the same direction compare equal.
                    for (int i = 0; i < first.mAxLabelFlt2AxParLine_List.Count; i++)
                    {
                        // A label distance exactly equal to the tolerance still passes here,
                        // unlike the strict test in AreAxLabelsEqual.
                        if ((first.mAxLabelFlt2AxParLine_List[i].Item1.mIndex != second.mAxLabelFlt2AxParLine_List[i].Item1.mIndex) || (first.mAxLabelFlt2AxParLine_List[i].Item1.mLoc.DistanceTo(second.mAxLabelFlt2AxParLine_List[i].Item1.mLoc) > samePoint_NearDis_MaxDisLim) || (SupportUniversal.IsEqualTo(first.mAxLabelFlt2AxParLine_List[i].Item2, second.mAxLabelFlt2AxParLine_List[i].Item2, sameAxParLine_SmallDiff_MaxDiffLim) == false))
                        {
                            result = false;
                            break;
                        }
                    }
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
        /// 获取偏移向量
        /// </summary>
        /// <param name="axSetsPar_Dupli"></param>
        /// <returns></returns>
        public static Vector3d CalcVec(List<ResolverAxisSetPar> axSetsPar_Dupli)
        {
            // The zero vector is returned unless there are exactly two sets, one Par2X and one
            // Par2Y.
            Vector3d resultVec = new Vector3d(0, 0, 0);
            if (axSetsPar_Dupli.Count == 2)
            {
                if (axSetsPar_Dupli[0].mAxDir == AxisDir.Par2X && axSetsPar_Dupli[1].mAxDir == AxisDir.Par2Y)
                {
                    // After sorting, element 0 is the lowest coordinate: the Par2X set gives a Y
                    // and the Par2Y set gives an X. For example, a first Y-parallel line at X =
                    // 1200 and a first X-parallel line at Y = 800 give (-1200, -800, 0), which
                    // moves that crossing to the origin. Both lists must be non-empty.
                    resultVec = Point3d.Origin - new Point3d(axSetsPar_Dupli[1].mAxLabelFlt2AxParLine_List[0].Item2, axSetsPar_Dupli[0].mAxLabelFlt2AxParLine_List[0].Item2, 0);
                }
                else if (axSetsPar_Dupli[0].mAxDir == AxisDir.Par2Y && axSetsPar_Dupli[1].mAxDir == AxisDir.Par2X)
                {
                    // Same result with the two sets in the other order.
                    resultVec = Point3d.Origin - new Point3d(axSetsPar_Dupli[0].mAxLabelFlt2AxParLine_List[0].Item2, axSetsPar_Dupli[1].mAxLabelFlt2AxParLine_List[0].Item2, 0);
                }
            }
            return resultVec;
        }
    }
}
