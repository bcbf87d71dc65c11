/*
 * Works out the plug-in's folder and file paths once, from where the running Dwg2Ugm.dll sits, and
 * helps the runtime find dependent assemblies in those folders. The static constructor runs
 * SetGlobalFixedConfig before any member is used. It fills the path fields only when the DLL lies
 * in a folder named Dwg2UgmDll_…, creates the config and cache folders, and writes the outcome to
 * a timestamped log. SetAppConfigPrivatePath and CurrentDomain_AssemblyResolve read the
 * third-party folder paths set there. The resolve handler also needs the two name lists that only
 * that layout branch creates, and it keeps its results in them and in a dictionary.
 */
using Dwg2Ugm.Src.Log;
using System;
using System.Collections.Generic;
using System.Linq;
using Gssoft.Gscad.ApplicationServices;
using Encap4Pcta;
using System.Reflection;

namespace Dwg2Ugm.Src.Comm
{
    public class GlobalFixedConfig
    {
        /// <summary>
        /// This doubles as the set-once flag: SetGlobalFixedConfig does its work only while it is
        /// null.
        /// </summary>
        public static string mBaseApp_FolderPath;
        public static string mExecutingDll_IsDwg2UgmDll_FilePath;
        public static string mRootDll_IsDwg2UgmDll_FolderPath;
        public static string mRootProduct_IsCADPlugIn_FolderPath;

        public static string mConfig_FolderPath;
        public static string mCache_FolderPath;
        public static string mDwg2UgmData_FolderPath;
        public static string mAppLog_FilePath;

        public static string mAlyCadConfigJson_FilePath;
        public static string mAlyUcl360ConfigJson_FilePath;
        public static string mAlyUcl360DevConfigJson_FilePath;
        public static string mAutoRecogConfigJson_FilePath;
        public static string mAxisGridConfigJson_FilePath;
        public static string mCompassConfigJson_FilePath;
        public static string mGlobalConfigJson_FilePath;
        public static string mCommFltJson_FilePath;
        public static string mMsFltJson_FilePath;
        public static string mPsFltJson_FilePath;

        public static string mTool_FolderPath;
        public static string mDll3rd_FolderPath;
        public static string mManaged_FolderPath;
        public static string mNotManaged_FolderPath;
        /// <summary>
        /// NugGet托管dll，不提供给Cad运行环境
        /// </summary>
        public static string mNuGet_FolderPath;
        public static string mDotNet_FolderPath;

        public static string mEncap4PctaDll_FileNamePrefix;
        public static string mEncap4PctaDll_FolderPath;

        /// <summary>
        /// These hold ResolveEventArgs.Name strings exactly as requested, so two requests that
        /// differ only in version text count as different names.
        /// </summary>
        public static List<string> mLoadDllsSuccess;
        public static List<string> mLoadDllsFail;
        /// <summary>
        /// Maps each successfully resolved requested name to the assembly loaded for it, so repeat
        /// requests get that same instance.
        /// </summary>
        private static readonly Dictionary<string, Assembly> mLoadedAssemblies = new Dictionary<string, Assembly>();

        public static string mGstarCAD_Word;
        public static string mGstarArch_Word;

        static GlobalFixedConfig()
        {
            SetGlobalFixedConfig();
        }

