/*
 * A door stored as an undirected Line, tagged with its own id and the id of the wall it sits in.
 */
using System;
using Newtonsoft.Json;

namespace scan_match.Data
{
    public class Door : Line
    {
        public string wallId;
        public string id;

        public Door(string id, double[] start, double[] end, string wallId) : base(start, end, false)
        {
            this.wallId = wallId;
            this.id = id;
        }

        public Door(string id, Line line, string wallId) : base(line.start, line.end, false)
        {
            this.id = id;
            this.wallId = wallId;
        }
        /// <summary>
        /// Shows the first five characters of wallId when it is longer than five, so "wall12"
        /// prints as "wall1"; otherwise the door's own id is shown. Coordinates are truncated to
        /// int.
        /// </summary>
        public override string ToString()
        {
            string id = (wallId != null && wallId.Length > 5) ? wallId?.Substring(0, 5) : this.id;
            return $"start:[{(int)start[0]}, {(int)start[1]}]  end:[{(int)end[0]}, {(int)end[1]}]  id:{id},  length:{Math.Round(length)}";
        }
    }
}
