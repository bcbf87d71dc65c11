/*
 * Static 2D helpers that read only X and Y of Point. IsPointWithinPolyline first rejects points
 * outside the vertices' extent, then casts a ray toward +X and counts crossings, with the Y-range
 * tests, the 0.001-tolerance equality, CalcPointXOnLine and OnTheSameSide sorting edges, touches
 * and vertices lying on the ray. The box helpers all build through CalcBBoxFromPoints, which sets
 * Z to 0, and RectsHaveIntersection compares two boxes by their corners.
 */
using System;
using System.Collections.Generic;

namespace Dwg2Ugm.Src.OperateUgm
{
    public class GeometrySupporter
    {
        /// <summary>
        /// Returns true when the point lies on an edge within 0.001 or the crossing count is odd,
        /// and false when it is outside the extent or the count is even. With two vertices, any
        /// point in their extent counts as inside. For the square (0,0),(0,10),(10,10),(10,0) and
        /// the point (5,5), only the edge at X=10 lies to the right, giving one crossing and true.
        /// </summary>
        public static bool IsPointWithinPolyline(Point point, List<Point> vertices)
        {
            double minX = double.MaxValue;
            double minY = double.MaxValue;
            double maxX = double.MinValue;
            double maxY = double.MinValue;
            bool ret;

            for(int i = 0; i < vertices.Count; i++)
            {
                if (vertices[i].mX > maxX) maxX = vertices[i].mX;
                if (vertices[i].mX < minX) minX = vertices[i].mX;
                if (vertices[i].mY > maxY) maxY = vertices[i].mY;
                if (vertices[i].mY < minY) minY = vertices[i].mY;
            }

            // Stays true for a single vertex, which passes the range test only when the point
            // equals it exactly; with no vertices the extremes never move, so the range test
            // fails.
            ret = true;
            if(point.mX >= minX && point.mX <= maxX && point.mY >= minY && point.mY <= maxY)
            {
                if(vertices.Count == 2)
                {
                    ret = true;
                }
                else if(vertices.Count > 2)
                {
                    // Starting from the final vertex makes the first edge the closing edge into
                    // vertices[0]; edges whose ends match within tolerance, such as an explicit
                    // closing vertex, are skipped.
                    Point lastPoint = vertices[vertices.Count - 1];
                    int intersectCount = 0;
                    // Start of the latest non-horizontal edge that ended on the ray's Y; it
                    // decides whether the ray passes through that vertex or only touches it.
                    Point specialLastPoint = null;

                    for (int i = 0; i < vertices.Count; i++)
                    {
                        Point p = vertices[i];

                        if (!IsEqualTo(lastPoint, p))
                        {
                            // Counts only crossings strictly between the edge's Y ends; ends lying
                            // exactly on the ray are left to the vertex checks below.
                            if (Between2PointY(lastPoint.mY, p.mY, point.mY) && (point.mX < CalcPointXOnLine(lastPoint, p, point.mY)))
                            {
                                intersectCount++;
                            }

                            // Horizontal edges test X against their span widened by 0.001, and
                            // other edges compare X with the edge's X at the point's Y.
                            if (Between2PointYIncludeEndPoint(lastPoint.mY, p.mY, point.mY) &&
                                (IsEqualTo(lastPoint.mY, p.mY)
                                    ? (point.mX > Math.Min(lastPoint.mX, p.mX) - 0.001 && point.mX < Math.Max(lastPoint.mX, p.mX) + 0.001)
                                    : IsEqualTo(point.mX, CalcPointXOnLine(lastPoint, p, point.mY))))
                            {
                                return true;
                            }

                            // A non-horizontal edge reaches a vertex on the ray right of the
                            // point: count it once and remember where the edge came from.
                            if (IsEqualTo(point.mY, p.mY) && (point.mX < p.mX) &&
                                (lastPoint.mY != p.mY))
                            {
                                intersectCount++;
                                specialLastPoint = new Point(lastPoint);
                            }

                            // If the path turns back to the side it came from, the ray only
                            // touches the vertex, and this second count keeps the parity
                            // unchanged.
                            if (IsEqualTo(point.mY, lastPoint.mY) &&
                                (point.mX < lastPoint.mX) &&
                                OnTheSameSide(specialLastPoint, lastPoint, p))
                            {
                                intersectCount++;
                            }
                        }

                        lastPoint = p;
                    }

                    // The touch at the last vertex is paired with the first distinct vertex after it.
                    int nextIndex = 0;
                    // Capped at Count-1, so the index stays valid even when every vertex matches
                    // the final one.
                    while (nextIndex < vertices.Count - 1 && IsEqualTo(lastPoint, vertices[nextIndex]))
                    {
                        nextIndex++;
                    }

                    // The loop tested the final vertex only in its first pass, before
                    // specialLastPoint could describe the edge into it.
                    if (IsEqualTo(point.mY, lastPoint.mY) &&
                        (point.mX < lastPoint.mX) &&
                        OnTheSameSide(specialLastPoint, lastPoint, vertices[nextIndex]))
                    {
                        intersectCount++;
                    }

                    if((intersectCount % 2) == 0)
                    {
                        ret = false;
                    }
                    else
                    {
                        ret = true;
                    }
                }
            }
            else
            {
                ret = false;
            }

            return ret;
        }

