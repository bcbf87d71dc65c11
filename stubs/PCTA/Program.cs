// Stand-in for PCTA.exe, the installer host of Encap4Pcta.dll (not to be had). It does the host's part only:
// registers the plug-in for every installed GstarCAD version under a target folder, finds the registered
// parameter-JSON path, writes the conversion task there (drawing, output folder, regions: the JSON the Dwg2Ugm
// plug-in reads with SupportPctaPar.ResolvePar) and starts the newest GstarCAD, printing what each call returned.
using Encap4Pcta.Source;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace PCTA
{
    public static class Program
    {
        // PCTA.exe <target folder> <install type: GstarCAD | GstarArch | Null> [<drawing> <output folder> <region>...]
        //   region: <rowId>[:<x1>,<y1>,<x2>,<y2>[:<reqSrc>[:<drawingType>[:<space name>]]]] (no corners: the whole drawing;
        //   defaults ApartCombi, Architecture, ModelSpace_)
        public static int Main(string[] args)
        {
            KeepProcessName(args);
            if (args.Length < 2 || args.Length == 3)
            {
                Console.Error.WriteLine("usage: PCTA.exe <target folder> <GstarCAD|GstarArch|Null> [<drawing> <output folder> <region>...]");
                return 2;
            }
            InstallTypeEnum installType = (InstallTypeEnum)Enum.Parse(typeof(InstallTypeEnum), args[1], true);
            Interface encap = new Interface();

            List<string> versions = encap.DetectAllGstarVersionAndWriteRegedit(args[0]);
            Console.WriteLine($"DetectAllGstarVersionAndWriteRegedit: {versions.Count}");
            foreach (string version in versions)
            {
                Console.WriteLine($"    {version}");
            }
            string parJson = encap.GetParJsonFilePath(installType);
            Console.WriteLine($"GetParJsonFilePath: {parJson}");
            if (args.Length > 3 && parJson != "")
            {
                WriteTask(parJson, args[2], args[3], args.Skip(4));
                Console.WriteLine($"Task written: {parJson}");
            }
            Console.WriteLine($"InvokeExe: {encap.InvokeExe(installType)}");
            return 0;
        }

        [DllImport("libc", SetLastError = true)]
        private static extern int execv(string path, string[] argv);

        // The plug-in started by the CAD looks for its caller among the processes by name (PCTA). Other processes see
        // a Mono program under the runtime's file name (mono-sgen), so PCTA.exe restarts itself in place (same process
        // id) under a copy of the runtime named PCTA beside it, laid on the first run.
        private static void KeepProcessName(string[] args)
        {
            if (Environment.OSVersion.Platform != PlatformID.Unix || Path.GetFileName(File.ReadAllText("/proc/self/cmdline").Split('\0')[0]) == "PCTA")
            {
                return;
            }
            string self = Path.GetFullPath(Environment.GetCommandLineArgs()[0]);
            string runtime = Path.Combine(Path.GetDirectoryName(self), "PCTA");
            try
            {
                if (!File.Exists(runtime))
                {
                    File.Copy("/proc/self/exe", runtime);
                }
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                Console.Error.WriteLine($"Cannot lay {runtime}: {e.Message}");
                return;
            }
            execv(runtime, new[] { "PCTA", self }.Concat(args).Concat(new string[] { null }).ToArray());
        }

        private static void WriteTask(string parJson, string drawing, string outPath, IEnumerable<string> regions)
        {
            JArray regionsJson = new JArray();
            foreach (string region in regions)
            {
                string[] parts = region.Split(':');
                JArray rect = new JArray();
                if (parts.Length > 1 && parts[1] != "")
                {
                    double[] c = parts[1].Split(',').Select(v => double.Parse(v, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
                    rect.Add(new JArray(c[0], c[1], 0.0));
                    rect.Add(new JArray(c[2], c[3], 0.0));
                }
                regionsJson.Add(new JObject
                {
                    ["rectUserInput"] = rect,
                    ["rowId"] = parts[0],
                    ["reqSrc"] = parts.Length > 2 ? parts[2] : "ApartCombi",
                    ["drawingType"] = parts.Length > 3 ? parts[3] : "Architecture",
                    ["psMsName"] = parts.Length > 4 ? parts[4] : "ModelSpace_"
                });
            }
            // The registered value is a Windows path (<target>\Dwg2UgmPar.json).
            string path = parJson.Replace('\\', Path.DirectorySeparatorChar);
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            File.WriteAllText(path, new JObject
            {
                ["dwgFileFullPath"] = Path.GetFullPath(drawing),
                ["outPath"] = Path.GetFullPath(outPath),
                ["regions"] = regionsJson
            }.ToString());
        }
    }
}
