using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Dwg2Ugm.Src.Comm;
using Gssoft.Gscad.ApplicationServices;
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

        // D1: as the CAD loads a plug-in: its IExtensionApplication is made and initialized, then the CAD goes idle.
        [Fact]
        public void HostLoad_InitializeThenIdle_SetsLayoutAndRunsIdleOnce()
        {
            Type appType = mFixture.mPlugIn.GetExportedTypes().Single(t => typeof(IExtensionApplication).IsAssignableFrom(t));
            IExtensionApplication app = (IExtensionApplication)Activator.CreateInstance(appType);

            app.Initialize();

            Assert.Equal(mFixture.mDwg2UgmDll_FolderPath, GlobalFixedConfig.mRootDll_IsDwg2UgmDll_FolderPath);
            Assert.Equal(mFixture.mCADPlugIn_FolderPath, GlobalFixedConfig.mRootProduct_IsCADPlugIn_FolderPath);
            Assert.Equal(FuncTypeEnum.PCTA, GlobalConfig.mRootDll_IsDwg2UgmDll_FuncTypeEnum);
            Assert.Equal("127.0.0.1", GlobalConfig.mMqtt_Ip);
            Assert.True(HostSession.HasIdleHandlers);

            File.Delete(GlobalConfig.mSoftwareVerNumTxt_FilePath);
            HostSession.RaiseIdle();
            HostSession.RaiseIdle();

            // The idle work ran once: it unsubscribed itself, wrote the version file and, not started by PCTA, stopped.
            Assert.False(HostSession.HasIdleHandlers);
            Assert.Equal(GlobalConfig.mSoftwareVerNum, File.ReadAllText(GlobalConfig.mSoftwareVerNumTxt_FilePath));
            string log = File.ReadAllText(GlobalFixedConfig.mAppLog_FilePath);
            Assert.Contains("Start Application Initialize!", log);
            Assert.Single(log.Split('\n'), l => l.Contains("When Application Idle!"));
            Assert.Contains("IsInvokeByPcta:False", log);
            Assert.StartsWith(Path.Combine(mFixture.mDwg2UgmDll_FolderPath, "Cache", "_App_PCTA_"), GlobalFixedConfig.mAppLog_FilePath);
        }

        // D4: the command UVersion writes the version file only when it is absent.
        [Fact]
        public void UVersion_WritesVersionFileOnlyWhenAbsent()
        {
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
