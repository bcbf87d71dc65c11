/*
 * Works out once per process which host loaded this assembly, by probing the base directory for
 * known executables and checking the assembly's own location, then derives config, log and
 * third-party library folders from that host into static fields. The static constructor runs the
 * setup, so the fields are filled before any member is first used. WriteParams2Log reports the
 * chosen paths. CurrentDomain_AssemblyResolve uses the library folders, the two name lists and the
 * cache to load missing dependencies, probing each requested name only once.
 */
using Encap4Pcta.Source.Log;
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;

namespace Encap4Pcta.Source.Comm
{
    /// <summary>
    /// EncapFixedConfig
    /// </summary>
    public class EncapFixedConfig
    {
        public static string mBaseApp_FolderPath;//LeaderProduct（领域产品）运行时，的产品部署/安装的根目录路径；	 Simulator直接通过App.Main()启动运行时，取得的路径是Simulator运行所在的目录
        public static string mExecutingDll_IsEncap4PctaDll_FilePath;//当前执行的程序集：Encap4Pcta.dll的FullName URL完整文件名
        public static InvokeEncapTypeEnum mInvokeEncapTypeEnum;//Encap4Pcta被调用执行的方式类型，mInvokeEncapTypeEnum = InvokeEncapTypeEnum.ByPcta 或 ByCad 或 BySimulator，确定Encap4Pcta.dll被加载的根目录
        public static string mRootDll_IsEncap4PctaDll_FolderPath;//Encap4Pcta dll所在的目录
        public static string mRootProduct_IsCADPlugIn_FolderPath;//插件的根目录： mInvokeEncapTypeEnum = InvokeEncapTypeEnum.ByPcta 或 ByCad 时，Encap4Pcta dll所在目录的上级目录
        public static string mEncapConfig_FolderPath;//EncapConfig.json文件保存目录路径
        public static string mEncapConfigJson_FilePath;//Encap4Pcta的配置文件名
        public static string mEncap4PctaLog_FilePath;//Encap4Pcta.dll的运行时的错误日志
        public static string mTool_FolderPath;//Pcta和Tester共用的环境部署目录（Tool）
        public static string mDll3rd_FolderPath;//Pcta和Tester共用的环境部署目录(Dll3rd)
        public static string mManaged_FolderPath;//Pcta和Tester共用的环境部署目录(Dll3rd.Managed)
        public static string mNotManaged_FolderPath;//Pcta和Tester共用的环境部署目录(Dll3rd.NotManaged)
        public static string mNuGet_FolderPath;//Pcta和Tester共用的环境部署目录(Dll3rd.NuGet)
        public static string mDotNet_FolderPath;//Pcta和Tester共用的环境部署目录(Dll3rd.NuGet.DotNetFramework48)
        public static List<string> mLoadDllsSuccess;//AssemblyResolve程序集解析动态静态加载成功的Dlls（部分依赖Dll可能为非端会平台的Dlls，导致回调响应报异常）
        /// <summary>
        /// Maps each full assembly name that resolved successfully to the assembly then loaded, so
        /// repeat requests get the same instance; it is only written on success and is never
        /// cleared.
        /// </summary>
        private static readonly Dictionary<string, Assembly> mLoadedAssemblies = new Dictionary<string, Assembly>();
        public static List<string> mLoadDllsFail;//AssemblyResolve程序集解析加载失败的Dlls（避免端会平台运行时程序有某一反复调用 Load Dll时发生异常，反复的报异常，确保只报一次异常）

        /// <summary>
        /// Runs before the first access to any static member, so readers of the fields see
        /// populated values without calling SetEncapFixedConfig themselves.
        /// </summary>
        static EncapFixedConfig()
        {
            SetEncapFixedConfig();
        }

