// Part of the gcad.exe stand-in (see Program.cs): the registry keys of the CAD as an installed GstarCAD lays them,
// Software\Gstarsoft\<product>\R<nn>\<language> with Location = the program folder, under the user's hive
// (HKEY_USERS\<sid>) and the machine's; plug-ins are registered below as Applications\<name> with LOADER (the
// assembly path) and MANAGED = 1 (a .NET assembly).
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace GcadHost
{
    internal static class Registration
    {
        private const string GstarsoftKeyPath = @"Software\Gstarsoft";

        [DllImport("libc")]
        private static extern uint getuid();

        // gcad.exe /install [GstarCAD|GstarArch] [R<nn>] [<language>]; GstarCAD R24 zh-CN when not given.
        public static int Install(string[] args)
        {
            string product = "GstarCAD", version = "R24", language = "zh-CN";
            foreach (string arg in args)
            {
                if (arg.Equals("GstarCAD", StringComparison.OrdinalIgnoreCase) || arg.Equals("GstarArch", StringComparison.OrdinalIgnoreCase))
                {
                    product = arg;
                }
                else if (Regex.IsMatch(arg, @"^[Rr]\d+$"))
                {
                    version = arg.ToUpperInvariant();
                }
                else
                {
                    language = arg;
                }
            }
            string keyPath = $@"{GstarsoftKeyPath}\{product}\{version}\{language}";
            string folder = ProgramFolder();
            try
            {
                if (Environment.OSVersion.Platform == PlatformID.Unix)
                {
                    // The Mono runtime under the name gcad, so that other processes see this one as gcad too
                    // (Program.KeepProcessName). Removed first: it may be the very file this process runs from.
                    string runtime = Path.Combine(folder, Program.RuntimeName);
                    File.Delete(runtime);
                    File.Copy("/proc/self/exe", runtime);
                    Console.WriteLine($"{runtime}: the Mono runtime");
                }
                foreach (RegistryKey hive in new[] { Registry.Users.CreateSubKey(UserSid()), Registry.LocalMachine })
                {
                    using (RegistryKey key = hive.CreateSubKey(keyPath))
                    {
                        key.SetValue("Location", folder, RegistryValueKind.String);
                        Console.WriteLine($"{key.Name}: Location = {folder}");
                    }
                }
            }
            catch (Exception e) when (e is UnauthorizedAccessException || e is IOException || e is System.Security.SecurityException)
            {
                Console.Error.WriteLine($"Cannot write the registry: {e.Message}");
                return 1;
            }
            return 0;
        }

        // The LOADER paths of the applications registered under the keys whose Location is this program's folder
        // (user hives first, then the machine's); an application name registered twice loads once.
        public static List<string> RegisteredLoaders()
        {
            List<string> loaders = new List<string>();
            HashSet<string> names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            string folder = Normalize(ProgramFolder());
            foreach (RegistryKey languageKey in LanguageKeys())
            {
                if (Normalize(languageKey.GetValue("Location") as string) != folder)
                {
                    continue;
                }
                using (RegistryKey apps = languageKey.OpenSubKey("Applications"))
                {
                    if (apps == null)
                    {
                        continue;
                    }
                    foreach (string name in apps.GetSubKeyNames())
                    {
                        using (RegistryKey app = apps.OpenSubKey(name))
                        {
                            string loader = app?.GetValue("LOADER") as string;
                            object managed = app?.GetValue("MANAGED");
                            if (!string.IsNullOrEmpty(loader) && managed is int m && m == 1 && names.Add(name))
                            {
                                loaders.Add(loader);
                            }
                        }
                    }
                }
            }
            return loaders;
        }

        private static IEnumerable<RegistryKey> LanguageKeys()
        {
            List<RegistryKey> roots = new List<RegistryKey>();
            foreach (string sid in Registry.Users.GetSubKeyNames())
            {
                if (sid.StartsWith("S", StringComparison.OrdinalIgnoreCase))
                {
                    roots.Add(Registry.Users.OpenSubKey($@"{sid}\{GstarsoftKeyPath}"));
                }
            }
            roots.Add(Registry.LocalMachine.OpenSubKey(GstarsoftKeyPath));
            foreach (RegistryKey root in roots)
            {
                if (root == null)
                {
                    continue;
                }
                foreach (string product in root.GetSubKeyNames())
                {
                    RegistryKey productKey = root.OpenSubKey(product);
                    foreach (string version in productKey.GetSubKeyNames())
                    {
                        if (!Regex.IsMatch(version, @"^[Rr]\d+$"))
                        {
                            continue;
                        }
                        RegistryKey versionKey = productKey.OpenSubKey(version);
                        foreach (string language in versionKey.GetSubKeyNames())
                        {
                            yield return versionKey.OpenSubKey(language);
                        }
                    }
                }
            }
        }

        private static string ProgramFolder()
        {
            return AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/', '\\');
        }

        private static string Normalize(string path)
        {
            return path?.Replace('\\', '/').TrimEnd('/');
        }

        // The current user's hive; Mono has no Windows SIDs, so the user id stands in for the last part.
        private static string UserSid()
        {
            return Environment.OSVersion.Platform == PlatformID.Unix
                ? $"S-1-5-21-{getuid()}"
                : System.Security.Principal.WindowsIdentity.GetCurrent().User.Value;
        }
    }
}
