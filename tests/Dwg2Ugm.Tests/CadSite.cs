/*
 * Builds a throwaway CAD installation for Dwg2Ugm tests and runs its programs under mono. The
 * constructor copies the host, plug-in and helper folders out of the repository, points two
 * plug-in config files at a free loopback port, then starts CloudServer on that port and waits for
 * its ready line. The other members launch gcad.exe against this layout, read its logs and parse
 * UGM JSON. Every process started here shares the site's working folder and its store and registry
 * variables, and Dispose kills the cloud process and deletes the folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Dwg2Ugm.Tests
{
    /// <summary>
    /// One machine with the CAD for a test, in a temp folder: gcad.exe (the host stand-in) in "浩辰CAD2024", the
    /// installed plug-in layout in CADPlugIn/&lt;dll folder&gt;, a registry (MONO_REGISTRY_PATH) and an object store
    /// (OSS_STORE_DIR) of its own, and the cloud stand-in on a free loopback port that AlyCadConfig.json (key) and
    /// GlobalConfig.json (status service, every port) point at.
    /// </summary>
    public sealed class CadSite : IDisposable
    {
        /// <summary>
        /// Found once by walking up from the test assembly to the first folder that contains
        /// 003_Dwg2Ugm.
        /// </summary>
        public static readonly string Repo = FindRepo();
        /// <summary>
        /// A GUID in the folder name gives each site its own tree.
        /// </summary>
        public readonly string Root = Path.Combine(Path.GetTempPath(), "Dwg2Ugm.Site_" + Guid.NewGuid().ToString("N"));
        public readonly string CadDir, PlugInDir, DllDir, Store, Registry;
        /// <summary>
        /// Every line CloudServer prints. Access is locked because output arrives on another
        /// thread.
        /// </summary>
        public readonly List<string> CloudLines = new List<string>();
        private readonly Process mCloud;

        /// <summary>
        /// mode is written into GlobalConfig.json's RootDll_IsDwg2UgmDll_FuncTypeStr. dllFolder
        /// only names the target folder, whose content is always copied from Dwg2UgmDll_Gstar2024.
        /// </summary>
        public CadSite(string mode, string dllFolder = "Dwg2UgmDll_Gstar2024")
        {
            CadDir = Path.Combine(Root, "浩辰CAD2024");
            PlugInDir = Path.Combine(Root, "CADPlugIn");
            DllDir = Path.Combine(PlugInDir, dllFolder);
            Store = Path.Combine(Root, "oss");
            Registry = Path.Combine(Root, "registry");
            Copy(Path.Combine(Repo, "stubs", "GcadHost", "bin", "Debug", "net48"), CadDir);
            Copy(Path.Combine(Repo, "003_Dwg2Ugm", "bin", "CADPlugIn", "Dwg2UgmDll_Gstar2024"), DllDir);
            Copy(Path.Combine(Repo, "003_Dwg2Ugm", "bin", "CADPlugIn", "Encap4PctaDll"), Path.Combine(PlugInDir, "Encap4PctaDll"));

            // The port is chosen before the configs are rewritten so both files and the server
            // agree on it.
            int port = FreePort();
            Config("AlyCadConfig.json", c => c["BaseUrl"] = $"http://127.0.0.1:{port}/sts/getAliyunKey");
            Config("GlobalConfig.json", c =>
            {
                // Only properties named MingDao_…_Port are redirected to the port.
                foreach (var p in c.Properties().Where(p => p.Name.StartsWith("MingDao_") && p.Name.EndsWith("_Port")).ToList())
                {
                    p.Value = port;
                }
                c["RootDll_IsDwg2UgmDll_FuncTypeStr"] = mode;
            });

            string cloudDir = Path.Combine(Repo, "stubs", "CloudServer", "bin", "Debug", "net48");
            mCloud = Start(Path.Combine(cloudDir, "CloudServer.exe"), port.ToString());
            var ready = new ManualResetEventSlim();
            // The handler is attached before BeginOutputReadLine so no line is missed. A null Data
            // marks the end of the stream and is skipped.
            mCloud.OutputDataReceived += (s, e) =>
            {
                if (e.Data == null) return;
                lock (CloudLines) CloudLines.Add(e.Data);
                if (e.Data.StartsWith("CloudServer listening")) ready.Set();
            };
            mCloud.BeginOutputReadLine();
            // Waits up to 30 seconds for the "CloudServer listening" line, otherwise the site
            // fails to build.
            Assert.True(ready.Wait(30000), "CloudServer did not start");
        }

        /// <summary>
        /// Concatenates every _App_*.log in the plug-in's Cache folder, in the order GetFiles
        /// returns them.
        /// </summary>
        public string Log => string.Concat(Directory.GetFiles(Path.Combine(DllDir, "Cache"), "_App_*.log").Select(File.ReadAllText));

        public string DataFolder => Path.Combine(DllDir, "Cache", "Dwg2UgmData");

        public bool CloudSaid(string line)
        {
            lock (CloudLines) return CloudLines.Contains(line);
        }

        /// <summary>A drawing of tests/Dwg2Ugm.Tests/Data copied to path (relative to the site).</summary>
        public string Drawing(string name, string path)
        {
            string to = Path.Combine(Root, path);
            Directory.CreateDirectory(Path.GetDirectoryName(to));
            File.Copy(Path.Combine(Repo, "tests", "Dwg2Ugm.Tests", "Data", name), to, true);
            return to;
        }

        /// <summary>Starts gcad.exe with the plug-in on its command line, types the lines and waits until it ends.</summary>
        public string Gcad(params string[] lines)
        {
            // Input is closed after writing, so gcad.exe reaches end of input once the lines are
            // used up. Output is read to the end before waiting up to two minutes for exit.
            Process gcad = StartGcad(true);
            gcad.StandardInput.Write(string.Join("\n", lines) + "\n");
            gcad.StandardInput.Close();
            string output = gcad.StandardOutput.ReadToEnd();
            Assert.True(gcad.WaitForExit(120000), "gcad.exe did not end");
            return output;
        }

        public Process StartGcad(bool withPlugIn)
        {
            string args = withPlugIn ? "\"" + Path.Combine(DllDir, "Dwg2Ugm.dll") + "\"" : "";
            return Start(Path.Combine(CadDir, "gcad.exe"), args, true);
        }

        /// <summary>
        /// Runs every program through mono with MONO_IOMAP=all, so Windows-style paths resolve on
        /// the host file system. Root is created first because it is the working folder.
        /// </summary>
        public Process Start(string exe, string args, bool input = false)
        {
            var start = new ProcessStartInfo("mono", $"\"{exe}\" {args}")
            {
                UseShellExecute = false,
                RedirectStandardInput = input,
                RedirectStandardOutput = true,
                WorkingDirectory = Root,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["OSS_STORE_DIR"] = Store;
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = Registry;
            Directory.CreateDirectory(Root);
            return Process.Start(start);
        }

        public static JObject Json(string path)
        {
            return JObject.Parse(File.ReadAllText(path, Encoding.UTF8));
        }

        /// <summary>The UGM graph's nodes ("data" of each element) of one definition (Line, Text, Layer, ...).</summary>
        public static List<JObject> Nodes(JObject graph, string definition)
        {
            // Keeps each node's data object whose definition matches, in graph order.
            return graph["elements"]["nodes"].Select(n => (JObject)n["data"]).Where(d => (string)d["definition"] == definition).ToList();
        }

        /// <summary>
        /// Reads, edits and rewrites one file in the copied plug-in's Config folder, so it must run
        /// after that copy.
        /// </summary>
        private void Config(string name, Action<JObject> change)
        {
            string path = Path.Combine(DllDir, "Config", name);
            JObject config = JObject.Parse(File.ReadAllText(path));
            change(config);
            File.WriteAllText(path, config.ToString());
        }

        /// <summary>
        /// Recursive copy that skips any subfolder named Cache at every level. File.Copy without
        /// overwrite throws if a target file already exists.
        /// </summary>
        private static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
            {
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
            }
            foreach (string sub in Directory.GetDirectories(from).Where(d => Path.GetFileName(d) != "Cache"))
            {
                Copy(sub, Path.Combine(to, Path.GetFileName(sub)));
            }
        }

        /// <summary>
        /// Binding port 0 lets the OS pick a free loopback port. The listener is stopped at once so
        /// CloudServer can bind that port.
        /// </summary>
        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private static string FindRepo()
        {
            // CodeBase is a URI, so LocalPath turns it into a file path.
            string dir = Path.GetDirectoryName(new Uri(typeof(CadSite).Assembly.CodeBase).LocalPath);
            while (!Directory.Exists(Path.Combine(dir, "003_Dwg2Ugm")))
            {
                dir = Path.GetDirectoryName(dir);
            }
            return dir;
        }

        public void Dispose()
        {
            // Kill throws InvalidOperationException if the process already exited. A delete
            // failing with IOException leaves the folder in place.
            try { mCloud.Kill(); } catch (InvalidOperationException) { }
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }
    }
}
