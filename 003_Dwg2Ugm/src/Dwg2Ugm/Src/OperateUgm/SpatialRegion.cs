/*
 * Holds a region id, two vertex lists and a box derived from the second list. The constructor
 * fills its own Point lists from the inputs and leaves mModStations4Merge empty.
 */
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using Point = Dwg2Ugm.Src.OperateUgm.Point;

namespace Dwg2Ugm.Src.OperateUgm
{
    /// <summary>
    /// 定义一个(单张图）的空间区域对象
    /// </summary>
    public class SpatialRegion
    {
        public string mSpReId;
        public List<Point> mVertices;
        public List<Point> mVerticesTrans;
        public BBox mBBoxTrans;

        public List<JObject> mModStations4Merge;

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="_spReId"></param>
        /// <param name="_vertices"></param>
        /// <param name="_verticesTrans"></param>
        public SpatialRegion(string _spReId, List<Point> _vertices, List<Point> _verticesTrans)
        {
            mSpReId = _spReId;
            mVertices = new List<Point>();
            mVerticesTrans = new List<Point>();
            mModStations4Merge = new List<JObject>();
            for (int i = 0; i < _vertices.Count; i++)
            {
                mVertices.Add(new Point(_vertices[i]));
            }

            for (int i = 0; i < _verticesTrans.Count; i++)
            {
                mVerticesTrans.Add(new Point(_verticesTrans[i]));
            }

            // The box is shrunk by 100 on every side, so an X extent of 0..1000 becomes 100..900.
            // Extents under 200 leave min above max, and an empty _verticesTrans gives a null box
            // that throws on the next line.
            var bLLdBbox = GeometrySupporter.CalcBBoxFromPoints(mVerticesTrans);
            Point _min = new Point(bLLdBbox.mMin.mX + 100, bLLdBbox.mMin.mY + 100, 0);
            Point _max = new Point(bLLdBbox.mMax.mX - 100, bLLdBbox.mMax.mY - 100, 0);
            mBBoxTrans = new BBox(_min, _max);
        }
    }
}
