/*
 * An axis-aligned 2D box over points that reads only x and y, stored as separate fields plus min,
 * max and size arrays; XML uses it for the extent of its walls.
 */
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace scan_match.Data
{
    public class BoundingBox
    {
        public double minX;
        public double minY;
        public double maxX;
        public double maxY;

        public double[] min;
        public double[] max;
        public double[] size;

        /// <summary>
        /// Needs at least one point, because LINQ Max and Min throw InvalidOperationException on an
        /// empty sequence. Example: points (2,7) and (5,1) give min (2,1) and size (3,6).
        /// </summary>
        public BoundingBox(List<double[]> points)
        {
            var xList = points.Select(p => p[0]);
            var yList = points.Select(p => p[1]);
            maxX = xList.Max();
            minX = xList.Min();
            maxY = yList.Max();
            minY = yList.Min();
            min = new []{minX, minY};
            max = new []{maxX, maxY};
            size = new []{maxX - minX, maxY - minY};
        }

        /// <summary>
        /// The result covers both inputs because it is built from the smaller minimums and the
        /// larger maximums.
        /// </summary>
        public static BoundingBox Merge(BoundingBox b1, BoundingBox b2)
        {
            var min = new[] { System.Math.Min(b1.minX, b2.minX), System.Math.Min(b1.minY, b2.minY) };
            var max = new[] { System.Math.Max(b1.maxX, b2.maxX), System.Math.Max(b1.maxY, b2.maxY) };
            return new BoundingBox(new List<double[]> { min, max });
        }
    }
}
