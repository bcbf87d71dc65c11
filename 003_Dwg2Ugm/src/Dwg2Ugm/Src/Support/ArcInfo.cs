/*
 * Carries one arc as public mutable fields: start and end angles, its two endpoints and one point
 * on the arc, all set by the constructor without checks.
 */
using Gssoft.Gscad.Geometry;

namespace Dwg2Ugm.Src.Support
{
    public class ArcInfo
    {
        public ArcInfo(double _startAngle, double _endAngle, Point3d _start, Point3d _end, Point3d _onArc)
        {
            mStartAngle = _startAngle;
            mEndAngle = _endAngle;
            mStart = _start;
            mEnd = _end;
            mOnArc = _onArc;
        }

        #region Public Param

        public double mStartAngle;
        public double mEndAngle;
        public Point3d mStart;
        public Point3d mEnd;
        public Point3d mOnArc;

        #endregion Public Param
    }
}