        /// <summary>
        /// 设置固定参数
        /// </summary>
        public static void SetEncapFixedConfig()
        {
            // mBaseApp_FolderPath doubles as the done flag: once it is set, later calls return at
            // once and leave every field, including both lists, as it is.
            if (mBaseApp_FolderPath == null)
            {
                mBaseApp_FolderPath = AppDomain.CurrentDomain.BaseDirectory;
                string pctaExe_FilePath = System.IO.Path.Combine(mBaseApp_FolderPath, "PCTA.exe");
                string testerExe_FilePath = System.IO.Path.Combine(mBaseApp_FolderPath, "VortexClient.exe");
                string simulator_FilePath = System.IO.Path.Combine(mBaseApp_FolderPath, "Simulator.exe");
                string dllIsPctaDll_FilePath = System.IO.Path.Combine(mBaseApp_FolderPath, "Encap4Pcta.dll");
                string dllIsSimulator_FilePath = System.IO.Path.Combine(mBaseApp_FolderPath, "Encap4Pcta.dll");
                Assembly executingAssembly = Assembly.GetExecutingAssembly();
                // Location is the file of this assembly itself, not of the host executable; the
                // third host case depends on its file and folder names.
                mExecutingDll_IsEncap4PctaDll_FilePath = executingAssembly.Location;
                string executingDllName = System.IO.Path.GetFileName(mExecutingDll_IsEncap4PctaDll_FilePath);
                string executingDllFolderPath = System.IO.Path.GetDirectoryName(mExecutingDll_IsEncap4PctaDll_FilePath);
                string executingDllFolderName = System.IO.Path.GetFileName(executingDllFolderPath);
                //mInvokeEncapTypeEnum & mRootDll_IsEncap4PctaDll_FolderPath
                if ((System.IO.File.Exists(pctaExe_FilePath) || System.IO.File.Exists(testerExe_FilePath)) && System.IO.File.Exists(dllIsPctaDll_FilePath))
                {
                    // First matching case wins. A host executable plus Encap4Pcta.dll in the base
                    // directory puts the root under CADPlugIn, e.g. base D:\App\ gives
                    // D:\App\CADPlugIn\Encap4PctaDll.
                    mInvokeEncapTypeEnum = InvokeEncapTypeEnum.ByPcta;
                    mRootDll_IsEncap4PctaDll_FolderPath = System.IO.Path.Combine(mBaseApp_FolderPath, $"CADPlugIn\\{"Encap4PctaDll"}");
                }
                else if (System.IO.File.Exists(simulator_FilePath) && System.IO.File.Exists(dllIsSimulator_FilePath))
                {
                    // Here the DLL sits beside the executable, so the root is the base directory
                    // itself.
                    mInvokeEncapTypeEnum = InvokeEncapTypeEnum.BySimulator;
                    mRootDll_IsEncap4PctaDll_FolderPath = mBaseApp_FolderPath;
                }
                else if (mBaseApp_FolderPath.Contains("浩辰") && executingDllName == "Encap4Pcta.dll" && executingDllFolderName == "Encap4PctaDll")
                {
                    // This case needs the base path to contain the marker text, the running file
                    // to be Encap4Pcta.dll and its folder to be named Encap4PctaDll; the root is
                    // then that folder.
                    mInvokeEncapTypeEnum = InvokeEncapTypeEnum.ByCad;
                    mRootDll_IsEncap4PctaDll_FolderPath = executingDllFolderPath;//mRootDll_IsEncap4PctaDll_FolderPath
                }
                else
                {
                    // No case matched: only the log path is set below, and every folder field and
                    // both lists stay null.
                    mInvokeEncapTypeEnum = InvokeEncapTypeEnum.Null;
                }
                if (mInvokeEncapTypeEnum == InvokeEncapTypeEnum.ByPcta || mInvokeEncapTypeEnum == InvokeEncapTypeEnum.ByCad || mInvokeEncapTypeEnum == InvokeEncapTypeEnum.BySimulator)
                {
                    // Config and log paths hang off the root in all three known host kinds.
                    mEncapConfig_FolderPath = System.IO.Path.Combine(mRootDll_IsEncap4PctaDll_FolderPath, "EncapConfig");
                    mEncapConfigJson_FilePath = System.IO.Path.Combine(mEncapConfig_FolderPath, "EncapConfig.json");
                    // The name carries the local time to the second, so each process start gets
                    // its own log file unless two start within the same second.
                    mEncap4PctaLog_FilePath = System.IO.Path.Combine(mRootDll_IsEncap4PctaDll_FolderPath, $"_Encap4Pcta_{DateTime.Now.ToString("yyyyMMdd-HHmmss")}.log");
                    if (mInvokeEncapTypeEnum == InvokeEncapTypeEnum.ByPcta || mInvokeEncapTypeEnum == InvokeEncapTypeEnum.ByCad)
                    {
                        // GetDirectoryName drops the last segment: D:\App\CADPlugIn\Encap4PctaDll
                        // gives D:\App\CADPlugIn, so Tool is D:\App\CADPlugIn\Tool and the library
                        // folders sit under D:\App\CADPlugIn\Tool\Dll3rd.
                        mRootProduct_IsCADPlugIn_FolderPath = System.IO.Path.GetDirectoryName(mRootDll_IsEncap4PctaDll_FolderPath);
                        mTool_FolderPath = System.IO.Path.Combine(mRootProduct_IsCADPlugIn_FolderPath, "Tool");
                        mDll3rd_FolderPath = System.IO.Path.Combine(mTool_FolderPath, "Dll3rd");
                        mManaged_FolderPath = System.IO.Path.Combine(mDll3rd_FolderPath, "Managed");
                        mNotManaged_FolderPath = System.IO.Path.Combine(mDll3rd_FolderPath, "NotManaged");
                        mNuGet_FolderPath = System.IO.Path.Combine(mDll3rd_FolderPath, "NuGet");
                        mDotNet_FolderPath = System.IO.Path.Combine(mNuGet_FolderPath, "DotNetFramework48");
                    }
                    else if (mInvokeEncapTypeEnum == InvokeEncapTypeEnum.BySimulator)
                    {
                        // With empty strings, Path.Combine in the resolver yields just the bare
                        // DLL name for these three probes.
                        mDll3rd_FolderPath = "";
                        mManaged_FolderPath = "";
                        mNotManaged_FolderPath = "";
                        mNuGet_FolderPath = "";
                        mDotNet_FolderPath = "";
                    }
                    // The lists are created only for a known host kind; the resolver reads them
                    // unguarded.
                    mLoadDllsSuccess = new List<string>();
                    mLoadDllsFail = new List<string>();
                }
                else if (mInvokeEncapTypeEnum == InvokeEncapTypeEnum.Null)
                {
                    // With no known host, the log goes next to the running DLL under a fixed name,
                    // so every such run writes to the same file.
                    mEncap4PctaLog_FilePath = System.IO.Path.Combine(executingDllFolderPath, "encap4Pcta.log");
                }
            }
        }

