using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Dwg2Ugm.Tests
{
    [Collection("PlugIn")]
    public class HostJobTests
    {
        // gcad.exe loads the plug-in (Initialize) and, once idle, runs the mode of GlobalConfig.json: PCTA checks its
        // caller (not PCTA here: nothing more), MQTT subscribes to its tasks, Debug does nothing.
        [Theory]
        [InlineData("Debug", null)]
        [InlineData("PCTA", "IsInvokeByPcta:False")]
        [InlineData("MQTT", "Mqtt subscribed: task")]
        public void GcadLoadsPlugIn_FirstIdleRunsConfiguredMode(string mode, string marker)
        {
            using (CadSite site = new CadSite(mode))
            {
                Process gcad = site.StartGcad(true);
                gcad.StandardInput.Write("quit\n");
                gcad.StandardInput.Flush();
                string log = "";
                for (int i = 0; i < 600 && !gcad.HasExited && !(marker != null && log.Contains(marker)); i++)
                {
                    Thread.Sleep(100);
                    log = Directory.Exists(Path.Combine(site.DllDir, "Cache")) ? site.Log : "";
                }
                Assert.Equal(mode != "MQTT", gcad.HasExited);
                if (!gcad.HasExited) gcad.Kill();
                log = site.Log;

                Assert.Contains("Start Application Initialize!", log);
                Assert.Single(log.Split('\n'), l => l.Contains("When Application Idle!"));
                Assert.Equal(mode == "PCTA", log.Contains("StartDwg2Ugm_Pcta() Start!"));
                Assert.Equal(mode == "MQTT", log.Contains("Start MQTT Thread!"));
                if (marker != null) Assert.Contains(marker, log);
                Assert.Single(Directory.GetFiles(site.PlugInDir, $"GraphJsonGenerator_{mode}_1.0.0_*.txt"));
            }
        }

        // ULoop reads sub-commands until _Quit; _UWindowDwg2Jpg plots the drawing (here its extents, as PNG) beside
        // it with a _res.json; other words are ignored; the CAD then takes commands again.
        [Fact]
        public void ULoop_RunsSubCommandsUntilQuit()
        {
            using (CadSite site = new CadSite("Debug"))
            {
                string dwg = site.Drawing("plan.dwg", "drawings/plan.dwg");
                string output = site.Gcad("ULoop", "_UWindowDwg2Jpg", dwg, "png", "", "UVersion", "_Quit", "UVersion", "quit");

                Assert.Equal(3, output.Split('\n').Count(l => l.Contains("Cmd:")));
                string res = Directory.GetFiles(Path.GetDirectoryName(dwg), "plan_*_res.json").Single();
                string image = (string)JObject.Parse(File.ReadAllText(res)).Properties().First(p => p.Value.Type == JTokenType.String).Value;
                Assert.EndsWith(".png", image);
                Assert.True(new FileInfo(Directory.GetFiles(Path.GetDirectoryName(dwg), "plan_*.png").Single()).Length > 0);
                Assert.Contains("Command: UVersion", output);
            }
        }
    }
}
