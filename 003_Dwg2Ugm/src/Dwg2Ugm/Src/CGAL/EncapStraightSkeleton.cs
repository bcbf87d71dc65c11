/*
 * Decides whether a set of closed loops, given as line segments or as point lists, matches one of
 * two region patterns. Segment loops are first turned into point loops. The summed area of all
 * loops is then computed, and each loop gets its own straight skeleton, whose edge and spoke
 * lengths feed per-loop counters. Those counters, the total area and the total skeleton length are
 * tested against two fixed sets of thresholds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using Dwg2Ugm.Src.Support;
using G = Gssoft.Gscad.Geometry;

namespace Dwg2Ugm.Src.CGAL
{
    public class EncapStraightSkeleton
    {
        /// <summary>
        /// 判断是否是大片区域，1-天井，2-大面积墙体，3-平整单薄面，4-单向线段环
        /// </summary>
        /// <param name="lineSegs_Loops"></param>
        /// <returns></returns>
        public static bool StraightSkeletonEncap(List<List<G.LineSegment3d>> lineSegs_Loops)
        {
            List<List<G.Point3d>> vertices_Loops = new List<List<G.Point3d>>();
            for (int i = 0; i < lineSegs_Loops.Count; i++)
            {
                vertices_Loops.Add(new List<G.Point3d>());
            }
            for (int i = 0; i < lineSegs_Loops.Count; i++)
            {
                for (int j = 0; j < lineSegs_Loops[i].Count; j++)
                {
                    // Each loop contributes its first start point once, then the end point of
                    // every segment, so the chain A→B, B→C, C→D, D→A becomes [A, B, C, D].
                    if (j == 0)
                    {
                        vertices_Loops[i].Add(lineSegs_Loops[i][j].StartPoint);
                    }

                    // The closing end point is dropped when it equals the first point, which
                    // leaves an open point list; a chain that does not return to its start keeps
                    // its last end point.
                    if (j == lineSegs_Loops[i].Count - 1 && lineSegs_Loops[i][j].EndPoint == vertices_Loops[i][0])
                    {
                        break;
                    }

                    vertices_Loops[i].Add(lineSegs_Loops[i][j].EndPoint);
                }
            }

            return StraightSkeletonEncap(vertices_Loops);
        }

        public static bool StraightSkeletonEncap(List<List<G.Point3d>> vertices_Loops)
        {

            // 天井判断基础，中间最大有三个加一起要大于根号下0.7*5500^2*3，大概知道最小包围盒大小
            // 另外，天井有个特点，每一个中心线都能犹豫很长一条翘的斜的骨骼线，
            // 墙第一个特点：没有翘的，但是有平的交叉连接的骨骼线，
            // 或者是可以尖头的斜线
            double maxArea = 0;
            for (int i = 0; i < vertices_Loops.Count; i++)
            {
                // Summed over all loops, so despite its name maxArea is the total area, not the
                // largest one.
                // CalcPolyArea counts the closing edge only when the last point repeats the first; loops from the
                // line-segment overload come without it, so the first point is repeated here.
                maxArea += SupportGeoSpace.CalcPolyArea(vertices_Loops[i].Concat(new[] { vertices_Loops[i][0] }).ToList());
            }
            double totalSkeLength = 0;
            int cnt_45 = 0;
            int cnt_k = 0;
            int cnt_less5 = 0;

            for (int i = 0; i < vertices_Loops.Count; i++)
            {
                StraightSkeleton ske = GenerateStraightSkeleton(vertices_Loops[i]);
                // The casts need Skeleton and Spokes to be List<Edge> at run time; any other
                // collection type throws InvalidCastException.
                var edges = (List<Edge>)ske.Skeleton;
                var spokes = (List<Edge>)ske.Spokes;

                // 计算所有骨骼线总长度和骨骼辐射线
                double skeTotalLength = CalcEdgesTotalLen(edges);
                double spokeTotalLength = CalcEdgesTotalLen(spokes);
                // This is the mean spoke length times √2: spokes averaging 141.4 give about 200,
                // which falls inside the 150 to 250 band counted by cnt_45.
                double spoke45Len = (spokeTotalLength / spokes.Count) * Math.Sqrt(2);
                totalSkeLength += skeTotalLength;

                // 180对角线长，90正方的一条边，45可以SQRT2的等比例关系
                if (spoke45Len < 250 && spoke45Len > 150)
                {
                    cnt_45++;
                }
                // The ratio of skeleton length to the scaled spoke length sorts each loop: above 3
                // it counts in cnt_k, below 0.5 in cnt_less5, and in between it counts in neither.
                if (skeTotalLength / spoke45Len > 3)
                {
                    // 只有骨骼特别长的 才是像天井
                    cnt_k++;
                }
                else if (skeTotalLength / spoke45Len < 0.5)
                {
                    // 小区域，这种多边形中心线都是平平的
                    cnt_less5++;
                }
            }
            // The counters become fractions of all loops; with 10 loops and 9 in the band, p_45 is
            // 0.9 and passes the 0.8 test.
            double p_45 = (double)cnt_45 / vertices_Loops.Count;
            double p_k = (double)cnt_k / vertices_Loops.Count;
            double p_less5 = (double)cnt_less5 / vertices_Loops.Count;

            bool retVal = false;
            // Only two combinations return true, and all four conditions of one branch must hold;
            // every other input returns false.
            if (maxArea > 7000000 && totalSkeLength > 20000 && p_45 > 0.8 && p_k > 0.85)
            {
                // 大区域 墙
                retVal = true;
                // 简单来说就是大区域 没有很长的斜的线，只有横平竖直 跟矩形接近
                // 根据骨骼最小长度,大概是300，再加一次开方来看，重要的，判断一个核心距离，骨骼的最小长度
            }
            else if (maxArea < 1000000 && totalSkeLength < 4000 && p_45 > 0.8 && p_less5 > 0.85)
            {
                // 小区域，这种多边形中心线都是平平的
                retVal = true;
            }

            return retVal;
        }

        /// <summary>
        /// 生成直骨架
        /// </summary>
        /// <returns></returns>
        public static StraightSkeleton GenerateStraightSkeleton(List<G.Point3d> outerOri)
        {
            // 首先化顺时针
            if (outerOri[0] == outerOri[outerOri.Count - 1])
            {
                // This removes the repeated closing point from the caller's list in place, not
                // from a copy.
                outerOri.RemoveAt(outerOri.Count - 1);
            }
            var outer = SupportGeoSpace.ConvertPoly2Clockwise(outerOri);

            // 点到二维向量的转换
            var output = new List<Vector2>();
            for (int i = 0; i < outer.Count; i++)
            {
                output.Add(new Vector2((float)outer[i].X, (float)outer[i].Y));
            }
            StraightSkeleton skeleton = StraightSkeleton.Generate(output, null);

            return skeleton;
        }

        /// <summary>
        /// Sums the planar length of each edge from its two vertex positions, ignoring Z; an empty
        /// list gives 0.
        /// </summary>
        public static double CalcEdgesTotalLen(List<Edge> edges)
        {
            double skeTotalLength = 0;
            for (int i = 0; i < edges.Count; i++)
            {
                var tmpStart = edges[i].Start.Position;
                var tmpEnd = edges[i].End.Position;
                var subLen = Math.Sqrt((tmpStart.X - tmpEnd.X) * (tmpStart.X - tmpEnd.X) + (tmpStart.Y - tmpEnd.Y) * (tmpStart.Y - tmpEnd.Y));

                skeTotalLength += subLen;
            }
            return skeTotalLength;
        }
    }
}
