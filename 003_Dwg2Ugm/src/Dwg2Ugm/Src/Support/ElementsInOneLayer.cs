/*
 * Holds per-layer element counts by kind plus a total, filled through the constructor.
 */
namespace Dwg2Ugm.Src.Support
{
    /// <summary>
    /// 如果转换错了，可以用这个数据结构来判断一下。
    /// </summary>
    public class ElementsInOneLayer
    {
        public int mArc;
        public int mCircle;
        public int mEllipse;
        public int mLine;
        public int mSolid;
        public int mText;
        /// <summary>
        /// Stored as given; nothing computes or checks it against the six counts.
        /// </summary>
        public int mAll;

        /// <summary>
        /// Arguments map to fields by position, so swapped counts go unnoticed.
        /// </summary>
        public ElementsInOneLayer(int _arc, int _circle, int _ellipse, int _line, int _solid, int _text, int _all)
        {
            this.mArc = _arc;
            this.mCircle = _circle;
            this.mEllipse = _ellipse;
            this.mLine = _line;
            this.mSolid = _solid;
            this.mText = _text;
            this.mAll = _all;
        }
    }
}
