using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using Dwg2Ugm.Src.Sample;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.DatabaseServices;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Dwg2Ugm.Tests
{
    /// <summary>
    /// The remaining commands typed in gcad.exe with Data/arch.dwg open. Their input lies where their fixed Windows
    /// paths lead under MONO_IOMAP=all from the CAD's working folder: "C:\Users\Administrator\Desktop\x" is
    /// &lt;site&gt;/C:/Users/Administrator/Desktop/x. A second session runs TestB and TestDiff without usable input.
    /// </summary>
    public sealed class CommandRuns : IDisposable
    {
        public readonly CadSite Site = new CadSite("Debug");
        public readonly string Desktop, Xml;
        public readonly Dictionary<string, string> Output, OutputNoInput;
        public const string OriginJson = "9217be0d-98da-460c-92d9-30fd571ec0d4_origin.json";

        public CommandRuns()
        {
            Desktop = Path.Combine(Site.Root, "C:", "Users", "Administrator", "Desktop");
            Directory.CreateDirectory(Desktop);
            File.WriteAllText(Path.Combine(Desktop, "new.txt"), "new text 新");
            foreach (string storey in new[] { "1st", "2nd", "3rd" })
            {
                using (FileStream gz = File.Create(Path.Combine(Desktop, storey + ".json.gz")))
                using (GZipStream zip = new GZipStream(gz, CompressionMode.Compress))
                {
                    byte[] json = File.ReadAllBytes(Data("storey_" + storey + ".json"));
                    zip.Write(json, 0, json.Length);
                }
            }
            File.WriteAllText(Path.Combine(Desktop, OriginJson), "{\"elements\":{\"nodes\":[" +
                "{\"id\":\"a\",\"definition\":\"Line\",\"start\":\"p1\",\"end\":\"p1\"},{\"id\":\"b\",\"definition\":\"Point\"}]}}");
            Xml = Site.Drawing("scan.xml", "xml/scan.xml");
            string dwg = Site.Drawing("arch.dwg", "drawings/arch.dwg");
            foreach (string key in new[] { "dwg/2d6bd5de14f4139474163b414164efd9.dwg", "dwg/0c636fac69b4c3e2a6f9c3cee6a30a75.dwg" })
            {
                string obj = Path.Combine(Site.Store, "dwg2ugm-local", key);
                Directory.CreateDirectory(Path.GetDirectoryName(obj));
                File.WriteAllText(obj, "GSCAD-DRAWING 1\n# object " + key + "\n");
            }
            // TestHttp overwrites an older, longer file.
            File.WriteAllText(Path.Combine(Site.DllDir, "2d6bd5de14f4139474163b414164efd9.dwg"), new string('#', 100));

            Output = Gcad(Site, dwg, "TestPaperSpace", "TestVp", "B1", "TestCalc", "TestB", "TestDiff", "TestCSUGM", "TestMU",
                "TestXml", Xml, "TestHttp", "TestDownload", "quit");

            File.Delete(Path.Combine(Desktop, "new.txt"));
            File.WriteAllText(Path.Combine(Desktop, OriginJson), "{\"nodes\":[]}");
            OutputNoInput = Gcad(Site, dwg, "TestB", "TestDiff", "quit");
        }

        public static string Data(string name) => Path.Combine(CadSite.Repo, "tests", "Dwg2Ugm.Tests", "Data", name);

        /// <summary>gcad.exe with the plug-in and a drawing on its command line; the output of each command by name.</summary>
        public static Dictionary<string, string> Gcad(CadSite site, string dwg, params string[] lines)
        {
            Process gcad = site.Start(Path.Combine(site.CadDir, "gcad.exe"), $"\"{Path.Combine(site.DllDir, "Dwg2Ugm.dll")}\" \"{dwg}\"", true);
            gcad.StandardInput.Write(string.Join("\n", lines) + "\n");
            gcad.StandardInput.Close();
            string output = gcad.StandardOutput.ReadToEnd();
            Assert.True(gcad.WaitForExit(120000), "gcad.exe did not end");
            Dictionary<string, string> byCommand = new Dictionary<string, string>();
            foreach (string part in output.Split(new[] { "\nCommand: " }, StringSplitOptions.None).Skip(1))
            {
                string name = part.Split('\n')[0];
                byCommand[name] = byCommand.ContainsKey(name) ? byCommand[name] + part : part;
            }
            return byCommand;
        }

        public void Dispose() => Site.Dispose();
    }

    public class CommandTests : IClassFixture<CommandRuns>
    {
        private readonly CommandRuns mRuns;

        public CommandTests(CommandRuns runs)
        {
            mRuns = runs;
        }

        // Read-only commands (layouts; viewports, XData and explode of the picked axis label; geometry
        // maths) run through on the open drawing.
        [Theory]
        [InlineData("TestPaperSpace")]
        [InlineData("TestVp")]
        [InlineData("TestCalc")]
        public void ReadOnlyCommands_RunOnOpenDrawing(string command)
        {
            Assert.DoesNotContain("Exception", mRuns.Output[command]);
        }

        // TestB reads new.txt from the fixed desktop path; without it the command fails with the missing file.
        [Fact]
        public void TestB_ReadsNewTxt_FailsWithoutIt()
        {
            Assert.Equal("TestB\n", mRuns.Output["TestB"]);
            Assert.Contains("NotFoundException", mRuns.OutputNoInput["TestB"]);
        }

        // TestDiff walks elements.nodes of the fixed origin JSON; a file without them fails.
        [Fact]
        public void TestDiff_WalksNodes_FailsWithoutThem()
        {
            Assert.Equal("TestDiff\n", mRuns.Output["TestDiff"]);
            Assert.Contains("NullReferenceException", mRuns.OutputNoInput["TestDiff"]);
        }

        // TestCSUGM builds 10000 lines, a wall and a main wall through the UGM SDK into graph.json (working
        // folder) and stamps start and end into time.log beside the plug-in.
        [Fact]
        public void TestCSUGM_WritesGraphAndTimeLog()
        {
            JObject graph = CadSite.Json(Path.Combine(mRuns.Site.Root, "graph.json"));
            Assert.Equal(10000, CadSite.Nodes(graph, "Line").Count);
            Assert.Equal(20000, CadSite.Nodes(graph, "Point").Count);
            Assert.Equal(10000, ((JArray)CadSite.Nodes(graph, "MainWall").Single()["components"]).Count);
            string end3 = (string)CadSite.Nodes(graph, "Line")[3]["end"];
            Assert.Equal(new[] { 32.0, 0, 0 }, CadSite.Nodes(graph, "Point").Single(p => (string)p["id"] == end3)["location"].Select(v => (double)v));
            string[] log = File.ReadAllLines(Path.Combine(mRuns.Site.DllDir, "time.log"));
            Assert.StartsWith("Start:", log[0]);
            Assert.StartsWith("End:", log[1]);
        }

        // TestMU merges the 2nd and 3rd storeys into the 1st (aligned by their main walls' boxes), writes
        // 1st_new.json(.gz) and redraws regions, stations and copied elements as drawings. The two storeys' living
        // rooms share the region id B_sp.
        [Fact]
        public void TestMU_MergesStoreysAndRedraws()
        {
            JObject merged = CadSite.Json(Path.Combine(mRuns.Desktop, "1st_new.json"));
            Assert.True(File.Exists(Path.Combine(mRuns.Desktop, "1st_new.json.gz")));
            // The 2nd storey's door, listed by its masonry station in room1, is copied into room1.
            Assert.Equal("room1", (string)merged["door"].Single()["room"]);
            Assert.Equal("B_win1", (string)merged["window"].Single()["id"]);
            // Lines of the stations' main walls, dry wall, door and window, on the 1st storey's layers, tagged by storey.
            Assert.Equal(new[] { "B_w0", "B_w3", "B_dw", "B_dl", "B_wl", "C_w1", "C_w2" }, merged["line"].Skip(4).Select(l => (string)l["id"]));
            Assert.Equal(new[] { 1, 1, 1, 1, 1, 2, 2 }, merged["line"].Skip(4).Select(l => (int)l["Storey"]));
            Assert.Equal("A_LDryWall", (string)merged["line"].Single(l => (string)l["id"] == "B_dw")["layer"]);
            // Points moved by the storey offset (50000 for the 2nd).
            Assert.Equal(new[] { 1000.0, 0, 0 }, merged["point"].Single(p => (string)p["id"] == "B_dla")["location"].Select(v => (double)v));
            // Stations: the two masonry ones of room1 into one at their middle, the two concrete ones likewise.
            JToken masonry = merged["scanstation"].Single(s => s["stage"].Count() == 2);
            Assert.Equal(new[] { 2000.0, 2500.0 }, masonry["point"].Take(2).Select(v => (double)v));
            Assert.Equal("A_s2_C_c1_merged", (string)merged["scanstation"].Single(s => s["stage"].Count() == 1)["id"]);
            Assert.Equal(4, merged["elements"]["nodes"].Count(n => (string)n["definition"] == "spatiallivingroom"));

            string[] dwgs = Directory.GetFiles(mRuns.Site.DataFolder, "Redraw*_1st_*.dwg");
            Assert.Equal(2, dwgs.Length);
            Assert.All(dwgs, d => Assert.StartsWith("GSCAD-DRAWING 1", File.ReadAllText(d)));
            Assert.Contains(dwgs, d => File.ReadAllText(d).Contains("room1"));
        }

        // TestXml draws the scan XML's upper-storey walls, doors (opening, leaf and swing) and windows on their
        // layers into RedrawXml.dwg beside the XML.
        [Fact]
        public void TestXml_DrawsWallsDoorsWindows()
        {
            Database db = new Database(false, true);
            db.ReadDwgFile(Path.Combine(Path.GetDirectoryName(mRuns.Xml), "RedrawXml.dwg"), FileShare.Read, true, "");
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                BlockTable bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);
                List<Entity> all = ((BlockTableRecord)tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead)).Cast<ObjectId>()
                    .Select(id => (Entity)tr.GetObject(id, OpenMode.ForRead)).ToList();
                Assert.Equal(new[] { "Xml_Wall", "Xml_Wall", "Xml_Door", "Xml_Door", "Xml_Door", "Xml_Window" }, all.Select(e => e.Layer));
                Assert.All(all, e => Assert.Equal(256, e.ColorIndex));
                Arc swing = all.OfType<Arc>().Single();
                Assert.Equal(900, swing.Radius, 6);
                Assert.Contains(swing.Center.X, new[] { 1000.0, 1900.0 });
                Assert.Equal(2, ((LayerTableRecord)tr.GetObject(((LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead))["Xml_Wall"], OpenMode.ForRead)).Color.ColorIndex);
            }
        }

        // TestHttp fetches a storage key from the cloud and downloads the object into the plug-in folder.
        [Fact]
        public void TestHttp_DownloadsObjectWithCloudKey()
        {
            Assert.Equal("GSCAD-DRAWING 1\n# object dwg/2d6bd5de14f4139474163b414164efd9.dwg\n",
                File.ReadAllText(Path.Combine(mRuns.Site.DllDir, "2d6bd5de14f4139474163b414164efd9.dwg")));
        }

        // TestDownload (key, then object) to the fixed desktop path, logged.
        [Fact]
        public void TestDownload_DownloadsObjectToDesktop()
        {
            Assert.Equal("GSCAD-DRAWING 1\n# object dwg/0c636fac69b4c3e2a6f9c3cee6a30a75.dwg\n",
                File.ReadAllText(Path.Combine(mRuns.Desktop, "testDownload.dwg")));
            Assert.Contains("Get AliyunKey success.", mRuns.Site.Log);
        }
    }

    /// <summary>DetectT and TestM show their answers in message boxes: run in the test process (on the drawing the
    /// CAD has open), each box read and closed by a WinForms timer.</summary>
    [Collection("PlugIn")]
    public class MessageCommandTests
    {
        public MessageCommandTests(PlugInFixture fixture)
        {
        }

        // Counts of IcDbWall/IcDbColumn/IcDbOpening objects; more than ten make a "Tangent" drawing.
        [Fact]
        public void DetectT_CountsArchitectureObjects_TangentAboveTen()
        {
            string text = File.ReadAllText(CommandRuns.Data("arch.dwg"));
            Assert.Equal(new[] { "Dwg is Tangent !|IcDbWall: 6\nIcDbColumn: 3\nIcDbOpening: 2\n" }, OnDrawing(text, TestManualHatch.DetectTangent));

            string ten = text.Replace("CUSTOM class=IcDbOpening block=WALLG\nCUSTOM class=IcDbOpening", "CUSTOM class=IcDbOpening");
            Assert.Equal(new[] { "Dwg is Not Tangent !|IcDbWall: 6\nIcDbColumn: 3\nIcDbOpening: 1\n" }, OnDrawing(ten, TestManualHatch.DetectTangent));
        }

        // The CAD class name of each picked entity.
        [Fact]
        public void TestM_ShowsClassNameOfEachPick()
        {
            TextReader input = HostSession.Input;
            HostSession.Input = new StringReader("C1 A1\n");
            try
            {
                Assert.Equal(new[] { "TestRx|AcDbLine", "TestRx|IcDbWall" }, OnDrawing(File.ReadAllText(CommandRuns.Data("arch.dwg")), TestManualHatch.TestMFunc));
            }
            finally
            {
                HostSession.Input = input;
            }
        }

        // Opens the drawing as the active document, runs the command and returns "caption|text" of every message box.
        private static List<string> OnDrawing(string drawing, Action command)
        {
            string path = Path.Combine(Path.GetTempPath(), "Dwg2Ugm.Tests_" + Guid.NewGuid().ToString("N") + ".dwg");
            File.WriteAllText(path, drawing);
            Document doc = (Document)Application.DocumentManager.AppContextOpenDocument(path);
            Assembly forms = Assembly.Load("System.Windows.Forms, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089");
            Type application = forms.GetType("System.Windows.Forms.Application");
            object timer = Activator.CreateInstance(forms.GetType("System.Windows.Forms.Timer"));
            List<string> boxes = new List<string>();
            EventHandler tick = (s, e) =>
            {
                foreach (object form in ((IEnumerable)application.GetProperty("OpenForms").GetValue(null)).Cast<object>().ToList())
                {
                    object text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(form);
                    boxes.Add(form.GetType().GetProperty("Text").GetValue(form) + "|" + text);
                    form.GetType().GetMethod("Close").Invoke(form, null);
                }
            };
            timer.GetType().GetEvent("Tick").AddEventHandler(timer, tick);
            timer.GetType().GetProperty("Interval").SetValue(timer, 50);
            timer.GetType().GetProperty("Enabled").SetValue(timer, true);
            try
            {
                command();
            }
            finally
            {
                timer.GetType().GetProperty("Enabled").SetValue(timer, false);
                doc.CloseAndDiscard();
                File.Delete(path);
            }
            return boxes;
        }
    }
}
