/*
 * Checks what constructing Encap4Pcta's Interface does in the test process. It sets the PCTA mode
 * and the config read from EncapConfig, logs them, and loads assemblies the runtime cannot find
 * from the managed folder. It also records names that fail to load. Each test constructs Interface
 * before reading the static fields it fills.
 */
using Encap4Pcta.Source;
using Encap4Pcta.Source.Comm;
using System;
using System.IO;
using System.Reflection;
using System.Reflection.Emit;
using Xunit;

namespace Encap4Pcta.Tests
{
    /// <summary>What Encap4Pcta.dll does on load, here beside PCTA.exe as PCTA lays it.</summary>
    public class EncapLoadTests
    {
        [Fact]
        public void OnLoadDetectsPctaModeReadsEncapConfigAndLogs()
        {
            // The object itself is not used; only the constructor's effects on static state are
            // checked.
            new Interface();

            Assert.Equal(InvokeEncapTypeEnum.ByPcta, EncapFixedConfig.mInvokeEncapTypeEnum);
            Assert.Equal(InstallTypeEnum.GstarCAD, EncapConfig.mInstallTypeEnum);
            Assert.Equal(@"Software\Gstarsoft\GstarCAD", EncapConfig.mGstarCAD_KeyPath);
            Assert.Equal(@"Applications\Dwg2Ugm", EncapConfig.mDwg2Ugm_KeyPath);
            // The log is read with FileShare.ReadWrite so the read also works while another handle
            // holds the file for writing.
            using (StreamReader log = new StreamReader(new FileStream(EncapFixedConfig.mEncap4PctaLog_FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            {
                string text = log.ReadToEnd();
                Assert.Contains("mInvokeEncapTypeEnum: ByPcta", text);
                Assert.Contains("mGcadExe_FileName: gcad.exe", text);
            }
        }

        [Fact]
        public void AssembliesTheRuntimeCannotFindAreLoadedFromTheManagedFolder()
        {
            new Interface();
            string name = "Encap4PctaProbe" + Guid.NewGuid().ToString("N");
            Directory.CreateDirectory(EncapFixedConfig.mManaged_FolderPath);
            // Saves an empty assembly with a unique name into the managed folder, where normal
            // probing for the test process does not look.
            AssemblyBuilder builder = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName(name), AssemblyBuilderAccess.Save, EncapFixedConfig.mManaged_FolderPath);
            builder.DefineDynamicModule(name, name + ".dll");
            builder.Save(name + ".dll");

            // Loading by name alone succeeds only through the load path that Interface set up.
            Assert.Equal(name, Assembly.Load(name).GetName().Name);
            Assert.Throws<FileNotFoundException>(() => Assembly.Load(name + "Missing"));
            // The recorded entry is a full assembly name, so only its start is matched.
            Assert.Contains(EncapFixedConfig.mLoadDllsFail, n => n.StartsWith(name + "Missing"));
        }
    }
}