        /// <summary>
        /// Puts the thread id and every derived path into one batch and passes it to Logger.LogOut
        /// in a single call.
        /// </summary>
        public static void WriteParams2Log()
        {
                List<string> log = new List<string>
                    {
                        $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                        $"mBaseApp_FolderPath: {mBaseApp_FolderPath}",
                        $"mExecutingDll_IsEncap4PctaDll_FolderPath: {mExecutingDll_IsEncap4PctaDll_FilePath}",
                        $"mInvokeEncapTypeEnum: {mInvokeEncapTypeEnum.ToString()}",
                        "========"
                    };
                // The root stays null only in the Null host case, so that case logs just its log
                // path and ends with the Fail marker.
                if (mRootDll_IsEncap4PctaDll_FolderPath != null)
                {
                    log.Add($"mRootDll_IsEncap4PctaDll_FolderPath: {mRootDll_IsEncap4PctaDll_FolderPath}");
                    log.Add($"mEncapConfig_FolderPath: {mEncapConfig_FolderPath}");
                    log.Add($"mEncapConfigJson_FilePath: {mEncapConfigJson_FilePath}");
                    log.Add($"mEncap4PctaLog_FilePath: {mEncap4PctaLog_FilePath}");
                    log.Add($"mTool_FolderPath: {mTool_FolderPath}");
                    log.Add($"mDll3rd_FolderName: {mDll3rd_FolderPath}");
                    log.Add($"mManaged_FolderPath: {mManaged_FolderPath}");
                    log.Add($"mNotManaged_FolderPath: {mNotManaged_FolderPath}");
                    log.Add($"mNuGet_FolderPath: {mNuGet_FolderPath}");
                    log.Add($"mDotNet_FolderPath: {mDotNet_FolderPath}");
                    log.Add("********>> EncapFixedConfig.SetEncapFixedConfig() WriteParams2Log() Success <<********");
                }
                else
                {
                    log.Add($"mEncap4PctaLog_FilePath: {mEncap4PctaLog_FilePath}");
                    log.Add("********>> EncapFixedConfig.SetEncapFixedConfig() WriteParams2Log() Fail <<********");
                }
                Logger.LogOut(log);
        }

