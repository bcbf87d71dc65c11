using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Dwg2Ugm.Tests
{
    /// <summary>
    /// UWindowDwg2Ugm typed in gcad.exe on Data/plan.dwg, one CAD session each (the command closes every drawing when
    /// it is done): the whole drawing, the whole grid as a region (DeepenDesign: axis grid), the lower left bay as a
    /// region, and paper space Layout1 through its viewport. Each graph is uploaded as dwg2ugm/&lt;row id&gt;_RawGraph.json.
    /// </summary>
    public sealed class Conversions : IDisposable
    {
        public readonly CadSite Site = new CadSite("Debug");
        public readonly string Dwg;
        public readonly Dictionary<string, string> Output = new Dictionary<string, string>();

        public Conversions()
        {
            Dwg = Site.Drawing("plan.dwg", "drawings/plan.dwg");
            Convert("W1", "", "Old", "ApartCombi", "ModelSpace_");
            Convert("R1", "-2500,-2500\n14500,10500", "SelfBuild", "DeepenDesign", "ModelSpace_");
            Convert("R2", "6000,4000\n0,0", "Old", "NotApartCombi", "ModelSpace_");
            Convert("P1", "0,0\n297,210", "Old", "ApartCombi", "PaperSpace_Layout1");
        }

        private void Convert(string rowId, string points, string origin, string source, string space)
        {
            Output[rowId] = Site.Gcad("UWindowDwg2Ugm", Dwg, points, rowId, origin, source, "Architecture", space, "quit");
        }

        public JObject Graph(string rowId) => CadSite.Json(Path.Combine(Site.Store, "dwg2ugm-local", "dwg2ugm", rowId + "_RawGraph.json"));

        public List<string> Texts(string rowId) => CadSite.Nodes(Graph(rowId), "Text").Select(t => (string)t["content"]).ToList();

        public List<string> Layers(string rowId) => CadSite.Nodes(Graph(rowId), "Layer").Select(t => (string)t["name"]).ToList();

        public void Dispose() => Site.Dispose();
    }

    [Collection("PlugIn")]
    public class ConversionTests : IClassFixture<Conversions>
    {
        private readonly Conversions mRuns;

        public ConversionTests(Conversions runs)
        {
            mRuns = runs;
        }

        // Graph JSON in Cache/Dwg2UgmData, statistics log (whole) or axis grid (region), both uploaded with a key
        // from the cloud, then the status service told.
        [Fact]
        public void UWindowDwg2Ugm_WholeAndRegion_WriteUploadAndNotify()
        {
            string[] written = Directory.GetFiles(mRuns.Site.DataFolder).Select(Path.GetFileName).ToArray();
            Assert.Contains(written, f => f.StartsWith("plan_") && f.EndsWith("_Stats.log"));
            Assert.Contains(written, f => f.StartsWith("plan_") && f.EndsWith("_-2500_-2500_14500_10500_RawGraph.json"));
            Assert.Contains(written, f => f.StartsWith("plan_") && f.EndsWith("_-2500_-2500_14500_10500_AxisGrid.json"));
            Assert.Single(written, f => f.EndsWith("_AxisGrid.json"));

            string uploaded = Path.Combine(mRuns.Site.Store, "dwg2ugm-local", "dwg2ugm");
            Assert.Equal(new[] { "P1_RawGraph.json", "R1_AxisGrid.json", "R1_RawGraph.json", "R2_RawGraph.json", "W1_RawGraph.json" },
                Directory.GetFiles(uploaded).Select(Path.GetFileName).OrderBy(f => f));
            Assert.Contains("Filter line (saved/all):", File.ReadAllText(Directory.GetFiles(mRuns.Site.DataFolder, "*_Stats.log").Single()));

            Assert.True(mRuns.Site.CloudSaid("STATE updateProjectDrawingState W1 notTangent"));
            Assert.True(mRuns.Site.CloudSaid("STATE updateDrawingROIState R1 roi Architecture"));
            Assert.True(mRuns.Site.CloudSaid("STATE updateDrawingRecogTaskState R2 recognized "));
            // A fresh key for each upload.
            Assert.Equal(5, mRuns.Site.CloudLines.Count(l => l == "POST /sts/getAliyunKey"));
        }

        // Flt configs outside a region: lines of 100..100000 mm stay; arcs, circles, fills, small blocks and their
        // attributes go; frozen and off layers and splines go everywhere.
        [Fact]
        public void WholeDrawing_FiltersByClassSizeAndLayer()
        {
            JObject graph = mRuns.Graph("W1");
            foreach (string definition in new[] { "Arc", "Circle", "Solid" })
            {
                Assert.Empty(CadSite.Nodes(graph, definition));
            }
            Dictionary<string, JArray> points = CadSite.Nodes(graph, "Point").ToDictionary(p => (string)p["id"], p => (JArray)p["location"]);
            List<double> lengths = CadSite.Nodes(graph, "Line").Select(l => Length(points[(string)l["start"]], points[(string)l["end"]])).ToList();
            Assert.All(lengths, l => Assert.InRange(l, 100, 100000));
            Assert.Contains(15000, lengths);
            Assert.DoesNotContain("M1", mRuns.Texts("W1"));
            Assert.DoesNotContain("FROZEN", mRuns.Layers("W1"));
            Assert.DoesNotContain("OFF", mRuns.Layers("W1"));
            Assert.Contains("Filter arc (saved/all): 0/", File.ReadAllText(Directory.GetFiles(mRuns.Site.DataFolder, "*_Stats.log").Single()));
        }

        // Inside a region curves, blocks (exploded, with their attributes), hatches, solids and all texts stay; MText
        // lines are texts of their own, \U+ escapes are decoded and level texts are at rotation 0.
        [Fact]
        public void Region_KeepsCurvesBlocksAttributesHatchAndTexts()
        {
            JObject graph = mRuns.Graph("R1");
            Assert.Equal(8, CadSite.Nodes(graph, "Circle").Count);
            Assert.Contains(CadSite.Nodes(graph, "Arc"), a => Math.Abs((double)a["radius"] - 900) < 1e-6);
            Assert.Contains(CadSite.Nodes(graph, "Arc"), a => (double)a["radius"] == 1500);
            Assert.Subset(new HashSet<string>(mRuns.Texts("R1")), new HashSet<string> { "M1", "M2", "客厅", "卧室", "走廊", "说明", "墙厚200", "1", "A", "D" });
            Assert.Equal(0, (double)CadSite.Nodes(graph, "Text").Single(t => (string)t["content"] == "客厅")["rotation"]);
            Assert.Subset(new HashSet<string>(mRuns.Layers("R1")), new HashSet<string> { "DOOR", "DOOR.DOOR", "HATCH.ANSI31", "AXIS", "WALL" });
            Assert.Equal(new[] { "ANSI31", "SOLID" }, CadSite.Nodes(graph, "Solid").Select(s => (string)s["pattern"]).OrderBy(p => p));
            Assert.Equal(1600, (double)CadSite.Nodes(graph, "Solid").Single(s => (string)s["pattern"] == "SOLID")["contourLength"], 6);
            Assert.DoesNotContain("FROZEN", mRuns.Layers("R1"));
            Assert.DoesNotContain("OFF", mRuns.Layers("R1"));
            Assert.DoesNotContain("M?", mRuns.Texts("R1"));
        }

        // Only what touches the region is kept (whole, not cut); corners may be given in any order.
        [Fact]
        public void Region_DropsWhatLiesOutside()
        {
            List<string> texts = mRuns.Texts("R2");
            Assert.Contains("客厅", texts);
            Assert.Contains("M2", texts);
            Assert.DoesNotContain("卧室", texts);
            Assert.DoesNotContain("说明", texts);
            Assert.DoesNotContain(CadSite.Nodes(mRuns.Graph("R2"), "Circle"), c => (double)c["radius"] == 300);
            Assert.Contains(CadSite.Nodes(mRuns.Graph("R2"), "Point"), p => (double)p["location"][0] == 13500);
        }

        // Axis grid (DeepenDesign regions only): each labelled axis line by its label, and their crossings.
        [Fact]
        public void AxisGrid_NamesLinesByLabelsAndCrossesThem()
        {
            string file = Directory.GetFiles(mRuns.Site.DataFolder, "*_AxisGrid.json").Single();
            JObject grid = CadSite.Json(file);
            Dictionary<string, JToken> axes = grid["AxisGrid"].ToDictionary(a => (string)a["Name"]);
            Assert.Equal(new[] { "1", "2", "3", "A", "B", "C", "D" }, axes.Keys.OrderBy(k => k));
            Assert.Equal(6000, (double)axes["2"]["Start"][0]);
            Assert.Equal(4000, (double)axes["B"]["Start"][1]);
            Assert.Contains(grid["Intersection"], i => (string)i["Name1"] == "1" && (string)i["Name2"] == "A"
                || (string)i["Name1"] == "A" && (string)i["Name2"] == "1");
            Assert.Equal(6, CadSite.Nodes(mRuns.Graph("R1"), "AxisGrid").Count);
        }

        // Paper space: the layout's own lines, and model space seen through its viewport in model coordinates.
        [Fact]
        public void PaperSpaceRegion_ReadsLayoutAndModelThroughViewport()
        {
            List<string> layers = mRuns.Layers("P1");
            Assert.Contains(layers, l => l.EndsWith("FRAME"));
            Assert.Contains("WALL", layers);
            Assert.Contains("客厅", mRuns.Texts("P1"));
            Assert.Contains(CadSite.Nodes(mRuns.Graph("P1"), "Point"), p => (double)p["location"][0] == 12100);
        }

        private static double Length(JArray a, JArray b)
        {
            return Math.Sqrt(Math.Pow((double)a[0] - (double)b[0], 2) + Math.Pow((double)a[1] - (double)b[1], 2));
        }
    }
}
