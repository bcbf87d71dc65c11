/*
 * Tests the PCTA mode of the plug-in in two ways. The first test is a full run: a built PCTA.exe
 * registers the plug-in in a CadSite, starts the CAD, and the plug-in converts three regions and
 * quits. The other tests call SupportPctaPar.ResolvePar on task JSON files. Write puts those files
 * in the shared fixture's temp folder.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Dwg2Ugm.Src.Init;
using Dwg2Ugm.Src.Support;
using Xunit;

namespace Dwg2Ugm.Tests
{
    /// <summary>
    /// Classes in the "PlugIn" collection share one PlugInFixture instance, and xUnit does not run
    /// them in parallel with each other.
    /// </summary>
    [Collection("PlugIn")]
    public class PctaModeTests
    {
        /// <summary>
        /// Only its temp folder is used here: Write puts task files there, and one test looks there
        /// for a file that does not exist.
        /// </summary>
        private readonly PlugInFixture mFixture;

        public PctaModeTests(PlugInFixture fixture)
        {
            mFixture = fixture;
        }

        // gcad.exe installed as GstarCAD R24; PCTA.exe registers the plug-in (Dwg2UgmDll_Gstar2024), writes the task
        // where ParJson points and starts the CAD; the plug-in checks its caller, converts each region into
        // <outPath>/<row id>/, deletes the task and quits.
        [Fact]
        public void PctaStartsCad_EachRegionConvertedIntoTasksFolder_TaskDeletedAndCadQuits()
        {
            // The using block disposes the site when the test ends, whether or not an assertion
            // failed.
            using (CadSite site = new CadSite("PCTA", "Dwg2UgmDll_Gstar2024"))
            {
                // The install run must exit within 60 s before PCTA is started; WaitForExit
                // returns false on timeout, which fails the test.
                Assert.True(site.Start(Path.Combine(site.CadDir, "gcad.exe"), "/install").WaitForExit(60000));
                string pctaDir = Path.Combine(site.Root, "PCTA");
                // Copies the stub build's output into the site's PCTA folder and keeps each
                // relative path, so the config file lands in its nested subfolder.
                foreach (string file in new[] { "PCTA.exe", "Encap4Pcta.dll", "Newtonsoft.Json.dll", "CADPlugIn/Encap4PctaDll/EncapConfig/EncapConfig.json" })
                {
                    // File.Copy does not create folders, so the nested config path needs its
                    // folder first.
                    Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(pctaDir, file)));
                    File.Copy(Path.Combine(CadSite.Repo, "stubs", "PCTA", "bin", "Debug", "net48", file), Path.Combine(pctaDir, file));
                }
                string dwg = site.Drawing("plan.dwg", "drawings/plan.dwg");
                string tasks = Path.Combine(site.Root, "out", "tasks");

                Process pcta = site.Start(Path.Combine(pctaDir, "PCTA.exe"),
                    $"\"{site.PlugInDir}\" GstarCAD \"{dwg}\" \"{tasks}\" R1:-2500,-2500,14500,10500:DeepenDesign R2: R3:0,0,6000,4000:ApartCombi:Plan", true);
                // Closing standard input gives PCTA end-of-file if it reads the console, so the
                // run cannot wait for typed input.
                pcta.StandardInput.Close();
                // Reading all output before WaitForExit keeps a full output pipe from blocking
                // PCTA and with it the wait.
                string output = pcta.StandardOutput.ReadToEnd();
                // The 180 s limit covers the CAD starting, three conversions and quitting.
                Assert.True(pcta.WaitForExit(180000));

                Assert.Contains("InvokeExe: True", output);
                Assert.Contains("IsInvokeByPcta:True", site.Log);
                // The task file under the plug-in folder must be gone after the run.
                Assert.False(File.Exists(Path.Combine(site.PlugInDir, "Dwg2UgmPar.json")));
                // Paths are cut to be relative to the tasks folder (length + 1 drops the
                // separator) and sorted, so enumeration order does not matter. Only R1 also yields
                // an axis grid file.
                Assert.Equal(new[] { "R1/R1_AxisGrid.json", "R1/R1_RawGraph.json", "R2/R2_RawGraph.json", "R3/R3_RawGraph.json" },
                    Directory.GetFiles(tasks, "*", SearchOption.AllDirectories).Select(f => f.Substring(tasks.Length + 1)).OrderBy(f => f));
                // Only the content of R3's Text nodes is compared: one label must be present and
                // another absent.
                List<string> texts = CadSite.Nodes(CadSite.Json(Path.Combine(tasks, "R3", "R3_RawGraph.json")), "Text").Select(t => (string)t["content"]).ToList();
                Assert.Contains("客厅", texts);
                Assert.DoesNotContain("卧室", texts);
            }
        }

        // Task JSON: regions share the drawing and output folder of the root; a region missing a field or with an empty
        // source, type or space is dropped; a malformed corner is left out; corners are read with '.' decimals.
        [Fact]
        public void ResolvePar_RegionsShareRootPaths_IncompleteRegionsDropped()
        {
            // Trace: r1 is complete and kept. r2 lacks psMsName and r3 has an empty reqSrc, so
            // both are dropped. r4's first corner has only two numbers, so only its [5,5,0] corner
            // remains.
            string par = Write("{\"dwgFileFullPath\":\"/d/a.dwg\",\"outPath\":\"/o/tasks\",\"regions\":[" +
                "{\"rectUserInput\":[[0,0,0],[10.5,20,0]],\"rowId\":\"r1\",\"reqSrc\":\"ApartCombi\",\"drawingType\":\"Plan\",\"psMsName\":\"ModelSpace_\"}," +
                "{\"rectUserInput\":[],\"rowId\":\"r2\",\"reqSrc\":\"ApartCombi\",\"drawingType\":\"Plan\"}," +
                "{\"rectUserInput\":[],\"rowId\":\"r3\",\"reqSrc\":\"\",\"drawingType\":\"Plan\",\"psMsName\":\"ModelSpace_\"}," +
                "{\"rectUserInput\":[[0,0],[5,5,0]],\"rowId\":\"r4\",\"reqSrc\":\"DeepenDesign\",\"drawingType\":\"Plan\",\"psMsName\":\"PaperSpace_L\"}]}");

            List<DrawingParUnified> regions = SupportPctaPar.ResolvePar(par);

            // The kept regions keep their order from the file.
            Assert.Equal(new[] { "r1", "r4" }, regions.Select(r => r.mRowId));
            // Every region is Small and takes the root's drawing and outPath.
            Assert.All(regions, r => Assert.Equal((ParTypeEnum.Small, "/d/a.dwg", "/o/tasks"), (r.mParTypeEnum, r.mDwg_FilePath, r.mOutput_FolerPath)));
            // "10.5" must read as 10.5, not as a culture-formatted number.
            Assert.Equal(10.5, regions[0].mRectUserInput[1].X);
            Assert.Single(regions[1].mRectUserInput);
            // psMsName ends up in mSpaceName.
            Assert.Equal(("DeepenDesign", "PaperSpace_L"), (regions[1].mReqSrc, regions[1].mSpaceName));
        }

        // Without "regions" the root is one region (Big) with no output folder; an empty outPath gives no region at all.
        [Fact]
        public void ResolvePar_RootRegionOrEmptyOutPath()
        {
            List<DrawingParUnified> root = SupportPctaPar.ResolvePar(Write("{\"dwgFileFullPath\":\"/d/a.dwg\",\"rectUserInput\":[]," +
                "\"rowId\":\"r\",\"reqSrc\":\"ApartCombi\",\"drawingType\":\"Plan\",\"psMsName\":\"ModelSpace_\"}"));
            // The root with no "regions" array gives exactly one Big region, and its output folder
            // is the empty string.
            Assert.Equal((ParTypeEnum.Big, "/d/a.dwg", ""), (root.Single().mParTypeEnum, root.Single().mDwg_FilePath, root.Single().mOutput_FolerPath));

            // An empty outPath yields no region even though the region itself is complete.
            Assert.Empty(SupportPctaPar.ResolvePar(Write("{\"dwgFileFullPath\":\"/d/a.dwg\",\"outPath\":\"\",\"regions\":[{\"rectUserInput\":[]," +
                "\"rowId\":\"r\",\"reqSrc\":\"ApartCombi\",\"drawingType\":\"Plan\",\"psMsName\":\"ModelSpace_\"}]}")));
            // A path to a file that does not exist gives an empty list rather than an exception.
            Assert.Empty(SupportPctaPar.ResolvePar(Path.Combine(mFixture.mTemp_FolderPath, "missing.json")));
        }

        /// <summary>
        /// Each call uses a fresh GUID name, so tests sharing the fixture folder never overwrite
        /// each other's task. The fixture's Dispose removes the files.
        /// </summary>
        private string Write(string json)
        {
            string path = Path.Combine(mFixture.mTemp_FolderPath, System.Guid.NewGuid().ToString("N") + ".json");
            File.WriteAllText(path, json);
            return path;
        }
    }
}
