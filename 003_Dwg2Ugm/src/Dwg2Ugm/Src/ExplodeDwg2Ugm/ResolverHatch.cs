/*
 * Turns hatch entities into transformed boundary geometry. ResolveHatch4GetInfo reads one hatch's
 * loops. Polyline loops become closed vertex lists, mapped through the hatch ECS and then the
 * supplied matrix. Curve loops are added, through the same transform, as line segments to a
 * scatter list shared by the whole hatch. The public methods build on that: one returns vertex
 * loops for a single hatch, and the other merges many hatches into segment loops, reconnecting
 * only scatter segments whose dictionary value is 1. IsHatchLoopValid decides which loops are read
 * at all.
 */
using Dwg2Ugm.Src.Support;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;
using System;
using System.Collections.Generic;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// 计算单个HATCH(逐条分析LOOP)的困难点：
    /// (1)每条LOOP闭合 且 无杂点
    ///    此时LOOP由点(此点由curve.StartPoint获取）连成闭合折线，此类无需后续工作
    /// (2)所有的LOOP加起来是闭合的，但是每条LOOP允许断开且可含有杂线条（一个HATCH填充多个房间，像是卫生间和吧台）
    ///    此时LOOP面域是由闭合多条短直线LineSegs的环(Loops)组成的集合(List),每个环都是闭合的，此类需要loop组合工作将所有loop联合起来判断闭合
    /// 
    /// (3)对于(1)(2)类LOOP，get捕捉模糊，识别出LoopA以为与LoopB相邻，但实际上LoopA与LoopB不相邻而是相离，这种情况造成get捕捉失败
    ///    此类需要智能修补工作 //暂不考虑修补
    /// </summary>
    public class HatchResolveInfo
    {
        //仅get后，HATCH-DOC所有的HATCH部门(多和轮廓线方向一致),线面部门
        public List<List<Point3d>> mPartial_VerticesTrans_Loops;     //这一步看下来，这个字段用不了，因为会异常重合
        /// <summary>
        /// Segments from curve-based loops, already transformed but not yet joined into loops.
        /// </summary>
        public List<LineSegment3d> mPartial_LineSegsTrans_Scatter;
        /// <summary>
        /// Keeps the given list references as they are, with no checks.
        /// </summary>
        public HatchResolveInfo(List<List<Point3d>> _partialVerticesTrans_Loops, List<LineSegment3d> _partialLineSegsTrans_Whole)
        {
            mPartial_VerticesTrans_Loops = _partialVerticesTrans_Loops;
            mPartial_LineSegsTrans_Scatter = _partialLineSegsTrans_Whole;
        }
    }
    public class ResolverHatch
    {
        //PS：由闭合多条短直线LineSegs组成的环(Loops)，由于是逆时针的，中间当成剪切掉
        public static List<List<LineSegment3d>> MergeHatches4Get_LineSegsTrans_Loops(List<Entity2Matrix> hatch2Mat_List)
        {
            // Result order: one segment list per polyline loop of every hatch, followed by the
            // loops rebuilt from the filtered scatter segments.
            List<List<LineSegment3d>> fullLineSegsLoops = new List<List<LineSegment3d>>();
            // Holds the scatter segments of all hatches together; SupportUniversal.AddLineSeg2Dic
            // maintains the values, and only entries whose value is 1 are kept below.
            Dictionary<LineSegment3d, int> fullLineSegsDic = new Dictionary<LineSegment3d, int>();
            //遍历单个HATCH，其实是把每个hatch化为三个字段，整合起来即可
            for (int i = 0; i < hatch2Mat_List.Count; i++)
            {
                HatchResolveInfo hatchInfo = ResolveHatch4GetInfo(hatch2Mat_List[i]);
                //这个测试显示，最终还是无法直接应用其数值，因为单独连线，就会出现异常重合，目前来看只能收集线段端点，全部重连
                for (int j = 0; j < hatchInfo.mPartial_VerticesTrans_Loops.Count; j++)
                {
                    List<LineSegment3d> lineSegs = new List<LineSegment3d>();
                    // Loops are closed by repeating the first vertex, so n points give n-1
                    // segments; a square stored as 5 points yields its 4 edges.
                    for (int k = 0; k < hatchInfo.mPartial_VerticesTrans_Loops[j].Count - 1; k++)
                    {
                        Point3d startPoint = hatchInfo.mPartial_VerticesTrans_Loops[j][k];
                        Point3d endPoint = hatchInfo.mPartial_VerticesTrans_Loops[j][k + 1];
                        lineSegs.Add(new LineSegment3d(startPoint, endPoint));
                    }
                    fullLineSegsLoops.Add(lineSegs);
                }

                //若在范围线上，仅获取范围线线段数量为"1"的点
                for (int j = 0; j < hatchInfo.mPartial_LineSegsTrans_Scatter.Count; j++)
                {
                    // Every hatch feeds the same dictionary, so the value filter below is applied
                    // across the whole input rather than per hatch.
                    SupportUniversal.AddLineSeg2Dic(ref fullLineSegsDic, hatchInfo.mPartial_LineSegsTrans_Scatter[j]);
                }
            }
            List<LineSegment3d> partialLineSegsScatter = new List<LineSegment3d>();
            foreach (var item in fullLineSegsDic)
            {
                // Only segments whose dictionary value is exactly 1 go on to be reconnected.
                if (item.Value == 1)
                {
                    partialLineSegsScatter.Add(item.Key);
                }
            }
            // Reconnects the kept segments into loops, which are appended after all
            // polyline-derived loops.
            List<List<LineSegment3d>> partialLineSegsOutlineLoops = SupportGeoSpace.GetLineSegs_Loops_FromScatter(partialLineSegsScatter);
            //范围线放入，此时环内可能含有冗余数据，const字段，涉及到房间与房间直接的内部裁剪操作；这类数据需要在具体使用面积的地方自行处理一下
            fullLineSegsLoops.AddRange(partialLineSegsOutlineLoops);
            return fullLineSegsLoops;
        }
        /// <summary>
        /// Handles a single hatch and returns vertex loops instead of segment loops; here the
        /// scatter segments are reconnected without the value filter used by the merging method.
        /// </summary>
        public static List<List<Point3d>> ResolveHatch4Get_VerticesTrans_Loops(Entity2Matrix hatch2Mat)
        {
            HatchResolveInfo hatchInfo = ResolveHatch4GetInfo(hatch2Mat);
            List<List<Point3d>> partialVerticesOutlineLoop = SupportGeoSpace.GetVertices_Loops_FromScatter(hatchInfo.mPartial_LineSegsTrans_Scatter);
            //最终结果，是所有hatch的concat,内部无非是 多边形Hatch 和 聚集线Hatch两种
            //最终结果： 基于hatchInfo.VerticesLoops形成的环List + 将hatchInfo.scatter重连所得的环List
            List<List<Point3d>> fullVerticesLoops = new List<List<Point3d>>();
            // Polyline loops come first, then the loops rebuilt from curve segments.
            fullVerticesLoops.AddRange(hatchInfo.mPartial_VerticesTrans_Loops);
            fullVerticesLoops.AddRange(partialVerticesOutlineLoop);
            return fullVerticesLoops;
        }

        /// <summary>
        /// Returns null when the entity is not a Hatch, or when IsHatch or the HatchObject flag
        /// test fails.
        /// </summary>
        private static HatchResolveInfo ResolveHatch4GetInfo(Entity2Matrix hatch2Matrix)
        {
            Hatch hatch = hatch2Matrix.mEntity as Hatch;
            Matrix3d matrix = hatch2Matrix.mMatrix;
            if (hatch != null)
            {
                //若显示隐藏，块参照中的块中的图元就会被返回（包含零件上图元等），目前暂时最开始限制：不解析块中块、不解析未显示图元
                if (hatch.IsHatch && hatch.HatchObjectType.HasFlag(HatchObjectType.HatchObject))
                {
                    List<List<Point3d>> partialVerticesTrans_Loops = new List<List<Point3d>>();
                    List<LineSegment3d> partialLineSegsTrans_Scatter = new List<LineSegment3d>();
                    // A loop is checked independently by the polyline branch and the curve branch,
                    // so one loop can feed both outputs.
                    for (int i = 0; i < hatch.NumberOfLoops; i++)
                    {
                        HatchLoop hatchLoop = hatch.GetLoopAt(i);
                        if (hatchLoop.IsPolyline && hatchLoop.Polyline != null)
                        {
                            // Only each vertex position is read; bulge values are not used, so an
                            // arc edge is taken as its straight chord.
                            BulgeVertexCollection bulges = hatchLoop.Polyline;
                            if (IsHatchLoopValid(hatchLoop.LoopType, "vertices", bulges.Count))
                            {
                                List<Point3d> vertices = new List<Point3d>();
                                //第2步：ECS + matrix --> "CS" transMat
                                for (int j = 0; j < bulges.Count; j++)
                                {
                                    //一般情况下，原始位置坐标系确实在ECS坐标系内，所以一定有：
                                    Point3d p = new Point3d(bulges[j].Vertex.X, bulges[j].Vertex.Y, 0);
                                    // Loop vertices are 2D in the hatch ECS with Z taken as 0;
                                    // hatch.Ecs lifts them into 3D first, and matrix then places
                                    // them in the target space.
                                    vertices.Add(matrix * hatch.Ecs * p);
                                }
                                if (vertices.Count != 0)
                                {
                                    // 保证闭合
                                    if (vertices[0] != vertices[vertices.Count - 1])
                                    {
                                        // Closes the loop by repeating the first vertex, but with
                                        // Z set to 0 instead of the transformed Z.
                                        vertices.Add(new Point3d(vertices[0].X, vertices[0].Y, 0));
                                    }
                                    partialVerticesTrans_Loops.Add(vertices);
                                }
                            }
                        }
                        if (hatchLoop.Curves != null)
                        {
                            //实测，外部轮廓和图元可以根据线段来进行同构操作；但若直接删除edge外轮廓，就导致修补速度计算过慢；故，去minEdge，让edge当成补洞转换的线段
                            Curve2dCollection curves = hatchLoop.Curves;
                            // A two-curve loop becomes four curves by joining the nearer endpoint
                            // pairs, which also meets the count of 4 that IsHatchLoopValid
                            // requires for NotClosed curve loops.
                            if (curves.Count == 2)
                            {
                                Point2d p1 = curves[0].StartPoint;
                                Point2d p2 = curves[0].EndPoint;
                                Point2d p3 = curves[1].StartPoint;
                                Point2d p4 = curves[1].EndPoint;
                                // Example: curves (0,0)-(10,0) and (0,5)-(10,5). p1 is 5 from p3
                                // and about 11.18 from p4, so p1-p3 and p2-p4 are added, closing a
                                // rectangle.
                                if (p1.GetDistanceTo(p3) < p1.GetDistanceTo(p4))
                                {
                                    curves.Add(new LineSegment2d(p1, p3));
                                    curves.Add(new LineSegment2d(p2, p4));
                                }
                                else
                                {
                                    curves.Add(new LineSegment2d(p1, p4));
                                    curves.Add(new LineSegment2d(p2, p3));
                                }
                            }

                            //part1: addDupliCurves2List
                            if (IsHatchLoopValid(hatchLoop.LoopType, "curves", curves.Count))
                            {
                                // Curve segments go into the shared scatter list using the same
                                // ECS-then-matrix transform as the vertices.
                                SupportUniversal.DupliCurves4_AddLineSegs2List(ref partialLineSegsTrans_Scatter, curves, matrix * hatch.Ecs);
                            }
                        }


                    }
                    return new HatchResolveInfo(partialVerticesTrans_Loops, partialLineSegsTrans_Scatter);
                }
            }
            return null;
        }
        //boundCount:  hatchLoop.Curves.Count / hatchLoop.Polyline.Count  两种类型
        private static bool IsHatchLoopValid(HatchLoopTypes hatchLoopTypes, string countType, int count)
        {
            // Textbox loops are always rejected, NotClosed loops need at least 4 curves or 3
            // vertices, and every other loop type passes.
            bool isValid = true;
            if (hatchLoopTypes.HasFlag(HatchLoopTypes.Textbox))
            {
                isValid = false;
            }
            else if (hatchLoopTypes.HasFlag(HatchLoopTypes.NotClosed))
            {
                if (countType == "curves" && count >= 4)
                {
                    isValid = true;
                }
                else if (countType == "vertices" && count >= 3)
                {
                    isValid = true;
                }
                else
                {
                    // A NotClosed loop below its threshold, or one whose countType is neither
                    // "curves" nor "vertices", is rejected.
                    isValid = false;
                }
            }
            else
            {
                isValid = true;
            }
            return isValid;
        }
    }
}
