/*
 * An immutable 2D wall segment from a CAD drawing; its length and midpoint are computed once in
 * the constructor from the stored start and end arrays.
 */
using System;
using Newtonsoft.Json;

namespace Dwg2Ugm.Src.WallTypeRecognize
{
    public class GeoLine
    {
        public readonly double[] start;
        public readonly double[] end;
        public readonly string id;
        public readonly double Length;
        public readonly double[] Center;

        public GeoLine(string id, double[] start, double[] end)
        {
            this.start = start;
            this.end = end;
            this.id = id;
            this.Length = InitLength();
            this.Center = InitCenter();
        }

        private double InitLength()
        {
            // The cast truncates the length to a whole number, so a segment from (0,0) to (1,1)
            // gets Length 1, not 1.414.
            return (int)Math.Sqrt(Math.Pow(start[0] - end[0], 2) + Math.Pow(start[1] - end[1], 2)) ;
        }

        private double[] InitCenter()
        {
            return new[] { (start[0] + end[0]) / 2, (start[1]+ end[1]) / 2 };
        }
    }
}
