using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace Dwg2Ugm.Tests
{
    /// <summary>
    /// A fresh copy of the installed plug-in layout (003_Dwg2Ugm/bin/CADPlugIn) in a temp folder, with
    /// Dwg2Ugm.dll loaded from it by path as the CAD loads a plug-in. The tests' own references to the
    /// plug-in resolve to that same assembly.
    /// </summary>
    public sealed class PlugInFixture : IDisposable
    {
        public readonly string mTemp_FolderPath;
        public readonly string mCADPlugIn_FolderPath;
        public readonly string mDwg2UgmDll_FolderPath;
        public readonly Assembly mPlugIn;

        public PlugInFixture()
        {
            // CodeBase, not Location: the runner may run a shadow copy of the tests.
            string dir = Path.GetDirectoryName(new Uri(typeof(PlugInFixture).Assembly.CodeBase).LocalPath);
            while (!Directory.Exists(Path.Combine(dir, "003_Dwg2Ugm")))
            {
                dir = Path.GetDirectoryName(dir);
            }
            string installed = Path.Combine(dir, "003_Dwg2Ugm", "bin", "CADPlugIn");

            mTemp_FolderPath = Path.Combine(Path.GetTempPath(), "Dwg2Ugm.Tests_" + Guid.NewGuid().ToString("N"));
            mCADPlugIn_FolderPath = Path.Combine(mTemp_FolderPath, "CADPlugIn");
            CopyLayout(installed, mCADPlugIn_FolderPath);
            mDwg2UgmDll_FolderPath = Path.Combine(mCADPlugIn_FolderPath, "Dwg2UgmDll_Gstar2024");

            mPlugIn = Assembly.LoadFrom(Path.Combine(mDwg2UgmDll_FolderPath, "Dwg2Ugm.dll"));
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) => new AssemblyName(e.Name).Name == "Dwg2Ugm" ? mPlugIn : null;
        }

        // Files a run leaves in the layout (cache, logs, version file) are not copied.
        private static void CopyLayout(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
            {
                if (Path.GetExtension(file) != ".txt")
                {
                    File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
                }
            }
            foreach (string sub in Directory.GetDirectories(from))
            {
                if (Path.GetFileName(sub) != "Cache")
                {
                    CopyLayout(sub, Path.Combine(to, Path.GetFileName(sub)));
                }
            }
        }

        public void Dispose()
        {
            try
            {
                Directory.Delete(mTemp_FolderPath, true);
            }
            catch (IOException)
            {
            }
        }
    }

    [CollectionDefinition("PlugIn")]
    public class PlugInCollection : ICollectionFixture<PlugInFixture>
    {
    }
}