        public static void SetGlobalFixedConfig()
        {
            // The flag is set first on this path, so a second call returns at once, including an
            // explicit call after the static constructor, even if the layout check below failed.
            if (mBaseApp_FolderPath == null)
            {
                mBaseApp_FolderPath = AppDomain.CurrentDomain.BaseDirectory;

                Assembly currentAssembly_IsDwg2UgmDll = Assembly.GetExecutingAssembly();
                mExecutingDll_IsDwg2UgmDll_FilePath = currentAssembly_IsDwg2UgmDll.Location;
                string executingDllFileName_IsDwg2UgmDll = System.IO.Path.GetFileName(mExecutingDll_IsDwg2UgmDll_FilePath);
                string dllFolderPath = System.IO.Path.GetDirectoryName(mExecutingDll_IsDwg2UgmDll_FilePath);
                string dllFolderName = System.IO.Path.GetFileName(dllFolderPath);

                List<string> appLogContents = new List<string>()
                {
                    $"ThreadId: {System.Threading.Thread.CurrentThread.ManagedThreadId}",
                    $"mBaseApp_FolderPath: {mBaseApp_FolderPath}",
                    $"mExecutingDll_IsDwg2UgmDll_FilePath: {mExecutingDll_IsDwg2UgmDll_FilePath}",
                    "========",
                };

                // For the layout check, the DLL must be named Dwg2Ugm.dll and its folder name must
                // start with Dwg2UgmDll_. For …\Plugin\Dwg2UgmDll_A\Dwg2Ugm.dll, Config and Cache
                // go under Dwg2UgmDll_A, while Tool\Dll3rd\… and Encap4PctaDll go under …\Plugin.
                if (executingDllFileName_IsDwg2UgmDll == "Dwg2Ugm.dll" && dllFolderName.StartsWith("Dwg2UgmDll_"))
                {
                    mRootDll_IsDwg2UgmDll_FolderPath = dllFolderPath;
                    mRootProduct_IsCADPlugIn_FolderPath = System.IO.Path.GetDirectoryName(mRootDll_IsDwg2UgmDll_FolderPath);
                    mConfig_FolderPath = System.IO.Path.Combine(mRootDll_IsDwg2UgmDll_FolderPath, "Config");
                    mCache_FolderPath = System.IO.Path.Combine(mRootDll_IsDwg2UgmDll_FolderPath, "Cache");
                    mDwg2UgmData_FolderPath = System.IO.Path.Combine(mCache_FolderPath, "Dwg2UgmData");
                    // The start time, to the second, goes into the log file name, so each process
                    // start gets its own log file unless two start within the same second.
                    mAppLog_FilePath = System.IO.Path.Combine(mCache_FolderPath, $"_App_{DateTime.Now.ToString("yyyyMMdd-HHmmss")}.log");
                    mAlyCadConfigJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "AlyCadConfig.json");
                    mAlyUcl360ConfigJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "AlyUcl360Config.json");
                    mAlyUcl360DevConfigJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "AlyUcl360DevConfig.json");
                    mAutoRecogConfigJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "AutoRecogConfig.json");
                    mAxisGridConfigJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "AxisGridConfig.json");
                    mCompassConfigJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "CompassConfig.json");
                    mGlobalConfigJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "GlobalConfig.json");
                    mCommFltJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "CommFlt.json");
                    mMsFltJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "MsFlt.json");
                    mPsFltJson_FilePath = System.IO.Path.Combine(mConfig_FolderPath, "PsFlt.json");
                    mTool_FolderPath = System.IO.Path.Combine(mRootProduct_IsCADPlugIn_FolderPath, "Tool");
                    mDll3rd_FolderPath = System.IO.Path.Combine(mTool_FolderPath, "Dll3rd");
                    mManaged_FolderPath = System.IO.Path.Combine(mDll3rd_FolderPath, "Managed");
                    mNotManaged_FolderPath = System.IO.Path.Combine(mDll3rd_FolderPath, "NotManaged");
                    mNuGet_FolderPath = System.IO.Path.Combine(mDll3rd_FolderPath, "NuGet");
                    mDotNet_FolderPath = System.IO.Path.Combine(mNuGet_FolderPath, "DotNetFramework48");
                    mEncap4PctaDll_FileNamePrefix = "Encap4Pcta";
                    mEncap4PctaDll_FolderPath = System.IO.Path.Combine(mRootProduct_IsCADPlugIn_FolderPath, "Encap4PctaDll");
                    // The resolve handler's name lists are created only in this branch; outside
                    // the expected layout they stay null.
                    mLoadDllsSuccess = new List<string>();
                    mLoadDllsFail = new List<string>();
                    mGstarCAD_Word = "浩辰CAD";
                    mGstarArch_Word = "浩辰CAD建筑";

                    // Only Config, Cache and Cache\Dwg2UgmData are created if missing; the Tool
                    // and Encap4PctaDll folders are looked up later but not created here.
                    if (!System.IO.Directory.Exists(mConfig_FolderPath))
                    {
                        System.IO.Directory.CreateDirectory(mConfig_FolderPath);
                    }
                    if (!System.IO.Directory.Exists(mCache_FolderPath))
                    {
                        System.IO.Directory.CreateDirectory(mCache_FolderPath);
                    }
                    if (!System.IO.Directory.Exists(mDwg2UgmData_FolderPath))
                    {
                        System.IO.Directory.CreateDirectory(mDwg2UgmData_FolderPath);
                    }
                }
                else
                {
                    // Outside the expected layout, only a log path next to the DLL is set, with no
                    // leading underscore in the name; every other path field stays null.
                    mAppLog_FilePath = System.IO.Path.Combine(dllFolderPath, $"App_{DateTime.Now.ToString("yyyyMMdd-HHmmss")}.log");
                }

                // mRootDll_IsDwg2UgmDll_FolderPath is assigned only in the layout branch, so it
                // tells which outcome to log.
                if (mRootDll_IsDwg2UgmDll_FolderPath != null)
                {
                    appLogContents.Add($"mRootDll_IsDwg2UgmDll_FolderPath: {mRootDll_IsDwg2UgmDll_FolderPath}");
                    appLogContents.Add($"mRootProduct_IsCADPlugIn_FolderPath: {mRootProduct_IsCADPlugIn_FolderPath}");
                    appLogContents.Add($"mConfig_FolderPath: {mConfig_FolderPath}");
                    appLogContents.Add($"mCache_FolderPath: {mCache_FolderPath}");
                    appLogContents.Add($"mDwg2UgmData_FolderPath: {mDwg2UgmData_FolderPath}");
                    appLogContents.Add($"mAppLog_FilePath: {mAppLog_FilePath}");
                    appLogContents.Add($"mAlyCadConfigJson_FilePath: {mAlyCadConfigJson_FilePath}");
                    appLogContents.Add($"mAlyUcl360ConfigJson_FilePath: {mAlyUcl360ConfigJson_FilePath}");
                    appLogContents.Add($"mAlyUcl360DevConfigJson_FilePath: {mAlyUcl360DevConfigJson_FilePath}");
                    appLogContents.Add($"mAutoRecogConfigJson_FilePath: {mAutoRecogConfigJson_FilePath}");
                    appLogContents.Add($"mAxisGridConfigJson_FilePath: {mAxisGridConfigJson_FilePath}");
                    appLogContents.Add($"mCompassConfigJson_FilePath: {mCompassConfigJson_FilePath}");
                    appLogContents.Add($"mGlobalConfigJson_FilePath: {mGlobalConfigJson_FilePath}");
                    appLogContents.Add($"mCommFltJson_FilePath: {mCommFltJson_FilePath}");
                    appLogContents.Add($"mMsFltJson_FilePath: {mMsFltJson_FilePath}");
                    appLogContents.Add($"mPsFltJson_FilePath: {mPsFltJson_FilePath}");
                    appLogContents.Add($"mTool_FolderPath: {mTool_FolderPath}");
                    appLogContents.Add($"mDll3rd_FolderPath: {mDll3rd_FolderPath}");
                    appLogContents.Add($"mManaged_FolderPath: {mManaged_FolderPath}");
                    appLogContents.Add($"mNotManaged_FolderPath: {mNotManaged_FolderPath}");
                    appLogContents.Add($"mNuGet_FolderPath: {mNuGet_FolderPath}");
                    appLogContents.Add($"mDotNet_FolderPath: {mDotNet_FolderPath}");
                    appLogContents.Add($"mEncap4PctaDll_FileNamePrefix: {mEncap4PctaDll_FileNamePrefix}");
                    appLogContents.Add($"mEncap4PctaDll_FolderPath: {mEncap4PctaDll_FolderPath}");
                    appLogContents.Add($"mGstarCAD_Word: {mGstarCAD_Word}");
                    appLogContents.Add($"mGstarArch_Word: {mGstarArch_Word}");
                    appLogContents.Add($"********>> GlobalFixedConfig.SetGlobalFixedConfig() Success <<********");
                }
                else
                {
                    appLogContents.Add($"mAppLog_FilePath: {mAppLog_FilePath}");
                    appLogContents.Add($"********>> GlobalFixedConfig.SetGlobalFixedConfig() Fail <<********");
                }
                // The log is appended in both outcomes, to whichever mAppLog_FilePath was chosen
                // above.
                UniversalLogGenerator.AppendContents2LogFile4Share(mAppLog_FilePath, appLogContents);
            }
        }

        /// <summary>
        /// 设置程序域的私有探测路径
        /// </summary>
        public static void SetAppConfigPrivatePath()
        {
            // Both third-party folders are joined with ';'. If SetGlobalFixedConfig did not take
            // the layout branch, both are null and the value is just ";".
            string pathDirs = $"{mManaged_FolderPath};{mNotManaged_FolderPath}";
            AppDomain.CurrentDomain.SetData("PRIVATE_BINPATH", pathDirs);
            AppDomain.CurrentDomain.SetData("BINPATH_PROBE_ONLY", pathDirs);
            var m = typeof(AppDomainSetup).GetMethod("UpdateContextProperty", BindingFlags.Static | BindingFlags.NonPublic);
            var f = typeof(AppDomain).GetMethod("GetFusionContext", BindingFlags.Instance | BindingFlags.NonPublic);
            // Both members are non-public and are found by name. If either lookup returns null,
            // this step is skipped without an error, and only the domain data values set above
            // remain. Otherwise the current domain's fusion context is updated with the
            // PRIVATE_BINPATH key and the same path list.
            if (m != null && f != null)
            {
                m.Invoke(null, new object[] { f.Invoke(AppDomain.CurrentDomain, null), "PRIVATE_BINPATH", pathDirs });
            }
        }

        /// <summary>
        /// Returns the earlier assembly when the name already loaded and null when it already
        /// failed, so each requested name is searched and logged at most once.
        /// </summary>
        public static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            Assembly assemblyRes = null;

            // A name that loaded before returns the assembly loaded the first time, without a new
            // search or log.
            if (!mLoadDllsSuccess.Contains(args.Name) && !mLoadDllsFail.Contains(args.Name))
            {
                AssemblyName assemblyFinding = new AssemblyName(args.Name);
                string searchingAssemblyFileName = $"{assemblyFinding.Name}.dll";
                string managedFilePath = System.IO.Path.Combine(mManaged_FolderPath, searchingAssemblyFileName);
                string notManagedFilePath = System.IO.Path.Combine(mNotManaged_FolderPath, searchingAssemblyFileName);
                string dotNetFilePath = System.IO.Path.Combine(mDotNet_FolderPath, searchingAssemblyFileName);
                string encap4PctaDllFilePath = System.IO.Path.Combine(mEncap4PctaDll_FolderPath, searchingAssemblyFileName);
                // Folders are tried in a fixed order, Managed, NotManaged, then DotNetFramework48,
                // and the first existing file wins. The Encap4PctaDll folder is tried last, and
                // only when the simple name equals the Encap4Pcta prefix.
                if (System.IO.File.Exists(managedFilePath))
                {
                    // If Assembly.LoadFrom throws, the exception leaves the handler before the
                    // name is recorded in either list, so a later request searches again.
                    assemblyRes = Assembly.LoadFrom(managedFilePath);
                }
                else if (System.IO.File.Exists(notManagedFilePath))
                {
                    assemblyRes = Assembly.LoadFrom(notManagedFilePath);
                }
                else if (System.IO.File.Exists(dotNetFilePath))
                {
                    assemblyRes = Assembly.LoadFrom(dotNetFilePath);
                }
                else if (assemblyFinding.Name == mEncap4PctaDll_FileNamePrefix && System.IO.File.Exists(encap4PctaDllFilePath))
                {
                    assemblyRes = Assembly.LoadFrom(encap4PctaDllFilePath);
                }

                List<string> appLogContents = new List<string>()
                {
                    $"ThreadId: {System.Threading.Thread.CurrentThread.ManagedThreadId}"
                };
                // The success log lists every name resolved so far, then the new name and the full
                // name of what was loaded, which can differ from the requested version.
                if (assemblyRes != null)
                {
                    mLoadDllsSuccess.Add(args.Name);
                    mLoadedAssemblies[args.Name] = assemblyRes;
                    appLogContents.Add($"mLoadSuccessDlls:");
                    appLogContents.AddRange(mLoadDllsSuccess);
                    appLogContents.Add($"========");
                    appLogContents.Add($"Load assembly success:{args.Name}");
                    appLogContents.Add($"assemblyRes.FullName:{assemblyRes.FullName}");

                }
                else
                {
                    // The failure log lists every failed name so far and all four paths, including
                    // the Encap4Pcta path that is checked only for that one name.
                    mLoadDllsFail.Add(args.Name);
                    appLogContents.Add($"mLoadFailDlls:");
                    appLogContents.AddRange(mLoadDllsFail);
                    appLogContents.Add($"========");
                    appLogContents.Add($"Load assembly fail:{args.Name}");
                    appLogContents.Add($"managed_FilePath:{managedFilePath}");
                    appLogContents.Add($"notManaged_FilePath:{notManagedFilePath}");
                    appLogContents.Add($"dotNet_FilePath:{dotNetFilePath}");
                    appLogContents.Add($"encap4PctaDll_FilePath:{encap4PctaDllFilePath}");
                }
                appLogContents.Add($"********>> GlobalFixedConfig.CurrentDomain_AssemblyResolve() <<********");

                // Logging is skipped when no log path was set, but the name is still recorded in
                // the list above.
                if (mAppLog_FilePath != null && mAppLog_FilePath != "")
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(mAppLog_FilePath, appLogContents);
                }
            }
            else if (mLoadedAssemblies.TryGetValue(args.Name, out Assembly loadedAssembly))
            {
                assemblyRes = loadedAssembly;
            }
            return assemblyRes;
        }
    }
}
