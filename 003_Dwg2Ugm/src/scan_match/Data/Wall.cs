/*
 * A wall segment built as an undirected Line with an id, a type and a list of openings that starts
 * empty.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace scan_match.Data
{
    public class Wall : Line
    {
        public string type;
        public double scanQuality;
        public string id;
        public List<Opening> openings;
        public Wall(string id, double[] start, double[] end,string type) : base(start, end)
        {
            this.id = id;
            this.type = type;
            openings = new List<Opening>();
            // The point-based constructor sets scanQuality to 1 here; the Line-based one leaves it
            // at 0 until GetScanQuality is called.
            GetScanQuality(new double[2]);
        }

        public Wall(string id, Line line, string type) : base(line.start, line.end)
        {
            this.id = id;
            this.type = type;
            openings = new List<Opening>();
        }
        

        /// <summary>
        /// Sets scanQuality to 1 whatever point is passed.
        /// </summary>
        internal void GetScanQuality(double[] scanPoint) {
            scanQuality = 1;
        }
        
        public override string ToString()
        {
            // The id must not be null, since its Length is read directly.
            string id = this.id.Length>5?this.id.Substring(0,5):this.id;
            return $"start:[{(int)start[0]}, {(int)start[1]}]  end:[{(int)end[0]}, {(int)end[1]}]  id:{id},  length:{Math.Round(length)}";
        }
    }
}
