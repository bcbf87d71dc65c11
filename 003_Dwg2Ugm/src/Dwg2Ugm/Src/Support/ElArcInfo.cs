/*
 * Carries one elliptical arc as public fields: centre, axis lengths, endpoints, start and end
 * angles and a tilt angle, all set by the constructor without checks.
 */
using Gssoft.Gscad.Geometry;
using System.Collections.Generic;

namespace Dwg2Ugm.Src.Support
{
    public class ElArcInfo
    {
        public ElArcInfo(Point3d _center, List<double> _axesLength, Point3d _start, Point3d _end, double _startAngle, double _endAngle, double _tiltAngle)
        {
            mCenter = _center;
            // The list reference is stored, not copied, so later changes by the caller show up in
            // mAxesLength.
            mAxesLength = _axesLength;
            mStart = _start;
            mEnd = _end;
            mStartAngle = _startAngle;
            mEndAngle = _endAngle;
            mTiltAngle = _tiltAngle;
        }
        

        #region Public Param

        public Point3d mCenter;
        public List<double> mAxesLength;
        public Point3d mStart;
        public Point3d mEnd;
        public double mStartAngle;
        public double mEndAngle;
        public double mTiltAngle;

        #endregion Public Param
    }
}
