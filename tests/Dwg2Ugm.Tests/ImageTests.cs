using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using Dwg2Ugm.Src.Img;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Dwg2Ugm.Tests
{
    /// <summary>
    /// UWindowDwg2Img and UWindowDwg2Imgs typed in one gcad.exe session: a window of Data/img.dwg (corners picked in
    /// reverse order) to PNG, the extents of it to PDF, and the tiles of a drawing with 40 dense lines near the origin
    /// and one circle far away.
    /// </summary>
    public sealed class ImagePlots : IDisposable
    {
        public readonly CadSite Site = new CadSite("Debug");
        public readonly string Output, ImgDwg, TilesDwg;

        public ImagePlots()
        {
            ImgDwg = Site.Drawing("img.dwg", "plots/img.dwg");
            TilesDwg = Path.Combine(Site.Root, "plots", "tiles.dwg");
            var tiles = new StringBuilder("GSCAD-DRAWING 1\nLAYER name=WALL color=1\n");
            for (int i = 0; i < 40; i++)
            {
                tiles.Append($"LINE start={i * 1000},0 end={i * 1000},50000 layer=WALL\n");
            }
            tiles.Append("CIRCLE center=400000,400000 radius=1000\n");
            File.WriteAllText(TilesDwg, tiles.ToString());
            string notDrawing = Path.Combine(Site.Root, "plots", "real.dwg");
            File.WriteAllText(notDrawing, "AC1032 binary drawing");
            Output = Site.Gcad("UWindowDwg2Img", ImgDwg, "png", "4000,3000", "0,0",
                "UWindowDwg2Img", ImgDwg, "pdf", "",
                "UWindowDwg2Imgs", TilesDwg,
                "UWindowDwg2Img", Path.Combine(Site.Root, "plots", "missing.dwg"),
                "UWindowDwg2Imgs", notDrawing, "quit");
        }

        public string Result(string dwgName, string endsWith) =>
            Directory.GetFiles(Path.Combine(Site.Root, "plots"), dwgName + "_*" + endsWith).Single();

        public void Dispose() => Site.Dispose();
    }

    [Collection("PlugIn")]
    public class ImageTests : IClassFixture<ImagePlots>
    {
        private readonly ImagePlots mPlots;

        public ImageTests(PlugInFixture fixture, ImagePlots plots)
        {
            mPlots = plots;
        }

        // A window plot to PNG beside the drawing, named by time and window, and its _res.json.
        [Fact]
        public void UWindowDwg2Img_Window_WritesPngOfWindowAndResult()
        {
            string json = mPlots.Result("img", "_0_0_4000_3000_res.json");
            Assert.Contains($"Success {json}", mPlots.Output);
            JObject res = JObject.Parse(File.ReadAllText(json));
            string png = (string)res["Img"];
            Assert.Equal(json.Replace("_res.json", ".png"), png);
            Assert.Equal(new[] { 0.0, 0.0, 4000.0, 3000.0 }, new[] { res["BoundingBox"][0]["X"], res["BoundingBox"][0]["Y"], res["BoundingBox"][1]["X"], res["BoundingBox"][1]["Y"] }.Select(v => (double)v));

            // The window fills the image (2000 x 1500 pixels, 2 units a pixel): the blue solid at 500-1500 is drawn,
            // the green circle beyond x 4000 and the line on the layer that is off are not.
            using (Bitmap image = new Bitmap(png))
            {
                Assert.Equal(new Size(2000, 1500), image.Size);
                Assert.Equal(Color.FromArgb(0, 0, 255), image.GetPixel(500, 1000));
                Assert.Equal(Color.FromArgb(255, 255, 255), image.GetPixel(1500, 750));
                Assert.DoesNotContain(Pixels(image), c => c.G > 200 && c.R < 100 && c.B < 100);
            }
        }

        // UWindowDwg2Img without a window: the extents plotted to a one-page PDF holding the image.
        [Fact]
        public void UWindowDwg2Img_NoWindow_PlotsExtentsToPdf()
        {
            string json = mPlots.Result("img", "_0_0_7000_3000_res.json");
            string pdf = (string)JObject.Parse(File.ReadAllText(json))["Img"];
            Assert.EndsWith("_0_0_7000_3000.pdf", pdf);
            string text = Encoding.GetEncoding("ISO-8859-1").GetString(File.ReadAllBytes(pdf));
            Assert.StartsWith("%PDF-1.4", text);
            Assert.Contains("/Subtype /Image", text);
            Assert.Contains("/MediaBox [0 0 1190.55 841.89]", text);
            Assert.EndsWith("%%EOF\n", text);
        }

        // The extents trimmed of the sparse halves, tiles of 120000 units around the trimmed box's centre (counts
        // made even), one PNG each in the folder named after the drawing, then _res.json and _imgs.log.
        [Fact]
        public void UWindowDwg2Imgs_TrimsAndTiles()
        {
            Assert.Contains("Size:2 * 2", mPlots.Output);
            JObject res = JObject.Parse(File.ReadAllText(mPlots.Result("tiles", "_0_0_401000_401000_res.json")));
            string folder = Path.Combine(mPlots.Site.Root, "plots", "tiles");
            Assert.Equal(new[] { "0000_0000", "0000_0001", "0001_0000", "0001_0001" }.Select(n => Path.Combine(folder, n + ".png")), res["Imgs"].Select(i => (string)i));
            Assert.All(res["Imgs"], i => Assert.True(File.Exists((string)i)));
            Assert.Equal(new[] { 2, 2 }, res["Size"].Select(s => (int)s));
            // Trimmed to (0,0)-(50125,50125): centre 25062, one tile each side.
            Assert.Equal(new[] { -94938.0, -94938.0, 145062.0, 145062.0 }, new[] { res["BoundingBox"][0]["X"], res["BoundingBox"][0]["Y"], res["BoundingBox"][1]["X"], res["BoundingBox"][1]["Y"] }.Select(v => (double)v));

            string log = File.ReadAllText(mPlots.Result("tiles", "_imgs.log"));
            Assert.Contains("((0,0,0),(401000,401000,0))\n((0,0,0),(200500,401000,0))", log);
            Assert.Contains("((0,0,0),(50125,100250,0))\n((0,0,0),(50125,50125,0))\n", log);
            Assert.Contains("2 * 2", log);
            Assert.Contains("((-94938,-94938,0),(145062,145062,0))", log);

            // Each tile holds a quarter of the lines (red).
            Assert.All(res["Imgs"], i =>
            {
                using (Bitmap tile = new Bitmap((string)i))
                {
                    Assert.Contains(Pixels(tile), c => c.R > 200 && c.G < 100);
                }
            });
        }

        // In the CAD's own process: after the plot the open drawing's database is the working one again.
        [Fact]
        public void UWindowDwg2Img_GivesTheWorkingDatabaseBack()
        {
            Document doc = (Document)Application.DocumentManager.AppContextOpenDocument(mPlots.Site.Drawing("arch.dwg", "working/open.dwg"));
            TextReader input = HostSession.Input;
            HostSession.Input = new StringReader(mPlots.Site.Drawing("img.dwg", "working/img.dwg") + "\npng\n\n");
            try
            {
                WindowPlot.WindowPlotImgFromDwg();
                Assert.Single(Directory.GetFiles(Path.Combine(mPlots.Site.Root, "working"), "img_*_res.json"));
                Assert.Same(doc.Database, HostApplicationServices.WorkingDatabase);
            }
            finally
            {
                HostSession.Input = input;
                doc.CloseAndDiscard();
            }
        }

        // A drawing path that does not exist, or a file that is no drawing, ends the command with a failure and no file.
        [Fact]
        public void ImageCommands_MissingOrUnreadableDrawing_Fail()
        {
            Assert.Contains("Fail:Not exist .dwg with this path", mPlots.Output);
            Assert.Contains("Fail:Read .dwg failed", mPlots.Output);
            Assert.Empty(Directory.GetFiles(Path.Combine(mPlots.Site.Root, "plots"), "real_*"));
            Assert.False(Directory.Exists(Path.Combine(mPlots.Site.Root, "plots", "real")));
        }

        // Tile grid: counts rounded up to even, laid from the truncated centre; an empty box gives no tile.
        [Fact]
        public void GenerateAllPrintAreas_EvenCountsAroundCentre()
        {
            List<List<Extents3d>> grid = WindowPlot.GenerateAllPrintAreas(new Extents3d(new Point3d(0.5, 0, 0), new Point3d(250000.5, 100000, 0)));
            Assert.Equal(2, grid.Count);
            Assert.All(grid, row => Assert.Equal(4, row.Count));
            Assert.Equal(new Point3d(125000 - 240000, 50000 - 120000, 0), grid[1][0].MinPoint);
            Assert.Equal(new Point3d(125000 + 240000, 50000 + 120000, 0), grid[0][3].MaxPoint);

            Assert.Empty(WindowPlot.GenerateAllPrintAreas(new Extents3d(new Point3d(5, 5, 0), new Point3d(5, 5, 0))));
        }

        // Trimming: a half is dropped only while the other half holds more than a tenth of all entities and it fewer;
        // a half with exactly a tenth stops it.
        [Fact]
        public void FilterBlankArea_KeepsDenseHalfUntilBalanced()
        {
            string dir = Path.Combine(mPlots.Site.Root, "trim");
            Directory.CreateDirectory(dir);
            Database Read(string name, string entities)
            {
                string path = Path.Combine(dir, name);
                File.WriteAllText(path, "GSCAD-DRAWING 1\n" + entities);
                Database db = new Database(false, true);
                db.ReadDwgFile(path, FileShare.ReadWrite, true, "");
                return db;
            }
            string nine = string.Concat(Enumerable.Range(0, 9).Select(i => $"CIRCLE center={100 + i * 10},100 radius=1\n"));
            Extents3d box = new Extents3d(new Point3d(0, 0, 0), new Point3d(1000, 1000, 0));
            string log = Path.Combine(dir, "trim.log");

            // 9 circles left-bottom, 1 far right-top: the right half (1 < 10/10 is false) is not sparser than a tenth.
            Extents3d kept = WindowPlot.FilterBlankArea(box, Read("a.dwg", nine + "CIRCLE center=900,900 radius=1\n"), log);
            Assert.Equal(box, kept);

            // 9 left, none right (0 < 0.9): halved to the left twice, until the circles (x 99-181) fall in both
            // halves, then down onto their row (y 99-101).
            kept = WindowPlot.FilterBlankArea(box, Read("b.dwg", nine), log);
            Assert.Equal((0.0, 250.0), (kept.MinPoint.X, kept.MaxPoint.X));
            Assert.InRange(kept.MinPoint.Y, 90, 99);
            Assert.InRange(kept.MaxPoint.Y, 101, 110);
        }

        private static IEnumerable<Color> Pixels(Bitmap image)
        {
            for (int y = 0; y < image.Height; y += 3)
            {
                for (int x = 0; x < image.Width; x += 3)
                {
                    yield return image.GetPixel(x, y);
                }
            }
        }
    }
}
