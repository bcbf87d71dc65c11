/*
 * Axis-aligned box stored as a min and a max corner. Each constructor creates its own Point
 * objects, the copying ones from the source's X, Y and Z, so a box shares no Point instance with
 * its arguments.
 */
namespace Dwg2Ugm.Src.OperateUgm
{
    public class BBox
    {
        public Point mMin;
        public Point mMax;

        public BBox()
        {
            mMin = new Point();
            mMax = new Point();
        }

        public BBox(Point _min, Point _max)
        {
            mMin = new Point(_min.mX, _min.mY, _min.mZ);
            mMax = new Point(_max.mX, _max.mY, _max.mZ);
        }

        public BBox(BBox _bBox)
        {
            mMin = new Point(_bBox.mMin.mX, _bBox.mMin.mY, _bBox.mMin.mZ);
            mMax = new Point(_bBox.mMax.mX, _bBox.mMax.mY, _bBox.mMax.mZ);
        }
    }
}
