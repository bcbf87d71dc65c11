/*
 * Represents a north arrow made of a circle, a text and a line segment. It turns the segment into
 * the arrow's angles against the X and Y axes and compares two arrows within distance and radius
 * tolerances.
 */
using System;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;
using Dwg2Ugm.Src.Support;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// 指北针类
    /// </summary>
    public class ResolverCompass
    {
        public Circle mCircle;
        public SimpleText mText;
        public LineSegment3d mLineSeg;
        public ResolverCompass(Circle _circle, SimpleText _text, LineSegment3d _lineSeg)
        {
            mCircle = _circle;
            mText = _text;
            mLineSeg = _lineSeg;
        }

        /// <summary>
        /// 计算指北针的指向角度
        /// </summary>
        /// <returns>
        /// Item1: 指北针与XOY面的X轴夹角
        /// Item2：指北针与XOY面的Y轴夹角
        /// </returns>
        public (double, double) CalcCompDirAngle()
        {
            // The arrow points toward the segment end nearer the text. If the start is farther
            // from the text the vector runs from start to end; otherwise, ties included, from end
            // to start.
            Vector3d vecDir = Vector3d.ZAxis;
            if (mText.mLoc.DistanceTo(mLineSeg.StartPoint) > mText.mLoc.DistanceTo(mLineSeg.EndPoint))
            {
                vecDir = mLineSeg.EndPoint - mLineSeg.StartPoint;
            }
            else
            {
                vecDir = mLineSeg.StartPoint - mLineSeg.EndPoint;
            }

            // The defaults (90, 0) are returned only when the vector compares equal to the Z unit
            // vector.
            double angleResult1 = 90.0;
            double angleResult2 = 0.0;
            if (vecDir != Vector3d.ZAxis)
            {
                // GetAngleTo gives an unsigned angle, converted to 0–180 degrees, and the sign
                // fixes below extend it. For example, (1, 1) gives 45 and -45, and (-1, -1) gives
                // 225 and 135.
                angleResult1 = vecDir.GetAngleTo(Vector3d.XAxis) / Math.PI * 180;//（0-180)
                angleResult2 = vecDir.GetAngleTo(Vector3d.YAxis) / Math.PI * 180;
                if (vecDir.Y < 0)
                {
                    // Below the X axis the X angle becomes 180–360, so it is measured
                    // counterclockwise over the full turn.
                    angleResult1 = 360 - angleResult1;
                }
                if (vecDir.X > 0)
                {
                    // The Y angle is positive toward negative X and negative toward positive X.
                    angleResult2 = -angleResult2;
                }
            }
            return (angleResult1, angleResult2);
        }

        /// <summary>
        /// 检查指北针（圆形体）是否相同
        /// </summary>
        /// <param name="first"></param>
        /// <param name="second"></param>
        /// <param name="samePoint_NearDis_MaxDisLim"></param>
        /// <param name="sameCircle_SmallRadDiff_MaxRadDiffLim"></param>
        /// <returns></returns>
        public static bool AreCompassesEqual(ResolverCompass first, ResolverCompass second, double samePoint_NearDis_MaxDisLim, double sameCircle_SmallRadDiff_MaxRadDiffLim)
        {
            // A null argument gives false.
            bool result = false;
            if (first != null && second != null)
            {
                // The circle center, radius, text string and text position must all match; after
                // that the segment may match in either direction.
                if (SupportGeoSpace.ArePointsApproEqual(first.mCircle.Center, second.mCircle.Center, samePoint_NearDis_MaxDisLim) &&
                    Math.Abs(first.mCircle.Radius - second.mCircle.Radius) < sameCircle_SmallRadDiff_MaxRadDiffLim && first.mText.mContent == second.mText.mContent && SupportGeoSpace.ArePointsApproEqual(first.mText.mLoc, second.mText.mLoc, samePoint_NearDis_MaxDisLim))
                {
                    if (SupportGeoSpace.ArePointsApproEqual(first.mLineSeg.StartPoint, second.mLineSeg.StartPoint, samePoint_NearDis_MaxDisLim) && SupportGeoSpace.ArePointsApproEqual(first.mLineSeg.EndPoint, second.mLineSeg.EndPoint, samePoint_NearDis_MaxDisLim))
                    {
                        result = true;
                    }
                    else if (SupportGeoSpace.ArePointsApproEqual(first.mLineSeg.StartPoint, second.mLineSeg.EndPoint, samePoint_NearDis_MaxDisLim) && SupportGeoSpace.ArePointsApproEqual(first.mLineSeg.EndPoint, second.mLineSeg.StartPoint, samePoint_NearDis_MaxDisLim))
                    {
                        result = true;
                    }
                }

            }
            return result;
        }
    }
}
