using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Dwg2Ugm.Src.OperateUgm;
using Newtonsoft.Json.Linq;
using Xunit;
using Sdk = Dwg2Ugm.Src.UgmSdk;

namespace Dwg2Ugm.Tests
{
    /// <summary>
    /// The programs WallTypeRecognize.exe and TestUgmSdk.exe, and the plug-in's public UGM calls, on the UGM files of
    /// tests/Dwg2Ugm.Tests/Data: structure.json (a 10 x 8 m box of main walls, axes 1/A at 0) and architecture.json
    /// (the same box on a "Wall" layer plus a partition on another, drawn 89100 higher, axis 1 at 89100).
    /// </summary>
    [Collection("PlugIn")]
    public class ProgramTests : IDisposable
    {
        private readonly string mDir = Path.Combine(Path.GetTempPath(), "Dwg2Ugm.Programs_" + Guid.NewGuid().ToString("N"));

        public ProgramTests(PlugInFixture fixture)
        {
            Directory.CreateDirectory(mDir);
            // The CAD finds the plug-in's native OpenCV library beside the plug-in; this process took OpenCvSharp.dll from
            // the tests' folder, so the library (soname libOpenCvSharpExtern.so) is loaded from the plug-in's folder first.
            dlopen(Path.Combine(fixture.mDwg2UgmDll_FolderPath, "libOpenCvSharpExtern.so"), 0x102);
        }

        [DllImport("libdl.so.2")]
        private static extern IntPtr dlopen(string file, int mode);

        // The fixed structure/architecture paths (shift 0,-89100); the layer on the structure's walls becomes
        // MainWall, the partition's DryWall, and the drawing is marked as recognized.
        [Fact]
        public void WallTypeRecognize_TagsWallLayers()
        {
            string testFile = Path.Combine(mDir, "C:", "Users", "devuser", "RiderProjects", "WallTypeRecognize", "WallTypeRecognize", "TestFile");
            Directory.CreateDirectory(Path.Combine(testFile, "结构图承重墙两个图层"));
            File.Copy(CommandRuns.Data("structure.json"), Path.Combine(testFile, "结构图承重墙两个图层", "structure.json"));
            File.Copy(CommandRuns.Data("architecture.json"), Path.Combine(testFile, "结构图承重墙两个图层", "architecture.json"));

            Run(Path.Combine("003_Dwg2Ugm", "WallTypeRecognize", "bin", "Debug", "net48", "WallTypeRecognize.exe"));

            AssertRecognized(CadSite.Json(Path.Combine(testFile, "new.json")));
        }

        // TestUgmSdk writes graph.json in the working folder: two lines and a circle on one layer, an axis grid,
        // a wall and a main wall of the three.
        [Fact]
        public void TestUgmSdk_WritesGraph()
        {
            Run(Path.Combine("003_Dwg2Ugm", "TestUgmSdk", "bin", "Debug", "net48", "TestUgmSdk.exe"));

            JObject graph = CadSite.Json(Path.Combine(mDir, "graph.json"));
            Assert.Equal("mainwall", (string)CadSite.Nodes(graph, "Layer").Single()["bcTag"]);
            Assert.Equal(2, CadSite.Nodes(graph, "Line").Count);
            Assert.Equal(10.0, (double)CadSite.Nodes(graph, "Circle").Single()["radius"]);
            Assert.Equal(3, ((JArray)CadSite.Nodes(graph, "Wall").Single()["components"]).Count);
            Assert.Single(CadSite.Nodes(graph, "AxisGrid"));
        }

        // UgmSdk: elements added through UGM are written by SaveUgm(path); a point is shared by every element
        // at its x and y.
        [Fact]
        public void UgmSdk_AddAndSave_SharesPoints()
        {
            Sdk.UGM ugm = new Sdk.UGM();
            Sdk.Layer layer = ugm.AddLayer("W", "a_0", "Wall");
            Sdk.RenderMaterial material = ugm.AddMaterial(1, 0, 1, "straight");
            ugm.AddLine(layer, material, new[] { 0.0, 0, 0 }, new[] { 1000.0, 0, 0 });
            ugm.AddLine(layer, material, new[] { 1000.0, 0, 0 }, new[] { 1000.0, 500, 0 });
            Assert.Same(ugm.AddMaterial(1, 0, 1, "straight"), material);
            string path = Path.Combine(mDir, "sdk.json");

            ugm.SaveUgm(path);

            JObject graph = CadSite.Json(path);
            Assert.Equal(3, CadSite.Nodes(graph, "Point").Count);
            var lines = CadSite.Nodes(graph, "Line");
            Assert.Equal((string)lines[0]["end"], (string)lines[1]["start"]);
            // Each line is linked to its layer.
            Assert.Equal(2, graph["elements"]["edges"].Count(e => (string)e["data"]["Target"] == layer.id));
            Assert.Single(CadSite.Nodes(graph, "RenderMaterial"));
        }

