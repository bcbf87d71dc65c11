// Stand-in for gcad.exe, the GstarCAD program (the CAD can't be had). It plays only the host's part for plug-ins:
// opens an empty drawing, loads the plug-in assemblies registered for its version (Applications\<name>\LOADER) and
// those named on its command line, calls their IExtensionApplication.Initialize, raises Application.Idle and runs
// the [CommandMethod] commands typed on standard input, until "quit" (typed or sent by SendStringToExecute).
//   mono gcad.exe [plug-in.dll ...] [drawing.dwg ...]
//   mono gcad.exe /install [GstarCAD|GstarArch] [R<nn>] [<language>]    (registers this folder as that CAD version)
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Gssoft.Gscad.ApplicationServices;

namespace GcadHost
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            KeepProcessName(args);
            return Start(args);
        }

        // Apart from Main, so that Gssoft.Gscad is first looked for once the process name is right (and with it the
        // program folder).
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static int Start(string[] args)
        {
            if (args.Length > 0 && (args[0] == "/install" || args[0] == "-install"))
            {
                return Registration.Install(args.Skip(1).ToArray());
            }

            HostSession.NewDocument();
            CommandLine commandLine = new CommandLine();
            foreach (string loader in Registration.RegisteredLoaders())
            {
                commandLine.Load(loader);
            }
            foreach (string arg in args)
            {
                // A drawing named on the command line is opened and made the active document, as the CAD does.
                if (arg.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase))
                {
                    Application.DocumentManager.AppContextOpenDocument(Path.GetFullPath(arg));
                    continue;
                }
                commandLine.Load(arg);
            }
            commandLine.Run();
            return 0;
        }

        [DllImport("libc", SetLastError = true)]
        private static extern int execv(string path, string[] argv);

        // Plug-ins ask for the host's process name (gcad). From inside, Mono names the process after the assembly path
        // it was given, but not when that path holds a backslash, as when Encap4Pcta starts "<Location>\gcad.exe";
        // from outside (other processes, /proc/<id>/exe) after the runtime's file, mono-sgen. So the program restarts
        // itself in place (same process id, same parent) under the path with slashes and, when /install laid it, under
        // the copy of the runtime named gcad beside it.
        private static void KeepProcessName(string[] args)
        {
            string self = Environment.GetCommandLineArgs()[0];
            if (Environment.OSVersion.Platform != PlatformID.Unix)
            {
                return;
            }
            string path = Path.GetFullPath(self.Replace('\\', '/'));
            string runtime = Path.Combine(Path.GetDirectoryName(path), RuntimeName);
            bool underRuntime = !File.Exists(runtime) || Path.GetFileName(File.ReadAllText("/proc/self/cmdline").Split('\0')[0]) == RuntimeName;
            if ((self.Contains("\\") || !underRuntime) && File.Exists(path))
            {
                string[] argv = new[] { RuntimeName, path }.Concat(args).Concat(new string[] { null }).ToArray();
                execv(File.Exists(runtime) ? runtime : "/proc/self/exe", argv);
            }
        }

        // The copy of the Mono runtime that /install lays beside gcad.exe.
        internal const string RuntimeName = "gcad";
    }
}
