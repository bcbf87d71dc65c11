using Gssoft.Gscad.Geometry;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Dwg2Ugm.Src.Support
{
    public class SupportGeoPlane
    {
        #region Public Param

        // Offset from boundary
        public static double mBoundaryOffset = 1200;

        #endregion Public Param

        #region Public Method

        /*************************************************
        * Function Description: Convert list point 2d to point 3d
        * Function Call       : none
        * Called   by         : 
        * Other    Functions  : none
        * Input    Parameter  : points2d - List<Point2d>
        *            
        * Output   Parameter  : none
        * Return Value        : List<Point3d>
        **************************************************/
        public static List<Point3d> Convert2dTo3d(List<Point2d> points2d)
        {
            List<Point3d> points3d = new List<Point3d>();

            for (int i = 0; i < points2d.Count; i++)
            {
                points3d.Add(new Point3d(points2d[i].X, points2d[i].Y, 0.0));
            }

            return points3d;
        }

        /*************************************************
        * Function Description: List point 3D to point2d
        * Function Call       : none
        * Called   by         : 
        * Other    Functions  : none
        * Input    Parameter  : points3d - List<Point3d>
        *            
        * Output   Parameter  : none
        * Return Value        : List<Point2d>
        **************************************************/
        public static List<Point2d> Convert3dTo2d(List<Point3d> points3d)
        {
            List<Point2d> points2d = new List<Point2d>();

            for (int i = 0; i < points3d.Count; i++)
            {
                points2d.Add(new Point2d(points3d[i].X, points3d[i].Y));
            }

            return points2d;
        }

        /*************************************************
        * Function Description: Get poly from ldru
        * Function Call       : none
        * Called   by         : 
        * Other    Functions  : none
        * Input    Parameter  : ldru
        *            
        * Output   Parameter  : none
        * Return Value        : List<Point2d>
        **************************************************/
        public static List<Point2d> GetPolyFromLdru(List<Point2d> ldru)
        {
            List<Point2d> poly = new List<Point2d>();

            // Exactly two points are read as opposite corners in any order; any other count is
            // copied unchanged.
            if (ldru.Count == 2)
            {
                double xMin = 0.0;
                double yMin = 0.0;
                double xMax = 0.0;
                double yMax = 0.0;

                // Confirm LD&RU
                if (ldru[0].X < ldru[1].X)
                {
                    xMin = ldru[0].X;
                    xMax = ldru[1].X;
                }
                else
                {
                    xMin = ldru[1].X;
                    xMax = ldru[0].X;
                }

                if (ldru[0].Y < ldru[1].Y)
                {
                    yMin = ldru[0].Y;
                    yMax = ldru[1].Y;
                }
                else
                {
                    yMin = ldru[1].Y;
                    yMax = ldru[0].Y;
                }

                // Closed rectangle of five points, clockwise from the lower-left corner, ending
                // where it starts. Corners (5,1) and (2,4) give (2,1),(2,4),(5,4),(5,1),(2,1).
                poly.Add(new Point2d(xMin, yMin));
                poly.Add(new Point2d(xMin, yMax));
                poly.Add(new Point2d(xMax, yMax));
                poly.Add(new Point2d(xMax, yMin));
                poly.Add(new Point2d(xMin, yMin));
            }
            else
            {
                poly.AddRange(ldru);
            }

            return poly;
        }

        /*************************************************
         * Function Description: Trans poly
         * Function Call       : none
         * Called   by         : 
         * Other    Functions  : none
         * Input    Parameter  : poly-need to trans, matrix-trans matrix
         *            
         * Output   Parameter  : none
         * Return Value        : List<Point2d>
         **************************************************/
        public static List<Point2d> TransPoly(List<Point2d> poly, Matrix3d matrix)
        {
            List<Point2d> transPoly = new List<Point2d>();

            // A null poly gives an empty list rather than an exception.
            if (poly != null)
            {
                for (int i = 0; i < poly.Count; i++)
                {
                    // Z is set to 0 before the transform and dropped afterwards, so any Z part of
                    // the matrix result is lost.
                    Point3d testPoint = new Point3d(poly[i].X, poly[i].Y, 0.0);
                    Point3d checkPoint = matrix * testPoint;
                    transPoly.Add(new Point2d(checkPoint.X, checkPoint.Y));
                }
            }
            
            return transPoly;
        }

        /*************************************************
        * Function Description: Judge if the 2 polys are the same
        * Function Call       : none
        * Called   by         : 
        * Other    Functions  : none
        * Input    Parameter  : 
        *            
        * Output   Parameter  : none
        * Return Value        : true-the same,false-different
        **************************************************/
        public static bool ArePolysSame(List<Point2d> firstPoly, List<Point2d> secondPoly)
        {
            bool bSame = true;

            // Check if 2 polys are the same
            if (firstPoly != null && secondPoly != null && firstPoly.Count != 0 && firstPoly.Count == secondPoly.Count)
            {
                // Check every side
                for (int i = 0; i < firstPoly.Count; i++)
                {
                    // Each vertex pair must lie closer than 0.001.
                    if (firstPoly[i].GetDistanceTo(secondPoly[i]) >= 0.001)
                    {
                        bSame = false;
                        break;
                    }
                }
            }
            else
            {
                bSame = false;
            }

            return bSame;
        }

        /*************************************************
        * Function Description: Judge if point is inside or on poly
        * Function Call       : none
        * Called   by         : 
        * Other    Functions  : none
        * Input    Parameter  : point->check point, polyVer->poly vertice
        *            
        * Output   Parameter  : none
        * Return Value        : true-yes,false-no
        **************************************************/
        public static bool IsPointInsidePoly(Point2d point, List<Point2d> polyVer)
        {
            // With an empty polyVer the box stays inverted, so every point falls outside and false
            // is returned.
            double xMin = double.MaxValue;
            double yMin = double.MaxValue;
            double xMax = double.MinValue;
            double yMax = double.MinValue;
            bool bInside;

            // Bounding box of poly
            for (int i = 0; i < polyVer.Count; i++)
            {
                if (polyVer[i].X > xMax)
                {
                    xMax = polyVer[i].X;
                }
                if (polyVer[i].X < xMin)
                {
                    xMin = polyVer[i].X;
                }
                if (polyVer[i].Y > yMax)
                {
                    yMax = polyVer[i].Y;
                }
                if (polyVer[i].Y < yMin)
                {
                    yMin = polyVer[i].Y;
                }
            }

            bInside = true;
            // The bounding-box test rejects far points before the crossing count.
            if (point.X >= xMin && point.X <= xMax && point.Y >= yMin && point.Y <= yMax)
            {
                // A two-point poly is treated as its own bounding box, so any point inside that
                // box counts as inside.
                if (polyVer.Count == 2)
                {
                    bInside = true;
                }
                else if (polyVer.Count > 2)
                {
                    // Count crossings of ray from point to left side
                    int crossCount = 0;
                    // Starting from the last vertex closes the ring, so a poly given with or
                    // without a repeated end point gives the same edges.
                    Point2d prePoint = polyVer[polyVer.Count - 1];
                    for (int i = 0; i < polyVer.Count; i++)
                    {
                        Point2d curPoint = polyVer[i];
                        bool bSamePoint = SupportUniversal.IsEqualTo(prePoint.X, curPoint.X, 0.001)
                            && SupportUniversal.IsEqualTo(prePoint.Y, curPoint.Y, 0.001);

                        // Zero-length edges, such as a repeated closing vertex, are skipped.
                        if (!bSamePoint)
                        {
                            if (SupportUniversal.IsEqualTo(prePoint.Y, curPoint.Y, 0.001))
                            {
                                // Horizontal side
                                if (SupportUniversal.IsEqualTo(point.Y, prePoint.Y, 0.001))
                                {
                                    // A point on a horizontal edge, ends included, counts as
                                    // inside.
                                    if (IsValBetween2ValAno(point.X, prePoint.X, curPoint.X)
                                        || SupportUniversal.IsEqualTo(point.X, prePoint.X, 0.001)
                                        || SupportUniversal.IsEqualTo(point.X, curPoint.X, 0.001))
                                    {
                                        return true;
                                    }

                                    // A horizontal edge at the point's height adds no crossing;
                                    // the edges beside it decide the count.
                                }
                            }
                            else
                            {
                                // The edge is not horizontal here, so the divisor in CalcPointX is
                                // not zero.
                                double crossX = CalcPointX(point.Y, prePoint, curPoint);

                                // Point on side
                                if ((IsValBetween2ValAno(point.Y, prePoint.Y, curPoint.Y)
                                    || SupportUniversal.IsEqualTo(point.Y, prePoint.Y, 0.001)
                                    || SupportUniversal.IsEqualTo(point.Y, curPoint.Y, 0.001))
                                    && SupportUniversal.IsEqualTo(point.X, crossX, 0.001))
                                {
                                    return true;
                                }

                                // An edge counts when the point's height is strictly inside its Y
                                // range or equals its lower Y; its upper Y is left out.
                                if (IsValBetween2ValAno(point.Y, prePoint.Y, curPoint.Y)
                                    || SupportUniversal.IsEqualTo(point.Y, prePoint.Y < curPoint.Y ? prePoint.Y : curPoint.Y, 0.001))
                                {
                                    if (point.X < crossX)
                                    {
                                        crossCount++;
                                    }
                                }
                            }
                        }

                        prePoint = curPoint;
                    }

                    // Odd crossings mean inside, even mean outside.
                    if (crossCount % 2 == 0)
                    {
                        bInside = false;
                    }
                    else
                    {
                        bInside = true;
                    }
                }
                else
                {
                    // Fewer than three vertices with the point inside the box shows a message box
                    // and still returns true.
                    MessageBox.Show("Wrong poly count !", "Boundary Poly Error!");
                }
            }
            else
            {
                bInside = false;
            }

            return bInside;
        }

        /*************************************************
        * Function Description: Valuate if rect is Inside Poly
        * Function Call       : none
        * Called   by         : 
        * Other    Functions  : none
        * Input    Parameter  : polyVer->poly vertice
        *            
        * Output   Parameter  : none
        * Return Value        : true-yes,false-no
        **************************************************/
        public static bool IsRectInsidePoly(Point2d leftDown, Point2d rightUp, List<Point2d> polyVer)
        {
            bool bInside = false;
            Point2d P2 = new Point2d(leftDown.X, rightUp.Y);
            Point2d P3 = new Point2d(rightUp.X, leftDown.Y);

            // All rectangle 4 Points should in poly
            if (IsPointInsidePoly(leftDown, polyVer) && IsPointInsidePoly(rightUp, polyVer)
                && IsPointInsidePoly(P2, polyVer) && IsPointInsidePoly(P3, polyVer))
            {
                bInside = true;
            }
            else
            {
                bInside = false;
            }

            return bInside;
        }

        /// <summary>
        /// Judge if rect intersect with poly
        /// </summary>
        /// <param name="leftDown">corner left down</param>
        /// <param name="rightUp">corner right up</param>
        /// <param name="polyVer">poly vertice</param>
        /// <returns>true-yes,false-no</returns>
        public static bool IsRectIntersectWithPoly(Point2d leftDown, Point2d rightUp, List<Point2d> polyVer)
        {
            bool bIntersect = false;

            // Set check 4 points
            Point2d P2 = new Point2d(leftDown.X, rightUp.Y);
            Point2d P3 = new Point2d(rightUp.X, leftDown.Y);

            // one point is inside poly
            if (IsPointInsidePoly(leftDown, polyVer) || IsPointInsidePoly(rightUp, polyVer)
                || IsPointInsidePoly(P2, polyVer) || IsPointInsidePoly(P3, polyVer))
            {
                bIntersect = true;
            }
            else
            {
                // Second check: any poly vertex inside the rectangle, which catches a poly wholly
                // within the rectangle.
                for (int i = 0; i < polyVer.Count; i++)
                {
                    Point3d point3d = new Point3d(polyVer[i].X, polyVer[i].Y, 0);
                    Point3d minPoint3d = new Point3d(leftDown.X, leftDown.Y, 0);
                    Point3d maxPoint3d = new Point3d(rightUp.X, rightUp.Y, 0);
                    if (SupportGeoSpace.IsPointInsideRect(point3d, minPoint3d, maxPoint3d) == true)
                    {
                        bIntersect = true;
                        break;
                    }
                }
            }

            // Any side of poly intersects rect
            if (bIntersect == false)
            {
                // Third check: poly edges crossing the rectangle sides, for overlaps where no
                // corner of either lies inside the other.
                for (int i = 0; i < polyVer.Count - 1; i++)
                {
                    // Set check line seg
                    Point2d lineSegStart = polyVer[i];
                    Point2d lineSegEnd = polyVer[i + 1];

                    bIntersect = IsLineSegIntersectWithRect(lineSegStart, lineSegEnd, leftDown, rightUp);
                    if (bIntersect)
                    {
                        break;
                    }
                }

                // Loop end line
                if (bIntersect == false)
                {
                    // The closing edge is added only when first and last vertices differ exactly;
                    // a single-vertex poly gives a zero-length segment here.
                    if (polyVer[0] != polyVer[polyVer.Count - 1])
                    {
                        bIntersect = IsLineSegIntersectWithRect(polyVer[polyVer.Count - 1], polyVer[0], leftDown, rightUp);
                    }
                }
            }

            return bIntersect;
        }

        /*************************************************
        * Function Description: Judge if line seg is inside or intersect with approximattion boundary
        * Function Call       : none
        * Called   by         : 
        * Other    Functions  : none
        * Input    Parameter  : lineSegStart-start point,lineSegEnd-end point,leftDown-approximattion boundary,rightUp-approximattion boundary
        *            
        * Output   Parameter  : none
        * Return Value        : true-yes,false-no
        **************************************************/
        public static bool IsLineSegInsideOrIntersectWithApproBoundary(Point2d lineSegStart, Point2d lineSegEnd, Point2d leftDown, Point2d rightUp)
        {
            bool bInside = false;
            // The rectangle is grown by mBoundaryOffset on each side. With offset 1200, corners
            // (0,0) and (10,10) become (-1200,-1200) and (1210,1210).
            Point2d ld = new Point2d(leftDown.X - mBoundaryOffset, leftDown.Y - mBoundaryOffset);
            Point2d ru = new Point2d(rightUp.X + mBoundaryOffset, rightUp.Y + mBoundaryOffset);

            if (IsLineSegIntersectWithRect(lineSegStart, lineSegEnd, ld, ru))
            {
                bInside = true;
            }
            else
            {
                Point3d p1 = new Point3d(lineSegStart.X, lineSegStart.Y, 0);
                Point3d p2 = new Point3d(lineSegEnd.X, lineSegEnd.Y, 0);
                Point3d pLd = new Point3d(ld.X, ld.Y, 0);
                Point3d pRu = new Point3d(ru.X, ru.Y, 0);

                // A segment that touches no side can still lie wholly inside, so both ends are
                // tested.
                if (SupportGeoSpace.IsPointInsideRect(p1, pLd, pRu) || SupportGeoSpace.IsPointInsideRect(p2, pLd, pRu))
                {
                    bInside = true;
                }
                else
                {
                    bInside = false;
                }
            }

            return bInside;
        }

        /*************************************************
         * Function Description: Judge if line seg intersect with rect
         * Function Call       : none
         * Called   by         : 
         * Other    Functions  : none
         * Input    Parameter  : lineSegStart-start point,lineSegEnd-end point,leftDown-rect corner left down,rightUp-rect corner right up
         *            
         * Output   Parameter  : none
         * Return Value        : true-yes,false-no
         **************************************************/
        public static bool IsLineSegIntersectWithRect(Point2d lineSegStart, Point2d lineSegEnd, Point2d leftDown, Point2d rightUp)
        {
            bool bIntersect = false;
            Point2d P2 = new Point2d(leftDown.X, rightUp.Y);
            Point2d P3 = new Point2d(rightUp.X, leftDown.Y);
            // Only crossings with the four rectangle sides are tested; a segment wholly inside
            // returns false.
            LineSegment2d lineSeg = new LineSegment2d(lineSegStart, lineSegEnd);
            LineSegment2d lineSeg1 = new LineSegment2d(leftDown, P2);
            LineSegment2d lineSeg2 = new LineSegment2d(P3, rightUp);
            LineSegment2d lineSeg3 = new LineSegment2d(P2, rightUp);
            LineSegment2d lineSeg4 = new LineSegment2d(leftDown, P3);

            if (lineSeg.IntersectWith(lineSeg1) != null || lineSeg.IntersectWith(lineSeg2) != null ||
                        lineSeg.IntersectWith(lineSeg3) != null || lineSeg.IntersectWith(lineSeg4) != null)
            {
                bIntersect = true;
            }
            else
            {
                bIntersect = false;
            }

            return bIntersect;
        }

        #endregion Public Method

        #region Private Method

        // Judge if val is strictly between val1 and val2
        private static bool IsValBetween2ValAno(double val, double val1, double val2)
        {
            // The bounds may come in either order; equal values give false, ends being excluded.
            double upper = val1;
            double lower = val2;
            if (val1 < val2)
            {
                upper = val2;
                lower = val1;
            }

            bool bBetween = false;
            if (val < upper && val > lower)
            {
                bBetween = true;
            }
            else
            {
                bBetween = false;
            }

            return bBetween;
        }

        // Calculate X of the point with given Y on the line through fromPoint and toPoint
        private static double CalcPointX(double pointY, Point2d fromPoint, Point2d toPoint)
        {
            // Linear interpolation on the line; fromPoint.Y equal to toPoint.Y divides by zero.
            // From (0,0) to (4,2) at Y=1 gives X=2.
            double pointX = (pointY - toPoint.Y) * (fromPoint.X - toPoint.X) / (fromPoint.Y - toPoint.Y) + toPoint.X;
            return pointX;
        }

        #endregion Private Method
    }
}
