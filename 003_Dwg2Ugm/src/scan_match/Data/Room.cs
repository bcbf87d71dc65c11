/*
 * Holds a room's id, contour points, name and apartment id, all set once in the constructor and
 * kept in private readonly fields.
 */
using System.Collections.Generic;

namespace scan_match.Data
{
    public class Room
    {
        private readonly string id;
        private readonly List<double[]> contours;
        private readonly string name;
        private readonly string apartmentId;

        public Room(string id, List<double[]> contours, string name, string apartmentId)
        {
            this.id = id;
            this.contours = contours;
            this.name = name;
            this.apartmentId = apartmentId;
        }
    }
}