        /// <summary>
        /// Also true within 0.001 of either end, so a horizontal edge matches at its own Y.
        /// </summary>
        public static bool Between2PointYIncludeEndPoint(double pointY1, double pointY2, double pointY)
        {
            bool ret = false;

            if (Between2PointY(pointY1, pointY2, pointY) ||
                GeometrySupporter.IsEqualTo(pointY, pointY1) ||
                GeometrySupporter.IsEqualTo(pointY, pointY2))
            {
                ret = true;
            }
            else
            {
                ret = false;
            }

            return ret;
        }

        /// <summary>
        /// Equal ends always give false, which keeps CalcPointXOnLine from dividing by zero in the
        /// crossing test.
        /// </summary>
        public static bool Between2PointY(double pointY1, double pointY2, double pointY)
        {
            bool ret = false;

            if (pointY1 != pointY2)
            {
                if ((pointY < pointY1 && pointY > pointY2) || (pointY > pointY1 && pointY < pointY2))
                {
                    ret = true;
                }
                else
                {
                    ret = false;
                }
            }
            else
            {
                ret = false;
            }

            return ret;
        }

        /// <summary>
        /// Absolute tolerance: 2.0 and 2.0005 are equal, 2.0 and 2.01 are not.
        /// </summary>
        public static bool IsEqualTo(double double1, double double2)
        {
            if (Math.Abs(double1 - double2) < 0.001)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public static bool IsEqualTo(Point point1, Point point2)
        {
            bool ret = false;

            if (IsEqualTo(point1.mX, point2.mX) && IsEqualTo(point1.mY, point2.mY))
            {
                ret = true;
            }
            else
            {
                ret = false;
            }

            return ret;
        }

        /// <summary>
        /// X where the line through both points reaches pointY; from (0,0) to (10,10) at Y 4 gives
        /// (4-10)*(0-10)/(0-10)+10 = 4.
        /// </summary>
        public static double CalcPointXOnLine(Point fromPoint, Point toPoint, double pointY)
        {
            double pointX;

            pointX = (pointY - toPoint.mY) * (fromPoint.mX - toPoint.mX) / (fromPoint.mY - toPoint.mY) + toPoint.mX;

            return pointX;
        }

        /// <summary>
        /// False if any point is null; otherwise true when lastPoint and toPoint are both strictly
        /// above or both strictly below fromPoint's Y.
        /// </summary>
        public static bool OnTheSameSide(Point lastPoint, Point fromPoint, Point toPoint)
        {
            bool ret = false;

            if (lastPoint != null && fromPoint != null && toPoint != null)
            {
                if ((lastPoint.mY > fromPoint.mY && toPoint.mY > fromPoint.mY) ||
                    (lastPoint.mY < fromPoint.mY && toPoint.mY < fromPoint.mY))
                {
                    ret = true;
                }
                else
                {
                    ret = false;
                }
            }

            return ret;
        }

        /// <summary>
        /// Returns a closed five-point rectangle that starts and ends at the min corner. The lists
        /// together need at least one point, since an empty set yields a null box that is then
        /// dereferenced.
        /// </summary>
        public static List<Point> GetUnionBBoxContour(List<List<Point>> all)
        {
            List<Point> allPoints = new List<Point>();
            BBox bBox;
            List<Point> contour;

            for (int i = 0; i < all.Count; i++)
            {
                allPoints.AddRange(all[i]);
            }

            bBox = CalcBBoxFromPoints(allPoints);
            contour = new List<Point>();
            contour.Add(new Point(bBox.mMin.mX, bBox.mMin.mY, 0));
            contour.Add(new Point(bBox.mMin.mX, bBox.mMax.mY, 0));
            contour.Add(new Point(bBox.mMax.mX, bBox.mMax.mY, 0));
            contour.Add(new Point(bBox.mMax.mX, bBox.mMin.mY, 0));
            contour.Add(new Point(bBox.mMin.mX, bBox.mMin.mY, 0));

            return contour;
        }

        /// <summary>
        /// The four corners fed to CalcBBoxFromPoints give the X-Y union, and any Z of the inputs
        /// is dropped.
        /// </summary>
        public static BBox CalcBBoxUnionFromBBoxs(BBox _bBox1, BBox _bBox2)
        {
            List<Point> points = new List<Point>();
            points.Add(new Point(_bBox1.mMin));
            points.Add(new Point(_bBox1.mMax));
            points.Add(new Point(_bBox2.mMin));
            points.Add(new Point(_bBox2.mMax));
            BBox bBox = CalcBBoxFromPoints(points);

            return bBox;
        }

        /// <summary>
        /// Null for a null or empty list; otherwise the X and Y extremes with Z set to 0.
        /// </summary>
        public static BBox CalcBBoxFromPoints(List<Point> points)
        {
            // 因为混合坐标系的问题，目前仅能支持X-Y平面的包围盒
            BBox bBox = null;

            if (points != null)
            {
                double minX = double.MaxValue;
                double minY = double.MaxValue;
                double maxX = double.MinValue;
                double maxY = double.MinValue;

                for (int i = 0; i < points.Count; i++)
                {
                    if (minX > points[i].mX)
                    {
                        minX = points[i].mX;
                    }

                    if (minY > points[i].mY)
                    {
                        minY = points[i].mY;
                    }

                    if (maxX < points[i].mX)
                    {
                        maxX = points[i].mX;
                    }

                    if (maxY < points[i].mY)
                    {
                        maxY = points[i].mY;
                    }
                }

                if (points.Count > 0)
                {
                    bBox = new BBox(new Point(minX, minY, 0), new Point(maxX, maxY, 0));
                }
            }

            return bBox;
        }

        /// <summary>
        /// For example, min (0,2) and max (10,6) give (5,4).
        /// </summary>
        public static Dwg2Ugm.Src.OperateUgm.Point GetCenterOfBBox(BBox bBox)
        {
            Dwg2Ugm.Src.OperateUgm.Point center = null;

            if (bBox != null)
            {
                double commX = (bBox.mMin.mX + bBox.mMax.mX) / 2.0;
                double commY = (bBox.mMin.mY + bBox.mMax.mY) / 2.0;

                center = new Dwg2Ugm.Src.OperateUgm.Point(commX, commY, 0);
            }

            return center;
        }

        public static bool RectsHaveIntersection(BBox first, BBox second)
        {
            bool tmpRet = RectsHaveIntersection(first.mMin, first.mMax, second.mMin, second.mMax);

            return tmpRet;
        }

        /// <summary>
        /// The boxes intersect unless one lies wholly beyond the other on X or Y. The comparisons
        /// are strict, so boxes that share only an edge, such as max X 5 against min X 5, count as
        /// intersecting.
        /// </summary>
        public static bool RectsHaveIntersection(Point leftDown1, Point rightUp1, Point leftDown2, Point rightUp2)
        {
            bool ret = false;
            double firstLeftDownX = leftDown1.mX;
            double firstLeftDownY = leftDown1.mY;
            double firstRightUpX = rightUp1.mX;
            double firstRightUpY = rightUp1.mY;

            double secondLeftDownX = leftDown2.mX;
            double secondLeftDownY = leftDown2.mY;
            double secondRightUpX = rightUp2.mX;
            double secondRightUpY = rightUp2.mY;

            if (firstRightUpX < secondLeftDownX || firstLeftDownX > secondRightUpX || firstRightUpY < secondLeftDownY || firstLeftDownY > secondRightUpY)
            {
                ret = false;
            }
            else
            {
                ret = true;
            }

            return ret;
        }

    }
}