        // AutoVisionRecogArchiFunc: aligned by the axes of the same name (AlignUgmsCoor), then recognized as WallTypeRecognize does.
        [Fact]
        public void AutoVisionRecogArchiFunc_AlignsByAxesAndRecognizes()
        {
            JObject archi = CadSite.Json(CommandRuns.Data("architecture.json")), struc = CadSite.Json(CommandRuns.Data("structure.json"));
            Vector first = new Vector(), second = new Vector();
            AlignUgmsCoor.CalcAlignVecs(archi, struc, ref first, ref second);
            Assert.Equal((0.0, -89100.0, 0.0, 0.0), (first.mX, first.mY, second.mX, second.mY));

            string output = Path.Combine(mDir, "architectureNew.json");
            Assert.True(AutoVisionRecogArchi.AutoVisionRecogArchiFunc(CommandRuns.Data("architecture.json"), CommandRuns.Data("structure.json"), output));
            AssertRecognized(CadSite.Json(output));

            // Without main walls in the structure nothing is matched.
            string noWalls = Path.Combine(mDir, "noWalls.json");
            File.WriteAllText(noWalls, File.ReadAllText(CommandRuns.Data("structure.json")).Replace("\"MainWall\"", "\"None\""));
            Assert.False(AutoVisionRecogArchi.AutoVisionRecogArchiFunc(CommandRuns.Data("architecture.json"), noWalls, output));
            Assert.False(File.Exists(output));
        }

        // DiffUgmsTool: per kind, the ids changed, added or removed between two UGM files, and duplicate ids.
        [Fact]
        public void DiffUgmsTool_ListsChangedAddedRemovedAndDuplicates()
        {
            string before = CommandRuns.Data("storey_1st.json");
            JObject after = CadSite.Json(before);
            after["point"][0]["location"][0] = 0.05;                  // within 0.1: same
            after["point"][1]["location"][0] = 10001;                 // moved: changed
            ((JArray)after["line"]).RemoveAt(3);                      // removed
            ((JArray)after["room"]).Add(after["room"][0].DeepClone()); // duplicate id
            after["scanstation"][0]["room"] = "room2";                // changed
            string afterPath = Path.Combine(mDir, "after.json"), result = Path.Combine(mDir, "diff.json");
            File.WriteAllText(afterPath, after.ToString());

            DiffUgms.DiffUgmsTool(before, afterPath, result);

            JObject diff = CadSite.Json(result);
            Assert.Equal(new[] { "A_c1" }, diff["DiffA2B"]["point_1"].Select(t => (string)t));
            Assert.Equal(new[] { "A_w3" }, diff["DiffA2B"]["line_1"].Select(t => (string)t));
            Assert.Equal(new[] { "A_s1" }, diff["DiffA2B"]["scanstation_1"].Select(t => (string)t));
            Assert.Equal(new[] { "room1" }, diff["DupIds_After"]["room_1"].Select(t => (string)t));
            Assert.Empty(diff["DupIds_Before"]["room_0"]);
        }

        private static void AssertRecognized(JObject ugm)
        {
            Assert.True((bool)ugm["autoRecogDrawing"]);
            Assert.Equal(new[] { "A_WALL:MainWall", "A_PART:DryWall", "A_TEXT:None" },
                CadSite.Nodes(ugm, "Layer").Select(l => l["name"] + ":" + l["bcTag"]));
        }

        private void Run(string exe)
        {
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(CadSite.Repo, exe) + "\"")
            {
                UseShellExecute = false,
                WorkingDirectory = mDir,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process program = Process.Start(start))
            {
                Assert.True(program.WaitForExit(60000));
                Assert.Equal(0, program.ExitCode);
            }
        }

        public void Dispose()
        {
            try { Directory.Delete(mDir, true); } catch (IOException) { }
        }
    }
}
