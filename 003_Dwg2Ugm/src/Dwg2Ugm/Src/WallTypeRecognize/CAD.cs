/*
 * Loads a UGM JSON drawing, pulls out the lines on wall layers as shifted GeoLines grouped by
 * layer, and lets callers rasterise them to compare one drawing against another. The constructor
 * fills Walls and LayerId2Walls. One of the InitBoundingBox overloads must run before BBox is
 * read. DrawImg, CountNonZeroPixel and IsLayerSubsetOfStructureUgm work on images drawn from these
 * lines. ModifyLayerType and SetAutoRecognizeTag edit the loaded UGM in place, so SaveUgm must
 * come after them to write the changes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Principal;
using Dwg2Ugm.Src.UgmSdk;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OpenCvSharp;

namespace Dwg2Ugm.Src.WallTypeRecognize
{
    public class CAD
    {
        /// <summary>
        /// The deserialized drawing; tag edits are made directly on its node tokens and written out
        /// by SaveUgm.
        /// </summary>
        private readonly UGM Ugm;
        /// <summary>
        /// Maps each wall-layer id to the lines found on it; a layer with no lines still gets an
        /// empty list.
        /// </summary>
        public Dictionary<string, List<GeoLine>> LayerId2Walls;
        public BoundingBox BBox;
        /// <summary>
        /// Every wall line from every wall layer, in node order.
        /// </summary>
        public List<GeoLine> Walls=new List<GeoLine>();

        /// <summary>
        /// The vector is added to every x and y read from the file, so that two drawings can share
        /// one frame.
        /// </summary>
        public CAD(string path, string cadType, (int x, int y) vector)
        {
            using (StreamReader file = File.OpenText(path))
            {
                Ugm = JToken.ReadFrom(new JsonTextReader(file)).ToObject<UGM>();
            }

            InitAttrs(Ugm,cadType,vector);
        }
        
        private void InitAttrs(UGM ugm,string cadType,(int x,int y) vector)
        {
            
            JArray jarray = ugm.elements["nodes"] as JArray;
            // Wall layers are Layer nodes whose bcTag contains "Wall" with that exact casing, so
            // "MainWall" matches but "mainwall" does not.
            var layerIds = jarray.Select(n => new {node = n, data = n["data"]}).Where(a =>
                a.data["definition"].ToString()=="Layer"  && a.data["bcTag"].ToString().Contains("Wall")).Select(a => a.data["id"].ToString()).ToList();
            var points = jarray.Select(n => new {node = n, data = n["data"]}).Where(a =>
                a.data["definition"].ToString() == "Point").Select(a =>a.data.ToObject<UgmSdk.Point>()).ToList();
            // Keyed by point id; duplicate ids make ToDictionary throw ArgumentException, and a
            // line whose start or end id is absent throws KeyNotFoundException at the lookups
            // below.
            var pointDict = points.ToDictionary(point=>point.id,point =>point);
            
            LayerId2Walls = layerIds.ToDictionary(l => l,l=> new List<GeoLine>());
            foreach (var t in jarray)
            {
                var data = t["data"];
                // Only Line nodes on a wall layer become GeoLines, and their z is replaced by 0.
                if (data["definition"].ToString()!="Line" || !layerIds.Contains(data["layer"].ToString()))
                {
                    continue;
                }

                var start = pointDict[data["start"].ToString()].location;
                var end = pointDict[data["end"].ToString()].location;
                var line = new GeoLine(data["id"].ToString(), new double[] { start[0] + vector.x, start[1] + vector.y, 0}, new double[] { end[0] + vector.x, end[1] + vector.y, 0 });
                
                var layerId = data["layer"].ToString();
                LayerId2Walls[layerId].Add(line);
                Walls.Add(line);
            }
        }

        /// <summary>
        /// Covers every endpoint of every wall line, regardless of layer.
        /// </summary>
        public void InitBoundingBox()
        {
            List<double[]> pointList = new List<double[]>();
            foreach (GeoLine w in this.Walls)
            {
                pointList.Add(w.start);
                pointList.Add(w.end);
            }

            BBox = new BoundingBox(pointList);
        }
        
        /// <summary>
        /// Builds BBox only from layers whose line count is non-zero and at most 1.1 times
        /// limitWallNum. For example, with limitWallNum 100 a layer of 110 lines is kept (1.10) and
        /// one of 111 is skipped (1.11). Each kept layer is merged into the existing BBox, so a box
        /// from an earlier call is widened, not replaced, and if no layer qualifies BBox keeps its
        /// previous value.
        /// </summary>
        public void InitBoundingBox(int limitWallNum)
        {
            Func<List<GeoLine>, List<double[]>> genPointList = (walls) =>
            {
                List<double[]> pointList = new List<double[]>();
                foreach (GeoLine w in walls)
                {
                    pointList.Add(w.start);
                    pointList.Add(w.end);
                }

                return pointList;
            };

            foreach (var layerId in LayerId2Walls.Keys)
            {
                if (LayerId2Walls[layerId].Count==0 || LayerId2Walls[layerId].Count/(double)limitWallNum>1.1)//超过结构图线数目10%的不算
                {
                    continue;
                }
                var pointList = genPointList(LayerId2Walls[layerId]);
                BBox = BBox==null? new BoundingBox(pointList) : BoundingBox.Merge(BBox, new BoundingBox(pointList));
            }
        }

        /// <summary>
        /// Adds the offsets, divides coordinates by scale and adds border pixels. For example, with
        /// zero offsets, scale 50 and border 4, x=1000 becomes pixel 24. Lines are drawn white and
        /// 2 px thick, and OpenCV clips parts outside the image.
        /// </summary>
        public static Mat DrawImg(List<GeoLine> walls, Mat img, double xOffset, double yOffset, double scale,int border)
        {
            foreach (var wall in walls)
            {
                var start = new OpenCvSharp.Point(x: (int)Math.Round((wall.start[0]+xOffset)/scale)+border,
                    y: (int)Math.Round((wall.start[1]+yOffset)/scale)+border);
                var end = new OpenCvSharp.Point(x: (int)Math.Round((wall.end[0]+xOffset)/scale)+border,
                    y: (int)Math.Round((wall.end[1]+yOffset)/scale)+border);
                Cv2.Line(img, start, end, new Scalar(255, 255, 255), thickness: 2);
            }

            return img;
        }

        /// <summary>
        /// Returns false when the layer paints more than 1.1 times the structure's white pixels, or
        /// none at all. Otherwise it returns true only if more than 90% of the layer's white pixels
        /// are also white in structImg. Example: 200 layer pixels with 185 shared gives 0.925, so
        /// the result is true.
        /// </summary>
        public static bool IsLayerSubsetOfStructureUgm(Mat structImg, Mat layerImg, double structPaintPixel)
        {
            var layerPaintPixel = CountNonZeroPixel(layerImg);
            if (layerPaintPixel/structPaintPixel>1.1)
            {
                return false;
            } 
            if (layerPaintPixel == 0)
            {
                return false;
            }

            // A per-channel bitwise AND, so a pixel stays white only where both images are white;
            // both images need the same size and type.
            var intersectImg = structImg & layerImg;
            var intersectPaintPixel = CountNonZeroPixel(intersectImg);
            return intersectPaintPixel / layerPaintPixel> 0.9;
        }

        /// <summary>
        /// Counts pixels exactly equal to white (255,255,255), the colour DrawImg draws with. The
        /// count is returned as a double so callers' ratios divide in floating point.
        /// </summary>
        public static double CountNonZeroPixel(Mat img)
        {
            var count = 0;
            var transparentColor = new Vec3b(255, 255, 255);
            for (int y = 0; y < img.Height; y++)
            {
                for (int x = 0; x < img.Width; x++)
                {
                    // Get<Vec3b> reads three bytes per pixel, so the image must be CV_8UC3.
                    if (img.Get<Vec3b>(y, x).Equals(transparentColor))
                    {
                        count++;
                    }
        
                }
                
            }

            return count;
        }

        /// <summary>
        /// Rewrites bcTag in the loaded JSON for any node whose id is in a list. An id present in
        /// both lists gets "MainWall" because that test runs first, and nodes in neither list keep
        /// their tag.
        /// </summary>
        public void ModifyLayerType(List<string> mainWallLayerIds, List<string> dryWallLayerIds)
        {
            JArray jarray = this.Ugm.elements["nodes"] as JArray;
            foreach (var n in jarray)
            {
                var data = n["data"];
                if (mainWallLayerIds.Contains(data["id"].ToString()))
                {
                    data["bcTag"] = "MainWall";
                }
                else if (dryWallLayerIds.Contains(data["id"].ToString()))
                {
                    data["bcTag"] = "DryWall";
                }
            }
        }
        
        public void SetAutoRecognizeTag()
        {
            this.Ugm.autoRecogDrawing = true;
        }

        /// <summary>
        /// Serializes the whole UGM with default Json.NET settings and writes it as UTF-8,
        /// replacing any existing file.
        /// </summary>
        public void SaveUgm(string path)
        {
            string serializeUgm = JsonConvert.SerializeObject(this.Ugm);
            File.WriteAllText(path, serializeUgm, System.Text.Encoding.UTF8);
        }
    }
}
