/*
 * Classifies the wall layers of an architectural drawing by rasterising them against a structural
 * drawing. Match loads both UGM files with their shift vectors. It builds the structure's full
 * bounding box and the architecture's box from its smaller layers, then sizes one image grid from
 * their union. Each architecture layer either goes straight to the main-wall list for having too
 * many lines, or is drawn on its own and checked for overlap with the structure image. The
 * resulting lists update the layer tags, the auto-recognize flag is set and the file is saved.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using scan_match;

namespace Dwg2Ugm.Src.WallTypeRecognize
{
    public class Program
    {

        /// <summary>
        /// Fills the argument dictionary that Match expects with fixed test paths and shift
        /// vectors.
        /// </summary>
        public static void Main(string[] args)
        {
            string structJson = @"C:\Users\devuser\RiderProjects\WallTypeRecognize\WallTypeRecognize\TestFile\结构图承重墙两个图层\structure.json";
            
            string archJson =@"C:\Users\devuser\RiderProjects\WallTypeRecognize\WallTypeRecognize\TestFile\结构图承重墙两个图层\architecture.json";
            string saveJson = @"C:\Users\devuser\RiderProjects\WallTypeRecognize\WallTypeRecognize\TestFile\new.json";
            var structureVector = (0, 0); 
            var architectureVector = (0, -89100); 
            Dictionary<string, object> args1 = new Dictionary<string, object>()
            {
                {"structurePath",structJson},
                {"architecturePath",archJson},
                { "savePath", saveJson},
                {"structureVector",structureVector},
                {"architectureVector",architectureVector},
            };
            Match(args1);
        }

        /// <summary>
        /// Requires the keys structurePath, architecturePath, savePath, structureVector and
        /// architectureVector.
        /// </summary>
        public static void Match(Dictionary<string,object> args)
        {
            string structJson = args["structurePath"].ToString();
            string archJson = args["architecturePath"].ToString();
            string saveJson = args["savePath"].ToString();
            
            // The vectors must be boxed (int, int) tuples; any other boxed type fails this
            // unboxing cast with InvalidCastException.
            var structureVector = ((int,int))args["structureVector"];
            var architectureVector = ((int,int))args["architectureVector"];

            var structWalls = new CAD(structJson,"Structure",structureVector);
            structWalls.InitBoundingBox();
            
            var archWalls = new CAD(archJson,"Architecture",architectureVector);
            // The structure's wall count caps which architecture layers contribute to its box.
            archWalls.InitBoundingBox(structWalls.Walls.Count);

            var bigBBox = BoundingBox.Merge(structWalls.BBox,archWalls.BBox);
            
            
            // Shifts the union box so its lower-left corner lands at 200 drawing units, which at
            // scale 50 is pixel 4 before the border is added.
            var xOffset = 200 - bigBBox.minX;
            var yOffset = 200 - bigBBox.minY;
            
            
            // Image size is the shifted extent divided by the scale 50, plus one. Example: x from
            // 0 to 10000 gives xOffset 200 and col (10200/50)+1 = 205.
            var row = (int)((bigBBox.maxY + yOffset)/50)+1;
            var col = (int)((bigBBox.maxX + xOffset)/50)+1;
            
            
            var structPixelImg = new OpenCvSharp.Mat(row, col, type: OpenCvSharp.MatType.CV_8UC3,s: new OpenCvSharp.Scalar(0, 0, 0));
            var structImg = CAD.DrawImg(structWalls.Walls, structPixelImg, xOffset, yOffset, 50,4);
            // DrawImg draws into the Mat it is given and returns that same Mat, so structImg and
            // structPixelImg are one image.
            double structPaintPixel = CAD.CountNonZeroPixel(structImg);
            
            List<string> dryWall = new List<string>();
            List<string> mainWall =new List<string>();
            foreach (var layer  in archWalls.LayerId2Walls.Keys)
            {
                var layerWall = archWalls.LayerId2Walls[layer];
                // Example with 100 structure walls: a layer of 111 lines is placed in mainWall
                // without being drawn.
                if (layerWall.Count / (double)structWalls.Walls.Count>1.1)
                {
                    mainWall.Add(layer);
                    continue;
                }
                else
                {
                    

                    // Each layer gets a fresh black image of the same size, so only its own lines
                    // are counted.
                    var layerPixelImg = new OpenCvSharp.Mat(row, col, type: OpenCvSharp.MatType.CV_8UC3,
                        s: new OpenCvSharp.Scalar(0, 0, 0));


                    var layerImg = CAD.DrawImg(layerWall, layerPixelImg, xOffset, yOffset, 50,4);
                    if (CAD.IsLayerSubsetOfStructureUgm(structImg, layerImg, structPaintPixel))
                    {
                        dryWall.Add(layer);
                    }
                    else
                    {
                        mainWall.Add(layer);
                    }
                }
                
            }
            
            archWalls.ModifyLayerType(dryWall,mainWall);
            archWalls.SetAutoRecognizeTag();
            
            
            archWalls.SaveUgm(saveJson);
        }

    }
}
