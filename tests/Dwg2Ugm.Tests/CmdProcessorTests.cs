/*
 * Finds the UVersion command in PlugInFixture's plug-in assembly through its CommandMethod
 * attribute and invokes it as a static method. The test checks where GlobalConfig puts the version
 * file, that an existing file is left untouched, and that a deleted one is recreated holding the
 * version string.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Dwg2Ugm.Src.Comm;
using Gssoft.Gscad.Runtime;
using Xunit;

namespace Dwg2Ugm.Tests
{
    [Collection("PlugIn")]
    public class CmdProcessorTests
    {
        private readonly PlugInFixture mFixture;

        public CmdProcessorTests(PlugInFixture fixture)
        {
            mFixture = fixture;
        }

        // The command UVersion writes the version file only when it is absent.
        [Fact]
        public void UVersion_WritesVersionFileOnlyWhenAbsent()
        {
            // Single fails the test unless exactly one exported method carries the global name
            // UVersion.
            MethodInfo uVersion = mFixture.mPlugIn.GetExportedTypes().SelectMany(t => t.GetMethods())
                .Single(m => m.GetCustomAttributes<CommandMethodAttribute>().Any(a => a.GlobalName == "UVersion"));
            string verFile = GlobalConfig.mSoftwareVerNumTxt_FilePath;
            Assert.Equal(mFixture.mCADPlugIn_FolderPath, Path.GetDirectoryName(verFile));
            Assert.Equal($"{GlobalConfig.mSoftwareVerNum}.txt", Path.GetFileName(verFile));
            Assert.StartsWith("GraphJsonGenerator_PCTA_1.0.0_", GlobalConfig.mSoftwareVerNum);

            File.WriteAllText(verFile, "kept");
            uVersion.Invoke(null, null);
            Assert.Equal("kept", File.ReadAllText(verFile));

            File.Delete(verFile);
            uVersion.Invoke(null, null);
            Assert.Equal(GlobalConfig.mSoftwareVerNum, File.ReadAllText(verFile));
        }
    }
}
