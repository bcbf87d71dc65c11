/*
 * Static geometry helpers that turn drawing entities into flattened, comparable geometry. They
 * cover tolerance tests for points, circles, rectangles and segments, de-duplication of segments,
 * circles and texts, and conversion of arcs, ellipses and text into a +Z-normal form after
 * applying a transform matrix. They also assemble scattered line segments into closed loops. Most
 * tests read the public static thresholds declared at the end of the class, such as the 2-unit
 * same-point limit, so changing one field changes the behaviour of many methods at once. The two
 * loop builders keep one used flag per input segment and grow a chain from both ends until its
 * ends meet. They call HasSameVertexAndDir, HasNotUsed_LineSeg_LongOverlap and
 * SerialLineSegsMaybeClosed to decide which segments to attach and which chains to keep.
 */
using Dwg2Ugm.Src.ExplodeDwg2Ugm;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.Geometry;
using System;
using System.Collections.Generic;

namespace Dwg2Ugm.Src.Support
{
    /// <summary>
    /// 将平面几何问题抽象为几何空间问题，简化解决过程。当不需要顾虑线条位置时，将其锁定在【几何空间】有利于问题解决。
    /// </summary>
    public class SupportGeoSpace
    {

        /// <summary>
        /// 矩阵表示的旋转角是否不是 90度整数倍 且 不为NaN （until 2c2115565c57f30254a60e958b1ce83ac38fbd5b） the angle is not 90 degree multiple and not NaN
        /// </summary>
        /// <param name="matrix"></param>
        /// <returns></returns>
        public static bool RotAngleIsNot90Times(Matrix3d matrix)
        {
            // The angle is in radians. It is NaN when no axis of the matrix stays fixed, or when a
            // column of the matrix has zero length.
            double angle = GetRotAngleFromMatrix(matrix);
            // The comparison is exact, so an angle such as 1.5707964 that is only close to π/2
            // counts as not a quarter-turn multiple. NaN makes the method return false.
            if (
                (!double.IsNaN(angle))
                &&
                (
                    (angle != 0) 
                    && (angle != SupportUniversal.mPI_Half)
                    && (angle != SupportUniversal.mPI)
                    && (angle != (SupportUniversal.mPI_Half * 3))
                    && (angle != SupportUniversal.mPI_Double)
                    )
                )
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// 获取 坐标系变换旋转矩阵的旋转角度 （从 d5a976bec6af26e4d7f189453caf5cf8984c5360）
        /// </summary>
        /// <param name="matrix"></param>
        /// <returns></returns>
            private static double GetRotAngleFromMatrix(Matrix3d matrix)
        {
            // Each column length is the scale applied to one axis. Dividing the columns by these
            // lengths below removes uniform or non-uniform scaling, so only the rotation remains.
            // A zero-length column turns its entries into 0/0, which is NaN.
            double vecLenX0 = Math.Sqrt(matrix.get_ElementAt(0, 0) * matrix.get_ElementAt(0, 0) + matrix.get_ElementAt(1, 0) * matrix.get_ElementAt(1, 0) + matrix.get_ElementAt(2, 0) * matrix.get_ElementAt(2, 0));
            double vecLenY0 = Math.Sqrt(matrix.get_ElementAt(0, 1) * matrix.get_ElementAt(0, 1) + matrix.get_ElementAt(1, 1) * matrix.get_ElementAt(1, 1) + matrix.get_ElementAt(2, 1) * matrix.get_ElementAt(2, 1));
            double vecLenZ0 = Math.Sqrt(matrix.get_ElementAt(0, 2) * matrix.get_ElementAt(0, 2) + matrix.get_ElementAt(1, 2) * matrix.get_ElementAt(1, 2) + matrix.get_ElementAt(2, 2) * matrix.get_ElementAt(2, 2));
            // The values are row-major. The translation column and the bottom row are replaced by
            // 0,0,0,1, so translation has no effect on the angle.
            double[] matrix2 = new double[16]
            {
                matrix.get_ElementAt(0, 0) / vecLenX0,matrix.get_ElementAt(0, 1) / vecLenY0,matrix.get_ElementAt(0, 2) / vecLenZ0,0.0,
                matrix.get_ElementAt(1, 0) / vecLenX0,matrix.get_ElementAt(1, 1) / vecLenY0,matrix.get_ElementAt(1, 2) / vecLenZ0,0.0,
                matrix.get_ElementAt(2, 0) / vecLenX0,matrix.get_ElementAt(2, 1) / vecLenY0,matrix.get_ElementAt(2, 2) / vecLenZ0,0.0,
                0.0,0.0,0.0,1.0
            };
            Matrix3d matrix3d = new Matrix3d(matrix2);
            // NaN marks "no rotation plane found". If none of the three diagonal tests below
            // matches, both values stay NaN and the method returns NaN.
            double vecX_Row0 = double.NaN;
            double vecX_Row1 = double.NaN;
            // A normalized diagonal entry within 0.001 of 1 means that axis is unchanged, so the
            // rotation lies in the plane of the other two axes. X, Y and Z are tried in that order
            // and the first match wins. Each branch picks the cosine and sine entries of that
            // plane's rotation: (1,1),(2,1) for X; (0,0),(0,2) for Y; (0,0),(1,0) for Z.
            if (Math.Abs(matrix3d.get_ElementAt(0, 0) - 1.0) < 
                0.001)
            {
                vecX_Row0 = matrix3d.get_ElementAt(1, 1);
                vecX_Row1 = matrix3d.get_ElementAt(2, 1);
            }
            else if (Math.Abs(matrix3d.get_ElementAt(1, 1) - 
                1.0) < 0.001)
            {
                vecX_Row0 = matrix3d.get_ElementAt(0, 0);
                vecX_Row1 = matrix3d.get_ElementAt(0, 2);
            }
            else if (Math.Abs(matrix3d.get_ElementAt(2, 2) - 
                1.0) < 0.001)
            {
                vecX_Row0 = matrix3d.get_ElementAt(0, 0);
                vecX_Row1 = matrix3d.get_ElementAt(1, 0);
            }
            // Acos only returns values in [0, π], so the sign of the sine term chooses between
            // acos and 2π − acos. Example: a 30° rotation about Z gives cos 0.866 and sin 0.5.
            // Both are positive, so the result is Acos(0.866) ≈ 0.5236. With sin −0.5 the result
            // would be 2π − 0.5236 ≈ 5.7596.
            double cosAngle_Row0_Y = double.NaN;
            if ((!double.IsNaN(vecX_Row0)) && 
                (!double.IsNaN(vecX_Row1)))
            {
                if (vecX_Row0 > 0.0)
                {
                    if (vecX_Row1 > 0.0)
                    {
                        cosAngle_Row0_Y = Math.Acos(vecX_Row0);

                    }
                    else if (vecX_Row1 == 0)
                    {
                        // Positive cosine with zero sine is an exact zero rotation.
                        cosAngle_Row0_Y = 0.0;
                    }
                    else if (vecX_Row1 < 0.0)
                    {
                        cosAngle_Row0_Y = SupportUniversal.mPI_Double - Math.Acos(vecX_Row0);
                    }
                }
                else if (vecX_Row0 == 0)
                {
                    if (vecX_Row1 > 0.0)
                    {
                        // Cosine exactly 0 gives the exact quarter-turn constants.
                        // RotAngleIsNot90Times can then match them by equality.
                        cosAngle_Row0_Y = SupportUniversal.mPI_Half;
                    }
                    else if (vecX_Row1 == 0)
                    {
                        // A zero cosine and a zero sine do not define a direction, so there is no
                        // angle.
                        cosAngle_Row0_Y = double.NaN;
                    }
                    else if (vecX_Row1 < 0.0)
                    {
                        cosAngle_Row0_Y = SupportUniversal.mPI_Half * 3;

                    }
                }
                else if (vecX_Row0 < 0.0)
                {
                    if (vecX_Row1 > 0.0)
                    {
                        cosAngle_Row0_Y = Math.Acos(vecX_Row0);
                    }
                    else if (vecX_Row1 == 0)
                    {
                        // Negative cosine with zero sine is a half turn.
                        cosAngle_Row0_Y = SupportUniversal.mPI;
                    }
                    else if (vecX_Row1 < 0.0)
                    {
                        cosAngle_Row0_Y = SupportUniversal.mPI_Double - Math.Acos(vecX_Row0);
                    }
                }
            }
            return cosAngle_Row0_Y;
        }

        /// <summary>
        /// 将 result.isValid==false 的坐标系变换（不可用、不可逆、不可求导...）矩阵  变为 单位矩阵，以免影响计算（until 627f67dba85895f87bdf1dbfe6280a2dbbf9dd23）
        /// </summary>
        /// <param name="matrixOld"></param>
        /// <returns></returns>
        public static Matrix3d GetValidMatrixWhenIncludeNaN(Matrix3d matrixOld)
        {
            // The input is returned unchanged unless it contains a NaN entry.
            Matrix3d matrixNew = matrixOld;
            double[] matrixOld_D = matrixOld.ToArray();
            // The scan covers all 16 entries of the array. One NaN anywhere replaces the whole
            // matrix with Identity, so later point transforms leave coordinates unchanged instead
            // of spreading NaN.
            for (int i = 0; i < matrixOld_D.Length; i++)
            {
                if (double.IsNaN(matrixOld_D[i]))
                {
                    matrixNew = Matrix3d.Identity;
                    break;
                }
            }
            return matrixNew;
        }


        /// <summary>
        /// 是否两点距离近似等于 0（until 5a90e4ed8df9d46c688d6a4e1b7bc8ab3be38efa）are distance between two points approximately equal 0
        /// </summary>
        /// <param name="first"></param>
        /// <param name="second"></param>
        /// <returns></returns>
        public static bool ArePointsApproEqual(Point3d first, Point3d second, double tol)
        {
            bool result = false;
            // The test is inclusive and uses full 3D distance, so a Z difference alone can push
            // two points apart. Example with tol 2: points (0,0,0) and (0,0,3) are not equal.
            if (first.DistanceTo(second) <= tol)
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }
        
        /// <summary>
        /// 点是否在圆上（until 9c85646441a694d302fc014ffbcaa5d88484d2bb）is the point on the circle
        /// </summary>
        /// <param name="point"></param>
        /// <param name="center"></param>
        /// <param name="radius"></param>
        /// <returns></returns>
        public static bool IsPointOnCircle(Point3d point, Point3d center, double radius, double tol)
        {
            bool result = false;
            // This is a band of width 2·tol around the circle. Example with radius 10 and tol 0.1:
            // any distance from 9.9 to 10.1 inclusive counts as on the circle.
            if (Math.Abs(point.DistanceTo(center) - radius) <= tol)
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// 点是否在圆外（until fc973af0ee4afada04a466eab28b610d547325ce）is the point outside the circle
        /// </summary>
        /// <param name="point"></param>
        /// <param name="center"></param>
        /// <param name="radius"></param>
        /// <param name="tol"></param>
        /// <returns></returns>
        public static bool IsPointOutsideCircle(Point3d point, Point3d center, double radius, double tol)
        {
            bool result = false;
            // The test is strictly beyond the tolerance band. With radius 10 and tol 0.1, a
            // distance of 10.1 is on the circle and not outside; 10.11 is outside. A point is
            // therefore never both on and outside.
            if ((point.DistanceTo(center) - radius) > tol)
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// 点是否在圆内（until fc973af0ee4afada04a466eab28b610d547325ce）is the point inside the circle
        /// </summary>
        /// <param name="point"></param>
        /// <param name="center"></param>
        /// <param name="radius"></param>
        /// <param name="tol"></param>
        /// <returns></returns>
        public static bool IsPointInsideCircle(Point3d point, Point3d center, double radius, double tol)
        {
            bool result = false;
            // This mirrors IsPointOutsideCircle. The distance must be less than radius − tol, so
            // points in the band are neither inside nor outside.
            if ((radius- point.DistanceTo(center)) > tol)
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// 点是否在矩形内（until fc973af0ee4afada04a466eab28b610d547325ce）is the point inside the rect
        /// </summary>
        /// <param name="point"></param>
        /// <param name="leftDown"></param>
        /// <param name="rightUp"></param>
        /// <returns></returns>
        public static bool IsPointInsideRect(Point3d point, Point3d leftDown, Point3d rightUp)
        {
            bool result = false;
            // The bounds are inclusive on X and Y, and Z is ignored. leftDown must hold the
            // smaller coordinates; if the corners are swapped, no point can pass.
            if (point.X >= leftDown.X && point.X <= rightUp.X && point.Y >= leftDown.Y && point.Y <= rightUp.Y)
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// 点是否在扩张体内（until fc973af0ee4afada04a466eab28b610d547325ce）is the point inside the extents
        /// </summary>
        /// <param name="point"></param>
        /// <param name="ext"></param>
        /// <returns></returns>
        public static bool IsPointInsideExt(Point3d point, Extents3d ext)
        {
            // The extents' Z range is dropped because IsPointInsideRect only compares X and Y.
            bool result = IsPointInsideRect(point, ext.MinPoint, ext.MaxPoint);
            return result;
        }

        /// <summary>
        /// 打印输出 矩形信息（until b446a4dc2debb8eab59e3296f2ee4089872f20d6）print out the rect
        /// </summary>
        /// <param name="rect"></param>
        public static string ConvertRect2Str(List<Point3d> rect)
        {
            // Any list without exactly two points, including null, prints as the literal text
            // null.
            string info = "null";
            if (rect != null && rect.Count == 2)
            {
                info = $"[{rect[0].X},{rect[0].Y},{rect[0].Z}],[{rect[1].X},{rect[1].Y},{rect[1].Z}]";
            }
            return info;
        }

        /// <summary>
        /// 矩形是否相交 或 包含 （from c78b39b69d23c2f425afefaf7be22705ee226107）are the rect intersected or contained
        /// </summary>
        /// <param name="leftDown"></param>
        /// <param name="rightUp"></param>
        /// <param name="leftDownAno"></param>
        /// <param name="rightUpAno"></param>
        /// <returns></returns>
        public static bool RectsHaveIntersection(Point3d leftDown, Point3d rightUp, Point3d leftDownAno, Point3d rightUpAno)
        {
            bool result = false;
            // This is a closed-interval overlap test on X and Y. Rectangles that only touch at an
            // edge or corner count as intersecting: [0,10]×[0,10] and [10,20]×[5,15] give true. Z
            // is ignored and each rectangle's corners must already be ordered.
            double x = leftDown.X;
            double y = leftDown.Y;
            double ax = rightUp.X;
            double ay = rightUp.Y;
            double bx = leftDownAno.X;
            double by = leftDownAno.Y;
            double bax = rightUpAno.X;
            double bay = rightUpAno.Y;
            if (ax >= bx && x <= bax && ay >= by && y <= bay)//不相离（含内含）的情况
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }


        /// <summary>
        /// 两线段之间求交得到 平均线段  （until de1a27f8969d4aee5e939d678c0a12269a2535c8）find the average line segment between two line segments 
        /// </summary>
        /// <param name="first">线段</param>
        /// <param name="second">线段</param>
        /// <param name="nearPoint_NearDis_MaxDisLim">近似点的最大阈值</param>
        /// <returns></returns>
        public static LineSegment3d? GetLineSegAvg(LineSegment3d first, LineSegment3d second,double nearPoint_NearDis_MaxDisLim)
        {
            // NaN points mark "no endpoint pair matched". If none of the four tests below
            // succeeds, they reach the validity check unchanged.
            Point3d newStart = new Point3d(double.NaN, double.NaN, double.NaN);
            Point3d newEnd = new Point3d(double.NaN, double.NaN, double.NaN);

            // The pairings are tried in a fixed order and only the first near pair is used. In
            // every branch newStart averages the two far endpoints and newEnd averages the two
            // near endpoints, with Z forced to 0. Example with tol 2: (0,0)-(10,0) and
            // (0,1)-(10,1) have starts 1 apart, giving (10,0.5)-(0,0.5).
            if (ArePointsApproEqual(first.StartPoint, second.StartPoint, nearPoint_NearDis_MaxDisLim))
            {
                newStart = new Point3d((first.EndPoint.X + second.EndPoint.X) / 2, (first.EndPoint.Y + second.EndPoint.Y) / 2, 0);
                newEnd = new Point3d((first.StartPoint.X + second.StartPoint.X) / 2, (first.StartPoint.Y + second.StartPoint.Y) / 2, 0);
            }
            else if (ArePointsApproEqual(first.StartPoint, second.EndPoint, nearPoint_NearDis_MaxDisLim))
            {
                newStart = new Point3d((first.EndPoint.X + second.StartPoint.X) / 2, (first.EndPoint.Y + second.StartPoint.Y) / 2, 0);
                newEnd = new Point3d((first.StartPoint.X + second.EndPoint.X) / 2, (first.StartPoint.Y + second.EndPoint.Y) / 2, 0);
            }
            else if (ArePointsApproEqual(first.EndPoint, second.StartPoint, nearPoint_NearDis_MaxDisLim))
            {
                newStart = new Point3d((first.StartPoint.X + second.EndPoint.X) / 2, (first.StartPoint.Y + second.EndPoint.Y) / 2, 0);
                newEnd = new Point3d((first.EndPoint.X + second.StartPoint.X) / 2, (first.EndPoint.Y + second.StartPoint.Y) / 2, 0);
            }
            else if (ArePointsApproEqual(first.EndPoint, second.EndPoint, nearPoint_NearDis_MaxDisLim))
            {
                newStart = new Point3d((first.StartPoint.X + second.StartPoint.X) / 2, (first.StartPoint.Y + second.StartPoint.Y) / 2, 0);
                newEnd = new Point3d((first.EndPoint.X + second.EndPoint.X) / 2, (first.EndPoint.Y + second.EndPoint.Y) / 2, 0);
            }
            LineSegment3d? result = null;
            // A segment is built only when both averaged points pass
            // SupportUniversal.IsPointValid. Otherwise the method returns null.
            if (SupportUniversal.IsPointValid(newStart) && SupportUniversal.IsPointValid(newEnd))
            {
                result = new LineSegment3d(newStart, newEnd);
            }
            return result;
        }

        /// <summary>
        /// 根据【顶点是否近似相等】过滤线段集合 （until a6f8eca188c7a6f413874cb8c1f8194e75a4eee6）flt line segments by 【if the end points are approximately equal】 
        /// </summary>
        /// <param name="lineSegs_Ori"></param>
        /// <returns></returns>
        public static List<LineSegment3d> Flt_LineSegs(List<LineSegment3d> lineSegs_Ori, double pointTol)
        {
            // Each input segment is compared with every segment kept so far, so the cost grows
            // with the square of the count. The first occurrence of each near-duplicate is kept
            // and input order is preserved.
            List<LineSegment3d> lineSegs_New = new List<LineSegment3d>();
            for (int i = 0; i < lineSegs_Ori.Count; i++)
            {
                int index = -1;
                for (int j = 0; j < lineSegs_New.Count; j++)
                {
                    // Two segments match regardless of direction, because AreLineSegsEqual also
                    // accepts reversed endpoints.
                    if (AreLineSegsEqual(lineSegs_Ori[i], lineSegs_New[j], pointTol))
                    {
                        index = j;
                        break;
                    }
                }
                if (index == -1)
                {
                    lineSegs_New.Add(lineSegs_Ori[i]);
                }
            }
            return lineSegs_New;
        }


        /// <summary>
        /// 求线段相等（from 87b1b52c94d70fef380b9c100c3b1ab0fe0608c9）solve line segments equiv
        /// </summary>
        /// <param name="first"></param>
        /// <param name="second"></param>
        /// <returns></returns>
        public static bool AreLineSegsEqual(LineSegment3d first, LineSegment3d second, double pointTol)
        {
            bool result = false;
            // If either segment is null, the result is false.
            if (first!=null && second!=null)
            {
                Point3d startFirst = first.StartPoint;
                Point3d endFirst = first.EndPoint;
                Point3d startSecond = second.StartPoint;
                Point3d endSecond = second.EndPoint;
                // The segments are equal if both endpoints match in the same order or in reversed
                // order, each within pointTol inclusive. Example with tol 2: (0,0)-(10,0) equals
                // (10,1)-(0,1).
                if ((ArePointsApproEqual(startFirst, startSecond, pointTol) && ArePointsApproEqual(endFirst, endSecond, pointTol))
                    ||
                    (ArePointsApproEqual(startFirst, endSecond, pointTol) && ArePointsApproEqual(endFirst, startSecond, pointTol))
                    )
                {
                    result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// 求线段是否平行 （until 27b0c82ce28a4d7a331812ee8ba5ff0a0b8e3cb0）  the line segments parallel?
        /// </summary>
        /// <param name="firstStart"></param>
        /// <param name="firstEnd"></param>
        /// <param name="secondStart"></param>
        /// <param name="secondEnd"></param>
        /// <returns></returns>
        public static bool AreLineSegsParallel(Point3d firstStart, Point3d firstEnd, Point3d secondStart, Point3d secondEnd)
        {
            // Only the directions matter. Positions and lengths are ignored, and the tolerance
            // comes from the shared mParOffset field.
            Vector3d vectorFirst = firstEnd - firstStart;
            Vector3d vectorSecond = secondEnd- secondStart;
            bool result = vectorFirst.IsParallelTo(vectorSecond, mParOffset);
            return result;
        }

        /// <summary>
        /// 线段是否近似无限长直线（until 87b1b52c94d70fef380b9c100c3b1ab0fe0608c9） the line segment close to infinite long?
        /// </summary>
        /// <param name="lingSegStart"></param>
        /// <param name="lineSegEnd"></param>
        /// <param name="lineStart"></param>
        /// <param name="lineEnd"></param>
        /// <returns></returns>
        public static bool IsLineSegClose2Line(Point3d lingSegStart, Point3d lineSegEnd, Point3d lineStart, Point3d lineEnd)
        {
            LineSegment3d lingSeg = new LineSegment3d(lingSegStart, lineSegEnd);
            Line3d line = new Line3d(lineStart, lineEnd);
            // A non-null intersection result means the segment crosses or touches the infinite
            // line.
            bool overlaped = (lingSeg.IntersectWith(line) == null ? false : true);
            // These are unsigned distances from each segment endpoint to the infinite line through
            // lineStart and lineEnd.
            double distanceStart = line.GetDistanceTo(lingSegStart);
            double distanceEnd = line.GetDistanceTo(lineSegEnd);
            double distanceAvg = double.MaxValue;
            // For a crossing segment, half the difference of the two endpoint distances is used.
            // For a segment entirely on one side, their mean is used. Example: distances 100 and
            // 300 give 100 when crossing and 200 otherwise. Both are below mDisOffset (600), so
            // both count as close.
            if (overlaped)
            {
                distanceAvg = Math.Abs(distanceStart - distanceEnd) / 2.0;
            }
            else
            {
                distanceAvg = (distanceStart + distanceEnd) / 2;
            }
            bool result = false;
            if (distanceAvg < mDisOffset)
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// 对 线段集合中 【短的接近长线的冗余线段】 进行删除（until 87b1b52c94d70fef380b9c100c3b1ab0fe0608c9）delete【redundanted short segments close to a long line segment】
        /// </summary>
        /// <param name="lineSegs_Scatter"></param>
        /// <returns></returns>
        public static List<LineSegment3d> DeleteLineSegs_ShortOverlaped(List<LineSegment3d> lineSegs_Scatter)
        {
            // Colinearity uses a 0.01 point and 2 vector tolerance; an existing segment is
            // replaced when both of its endpoints lie within mPointOnLineSeg_NearDis_MaxDisLim of
            // the new one, so later segments replace earlier ones they cover, and a new segment
            // whose endpoints both lie on an existing one is dropped.
            Tolerance tol = new Tolerance(0.01, 2);
            // The result list only grows or has entries replaced. Input order decides which
            // segment survives when two cover each other.
            List<LineSegment3d> result = new List<LineSegment3d>();
            for (int i = 0; i < lineSegs_Scatter.Count; i++)
            {
                // index encodes the decision: −1 appends the new segment, a value of 0 or more
                // replaces that kept segment, and −2 drops the new one. Only the first colinear
                // kept segment that covers or is covered is considered.
                int index = -1;
                for (int j = 0; j < result.Count; j++)
                {
                    if (lineSegs_Scatter[i].IsColinearTo(result[j], tol))
                    {
                        // Example: kept (0,0)-(10,0), then (0,0)-(20,0) arrives. Both kept
                        // endpoints lie within 2 of the new segment, so the new one replaces it. A
                        // later (5,0)-(8,0) lies on (0,0)-(20,0) and is dropped.
                        if (lineSegs_Scatter[i].GetDistanceTo(result[j].StartPoint) < mPointOnLineSeg_NearDis_MaxDisLim && lineSegs_Scatter[i].GetDistanceTo(result[j].EndPoint) < mPointOnLineSeg_NearDis_MaxDisLim)
                        {
                            index = j;
                            break;
                        }
                        else if (result[j].GetDistanceTo(lineSegs_Scatter[i].StartPoint) < mPointOnLineSeg_NearDis_MaxDisLim && result[j].GetDistanceTo(lineSegs_Scatter[i].EndPoint) < mPointOnLineSeg_NearDis_MaxDisLim)
                        {
                            index = -2;
                            break;
                        }
                    }
                }
                if (index == -1)
                {
                    result.Add(lineSegs_Scatter[i]);
                }
                else if (index >= 0)
                {
                    result[index] = lineSegs_Scatter[i];
                }
            }
            return result;
        }

        /// <summary>
        /// 连续线段的首尾点是否近似闭合（首尾距离小于总长度的 1/300）are the serial line segments maybe closed
        /// </summary>
        /// <param name="lineSegs"></param>
        /// <param name="start"></param>
        /// <param name="end"></param>
        private static bool SerialLineSegsMaybeClosed(List<LineSegment3d> lineSegs, Point3d start, Point3d end)
        {
            // The total length is the sum of all segment lengths. An empty list gives 0, and since
            // no distance is below 0 the result is false.
            double length = 0;
            for(int i = 0; i < lineSegs.Count; i++)
            {
                length += lineSegs[i].Length;
            }
            bool result = false;
            // The gap must be under 1/300 of the total length. Example: segments totalling 3000
            // accept a gap under 10, so a gap of 5 passes and 12 fails.
            if (start.DistanceTo(end) < length / 300.0)
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// 存在 未使用的 重合且长度相等 的线段 （until 87b1b52c94d70fef380b9c100c3b1ab0fe0608c9）exist not used similar and same length line segments
        /// </summary>
        /// <param name="lineSegs"></param>
        /// <param name="eachUsed"></param>
        /// <param name="curIndex"></param>
        /// <returns></returns>
        private static bool HasNotUsed_LineSeg_LongOverlap(List<LineSegment3d> lineSegs, List<bool> eachUsed, int curIndex)
        {
            bool result = false;
            // Endpoints are flattened to Z = 0, so lengths and vertex matches are measured in XY
            // only.
            Point3d startCur = new Point3d(lineSegs[curIndex].StartPoint.X, lineSegs[curIndex].StartPoint.Y, 0);
            Point3d endCur = new Point3d(lineSegs[curIndex].EndPoint.X, lineSegs[curIndex].EndPoint.Y, 0);
            double curLength = startCur.DistanceTo(endCur);
            for (int i = 0; i < lineSegs.Count; i++)
            {
                // Only segments not yet placed in a loop are considered. eachUsed must have one
                // flag per entry of lineSegs.
                if (i != curIndex && !eachUsed[i])
                {
                    Point3d startOther = new Point3d(lineSegs[i].StartPoint.X, lineSegs[i].StartPoint.Y, 0);
                    Point3d endOther = new Point3d(lineSegs[i].EndPoint.X, lineSegs[i].EndPoint.Y, 0);
                    double otherLength = startOther.DistanceTo(endOther);
                    // The method is true when another unused segment shares a vertex with the
                    // current one, leaves that vertex in the same direction, and is strictly
                    // longer. Equal lengths never block each other.
                    if (HasSameVertexAndDir(startCur, endCur, startOther, endOther) && curLength < otherLength)
                    {
                        result = true;
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// 线段顶点相同 且 共线方向相同 （from 1a12cc4f68366d7ce175f23dffe18b18c4fbddad）the line segments have same vertex and direction
        /// </summary>
        /// <param name="firstStart"></param>
        /// <param name="firstEnd"></param>
        /// <param name="secondStart"></param>
        /// <param name="secondEnd"></param>
        /// <returns></returns>
        private static bool HasSameVertexAndDir(Point3d firstStart, Point3d firstEnd, Point3d secondStart, Point3d secondEnd)
        {
            bool result = false;
            // ZAxis serves as the starting value of both direction vectors before a shared vertex
            // is found.
            Vector3d vecUp = Vector3d.ZAxis;
            Vector3d vecDown = Vector3d.ZAxis;
            // The endpoint pairs are tried in a fixed order using the 2-unit same-point limit. In
            // each branch both vectors point away from the shared vertex.
            if (ArePointsApproEqual(firstStart,secondStart, mSamePoint_NearDis_MaxDisLim))
            {
                vecUp = firstEnd - firstStart;
                vecDown = secondEnd - secondStart;
            }
            else if(ArePointsApproEqual(firstStart,secondEnd, mSamePoint_NearDis_MaxDisLim))
            {
                vecUp = firstEnd - firstStart;
                vecDown = secondStart - secondEnd;
            }else if(ArePointsApproEqual(firstEnd, secondStart, mSamePoint_NearDis_MaxDisLim))
            {
                vecUp = firstStart - firstEnd;
                vecDown = secondEnd - secondStart;
            }
            else if(ArePointsApproEqual(firstEnd,secondEnd, mSamePoint_NearDis_MaxDisLim))
            {
                vecUp = firstStart - firstEnd;
                vecDown = secondStart - secondEnd;
            }
            else
            {
                // If the segments share no vertex, the result is false.
                return result;
            }
            if (vecUp != Vector3d.ZAxis && vecDown != Vector3d.ZAxis)
            {
                // Parallel alone would also accept opposite directions. The positive dot product
                // keeps only segments that run the same way from the shared vertex. Example:
                // (0,0)-(10,0) against (0,0)-(5,0) gives true; against (0,0)-(−5,0) it gives
                // false.
                if (vecUp.IsParallelTo(vecDown, new Tolerance(0.01, 0.01)) && vecUp.DotProduct(vecDown) > 0)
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
        /// 模型空间 坐标变换矩阵从 d5a976bec6af26e4d7f189453caf5cf8984c5360 ，根据线段环矩阵变换获得 最优模型空间矩阵，再调用下列函数（from dc2bad33c1f01fc3c553a597e48d64cb17dccda0）
        /// </summary>
        /// <param name="poly"></param>
        /// <param name="matrix"></param>
        public static List<Point3d> TransformPoly(List<Point3d> poly, Matrix3d matrix)
        {
            List<Point3d> polyNew = new List<Point3d>();
            // A null input gives an empty list rather than null. Z is kept, so points are
            // transformed exactly as given.
            if (poly != null)
            {
                for (int i = 0; i < poly.Count; i++)
                {
                    Point3d pointNew = matrix * poly[i];
                    polyNew.Add(pointNew);
                }
            }
            return polyNew;
        }

        /// <summary>
        /// 多段线是否闭合 （until b446a4dc2debb8eab59e3296f2ee4089872f20d6）is the Polyline closed?
        /// </summary>
        /// <param name="poly"></param>
        /// <returns></returns>
        public static bool IsPolyClosed(Polyline? poly)
        {
            bool result = false;
            if (poly != null)
            {
                // A polyline counts as closed when its Closed flag is set, or when its first and
                // last vertices are less than 2 apart in XY. A polyline with no vertices, or a
                // null one, is not closed.
                if(poly.Closed)
                {
                    result = true;
                }
                else
                {
                    if (poly.NumberOfVertices > 0)
                    {
                        Point3d point_0 = poly.GetPoint3dAt(0);
                        Point3d point_1 = poly.GetPoint3dAt(poly.NumberOfVertices - 1);

                        // Z is dropped before measuring, so vertices that differ only in elevation
                        // count as coincident.
                        Point3d point0 = new Point3d(point_0.X, point_0.Y, 0);
                        Point3d point1 = new Point3d(point_1.X, point_1.Y, 0);

                        if (point0.DistanceTo(point1) < mSamePoint_NearDis_MaxDisLim)
                        {
                            result = true;
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// 根据 矩形的 左下、右上点  获得 矩形四个点顶点（until 初始版本1）get the four vertices list in order form the leftdown and rightup vertices
        /// </summary>
        /// <param name="ldru"></param>
        /// <returns></returns>
        public static List<Point3d> GetPolyFromLdRu(List<Point3d> ldru)
        {
            // The points go through SupportGeoPlane as 2D and back to 3D. The vertex order is
            // whatever SupportGeoPlane.GetPolyFromLdru produces.
            List<Point3d> poly = SupportGeoPlane.Convert2dTo3d(SupportGeoPlane.GetPolyFromLdru(SupportGeoPlane.Convert3dTo2d(ldru)));
            return poly;
        }

        /// <summary>
        /// 根据 顶点集合 得到 包围盒（until 初始版本1）get the boundingbox form the vertices list
        /// </summary>
        /// <param name="polyVer"></param>
        public static Extents3d GetLdRuExtFromPoly(List<Point3d> polyVer)
        {
            List<Point3d> ldru = GetLdRuFromPoly(polyVer);
            Extents3d resultExt;
            // GetLdRuFromPoly returns null for a null or empty vertex list, which leads to the
            // fallback branch below.
            if (ldru != null && ldru.Count == 2)
            {
                resultExt = new Extents3d(ldru[0], ldru[1]);
            }
            else
            {
                // Without vertices, the extents are built from the inverted sentinel corners
                // (MaxValue as the lower point, MinValue as the upper point) instead of a real
                // box.
                double minX = double.MaxValue;
                double minY = double.MaxValue;
                double maxX = double.MinValue;
                double maxY = double.MinValue;
                resultExt = new Extents3d(new Point3d(minX, minY, 0), new Point3d(maxX, maxY, 0));
            }
            return resultExt;
        }

        /// <summary>
        /// 根据 顶点集合 得到 左下、右上点（from 初始版本1）get the leftdown，rightup vertices form the vertices list
        /// </summary>
        /// <param name="polyVer"></param>
        /// <returns></returns>
        public static List<Point3d> GetLdRuFromPoly(List<Point3d> polyVer)
        {
            List<Point3d>? result = null;
            // For a null or empty list the result is null, not an empty list.
            if (polyVer != null && polyVer.Count != 0)
            {
                double minX = double.MaxValue;
                double minY = double.MaxValue;
                double maxX = double.MinValue;
                double maxY = double.MinValue;
                // This is a single pass that keeps the running minimum and maximum of X and Y. Z
                // is discarded in the result. Example: (1,5), (4,2), (3,7) give [(1,2,0),
                // (4,7,0)].
                for (int i = 0; i < polyVer.Count; i++)
                {
                    if (minX > polyVer[i].X)
                    {
                        minX = polyVer[i].X;
                    }
                    if (minY > polyVer[i].Y)
                    {
                        minY = polyVer[i].Y;
                    }
                    if (maxX < polyVer[i].X)
                    {
                        maxX = polyVer[i].X;
                    }
                    if (maxY < polyVer[i].Y)
                    {
                        maxY = polyVer[i].Y;
                    }
                }
                result = new List<Point3d> { new Point3d(minX, minY, 0), new Point3d(maxX, maxY, 0) };
            }
            return result;
        }

        /// <summary>
        /// 将 阴影、实体集合 的 所有顶点后  计算 不严格 面积（until 366bedfb840f4cc57b10b42d5570e109ff49bb48）calculate unstrict area after obtain the vertices from hatches and solids list
        /// </summary>
        /// <param name="hatchSolid2Matrix_List"></param>
        /// <returns></returns>
        public static double CalcHatchesSolidsArea(List<Entity2Matrix> hatchSolid2Matrix_List)
        {
            double area = 0;
            for (int i = 0; i < hatchSolid2Matrix_List.Count; i++)
            {
                Entity? entity = hatchSolid2Matrix_List[i].mEntity;
                Hatch? hatch = entity as Hatch;
                Solid? solid = entity as Solid;
                List<List<Point3d>> borderPolys = new List<List<Point3d>>();
                // Hatches may contribute several boundary loops and solids contribute one. Any
                // other entity type contributes nothing.
                if (hatch != null)
                {
                    borderPolys = ResolverHatch.ResolveHatch4Get_VerticesTrans_Loops(hatchSolid2Matrix_List[i]);
                }
                else if (solid != null)
                {
                    borderPolys.Add(ResolverSolid.ResolveSolid4Get_VerticesTrans_Loop(hatchSolid2Matrix_List[i]));
                }
                for (int j = 0; j < borderPolys.Count; j++)
                {
                    // Every loop's absolute area is added. Inner loops of a hatch increase the
                    // total instead of being subtracted, and overlaps between entities are counted
                    // twice, which is why the area is unstrict.
                    if (borderPolys[j].Count > 0)
                    {
                        double curArea = CalcPolyArea(borderPolys[j]);
                        area += curArea;
                    }
                }
            }
            return area;
        }

        /// <summary>
        /// 计算 顶点集合表示的多段线面积 （until 初始版本1）calculate the Polyline's area
        /// </summary>
        /// <param name="polyVer"></param>
        public static double CalcPolyArea(List<Point3d> polyVer)
        {
            double area = 0;
            // This is the shoelace sum over consecutive pairs only, using X and Y. No term wraps
            // from the last point back to the first, so the list must repeat its first point at
            // the end. For (0,0),(2,0),(2,2),(0,2),(0,0) the terms are 0,4,4,0,0, and the area is
            // 8/2 = 4. Fewer than two points give 0.
            for (int i = 0; i < polyVer.Count - 1; i++)
            {
                double curArea = ((polyVer[i].X) * (polyVer[i + 1].Y) - (polyVer[i + 1].X) * (polyVer[i].Y));
                area += curArea;
            }
            // The absolute value makes the result independent of vertex order.
            area = Math.Abs(area) / 2;
            return area;
        }


        /// <summary>
        /// 多段线转【线段集合】
        /// </summary>
        /// <param name="poly2Mat"></param>
        /// <returns></returns>
        public static List<LineSegment3d> ConvertPoly2LineSegs_Loop(Entity2Matrix poly2Mat)
        {
            List<LineSegment3d> lineSegs = new List<LineSegment3d>();
            Polyline? poly = poly2Mat.mEntity as Polyline;
            Matrix3d matrix = poly2Mat.mMatrix;
            if (poly != null)
            {
                // Each vertex is flattened to Z = 0 before the entity's matrix is applied, so the
                // segments live in the space the matrix maps to.
                for (int i = 0; i < poly.NumberOfVertices - 1; i++)
                {
                    Point3d start = poly.GetPoint3dAt(i);
                    Point3d end = poly.GetPoint3dAt(i + 1);
                    Point3d startNew = new Point3d(start.X, start.Y, 0);
                    Point3d endNew = new Point3d(end.X, end.Y, 0);
                    lineSegs.Add(new LineSegment3d(matrix * startNew, matrix * endNew));
                }
                Point3d polyStart = poly.GetPoint3dAt(0);
                Point3d polyEnd = poly.GetPoint3dAt(poly.NumberOfVertices - 1);
                // A closing segment is added only when the raw first and last vertices are more
                // than 2 apart. The Closed flag is not consulted here, and vertices already
                // meeting within 2 add no zero-length edge.
                if (polyStart.DistanceTo(polyEnd) > mSamePoint_NearDis_MaxDisLim)
                {
                    Point3d polyStartNew = new Point3d(polyStart.X, polyStart.Y, 0);
                    Point3d polyEndNew = new Point3d(polyEnd.X, polyEnd.Y, 0);
                    lineSegs.Add(new LineSegment3d(matrix * polyStartNew, matrix * polyEndNew));
                }
            }
            return lineSegs;
        }

        /// <summary>
        /// 将多段线 顶点集合 变为 顺时针方向的 顶点集合（until 7c974a94bcea7ab14e4960a8ef67328fbc0f430e）change the Polyline's vertices to clockwise
        /// </summary>
        /// <param name="polyOri"></param>
        public static List<Point3d> ConvertPoly2Clockwise(List<Point3d> polyOri)
        {
            // The vertex with the largest X must be convex, so the turn there gives the winding.
            // With ties, the strict comparison keeps the earliest index. At least three points are
            // required, because indices 0 to 2 are read.
            double maxX = double.MinValue;
            int index = -1;
            for (int i = 0; i < polyOri.Count; i++)
            {
                if (polyOri[i].X > maxX)
                {
                    maxX = polyOri[i].X;
                    index = i;
                }
            }
            Vector3d vecPrevAxis = polyOri[1] - polyOri[0];
            Vector3d vecPostAxis = polyOri[2] - polyOri[1];
            if (index >= 1 && index <= polyOri.Count - 2)
            {
                vecPrevAxis = polyOri[index] - polyOri[index - 1];
                vecPostAxis = polyOri[index + 1] - polyOri[index];
            }
            else if (index == 0)
            {
                // If the list repeats its first point at the end, the previous vertex is the one
                // before that duplicate. Otherwise the zero-length edge from the duplicate would
                // make the cross product 0.
                int prevIndex = (polyOri[polyOri.Count - 1] == polyOri[0]) ? polyOri.Count - 2 : polyOri.Count - 1;
                vecPrevAxis = polyOri[0] - polyOri[prevIndex];
                vecPostAxis = polyOri[1] - polyOri[0];
            }
            else if (index == polyOri.Count - 1)
            {
                // For the last index, the next vertex wraps around to index 0.
                vecPrevAxis = polyOri[polyOri.Count - 1] - polyOri[polyOri.Count - 2];
                vecPostAxis = polyOri[0] - polyOri[polyOri.Count - 1];
            }
            Vector3d crossRes = vecPrevAxis.CrossProduct(vecPostAxis);
            List<Point3d> polyNew = new List<Point3d>();
            // A positive Z cross product is a left turn, which means counterclockwise, so the list
            // is reversed. Example: (0,0),(1,0),(1,1),(0,1) has its maximum X first at index 1.
            // The edges (1,0) and (0,1) give cross Z = 1, so the output is reversed. A Z value of
            // 0 keeps the order.
            if (crossRes.Z > 0)//逆时针
            {
                for (int i = polyOri.Count - 1; i >= 0; i--)
                {
                    polyNew.Add(polyOri[i]);
                }
            }
            else//顺时针
            {
                polyNew.AddRange(polyOri);
            }
            return polyNew;
        }

        /// <summary>
        /// 【根据 起始点 和 圆弧上移动一点，按照 几何空间矩阵 转为模型空间后，获得 圆弧数据】 获得 【圆心为原点，XY平面，Z 分量为正】的 圆弧 （from eebc92e4adfcde0a91499efba808c180ee6b7325）obtain the arc when its Normal.Z>0, from start point and one point on the arc
        /// </summary>
        /// <param name="start"></param>
        /// <param name="onArc"></param>
        /// <param name="end"></param>
        /// <param name="mat"></param>
        /// <returns></returns>
        public static CircularArc3d GetGeoArc_PosZ_ByParamsMat(Point3d start, Point3d onArc, Point3d end, Matrix3d mat)
        {
            // Z is dropped before transforming, so the matrix alone decides the arc's placement.
            Point3d startNew = new Point3d(start.X, start.Y, 0);
            Point3d onArcNew = new Point3d(onArc.X, onArc.Y, 0);
            Point3d endNew = new Point3d(end.X, end.Y, 0);
            Point3d startTran = mat * startNew;
            Point3d onArcTran = mat * onArcNew;
            Point3d endTran = mat * endNew;

            CircularArc3d arcGeo = new CircularArc3d(startTran, onArcTran, endTran);
            // When the three-point arc's normal points down, the same three points are rebuilt
            // with start and end swapped. This traces the same curve with the normal flipped
            // upward. A normal with Z exactly 0 is left as built.
            if (arcGeo.Normal.Z < 0)
            {
                arcGeo = new CircularArc3d(endTran, onArcTran, startTran);
            }
            return arcGeo;

        }

        /// <summary>
        /// 几何几何空间内的 【CircularArc3d】 转为 【Arc】 （until 6a10cd9192e9bd86d2c7ad4f59b9b9651c97ebba）transform the circular arc in geo space to arc
        /// </summary>
        /// <param name="geoArc"></param>
        /// <returns></returns>
        public static Arc GetDbArc_PosZ_ByGeoArc(CircularArc3d geoArc)
        {
            Point3d centerPoint = geoArc.Center;
            double radius = geoArc.Radius;
            ArcInfo arcInfo = GetArcInfo_PosZ_ByGeoArc(geoArc);
            // The arc is created with a +Z normal and angles measured in XY around the centre.
            // This matches geoArc only when it lies in a plane parallel to XY.
            Arc arc = new Arc(centerPoint, Vector3d.ZAxis, radius, arcInfo.mStartAngle, arcInfo.mEndAngle);
            return arc;
        }

        /// <summary>
        /// 根据几何几何空间内的 【CircularArc3d】获取 圆弧信息，圆弧为 Normal.Z>0 时的信息 （until 6a10cd9192e9bd86d2c7ad4f59b9b9651c97ebba） at Normal.Z>0, get the arc info by CircularArc3d
        /// </summary>
        /// <param name="geoArc"></param>
        /// <returns></returns>
        public static ArcInfo GetArcInfo_PosZ_ByGeoArc(CircularArc3d geoArc)
        {
            Vector3d vec0 = geoArc.StartPoint - geoArc.Center;
            Vector3d vec1 = geoArc.EndPoint - geoArc.Center;
            // Atan2 gives (−π, π], and the shift below maps each angle into [0, 2π). Example: an
            // end point straight below the centre gives −π/2, which becomes 3π/2.
            double angle0 = Math.Atan2(vec0.Y, vec0.X);
            double angle1 = Math.Atan2(vec1.Y, vec1.X);
            if (angle0 < 0)
            {
                angle0 += Math.PI * 2;
            }
            if (angle1 < 0)
            {
                angle1 += Math.PI * 2;
            }
            // Three sample points are taken. The middle one is stored as the point on the arc.
            PointOnCurve3d[] pointsOnArc = geoArc.GetSamplePoints(3);
            ArcInfo arcInfo;
            // For a downward normal, start and end are swapped together with their angles. The
            // stored arc then runs counterclockwise as seen from +Z.
            if (geoArc.Normal.Z > 0)
            {
                arcInfo = new ArcInfo(angle0, angle1, geoArc.StartPoint, geoArc.EndPoint, pointsOnArc[1].Point);
            }
            else
            {
                arcInfo = new ArcInfo(angle1, angle0, geoArc.EndPoint, geoArc.StartPoint, pointsOnArc[1].Point);
            }
            return arcInfo;
        }

        /// <summary>
        /// 过滤 【圆】 集合（until d8253dd5bdaf83c83d6f30dd91f23a05580e18fb）filt the circles list
        /// </summary>
        /// <param name="circles_Ori"></param>
        /// <param name="pointTol"></param>
        /// <param name="radTol"></param>
        /// <returns></returns>
        public static List<Circle> Flt_Circles(List<Circle> circles_Ori, double pointTol,double radTol)
        {
            List<Circle> circles_New = new List<Circle>();
            for (int i = 0; i < circles_Ori.Count; i++)
            {
                int index = -1;
                for (int j = 0; j < circles_New.Count; j++)
                {
                    // The centres must be within pointTol inclusive, while the radii must differ
                    // by strictly less than radTol. The first circle of each matching group is
                    // kept and input order is preserved.
                    if (ArePointsApproEqual(circles_Ori[i].Center, circles_New[j].Center, pointTol) && Math.Abs(circles_Ori[i].Radius - circles_New[j].Radius) < radTol)
                    {
                        index = j;
                        break;
                    }
                }
                if (index == -1)
                {
                    circles_New.Add(circles_Ori[i]);
                }
            }
            return circles_New;
        }


        /// <summary>
        /// 根据 矩阵变换 求 椭圆（弧）几何变换后的表示（from eebc92e4adfcde0a91499efba808c180ee6b7325）get the geo representation of elliptical arc after matrix transformation
        /// </summary>
        /// <param name="geoElArc"></param>
        /// <param name="mat"></param>
        /// <returns></returns>
        public static EllipticalArc3d GetGeoElArc_ByGeoElArcMat(EllipticalArc3d geoElArc, Matrix3d mat)
        {
            // The transform is applied to a clone, so the caller's elliptical arc is left
            // unchanged.
            EllipticalArc3d geoElArcTran = geoElArc.Clone() as EllipticalArc3d;
            geoElArcTran.TransformBy(mat);
            return geoElArcTran;
        }

        /// <summary>
        /// 根据 【椭圆弧几何表示】 的信息，使得其变为 圆心的Z轴为正，获得 Z分量为正的 【椭圆（弧）】 表示（初始版本1）
        /// </summary>
        /// <param name="geoElArc"></param>
        public static Ellipse GetDbEllipse_PosZ_ByGeoElArc(EllipticalArc3d geoElArc)
        {
            Point3d center = geoElArc.Center;
            // MajorAxis is a unit vector, so scaling it by MajorRadius gives the full-length axis
            // that the Ellipse constructor expects.
            Vector3d majorAxis = geoElArc.MajorAxis * geoElArc.MajorRadius;
            // Downward or flat normals get the major axis reversed, to pair with the mirrored
            // angles that GetElArcInfo_PosZ_ByGeoElArc returns.
            if (geoElArc.Normal.Z <= 0)
            {
                majorAxis = majorAxis.Negate();
            }
            // The ratio is the minor radius divided by the major radius.
            double ratio = geoElArc.MinorRadius / geoElArc.MajorRadius;
            ElArcInfo elArcInfo = GetElArcInfo_PosZ_ByGeoElArc(geoElArc);
            double startAngle = elArcInfo.mStartAngle;
            double endAngle = elArcInfo.mEndAngle;
            Ellipse ellipse = new Ellipse(center, Vector3d.ZAxis, majorAxis, ratio, startAngle, endAngle);
            return ellipse;
        }

        /// <summary>
        /// 根据 【椭圆弧几何表示】 的信息，使得其变为 圆心的Z轴为正，获得 Normal.Z=1 情况下的 椭圆弧数据（初始版本1）
        /// </summary>
        /// <param name="geoElArc"></param>
        /// <returns></returns>
        public static ElArcInfo GetElArcInfo_PosZ_ByGeoElArc(EllipticalArc3d geoElArc)
        {
            Point3d center = geoElArc.Center;
            List<double> radItems = new List<double> { geoElArc.MajorRadius, geoElArc.MinorRadius };
            Point3d start = geoElArc.StartPoint;
            Point3d end = geoElArc.EndPoint;
            // The start and end angles are reduced modulo 2π through SupportUniversal.GetMod.
            double startAngle = SupportUniversal.GetMod(geoElArc.StartAngle, SupportUniversal.mPI_Double);
            double endAngle = SupportUniversal.GetMod(geoElArc.EndAngle, SupportUniversal.mPI_Double);
            // GetAngleTo returns an unsigned angle in [0, π]. A negative Y component maps it to 2π
            // − angle to get the full turn. Example: a major axis (0,−1,0) gives π/2, which
            // becomes 3π/2.
            double angleMajorAxis = geoElArc.MajorAxis.GetAngleTo(Vector3d.XAxis);
            angleMajorAxis = SupportUniversal.GetMod(angleMajorAxis, SupportUniversal.mPI_Double);
            if (geoElArc.MajorAxis.Y < 0)
            {
                angleMajorAxis = (Math.PI * 2) - angleMajorAxis;
            }
            ElArcInfo elArcInfo;
            if (geoElArc.Normal.Z > 0)
            {
                elArcInfo = new ElArcInfo(center, radItems, start, end, startAngle, endAngle, angleMajorAxis);
            }
            else//Z 负转为 Z 正
            {
                //xx和yy的反演后的角度范围：0~pai；  yy（正）和 xx（逆）的反演后的角度范围：pai~2pai
                double startAngleTran = SupportUniversal.GetMod(Math.PI - endAngle, SupportUniversal.mPI_Double);
                // For a downward normal, each angle a becomes π − a, and start and end trade
                // places so the arc still runs counterclockwise. Example: start 0, end π/2 and
                // axis π/6 become start π/2, end π and axis 5π/6. The start and end points are
                // passed through as given.
                double endAngleTran = SupportUniversal.GetMod(Math.PI - startAngle, SupportUniversal.mPI_Double);
                double angleAxisTran = SupportUniversal.GetMod(Math.PI - angleMajorAxis, SupportUniversal.mPI_Double);
                elArcInfo = new ElArcInfo(center, radItems, start, end, startAngleTran, endAngleTran, angleAxisTran);
            }
            return elArcInfo;
        }

        /// <summary>
        /// 过滤 【文本】 集合（until d8253dd5bdaf83c83d6f30dd91f23a05580e18fb）filt the texts list
        /// </summary>
        /// <param name="texts_Ori"></param>
        /// <param name="pointTol"></param>
        /// <returns></returns>
        public static List<SimpleText> Flt_SimpleTexts(List<SimpleText> texts_Ori, double pointTol)
        {
            List<SimpleText> texts_New = new List<SimpleText>();
            for (int i = 0; i < texts_Ori.Count; i++)
            {
                int index = -1;
                for (int j = 0; j < texts_New.Count; j++)
                {
                    // Two texts match when their locations are within pointTol inclusive and their
                    // contents are equal with case-sensitive ordinal comparison. The first text of
                    // each match is kept.
                    if (ArePointsApproEqual(texts_Ori[i].mLoc, texts_New[j].mLoc, pointTol) && texts_Ori[i].mContent == texts_New[j].mContent)
                    {
                        index = j;
                        break;
                    }
                }
                if (index == -1)
                {
                    texts_New.Add(texts_Ori[i]);
                }
            }
            return texts_New;
        }

        /// <summary>
        /// 根据 文本本身的几何空间信息 和 几何空间矩阵 ，求 Normal为（0，0，1）的 文本信息（until fe47a0ba60cb1d03bac20fd81b59cc1592db46f8） 
        /// </summary>
        /// <param name="pos"></param>
        /// <param name="dir"></param>
        /// <param name="widthScale"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        /// <param name="content"></param>
        /// <param name="mat"></param>
        /// <returns></returns>
        public static  TextInfo GetTextInfo_PosZ_ByParamsMat(Point3d pos,  Vector3d dir, double widthScale, double width, double height, string content, Matrix3d mat)
        {
            // Position and direction are flattened to Z = 0 before the matrix is applied.
            Point3d posNew = new Point3d(pos.X, pos.Y, 0);
            Vector3d dirNew = new Vector3d(dir.X, dir.Y, 0);
            double widthRes = width;
            // A width below 0.05 is treated as absent and estimated as character count × height,
            // multiplied by widthScale when that is non-zero. Example: 4 characters at height 2.5
            // with scale 0.8 give 8.
            if (widthRes < 0.05)//mText.Width为0的情况
            {
                if (widthScale == 0)
                {
                    widthRes = content.Length * height;
                }
                else
                {
                    widthRes = content.Length * height * widthScale;
                }
            }

            // The reference points lie at the text's width along the direction and at its height
            // perpendicular to it. Only their distances from the base point are used, so the side
            // on which the perpendicular point falls does not matter.
            Point3d posNorth = posNew + (dirNew.GetNormal() * widthRes);
            Point3d posUp = posNew + (dirNew.CrossProduct(Vector3d.ZAxis).GetNormal() * height);  
            Point3d posTran = mat * posNew;
            Point3d posNorthTran = mat * posNorth;
            Point3d posUpTran = mat * posUp;
            // The direction is left unnormalized; its length equals the transformed width. Width
            // and height are measured after the transform, so a matrix that scales by 2 turns a
            // width of 8 into 16.
            Vector3d dirRes = posNorthTran - posTran;

            double widthValTran = (posNorthTran.DistanceTo(posTran));
            double heightValTran = (posUpTran.DistanceTo(posTran));

            TextInfo textInfo = new TextInfo(posTran, dirRes, widthValTran, heightValTran, content);
            return textInfo;
        }

        /// <summary>
        /// 线段 添加到 环中后 的 线段是否都取过了 （until 87b1b52c94d70fef380b9c100c3b1ab0fe0608c9）is the line segment add to the vertices1
        /// </summary>
        /// <param name="eachUsed"></param>
        private static bool HasUsedAll(List<bool> eachUsed)
        {
            // An empty list returns true, so both loop builders return at once when given no
            // segments.
            bool result = true;
            for (int i = 0; i < eachUsed.Count; i++)
            {
                if (!eachUsed[i])
                {
                    result = false;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// 获取 线段集合 的 所有顶点 集合 （until 87b1b52c94d70fef380b9c100c3b1ab0fe0608c9）calculate the vertices from the line segments
        /// </summary>
        /// <param name="lineSegs_Scatter"></param>
        /// <returns></returns>
        public static List<List<Point3d>> GetVertices_Loops_FromScatter(List<LineSegment3d> lineSegs_Scatter)
        {
            // There is one used flag per input segment. Once set, a segment is never reconsidered,
            // even if its chain is later thrown away.
            List<bool> eachUsed = new List<bool>();
            for (int i = 0; i < lineSegs_Scatter.Count; i++)
            {
                eachUsed.Add(false);
            }

            List<List<Point3d>> result = new List<List<Point3d>>();
            List<Point3d> points = new List<Point3d>();
            // Each pass scans all unused segments once. A pass either extends the current chain
            // or, when nothing attaches, closes it off. This guarantees progress until every flag
            // is set.
            while (!HasUsedAll(eachUsed))
            {
                bool addOne = false;
                int secondIndex = -1;
                for (int i = 0; i < lineSegs_Scatter.Count; i++)
                {
                    if (!eachUsed[i])
                    {
                        // Only X and Y are used for matching. Every vertex stored in a loop has Z
                        // = 0.
                        Point3d pointThis0_2d = new Point3d(lineSegs_Scatter[i].StartPoint.X, lineSegs_Scatter[i].StartPoint.Y, 0);
                        Point3d pointThis1_2d = new Point3d(lineSegs_Scatter[i].EndPoint.X, lineSegs_Scatter[i].EndPoint.Y, 0);
                        if (points.Count == 0)
                        {
                            // A new chain is not started from a segment that a longer unused
                            // segment overlaps from a shared vertex. The skipped index is
                            // remembered in secondIndex as a fallback seed.
                            if (!HasNotUsed_LineSeg_LongOverlap(lineSegs_Scatter, eachUsed, i))
                            {
                                points.Add(pointThis0_2d);
                                points.Add(pointThis1_2d);
                                eachUsed[i] = true;
                                addOne = true;
                            }
                            else
                            {
                                secondIndex = i;
                            }
                        }
                        else
                        {
                            Point3d pointStart = points[0];
                            Point3d pointEnd = points[points.Count - 1];
                            Point3d pointStartNext = Point3d.Origin;
                            Point3d pointEndPrev = Point3d.Origin;
                            if (points.Count >= 2)
                            {
                                pointStartNext = points[1];
                                pointEndPrev = points[points.Count - 2];
                            }

                            // A segment attaches at the chain's end or start when one of its
                            // endpoints lies within 2 of that end. The other endpoint becomes the
                            // new end vertex.
                            if (ArePointsApproEqual(pointThis0_2d, pointEnd, mSamePoint_NearDis_MaxDisLim))
                            {
                                // HasSameVertexAndDir with the neighbouring chain vertex rejects a
                                // segment that runs back along the last edge. Example: with chain
                                // (0,0)→(10,0), the candidate (10,0)→(4,0) points the same way as
                                // (10,0)→(0,0) and is skipped.
                                if (!HasSameVertexAndDir(pointThis0_2d, pointThis1_2d, pointEnd, pointEndPrev) && !HasNotUsed_LineSeg_LongOverlap(lineSegs_Scatter, eachUsed, i))
                                {
                                    points.Add(pointThis1_2d);
                                    eachUsed[i] = true;
                                    addOne = true;
                                }
                            }
                            else if (ArePointsApproEqual(pointThis1_2d, pointEnd, mSamePoint_NearDis_MaxDisLim))
                            {
                                if (!HasSameVertexAndDir(pointThis1_2d, pointThis0_2d, pointEnd, pointEndPrev) && !HasNotUsed_LineSeg_LongOverlap(lineSegs_Scatter, eachUsed, i))
                                {
                                    points.Add(pointThis0_2d);
                                    eachUsed[i] = true;
                                    addOne = true;
                                }
                            }
                            else if (ArePointsApproEqual(pointThis0_2d, pointStart, mSamePoint_NearDis_MaxDisLim))//在环的前端加 顶点
                            {
                                if (!HasSameVertexAndDir(pointThis0_2d, pointThis1_2d, pointStart, pointStartNext) && !HasNotUsed_LineSeg_LongOverlap(lineSegs_Scatter, eachUsed, i))
                                {
                                    SupportUniversal.Insert2ListHead(ref points, pointThis1_2d);
                                    eachUsed[i] = true;
                                    addOne = true;
                                }
                            }
                            else if (ArePointsApproEqual(pointThis1_2d, pointStart, mSamePoint_NearDis_MaxDisLim))//在环的前端加 顶点
                            {
                                if (!HasSameVertexAndDir(pointThis1_2d, pointThis0_2d, pointStart, pointStartNext) && !HasNotUsed_LineSeg_LongOverlap(lineSegs_Scatter, eachUsed, i))
                                {
                                    SupportUniversal.Insert2ListHead(ref points, pointThis0_2d);
                                    eachUsed[i] = true;
                                    addOne = true;
                                }
                            }
                        }
                        // Once the chain's two ends come within 2 of each other, the scan stops so
                        // the loop can be stored before anything else attaches. A seed shorter
                        // than 2 closes immediately and becomes a loop of its own.
                        if (points.Count > 0)
                        {
                            if (ArePointsApproEqual(points[0], points[points.Count - 1], mSamePoint_NearDis_MaxDisLim))
                            {
                                break;
                            }
                        }
                    }
                }
                // If no seed was taken because every candidate had a longer overlap, the last
                // skipped segment seeds the chain anyway.
                if (points.Count == 0 && secondIndex != -1)
                {
                    if (eachUsed[secondIndex] == false)
                    {
                        Point3d pointThis0_2d = new Point3d(lineSegs_Scatter[secondIndex].StartPoint.X, lineSegs_Scatter[secondIndex].StartPoint.Y, 0);
                        Point3d pointThis1_2d = new Point3d(lineSegs_Scatter[secondIndex].EndPoint.X, lineSegs_Scatter[secondIndex].EndPoint.Y, 0);
                        points.Add(pointThis0_2d);
                        points.Add(pointThis1_2d);
                        eachUsed[secondIndex] = true;
                        addOne = true;
                    }
                }
                if (points.Count > 0)
                {
                    if (addOne)
                    {
                        // A closed chain gets an exact copy of its first point appended when its
                        // last point is only near it. This lets CalcPolyArea and
                        // ConvertPoly2Clockwise treat it as a closed list.
                        if (ArePointsApproEqual(points[0], points[points.Count - 1], mSamePoint_NearDis_MaxDisLim))
                        {
                            if (points[0] != points[points.Count - 1])
                            {
                                points.Add(new Point3d(points[0].X, points[0].Y, 0));
                            }
                            result.Add(points);
                            points = new List<Point3d>();
                        }
                    }
                    else
                    {
                        // When a pass attaches nothing, the open chain is still stored and closed
                        // by repeating its first point. Every chain therefore ends up as a loop,
                        // whatever the size of its gap.
                        if (points[0] != points[points.Count - 1])
                        {
                            points.Add(new Point3d(points[0].X, points[0].Y, 0));
                        }
                        result.Add(points);
                        points = new List<Point3d>();
                    }
                }
            }
            // A chain still open after every segment is used is closed the same way and stored.
            if (points.Count > 0)
            {
                if (points[0] != points[points.Count - 1])
                {
                    points.Add(new Point3d(points[0].X, points[0].Y, 0));
                }
                result.Add(points);
                points = new List<Point3d>();
            }
            return result;
        }

        /// <summary>
        /// 获取 线段环集合 （until 87b1b52c94d70fef380b9c100c3b1ab0fe0608c9）calculate the vertices loops from the line segments
        /// </summary>
        /// <param name="lineSegs_Scatter"></param>
        /// <returns></returns>
        public static List<List<LineSegment3d>> GetLineSegs_Loops_FromScatter(List<LineSegment3d> lineSegs_Scatter)
        {
            List<bool> eachUsed = new List<bool>();
            for (int i = 0; i < lineSegs_Scatter.Count; i++)
            {
                eachUsed.Add(false);
            }
            // Loops hold the input segments unchanged, with their original orientation and Z. Only
            // the matching uses flattened endpoints.
            List<List<LineSegment3d>> lineSegsLoops = new List<List<LineSegment3d>>();
            List<LineSegment3d> lineSegs1D = new List<LineSegment3d>();
            // The chain ends start at opposite extreme points whose distance overflows to
            // infinity, so an empty chain never looks closed.
            Point3d pointSerialStart = new Point3d(double.MinValue, double.MinValue, double.MinValue);
            Point3d pointSerialEnd = new Point3d(double.MaxValue, double.MaxValue, double.MaxValue);
            while (!HasUsedAll(eachUsed))
            {
                bool addOne = false;
                for (int i = 0; i < lineSegs_Scatter.Count; i++)
                {
                    if (eachUsed[i] == false)
                    {
                        Point3d pointThis0_2d = new Point3d(lineSegs_Scatter[i].StartPoint.X, lineSegs_Scatter[i].StartPoint.Y, 0);
                        Point3d pointThis1_2d = new Point3d(lineSegs_Scatter[i].EndPoint.X, lineSegs_Scatter[i].EndPoint.Y, 0);
                        // The first unused segment always seeds the chain. Unlike
                        // GetVertices_Loops_FromScatter, there are no overlap or backtracking
                        // checks here.
                        if (lineSegs1D.Count == 0)
                        {
                            lineSegs1D.Add(lineSegs_Scatter[i]);
                            eachUsed[i] = true;
                            addOne = true;
                            pointSerialStart = pointThis0_2d;
                            pointSerialEnd = pointThis1_2d;
                        }
                        else
                        {
                            // pointSerialStart and pointSerialEnd are the chain's two free ends. A
                            // matching segment extends whichever end it touches, and its far
                            // endpoint becomes that free end.
                            if (ArePointsApproEqual(pointSerialStart, pointThis0_2d, mSamePoint_NearDis_MaxDisLim))
                            {
                                lineSegs1D.Add(lineSegs_Scatter[i]);
                                eachUsed[i] = true;
                                addOne = true;
                                pointSerialStart = pointThis1_2d;
                            }
                            else if (ArePointsApproEqual(pointSerialStart, pointThis1_2d, mSamePoint_NearDis_MaxDisLim))
                            {
                                lineSegs1D.Add(lineSegs_Scatter[i]);
                                eachUsed[i] = true;
                                addOne = true;
                                pointSerialStart = pointThis0_2d;
                            }
                            else if (ArePointsApproEqual(pointSerialEnd, pointThis0_2d, mSamePoint_NearDis_MaxDisLim))
                            {
                                lineSegs1D.Add(lineSegs_Scatter[i]);
                                eachUsed[i] = true;
                                addOne = true;
                                pointSerialEnd = pointThis1_2d;
                            }
                            else if (ArePointsApproEqual(pointSerialEnd, pointThis1_2d, mSamePoint_NearDis_MaxDisLim))
                            {
                                lineSegs1D.Add(lineSegs_Scatter[i]);
                                eachUsed[i] = true;
                                addOne = true;
                                pointSerialEnd = pointThis0_2d;
                            }
                        }
                        // The scan stops as soon as the free ends meet within 2, so no further
                        // segment is added to a finished loop.
                        if (ArePointsApproEqual(pointSerialStart, pointSerialEnd, mSamePoint_NearDis_MaxDisLim))
                        {
                            break;
                        }
                    }
                }
                // A pass that closed the chain stores it and resets the ends to the sentinels. A
                // pass that added something without closing keeps the chain for the next pass.
                if (addOne)
                {
                    if (ArePointsApproEqual(pointSerialStart, pointSerialEnd, mSamePoint_NearDis_MaxDisLim))
                    {
                        lineSegsLoops.Add(lineSegs1D);
                        lineSegs1D = new List<LineSegment3d>();
                        pointSerialStart = new Point3d(double.MinValue, double.MinValue, double.MinValue);
                        pointSerialEnd = new Point3d(double.MaxValue, double.MaxValue, double.MaxValue);
                    }
                }
                else
                {
                    // When nothing attaches, the chain is kept only if it is closed or nearly
                    // closed, that is with a gap under 1/300 of its length. Otherwise it is
                    // discarded, and its segments stay marked as used. Example: a chain totalling
                    // 3000 with a gap of 5 is kept; a gap of 12 drops it.
                    if (ArePointsApproEqual(pointSerialStart, pointSerialEnd, mSamePoint_NearDis_MaxDisLim))
                    {
                        lineSegsLoops.Add(lineSegs1D);
                    }
                    else
                    {
                        if (SerialLineSegsMaybeClosed(lineSegs1D, pointSerialStart, pointSerialEnd))
                        {
                            lineSegsLoops.Add(lineSegs1D);
                        }
                    }
                    lineSegs1D = new List<LineSegment3d>();
                    pointSerialStart = new Point3d(double.MinValue, double.MinValue, double.MinValue);
                    pointSerialEnd = new Point3d(double.MaxValue, double.MaxValue, double.MaxValue);
                }
            }

            // A chain left over after the loop follows the same rule: it is kept only when nearly
            // closed.
            if (lineSegs1D.Count > 0 && SerialLineSegsMaybeClosed(lineSegs1D, pointSerialStart, pointSerialEnd))
            {
                lineSegsLoops.Add(lineSegs1D);
            }
            return lineSegsLoops;
        }
        /// <summary>
        /// This is the tolerance passed to IsParallelTo in AreLineSegsParallel. As a public static
        /// mutable field, any caller can change it for all later calls.
        /// </summary>
        public static Tolerance mParOffset = new Tolerance(0.5, 1);
        /// <summary>
        /// This is the exclusive upper limit on the averaged endpoint distance in
        /// IsLineSegClose2Line, in drawing units.
        /// </summary>
        public static double mDisOffset = 600;
        /// <summary>
        /// This limit is used by HasSameVertexAndDir, IsPolyClosed, ConvertPoly2LineSegs_Loop and
        /// both loop builders.
        /// </summary>
        public static double mSamePoint_NearDis_MaxDisLim = 2;//最近的两点距离，在此最大阈值之下认为是近似相等的点,2mm 实测小于各种情况的阈值（400处以内的杯子桌子门窗结果大于2mm，300处风机盘管结果大于2mm）
        public static double mPointOnLineSeg_NearDis_MaxDisLim = 2;//长线对单个点的最大判断阈值,2mm 实测小于各种情况的阈值（400处以内的杯子桌子门窗结果大于2mm，300处风机盘管结果大于2mm）
        /// <summary>
        /// These are unit-length segments from the origin along X and Y.
        /// </summary>
        public static LineSegment3d mXAxis = new LineSegment3d(new Point3d(0, 0, 0), new Point3d(1, 0, 0));
        public static LineSegment3d mYAxis = new LineSegment3d(new Point3d(0, 0, 0), new Point3d(0, 1, 0));
        public static Tolerance mLineSegPar_MostTolPar_MaxTolParLim = new Tolerance(0.05, 1);//线段之间（之间取-X轴夹角 除以 2）的平行最大阈值
    }

}
