using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Encap4Pcta.Tests
{
    /// <summary>
    /// One run of PCTA.exe (the host stand-in beside Encap4Pcta.dll) on a registry of its own: Mono keeps its
    /// registry in a folder (MONO_REGISTRY_PATH), one folder per key, lower-case, with the values in values.xml.
    /// Keys are laid there the way an installed GstarCAD lays them.
    /// </summary>
    internal sealed class PctaRun : IDisposable
    {
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "encap4pcta-" + Guid.NewGuid().ToString("N"));
        public string Target => Path.Combine(Dir, "CADPlugIn");

        // The hive folder (Users, LocalMachine) keeps its case; key folders are lower-case.
        private string KeyFolder(string key) => Path.Combine(Dir, "registry", key.Substring(0, key.IndexOf('\\')), key.Substring(key.IndexOf('\\') + 1).ToLowerInvariant().Replace('\\', '/'));

        /// <summary>Lays a key (e.g. Users\S-1-5-21-1000\Software\Gstarsoft\GstarCAD\R24\zh-CN) with string values.</summary>
        public void Lay(string key, params (string Name, string Value)[] values)
        {
            string folder = KeyFolder(key);
            Directory.CreateDirectory(folder);
            new XElement("values", values.Select(v => new XElement("value", new XAttribute("name", v.Name), new XAttribute("type", "string"), v.Value))).Save(Path.Combine(folder, "values.xml"));
        }

        public string Value(string key, string name)
        {
            string file = Path.Combine(KeyFolder(key), "values.xml");
            return File.Exists(file) ? XDocument.Load(file).Root.Elements("value").FirstOrDefault(v => (string)v.Attribute("name") == name)?.Value : null;
        }

        /// <summary>Lays an installed GstarCAD folder whose gcad.exe (a script) takes a second, then writes the marker.</summary>
        public string LayGcad(string folder, string marker)
        {
            Directory.CreateDirectory(folder);
            string exe = Path.Combine(folder, "gcad.exe");
            File.WriteAllText(exe, $"#!/bin/sh\nsleep 1\necho {marker} > '{Path.Combine(Dir, "started.txt")}'\n");
            Shell("chmod", $"+x '{exe}'");
            return folder;
        }

        public string Started => File.Exists(Path.Combine(Dir, "started.txt")) ? File.ReadAllText(Path.Combine(Dir, "started.txt")).Trim() : null;

        /// <summary>Runs PCTA.exe target type; asNobody runs it without administrator rights.</summary>
        public string Run(string target, string type, string pathPrefix = null, bool asNobody = false)
        {
            string pcta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PCTA.exe");
            // A backslash before the closing quote is doubled, else it escapes the quote.
            string args = $"\"{pcta}\" \"{(target.EndsWith("\\") ? target + "\\" : target)}\" {type}";
            ProcessStartInfo info = new ProcessStartInfo("mono", args) { UseShellExecute = false, RedirectStandardOutput = true };
            if (asNobody && Environment.UserName == "root")
            {
                // The host is laid anew in the test's folder, which nobody may read and write (and the build folder may not be).
                string host = Path.Combine(Dir, "host");
                foreach (string file in new[] { "PCTA.exe", "Encap4Pcta.dll", "Newtonsoft.Json.dll", @"CADPlugIn/Encap4PctaDll/EncapConfig/EncapConfig.json" })
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(host, file)));
                    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(host, file));
                }
                args = args.Replace(pcta, Path.Combine(host, "PCTA.exe"));
                Directory.CreateDirectory(Path.Combine(Dir, "registry"));
                Shell("chmod", $"-R a+rwX '{Dir}'");
                info = new ProcessStartInfo("setpriv", "--reuid=65534 --regid=65534 --clear-groups mono " + args) { UseShellExecute = false, RedirectStandardOutput = true };
                info.EnvironmentVariables["HOME"] = Dir;
            }
            info.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(Dir, "registry");
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            if (pathPrefix != null)
            {
                info.EnvironmentVariables["PATH"] = pathPrefix + ":" + info.EnvironmentVariables["PATH"];
            }
            using (Process process = Process.Start(info))
            {
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                return output.Replace("\r", "");
            }
        }

        private static void Shell(string file, string args)
        {
            using (Process process = Process.Start(new ProcessStartInfo("sh", $"-c \"{file} {args}\"") { UseShellExecute = false }))
            {
                process.WaitForExit();
            }
        }

        public void Dispose()
        {
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }
}
