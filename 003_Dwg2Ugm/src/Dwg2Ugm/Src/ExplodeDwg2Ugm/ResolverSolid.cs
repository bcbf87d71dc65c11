/*
 * Turns four-corner Solid entities into outlines in transformed space. For each solid, corners are
 * flattened to Z = 0, multiplied by the entity's matrix and walked 1, 2, 4, 3, 1. Points closer
 * than 0.3 to the previous one are skipped, and the result has fewer than four vertices or three
 * edges it is emptied. The merge methods resolve every solid, count its edges through
 * AddLineSeg2Dic and keep only edges counted once. SupportGeoSpace then chains those edges into
 * loops of segments or of points.
 */
using System.Collections.Generic;

using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Colors;

using Dwg2Ugm.Src.Support;
using Dwg2Ugm.Src.UgmSdk;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Carries one solid's closed vertex loop and the edges between consecutive vertices. Both
    /// lists are empty for invalid input.
    /// </summary>
    public class SolidResolveInfo
    {
        public SolidResolveInfo(List<Point3d> _verticesTrans_Loop,
            List<LineSegment3d> _lineSegsTrans_Scatter)
        {
            mVerticesTrans_Loop = _verticesTrans_Loop;
            mLineSegsTrans_Scatter = _lineSegsTrans_Scatter;
        }
        public List<Point3d> mVerticesTrans_Loop;
        public List<LineSegment3d> mLineSegsTrans_Scatter;
    }
    public class ResolverSolid
    {
        /// <summary>
        /// Chains the edges that are not shared into segment loops.
        /// </summary>
        public static List<List<LineSegment3d>> MergeSolids4Get_LineSegsTrans_Loops(
            List<Entity2Matrix> solid2Matrix_List)
        {
            List<LineSegment3d> lineSegsTrans_Dupli =
                MergeSolids4Get_LineSegsTrans_Dupli(solid2Matrix_List);

            List<List<LineSegment3d>> lineSegsTrans_Loops =
                SupportGeoSpace.GetLineSegs_Loops_FromScatter(lineSegsTrans_Dupli);

            return lineSegsTrans_Loops;
        }
        /// <summary>
        /// Same edge filtering, but returns the loops as point lists.
        /// </summary>
        public static List<List<Point3d>> MergeSolids4Get_VerticesTrans_Loops(
            List<Entity2Matrix> solid2Matrix_List)
        {
            List<LineSegment3d> lineSegsTrans_Dupli =
                MergeSolids4Get_LineSegsTrans_Dupli(solid2Matrix_List);

            List<List<Point3d>> verticesTrans_Loops =
                SupportGeoSpace.GetVertices_Loops_FromScatter(lineSegsTrans_Dupli);

            return verticesTrans_Loops;
        }

        private static List<LineSegment3d> MergeSolids4Get_LineSegsTrans_Dupli(
            List<Entity2Matrix> solid2Matrix_List)
        {
            //// 统计各线段出现的次数
            Dictionary<LineSegment3d, int> lineSegsTrans_2CountTable =
                new Dictionary<LineSegment3d, int>();
            // Every solid is resolved. Invalid ones contribute no edges because their lists are
            // empty.
            for (int i = 0; i < solid2Matrix_List.Count; i++)
            {
                SolidResolveInfo sResInfo =
                    ResolveSolid4GetInfo(solid2Matrix_List[i]);
                for (int j = 0; j < sResInfo.mLineSegsTrans_Scatter.Count; j++)
                {
                    SupportUniversal.AddLineSeg2Dic(
                        ref lineSegsTrans_2CountTable,
                        sResInfo.mLineSegsTrans_Scatter[j]);
                }
            }

            //// 只保留出现一次的线段
            List<LineSegment3d> lineSegsTrans_Dupli = new List<LineSegment3d>();
            foreach (KeyValuePair<LineSegment3d, int> item in lineSegsTrans_2CountTable)
            {
                // Keeps edges with a count of exactly 1. If AddLineSeg2Dic counts an edge shared
                // by two adjacent solids twice, that edge drops out and only the outer boundary
                // remains.
                if (item.Value == 1)
                {
                    lineSegsTrans_Dupli.Add(item.Key);
                }
            }

            return lineSegsTrans_Dupli;
        }
        
        ////////////////////////////////////////////
        
        /// <summary>
        /// 求解 Solid 经变换矩阵变换后的轮廓端点
        /// </summary>
        /// <param name="solid2Matrix">图元Solid，以及图元的变换矩阵</param>
        /// <returns>变换后的轮廓端点；无效时为空</returns>
        public static List<Point3d> ResolveSolid4Get_VerticesTrans_Loop(
            Entity2Matrix solid2Matrix)
        {
            return ResolveSolid4GetInfo(solid2Matrix).mVerticesTrans_Loop;
        }
        private static SolidResolveInfo ResolveSolid4GetInfo(
            Entity2Matrix solid2Matrix)
        {
            //// 实例
            List<Point3d> verticesTrans_Loop = new List<Point3d>();

            List<LineSegment3d> lineSegsTrans_Scatter = new List<LineSegment3d>();

            /// 元素形状求解
            Gssoft.Gscad.DatabaseServices.Solid curSolid = solid2Matrix.mEntity as Gssoft.Gscad.DatabaseServices.Solid;
            Matrix3d curMatrix = solid2Matrix.mMatrix;
            // A non-Solid entity skips this block and ends up with empty results.
            if (curSolid != null)
            {
                Point3d p1 = curSolid.GetPointAt(0);
                Point3d p2 = curSolid.GetPointAt(1);
                Point3d p3 = curSolid.GetPointAt(2);
                Point3d p4 = curSolid.GetPointAt(3);
                // The stored Z is discarded, so output Z comes only from the matrix.
                Point3d v1_NoZ = new Point3d(p1.X, p1.Y, 0);
                Point3d v2_NoZ = new Point3d(p2.X, p2.Y, 0);
                Point3d v3_NoZ = new Point3d(p3.X, p3.Y, 0);
                Point3d v4_NoZ = new Point3d(p4.X, p4.Y, 0);
                Point3d v1_Trans = curMatrix * v1_NoZ;
                Point3d v2_Trans = curMatrix * v2_NoZ;
                Point3d v3_Trans = curMatrix * v3_NoZ;
                Point3d v4_Trans = curMatrix * v4_NoZ;
                verticesTrans_Loop.Add(v1_Trans);

                ///依次：1, 2, 4, 3, 1
                if (verticesTrans_Loop[verticesTrans_Loop.Count - 1].DistanceTo(v2_Trans) > 0.3)
                {
                    verticesTrans_Loop.Add(v2_Trans);

                    lineSegsTrans_Scatter.Add(new LineSegment3d(
                        verticesTrans_Loop[verticesTrans_Loop.Count - 2], v2_Trans));
                }
                if (verticesTrans_Loop[verticesTrans_Loop.Count - 1].DistanceTo(v4_Trans) > 0.3)
                {
                    verticesTrans_Loop.Add(v4_Trans);

                    lineSegsTrans_Scatter.Add(new LineSegment3d(
                        verticesTrans_Loop[verticesTrans_Loop.Count - 2], v4_Trans));
                }
                if (verticesTrans_Loop[verticesTrans_Loop.Count - 1].DistanceTo(v3_Trans) > 0.3)
                {
                    verticesTrans_Loop.Add(v3_Trans);

                    lineSegsTrans_Scatter.Add(new LineSegment3d(
                        verticesTrans_Loop[verticesTrans_Loop.Count - 2], v3_Trans));
                }
                // A closing point more than 0.3 from the last vertex is appended as a normal edge.
                if (verticesTrans_Loop[verticesTrans_Loop.Count - 1].DistanceTo(v1_Trans) > 0.3)
                {
                    verticesTrans_Loop.Add(v1_Trans);

                    lineSegsTrans_Scatter.Add(new LineSegment3d(
                        verticesTrans_Loop[verticesTrans_Loop.Count - 2], v1_Trans));
                }
                else
                {
                    // When the last vertex lies within 0.3 of v1 and the loop has 4 vertices and 3
                    // edges, that vertex is replaced by v1 exactly. Its edge is rebuilt so the
                    // loop closes on the start point.
                    if (verticesTrans_Loop.Count == 4
                            && lineSegsTrans_Scatter.Count == 3)
                    {
                        verticesTrans_Loop.RemoveAt(verticesTrans_Loop.Count - 1);
                        verticesTrans_Loop.Add(v1_Trans);

                        lineSegsTrans_Scatter.RemoveAt(lineSegsTrans_Scatter.Count - 1);
                        lineSegsTrans_Scatter.Add(new LineSegment3d(
                            verticesTrans_Loop[verticesTrans_Loop.Count - 2], v1_Trans));
                    }
                }
            }

            // A valid loop needs at least 4 vertices, including the closing repeat of v1, and 3
            // edges. Anything smaller is cleared to empty.
            if (verticesTrans_Loop.Count > 3 && lineSegsTrans_Scatter.Count > 2)
            {
            }
            else
            {
                verticesTrans_Loop.Clear();
                lineSegsTrans_Scatter.Clear();
            }

            return new SolidResolveInfo(verticesTrans_Loop, lineSegsTrans_Scatter);
        }
    }
}