        /// <summary>
        /// 程序集解析（AssemblyResolve）的回调方法：加载运行时找不到的第三方动态静态库DLL
        /// 搜寻顺序：Dll3rd\Managed、Dll3rd\NotManaged、Dll3rd\NuGet\DotNetFramework48、程序运行的根目录
        /// 每个程序集只尝试加载一次，加载成功或失败的结果都写入日志；已加载成功的返回首次加载的程序集，找不到时返回null
        /// </summary>
        public static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            // Returning null tells the runtime that this handler could not supply the assembly.
            Assembly assemblyRes = null;
            // args.Name is the full display name, so each distinct name is probed only once; later
            // requests return the assembly loaded the first time, or null for a known failure, without
            // touching the disk or logging again.
            if (!mLoadDllsSuccess.Contains(args.Name) && !mLoadDllsFail.Contains(args.Name))
            {
                AssemblyName assemblyName = new AssemblyName(args.Name);
                string dllName = $"{assemblyName.Name}.dll";
                string managed_FilePath = System.IO.Path.Combine(mManaged_FolderPath, dllName);
                string notManaged_FilePath = System.IO.Path.Combine(mNotManaged_FolderPath, dllName);
                string dotNet_FilePath = System.IO.Path.Combine(mDotNet_FolderPath, dllName);
                string dllInBase_InSimulatorProj_FilePath = System.IO.Path.Combine(mBaseApp_FolderPath, dllName);
                // Probes run in a fixed order and the first existing file is loaded. An exception
                // from LoadFrom leaves the name in neither list, so a later request probes again.
                if (System.IO.File.Exists(managed_FilePath))
                {
                    assemblyRes = Assembly.LoadFrom(managed_FilePath);
                }
                else if (System.IO.File.Exists(notManaged_FilePath))
                {
                    assemblyRes = Assembly.LoadFrom(notManaged_FilePath);
                }
                else if (System.IO.File.Exists(dotNet_FilePath))
                {
                    assemblyRes = Assembly.LoadFrom(dotNet_FilePath);
                }
                else if (System.IO.File.Exists(dllInBase_InSimulatorProj_FilePath))
                {
                    assemblyRes = Assembly.LoadFrom(dllInBase_InSimulatorProj_FilePath);
                }
                List<string> log = new List<string>
                    {
                        $"********>> EncapFixedConfig.CurrentDomain_AssemblyResolve() Start <<********",
                        $"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}"
                    };
                if (assemblyRes != null)//区分依赖Dll是非端会平台的Dlls，还是部分端会平台的Dlls
                {
                    // The name is added before logging, so the logged list already includes it.
                    mLoadDllsSuccess.Add(args.Name);
                    mLoadedAssemblies[args.Name] = assemblyRes;
                    log.Add($"mLoadSuccessDlls:");
                    log.AddRange(mLoadDllsSuccess);
                    log.Add($"========");
                    log.Add($"Load assembly success:{args.Name}");
                    log.Add($"assemblyRes.FullName:{assemblyRes.FullName}");
                }
                else
                {
                    // A failure is recorded for the rest of the process, so the file is not looked
                    // for again even if it appears later.
                    mLoadDllsFail.Add(args.Name);
                    log.Add($"mLoadFailDlls:");
                    log.AddRange(mLoadDllsFail);
                    log.Add($"========");
                    log.Add($"Load assembly fail:{args.Name}");
                    // All four probed paths are logged so a missing file can be traced to where it
                    // was expected.
                    log.Add($"managed_FilePath:{managed_FilePath}");
                    log.Add($"notManaged_FilePath:{notManaged_FilePath}");
                    log.Add($"dotNet_FilePath:{dotNet_FilePath}");
                    log.Add($"dllInBase_InSimulatorProj_FilePath:{dllInBase_InSimulatorProj_FilePath}");
                }
                log.Add($"********>> EncapGlobalFixedConfig.CurrentDomain_AssemblyResolve() End <<********");
                Logger.LogOut(log);
            }
            else if (mLoadedAssemblies.TryGetValue(args.Name, out Assembly loadedAssembly))
            {
                // Reached only for names already in a list; a failed name has no cache entry, so
                // it falls through and null is returned.
                assemblyRes = loadedAssembly;
            }
            return assemblyRes;
        }
    }
}
