namespace Dwg2Ugm.Src.OperateUgm
{
    /// <summary>
    /// A segment between two points; every constructor copies the given coordinates into new Point
    /// objects, so the caller's points are never shared.
    /// </summary>
    public class Line
    {
        public Point mStart;
        public Point mEnd;

        public Line()
        {
            mStart = new Point();
            mEnd = new Point();
        }

        public Line(Point _start, Point _end)
        {
            mStart = new Point(_start.mX, _start.mY, _start.mZ);
            mEnd = new Point(_end.mX, _end.mY, _end.mZ);
        }

        public Line(Line _line)
        {
            mStart = new Point(_line.mStart.mX, _line.mStart.mY, _line.mStart.mZ);
            mEnd = new Point(_line.mEnd.mX, _line.mEnd.mY, _line.mEnd.mZ);
        }
    }
}
