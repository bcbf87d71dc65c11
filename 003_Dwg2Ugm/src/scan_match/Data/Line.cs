/*
 * A 2D segment whose endpoints are, by default, ordered so that the one with the smaller x+y sum
 * comes first; center and length are stored at construction.
 */
using System;
using Newtonsoft.Json;

namespace scan_match.Data
{
    public class Line
    {
        public double[] start;
        public double[] end;
        public double length;
        public double[] center;

        public Line(double[] start, double[] end, bool isDirected = false)
        {
            if (isDirected)
            {
                this.start = start;
                this.end = end;
            }
            else
            {
                // Example: (5,0) and (0,3) have sums 5 and 3, so start becomes (0,3). When the
                // sums are equal, the two arguments come out swapped.
                this.start = start[0] + start[1] < end[0] + end[1] ? start : end;
                this.end = start[0] + start[1] >= end[0] + end[1] ? start : end;
            }

            // Uses the constructor arguments, which gives the same midpoint whichever order the
            // ends end up in.
            center = new[] { (start[0] + end[0]) / 2, (start[1] + end[1]) / 2 };
            length = GetLength(this.start, this.end);
        }

        static double GetLength(double[] start, double[] end)
        {
            return Math.Sqrt(Math.Pow(start[0] - end[0], 2) + Math.Pow(start[1] - end[1], 2));
        }

        public override string ToString()
        {
            return $"start:[{(int)start[0]}, {(int)start[1]}]  end:[{(int)end[0]}, {(int)end[1]}] length:{Math.Round(length)}";
        }
    }
}
