// Part of the gcad.exe stand-in (see Program.cs): loads plug-in assemblies (IExtensionApplication, [CommandMethod])
// and runs the command line: Application.Idle while waiting for a command, then the typed command by name
// (case-insensitive, a leading "_" or "." ignored). Input comes through HostSession, so SendStringToExecute's text
// is read before standard input, as the Editor's prompt answers are.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.Runtime;

namespace GcadHost
{
    /// <summary>
    /// Load fills the shared state that Run later uses: the loaded assemblies, the extension
    /// applications, a case-insensitive table from command name to method, and one reused instance
    /// per declaring type of instance commands. A name already taken keeps the method registered
    /// first. An application is listed before its Initialize runs, so one whose Initialize threw
    /// still gets Terminate when Run ends. Run stops on quit, exit or end of input, and it reports
    /// every plug-in exception instead of ending.
    /// </summary>
    internal sealed class CommandLine
    {
        private readonly List<Assembly> mLoaded = new List<Assembly>();
        private readonly List<IExtensionApplication> mApplications = new List<IExtensionApplication>();
        private readonly Dictionary<string, MethodInfo> mCommands = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<Type, object> mCommandObjects = new Dictionary<Type, object>();

        // A plug-in path as registered (LOADER) or typed: backslashes are taken as folder separators.
        public void Load(string path)
        {
            Assembly assembly;
            try
            {
                assembly = Assembly.LoadFrom(path.Replace('\\', System.IO.Path.DirectorySeparatorChar));
            }
            catch (Exception e)
            {
                Write($"\nCannot load {path}: {e.Message}\n");
                return;
            }
            if (mLoaded.Contains(assembly))
            {
                return;
            }
            mLoaded.Add(assembly);
            Write($"\nLoaded {assembly.Location}\n");

            Type[] types;
            try
            {
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException e)
            {
                types = e.Types.Where(t => t != null).ToArray();
            }

            foreach (Type type in types.Where(t => typeof(IExtensionApplication).IsAssignableFrom(t) && !t.IsAbstract && !t.IsInterface))
            {
                try
                {
                    IExtensionApplication application = (IExtensionApplication)Activator.CreateInstance(type);
                    mApplications.Add(application);
                    application.Initialize();
                }
                catch (Exception e)
                {
                    Report($"{type.FullName}.Initialize", e);
                }
            }

            foreach (Type type in types)
            {
                MethodInfo[] methods;
                try
                {
                    methods = type.GetMethods(BindingFlags.Public | BindingFlags.Static | BindingFlags.Instance | BindingFlags.DeclaredOnly);
                }
                catch (Exception)
                {
                    continue;
                }
                foreach (MethodInfo method in methods)
                {
                    foreach (CommandMethodAttribute command in method.GetCustomAttributes(typeof(CommandMethodAttribute), false))
                    {
                        if (!mCommands.ContainsKey(command.GlobalName))
                        {
                            mCommands.Add(command.GlobalName, method);
                        }
                    }
                }
            }
        }

        public void Run()
        {
            while (!HostSession.QuitRequested)
            {
                RaiseIdle();
                if (HostSession.QuitRequested)
                {
                    break;
                }
                Write("\nCommand: ");
                string line = HostSession.ReadLine();
                if (line == null)
                {
                    break;
                }
                Write(line + "\n");
                string name = line.Trim().TrimStart('_', '.');
                if (name.Length == 0)
                {
                    continue;
                }
                if (name.Equals("quit", StringComparison.OrdinalIgnoreCase) || name.Equals("exit", StringComparison.OrdinalIgnoreCase))
                {
                    HostSession.QuitRequested = true;
                }
                else if (mCommands.TryGetValue(name, out MethodInfo method))
                {
                    Execute(name, method);
                }
                else
                {
                    Write($"\nUnknown command \"{name.ToUpperInvariant()}\".\n");
                }
            }
            foreach (IExtensionApplication application in mApplications)
            {
                try
                {
                    application.Terminate();
                }
                catch (Exception e)
                {
                    Report($"{application.GetType().FullName}.Terminate", e);
                }
            }
        }

        private void Execute(string name, MethodInfo method)
        {
            try
            {
                object target = null;
                if (!method.IsStatic && !mCommandObjects.TryGetValue(method.DeclaringType, out target))
                {
                    target = Activator.CreateInstance(method.DeclaringType);
                    mCommandObjects.Add(method.DeclaringType, target);
                }
                method.Invoke(target, null);
            }
            catch (Exception e)
            {
                Report(name.ToUpperInvariant(), e);
            }
        }

        private static void RaiseIdle()
        {
            try
            {
                HostSession.RaiseIdle();
            }
            catch (Exception e)
            {
                Report("Application.Idle", e);
            }
        }

        // An exception a plug-in lets out is shown on the command line (its stack on standard error); the CAD goes on.
        private static void Report(string where, Exception e)
        {
            Exception inner = e is TargetInvocationException && e.InnerException != null ? e.InnerException : e;
            Write($"\n{where}: {inner.GetType().FullName}: {inner.Message}\n");
            Console.Error.WriteLine(inner);
        }

        private static void Write(string text)
        {
            HostSession.Output.Write(text);
            HostSession.Output.Flush();
        }
    }
}
