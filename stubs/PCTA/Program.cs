// Stand-in for PCTA.exe, the installer host of Encap4Pcta.dll (not to be had). It does the host's part only:
// registers the plug-in for every installed GstarCAD version under a target folder, finds the registered
// parameter-JSON path and starts the newest GstarCAD, printing what each call returned.
using Encap4Pcta.Source;
using System;
using System.Collections.Generic;

namespace PCTA
{
    public static class Program
    {
        // PCTA.exe <target folder> <install type: GstarCAD | GstarArch | Null>
        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: PCTA.exe <target folder> <GstarCAD|GstarArch|Null>");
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
            Console.WriteLine($"GetParJsonFilePath: {encap.GetParJsonFilePath(installType)}");
            Console.WriteLine($"InvokeExe: {encap.InvokeExe(installType)}");
            return 0;
        }
    }
}
