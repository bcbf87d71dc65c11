/*
 * Parses a scan XML file into walls, windows, doors and a z rotation, and holds helpers that
 * attach openings to walls and split walls around them. The constructor loads the file and sends
 * each child of the root element, by name, to a reader. Each reader turns an element's attributes
 * into a name-value dictionary and builds a Line from StartX, StartY, EndX and EndY.
 * SeparateWallByOpening depends on openings already being attached to walls by AddOpening2Wall,
 * which in turn needs openings read by GetOpenings; MixPoint orders the wall and opening ends
 * along each wall.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices.ComTypes;
using System.Xml;

namespace scan_match.Data
{
    public class XML
    {
        public readonly string path;
        public double zRotate;
        public BoundingBox boundingBox;

        /// <summary>
        /// Storey 1 walls; walls on any other storey, or with no storey attribute, go to
        /// wallsLevel2.
        /// </summary>
        public List<Wall> walls = new List<Wall>();
        public List<Opening> openings = new List<Opening>();
        public List<Window> windows = new List<Window>();
        public List<Door> doors = new List<Door>();
        /// <summary>
        /// Pieces of walls split around their openings, filled by SeparateWallByOpening.
        /// </summary>
        public List<Wall> separatedWalls = new List<Wall>();
        public List<Wall> wallsLevel2=new List<Wall>();

          /// <summary>
          /// Multiplier that spaces out split-wall ids so each original wall id leaves room for
          /// numbered pieces.
          /// </summary>
          int MainRatio = 256;


        /// <summary>
        /// Load errors are printed and rethrown as a new XmlException; root children with names
        /// other than the four handled below are ignored.
        /// </summary>
        public XML(string path)
        {
            this.path = path;

            XmlDocument xmlDocument = new XmlDocument();
            try
            {
                xmlDocument.Load(this.path);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                throw new XmlException("xml file format is wrong");
            }

            
            // The root is taken as the document element, so a leading XML declaration is skipped.
            XmlNode rootNode = xmlDocument.DocumentElement;
            foreach (XmlNode node in rootNode.ChildNodes)
            {
                switch (node.Name)
                {
                    case "WallInfo":
                        GetWalls(node);
                        break;
                    case "DoorInfo":
                        GetDoors(node);
                        break;
                    case "WinInfo":
                        GetWindows(node);
                        break;
                    case "Rotate":
                        GetZRotate(node);
                        break;
                }
            }
        }
        
        
        /// <summary>
        /// Skips elements whose grider attribute exists and is not "0". Every kept wall gets a null
        /// type and scanQuality 1. WallId, StartX, StartY, EndX and EndY must be present, or the
        /// lookups throw KeyNotFoundException.
        /// </summary>
        private void GetWalls(XmlNode wallInfo)
        {
            foreach (XmlNode wallNode in wallInfo.ChildNodes)
            {
                Dictionary<string, string> attrPairs = GetAttrPairs(wallNode);
                if (attrPairs.ContainsKey("grider") && attrPairs["grider"]!="0")
                {
                    continue;
                }
                Line line = GetLineByAttrValuePairs(attrPairs);
                Wall wall = new Wall(attrPairs["WallId"],line,null);
                wall.GetScanQuality(new []{0.0,0.0});
                if (attrPairs.ContainsKey("storey")&&attrPairs["storey"]=="1")
                {
                    walls.Add(wall);
                }
                else
                {
                    wallsLevel2.Add(wall);
                }
            }
        }
        /// <summary>
        /// Each child element must carry HoleId and WallId as well as the four coordinates.
        /// </summary>
        private void GetOpenings(XmlNode openingInfo)
        {
            foreach (XmlNode openingNode in openingInfo.ChildNodes)
            {
                Dictionary<string, string> attrPairs = GetAttrPairs(openingNode);
                Opening opening = new Opening(attrPairs["HoleId"], GetLineByAttrValuePairs(attrPairs), attrPairs["WallId"]);
                openings.Add(opening);
            }
        }
        private void GetWindows(XmlNode windowInfo)
        {
            foreach (XmlNode windowNode in windowInfo.ChildNodes)
            {
                Dictionary<string, string> attrPairs = GetAttrPairs(windowNode);
                Window window = new Window(attrPairs["HoleId"], GetLineByAttrValuePairs(attrPairs), attrPairs["WallId"]);
                windows.Add(window);
            }
        }

        private void GetDoors(XmlNode doorInfo)
        {
            foreach (XmlNode doorNode in doorInfo.ChildNodes)
            {
                Dictionary<string, string> attrPairs = GetAttrPairs(doorNode);
                Door door = new Door(attrPairs["HoleId"], GetLineByAttrValuePairs(attrPairs), attrPairs["WallId"]);
                doors.Add(door);
            }
        }

        /// <summary>
        /// Uses only the first Rx attribute, converting degrees to radians, so 90 becomes about
        /// 1.5708. Without Rx, zRotate stays 0.
        /// </summary>
        private void GetZRotate(XmlNode rotateInfo)
        {
            foreach (XmlAttribute attr in rotateInfo.Attributes)
            {
                if (attr.Name!="Rx")
                {
                    continue;
                }
                // double.Parse uses the current culture's number format.
                zRotate = double.Parse(attr.Value) /180* Math.PI;
                
                break;
            }
        }

        private Dictionary<string, string> GetAttrPairs(XmlNode infoNode)
        {
            Dictionary<string, string> attrPairs = new Dictionary<string, string>();
            foreach (XmlAttribute attr in infoNode.Attributes)
            {
                attrPairs[attr.Name] = attr.Value;
            }

            return attrPairs;
        }

        /// <summary>
        /// Reads only x and y; the returned Line puts the end with the smaller x+y sum first.
        /// </summary>
        private Line GetLineByAttrValuePairs(Dictionary<string, string> attrPairs)
        {
            double[] start = { double.Parse(attrPairs["StartX"]), double.Parse(attrPairs["StartY"]) };

            double[] end = { double.Parse(attrPairs["EndX"]), double.Parse(attrPairs["EndY"]) };
            Line line = new Line(start, end, isDirected: false);
            return line;
        }

        /// <summary>
        /// Attaches each opening to the first storey 1 wall whose id equals its wallId. If none
        /// matches, the index error is printed and rethrown as XmlException.
        /// </summary>
        private void AddOpening2Wall()
        {
            foreach (Opening opening in openings)
            {
                var selectedWalls = from w in walls
                    where opening.wallId == w.id
                    select w;
                try
                {
                    List<Wall> matchedWalls = selectedWalls.ToList();
                    Wall wall = matchedWalls[0];
                    wall.openings.Add(opening);
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.Message);
                    throw new XmlException("opening's wall is not exits");
                }
            }
        }

        /// <summary>
        /// Rebuilds separatedWalls from the storey 1 walls. A wall without openings is copied with
        /// id wallId*256, so "3" becomes "768". Otherwise the sorted ends are walked, and each
        /// solid span becomes a wall with id wallId*256+count, such as "769" and "770". A solid
        /// span runs from the wall start to the first opening start, from an opening end to the
        /// next opening start, or from the last opening end to the wall end. Spans shorter than 100
        /// are dropped without using up a count, and every wall id must parse as an int.
        /// </summary>
        private void SeparateWallByOpening()
        {
            var newWalls = new List<Wall>();
            foreach (var wall in walls)
            {
                if (wall.openings.Count == 0)
                {
                    Wall fixedWall = new Wall((int.Parse(wall.id) * MainRatio).ToString(), wall.start, wall.end, wall.type);
                    
                    newWalls.Add(fixedWall);
                    continue;
                }

                var points = MixPoint.GetSortedMixPointsByWall(wall);
                int count = 1;
                foreach (var p in points)
                {
                    // Only the last point has no successor, so reaching it ends the walk.
                    if (p.next == null)
                    {
                        break;
                    }

                    // Pairs that start at an OpeningStart span the opening itself and are passed
                    // over.
                    if ((p.pointType == "WallStart" && p.next.pointType == "OpeningStart") ||
                        (p.pointType == "OpeningEnd" && p.next.pointType == "OpeningStart")||
                        (p.pointType == "OpeningEnd" && p.next.pointType == "WallEnd"))
                    {
                        Wall fixedWall = new Wall((int.Parse(wall.id) * MainRatio + count).ToString(),p.coordinate,p.next.coordinate,wall.type);
                        if (fixedWall.length < 100)
                        {
                            continue;
                        }
                        newWalls.Add(fixedWall);
                        count += 1;
                    }
                }
            }

            separatedWalls = newWalls;
        }

        private void GetBoundingBox()
        {
            List<double[]> pointList = new List<double[]>();
            foreach (Wall w in this.walls)
            {
                pointList.Add(w.start);
                pointList.Add(w.end);
            }

            boundingBox = new BoundingBox(pointList);
        }
    }

    /// <summary>
    /// One endpoint of a wall or opening, with its x+y sum as the sort key and a link to the next
    /// point in sorted order.
    /// </summary>
    class MixPoint
    {
        public string pointType;
        public double[] coordinate;
        public MixPoint next;
        public double sum;
        public MixPoint(string pointType, double[] coordinate, MixPoint next, double sum)
        {
            this.coordinate = coordinate;
            this.pointType = pointType;
            this.next = next;
            this.sum = sum;
        }

        /// <summary>
        /// On a straight wall x+y changes steadily along its length unless the wall lies at right
        /// angles to the (1,1) direction, so sorting by the sum orders points along the wall.
        /// Example: wall (0,0)-(1000,0) with opening (300,0)-(500,0) sorts as WallStart 0,
        /// OpeningStart 300, OpeningEnd 500, WallEnd 1000. Points with equal sums may come out in
        /// either order, because List.Sort is not stable.
        /// </summary>
        public static List<MixPoint> GetSortedMixPointsByWall(Wall wall)
        {
            List<MixPoint> res = new List<MixPoint>();
            res.Add(new MixPoint(pointType: "WallStart", coordinate: wall.start, next: null, sum: wall.start[0]+wall.start[1]));
            res.Add(new MixPoint(pointType: "WallEnd", coordinate: wall.end, next: null, sum: wall.end[0]+wall.end[1]));
            foreach (Opening o in wall.openings)
            {
                res.Add(new MixPoint(pointType: "OpeningStart", coordinate: o.start, next: null, sum: o.start[0]+o.start[1]));
                res.Add(new MixPoint(pointType: "OpeningEnd", coordinate: o.end, next: null, sum: o.end[0]+o.end[1]));
            }
            
            res.Sort((x, y) => x.sum.CompareTo(y.sum));
            // Links each point to its successor; the last point keeps next as null, which stops
            // the walk in SeparateWallByOpening.
            for (int i = 0; i < res.Count; i++)
            {
                if (i != res.Count - 1)
                {
                    res[i].next = res[i + 1];
                }
            }

            return res;
        }
    }
}
