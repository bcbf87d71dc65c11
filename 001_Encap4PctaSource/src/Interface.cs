/*
 * Finds installed versions of the CAD program through the Windows registry, points each version's
 * Dwg2Ugm application key at a given directory, reads the registered ParJson path back, and starts
 * the newest main executable with elevation. The static constructor must run first: it loads the
 * fixed configuration, opens the trace log and then fills EncapConfig, whose key paths and value
 * names every registry method reads. The three public methods all go through GetAllZhcnKey_Gstar,
 * which opens version keys at or above the configured minimum. The read paths then use
 * GetNewestZhcnKey, which picks the highest R-number among those keys. Each step writes start and
 * end blocks to the trace log.
 */
using Encap4Pcta.Source.Comm;
using Encap4Pcta.Source.Log;
using Encap4Pcta.Source.Support;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;

namespace Encap4Pcta.Source
{
    /// <summary>
    /// Instances hold no state; every method reads the static EncapConfig fields, so results depend
    /// only on that configuration and the current registry.
    /// </summary>
    public class Interface
    {
        // .Net动态链接库的[静态构造函数]，默认一定会[首先执行]，且[仅执行一次]。
        static Interface()
        {
            // 将 Encap4PctaFixedConfig.json 中key-value对设置到 EncapFixedConfig.m+key，null→set
            EncapFixedConfig.SetEncapFixedConfig();
            // The listener is installed before WriteParams2Log and SetEncapConfig so that their
            // log output reaches the file. With an empty path, no listener remains and all later
            // logging is silent.
            Logger.InitTraceListener(Comm.EncapFixedConfig.mEncap4PctaLog_FilePath);
            AppDomain.CurrentDomain.AssemblyResolve += Comm.EncapFixedConfig.CurrentDomain_AssemblyResolve;
            EncapFixedConfig.WriteParams2Log();
            // EncapConfig静态构造函数会被默认执行，里面会调用SetEncapConfig()
            EncapConfig.SetEncapConfig();
        }

        /// <summary>
        /// 遍历[系统中所有用户键]的[所有高版本高中低级中望CAD键]，
        /// 检测[所有已安装的中望CAD版本]，
        /// 修改[所有已安装的中望CAD版本]的[DwgDoUcs命令动态链接库Loader位置注册表]为【当前目标位置】。
        /// </summary>
        /// <param name="targetDir4Handle"></param>
        /// <returns>查询并写入过后的高版本高中低级中望CAD版本高中低级中望CAD键</returns>
        public List<string> DetectAllGstarVersionAndWriteRegedit(string targetDir4Handle)
        {
            // Exactly one trailing backslash is removed, e.g. "D:\Plugins\" becomes "D:\Plugins",
            // so the later "{targetDir}\{suffix}" joins contain a single separator.
            string targetDir = "";
            if (targetDir4Handle.EndsWith("\\"))
            {
                targetDir = targetDir4Handle.Substring(0, targetDir4Handle.Length - 1);
            }
            else
            {
                targetDir = targetDir4Handle;
            }

            List<string> methodInOutStrList = new List<string>
            {
                $">>>>========>>>> DetectAllGstarVersionAndWriteRegedit() Start <<<<========<<<<",
                $"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"    targetDir4Handle: {targetDir4Handle}",
                $"    targetDir: {targetDir}",
            };
            Logger.LogOut(methodInOutStrList);

            List<string> allGstarVersion = new List<string>();

            // PowerShell必须以管理员权限启动，若不是则直接退出。
            if (!SupportUniversal.IsAdministrator())
            {
                // Without administrator rights, this returns an empty list before touching the
                // registry and writes no end block to the log.
                return allGstarVersion;
            }

            // Keys are opened writable because WriteRegedit_Gstar opens and creates subkeys
            // beneath these same handles.
            List<RegistryKey> allZhcnKey_Users_Gcad = GetAllZhcnKey_Gstar(RegKeyTypeEnum.Users, InstallTypeEnum.GstarCAD, true);
            List<RegistryKey> allZhcnKey_Users_Garch = GetAllZhcnKey_Gstar(RegKeyTypeEnum.Users, InstallTypeEnum.GstarArch, true);

            WriteRegedit_Gstar(allZhcnKey_Users_Gcad, targetDir);
            WriteRegedit_Gstar(allZhcnKey_Users_Garch, targetDir);

            // The returned strings are full key names such as "HKEY_USERS\<sid>\...\R24\<zhcn
            // name>". GstarCAD-type entries come first, then GstarArch entries.
            List<string> allZhcnKeyPath_Users_Gcad = GetKeyPath_FromKey(allZhcnKey_Users_Gcad);
            List<string> allZhcnKeyPath_Users_Garch = GetKeyPath_FromKey(allZhcnKey_Users_Garch);

            allGstarVersion.AddRange(allZhcnKeyPath_Users_Gcad);
            allGstarVersion.AddRange(allZhcnKeyPath_Users_Garch);

            List<string> fucReturnStrList = new List<string>
            {
                $"    function return allGstarVersion:",
            };
            for (int i = 0; i < allGstarVersion.Count; i++)
            {
                fucReturnStrList.Add($"    {allGstarVersion[i]}");
            }
            fucReturnStrList.Add($"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}");
            fucReturnStrList.Add($">>>>========>>>> DetectAllGstarVersionAndWriteRegedit() End <<<<========<<<<");
            Logger.LogOut(fucReturnStrList);

            return allGstarVersion;
        }
       
        /// <summary>
        /// 调用指定中望CAD主执行程序文件。
        /// 【中望CAD进程为全局进程】，中望CAD主程序中判断不写判断数据给中望CAD进程主窗口句柄
        /// </summary>
        /// <param name="installTypeEnum">之前用于输出[自研插件实际已安装的中望CAD产品]的数据模型</param>
        /// <param name="invoker"></param>
        /// <returns>是否[获取实际调用的中望CAD主执行程序成功]并[调用成功]</returns>
        public bool InvokeExe(InstallTypeEnum installTypeEnum, string invoker = "PCTA.exe")
        {
            List<string> methodInOutStrList = new List<string>
            {
                $">>>>========>>>> InvokeExe() Start <<<<========<<<<",
                $"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"    installTypeEnum: {installTypeEnum}",
                $"    invoker: {invoker}",
            };
            Logger.LogOut(methodInOutStrList);

            bool invokeRes = false;

            // 这里才真正获取到了[types生效情况下实际要调用的中望CAD主执行程序文件]。
            string newestExe_FilePath = GetNewestExe_FilePath_Gstar(installTypeEnum);
            // When no registry version yields a path, the configured
            // mDefaultGstarExe_FileNamePrefix value is used as the file to start.
            if (newestExe_FilePath == "")
            {
                newestExe_FilePath = EncapConfig.mDefaultGstarExe_FileNamePrefix;
            }

            if (newestExe_FilePath != "")
            {
                ProcessStartInfo procGstarExeInfo = new ProcessStartInfo(newestExe_FilePath);
                Process processInvokeGstarExe = new Process();
                processInvokeGstarExe.StartInfo = procGstarExeInfo;
                try
                {
                    // 不设置为【以管理员身份运行】会提示【[Process.Start]引发“System.ComponentModel.Win32Exception”类型的异常】
                    processInvokeGstarExe.StartInfo.UseShellExecute = true;
                    // 若非以UseShellExecute和Verb方式启动，则不会闪中望CAD主窗口，
                    // 虽然Trace.WriteLine()中输出了“启动中望CAD主执行程序Gcad.exe”，且DwgDoUcs命令对动态链接库Loader位置注册表修改为正确的值也为true，
                    // 但不会查找并打开.PCT压缩文件[NULL_NULL_OpenFile_GcadMain_64.PCT]中的[Wta-*.zip插件包][WtaLoad-*.json插件清单]文件✈
                    processInvokeGstarExe.StartInfo.CreateNoWindow = false;
                    processInvokeGstarExe.StartInfo.Verb = "runas";
                    // Start returns true when a new process was started.
                    invokeRes = processInvokeGstarExe.Start();
                    // This blocks until the launched program exits, so InvokeExe returns only
                    // after that session ends.
                    processInvokeGstarExe.WaitForExit();
                }
                // 监测到 System.Diagnostics.Process.Start() 的操作可能要求 UAC 或短简称-U✈
                catch (Exception e)
                {
                    // Any launch failure, such as a Win32Exception when the elevation prompt is
                    // declined, becomes a false result instead of propagating.
                    invokeRes = false;
                }
            }

            List<string> fucReturnStrList = new List<string>
            {
                $"    newestExe_FilePath: {newestExe_FilePath}",
                $"    invokeRes: {(invokeRes == true ? "True" : "False")}",
                $"    invoker: {invoker}",
                $"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $">>>>========>>>> InvokeExe() End <<<<========<<<<",
            };
            Logger.LogOut(fucReturnStrList);

            return invokeRes;
        }

        /// <summary>
        /// 获取[types生效情况下高版本高中低级中望CAD键]的[DwgDoUcs命令注册表Users\R*\Applications\Dwg2UgmBridgeDLL中的parfilejson动态链接库Loader的parfilejson字符串]
        /// </summary>
        /// <param name="installTypeEnum">type生效情况下用于输出[自研插件实际已安装的中望CAD产品]的数据模型</param>
        /// <returns [types生效情况下高版本高中低级中望CAD键]的[DwgDoUcs命令注册表Users\R*\Applications\Dwg2UgmBridgeDLL中的parfilejson动态链接库Loader的parfilejson字符串] ></returns>
        public string GetParJsonFilePath(InstallTypeEnum installTypeEnum, string invoker = "PCTA.exe")
        {
            List<string> methodInOutStrList = new List<string>
            {
                $">>>>========>>>> GetParJson_FilePath() Start <<<<========<<<<",
                $"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"    function input installTypeEnum: {installTypeEnum.ToString()}",
                $"    installTypeEnum_ByJson: {EncapConfig.mInstallTypeEnum.ToString()}",
                $"    invoker: {invoker}",
            };
            Logger.LogOut(methodInOutStrList);

            string parJson_FilePath = "";

            // 中望CAD开发者说：GcadInstall覆盖安装 ◈yolo◈
            if (installTypeEnum != InstallTypeEnum.Null)
            {
                parJson_FilePath = GetParJson_FilePath_FromUsers_Gstar(installTypeEnum);
            }
            // install为null情况下，将可能要调用的插件动态链接库Loader执行程序的插件清单文件路径中在前路径覆写✊
            else
            {
                {
                    // The fallback order is the configured type first, then GstarCAD, then
                    // GstarArch. E.g. with both the argument and the configuration Null and no
                    // GstarCAD ParJson value found, the GstarArch keys are queried.
                    InstallTypeEnum type = EncapConfig.mInstallTypeEnum;
                    if (type != InstallTypeEnum.Null)
                    {
                        parJson_FilePath = GetParJson_FilePath_FromUsers_Gstar(type);
                    }
                    else
                    {
                        parJson_FilePath = GetParJson_FilePath_FromUsers_Gstar(InstallTypeEnum.GstarCAD);
                        if (parJson_FilePath == "")
                        {
                            parJson_FilePath = GetParJson_FilePath_FromUsers_Gstar(InstallTypeEnum.GstarArch);
                        }
                    }
                }
            }

            List<string> fucReturnStrList = new List<string>
            {
                $"    parJson_FilePath: {parJson_FilePath}",
                $"    invoker: {invoker}",
                $"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $">>>>========>>>> GetParJson_FilePath() End <<<<========<<<<",
            };
            Logger.LogOut(fucReturnStrList);

            return parJson_FilePath;
        }

        #region 被内部函数调用的函数😊

        // 用户用传参方式进行类型设置
        private List<RegistryKey> GetAllZhcnKey_Gstar(RegKeyTypeEnum regKeyTypeEnum, InstallTypeEnum installTypeEnum, bool writable)
        {
            List<string> logMsgs = new List<string>
            {
                $"        -------->> GetAllZhcnKey_Gstar() Start <<--------",
                $"        {DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"            regKeyTypeEnum: {regKeyTypeEnum.ToString()}",
                $"            installTypeEnum: {installTypeEnum.ToString()}",
                $"            writable: {(writable == true ? "True" : "False")}"
            };

            // Install types other than the two listed leave the path empty, so no key is opened
            // and an empty list is returned.
            string gstarKeyPath = "";
            if (installTypeEnum == InstallTypeEnum.GstarCAD)
            {
                gstarKeyPath = EncapConfig.mGstarCAD_KeyPath;
            }
            else if (installTypeEnum == InstallTypeEnum.GstarArch)
            {
                gstarKeyPath = EncapConfig.mGstarArch_KeyPath;
            }

            RegistryKey gstarKey = null;
            if (gstarKeyPath != "")
            {
                if (regKeyTypeEnum == RegKeyTypeEnum.Users)
                {
                    RegistryKey keyUsers = Registry.Users;
                    if (keyUsers != null)
                    {
                        string[] subKeyNames = keyUsers.GetSubKeyNames();
                        foreach (string subKeyName in subKeyNames)
                        {
                            // Subkeys of HKEY_USERS whose names start with "S" are scanned in
                            // order. The loop stops at the first hive that contains the path, so
                            // only that one user's versions are returned even if other hives have
                            // them too.
                            if (subKeyName != null && subKeyName.StartsWith("S", StringComparison.OrdinalIgnoreCase))
                            {
                                RegistryKey subKey = keyUsers.OpenSubKey(subKeyName, writable);
                                if (subKey != null)
                                {
                                    gstarKey = subKey.OpenSubKey(gstarKeyPath, writable);
                                    if (gstarKey != null)
                                    {
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                else if (regKeyTypeEnum == RegKeyTypeEnum.LocalMachine)
                {
                    RegistryKey keyLocalMachine = Registry.LocalMachine;
                    if (keyLocalMachine != null)
                    {
                        // HKEY_LOCAL_MACHINE has a single location, so one lookup is enough.
                        gstarKey = keyLocalMachine.OpenSubKey(gstarKeyPath, writable);
                    }
                }
            }

            // The Users hive uses mzhCN_KeyName for GstarCAD and mzhcn_KeyName for GstarArch,
            // while LocalMachine always uses mzhcn_KeyName. Any other combination leaves the name
            // empty and returns no keys.
            string zhcnKeyName = "";
            if (regKeyTypeEnum == RegKeyTypeEnum.Users)
            {
                if (installTypeEnum == InstallTypeEnum.GstarCAD)
                {
                    zhcnKeyName = EncapConfig.mzhCN_KeyName;
                }
                else if (installTypeEnum == InstallTypeEnum.GstarArch)
                {
                    // Users\S-1-5-18注册表中，[GstarArch]下高版本子键[R22]下只有[zhCN]而不是gcad中的[zhcn]
                    zhcnKeyName = EncapConfig.mzhcn_KeyName;
                }
            }
            else if (regKeyTypeEnum == RegKeyTypeEnum.LocalMachine)
            {
                zhcnKeyName = EncapConfig.mzhcn_KeyName;
            }

            List<RegistryKey> allZhcnKey = new List<RegistryKey>();
            if (gstarKey != null && zhcnKeyName != "")
            {
                string[] verNums_string = gstarKey.GetSubKeyNames();
                foreach (string verNum_string in verNums_string)
                {
                    if (verNum_string != null && verNum_string.StartsWith("R", StringComparison.OrdinalIgnoreCase))
                    {
                        // The text after "R" is parsed as the version, e.g. "R24" gives 24.
                        // int.Parse throws on a name such as "Rx", which aborts the whole lookup.
                        int verNum = int.Parse(verNum_string.Substring(1));
                        // 使用out参数输出最高可写版本(R20注册表可写√)，感觉不合理，直接把可写版本定位成installGstar_MinVerNum对应版本。
                        if (verNum >= EncapConfig.mInstallGstar_MinVerNum)
                        {
                            // Keys opened here are not closed; they are handed to the caller,
                            // which reads or writes through them.
                            RegistryKey verNumKey = gstarKey.OpenSubKey(verNum_string, writable);
                            if (verNumKey != null)
                            {
                                RegistryKey zhcnKey = verNumKey.OpenSubKey(zhcnKeyName, writable);
                                if (zhcnKey != null)
                                {
                                    allZhcnKey.Add(zhcnKey);
                                }
                            }
                        }
                    }
                }
            }

            logMsgs.Add($"            gstarKeyPath: {gstarKeyPath}");
            logMsgs.Add($"            gstarKey.Name {(gstarKey == null? "Null" : gstarKey.Name)}");
            logMsgs.Add($"            zhcnKeyName: {zhcnKeyName}");
            logMsgs.Add($"            allZhcnKey.Count: {allZhcnKey.Count}");
            for (int i = 0; i < allZhcnKey.Count; i++)
            {
                if (allZhcnKey[i] != null)
                {
                    logMsgs.Add($"            allZhcnKey[{i}].Name: {allZhcnKey[i].Name}");
                }
            }
            logMsgs.Add($"        -------->> GetAllZhcnKey_Gstar() End <<--------");
            Logger.LogOut(logMsgs);

            // The result can be empty but is never null.
            return allZhcnKey;
        }
        
        /// <summary>
        /// Returns each non-null key's full Name in the original order, for reporting to the
        /// caller.
        /// </summary>
        private List<string> GetKeyPath_FromKey(List<RegistryKey> allZhcnKey)
        {
            List<string> allZhcnKeyPath = new List<string>();
            if (allZhcnKey != null)
            {
                for (int i = 0; i < allZhcnKey.Count; i++)
                {
                    if (allZhcnKey[i] != null && allZhcnKey[i].Name != null)
                    {
                        allZhcnKeyPath.Add(allZhcnKey[i].Name);
                    }
                }
            }

            return allZhcnKeyPath;
        }

        private void WriteRegedit_Gstar(List<RegistryKey> allZhcnKey, string targetDir)
        {
            List<string> logMsgs = new List<string>
            {
                $"        -------->> WriteRegedit_Gstar() Start <<--------",
                $"        {DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"            allZhcnKey.Count: {allZhcnKey.Count}",
                $"            targetDir: {targetDir}",
            };

            // allZhcnKey must not be null, because its Count is read when the log header is built.
            // Keys whose version cannot be parsed are logged but left unchanged.
            for (int i = 0; i < allZhcnKey.Count; i++)
            {
                if (allZhcnKey[i] != null)
                {
                    string zhcnKeyPath = allZhcnKey[i].Name;

                    int verNum = GetVerNum_FromZhcnKeyPath_Gstar(zhcnKeyPath);

                    logMsgs.Add($"            zhcnKeyPath[{i}]: {zhcnKeyPath}");

                    if (verNum != -1)
                    {
                        // For versions other than 22, 23 and 24, the suffix is the empty string.
                        string dwg2UgmDllSuffix = GetDwg2UgmDllSuffix_FromVerNum_Gstar(verNum);

                        RegistryKey appsKey = allZhcnKey[i].OpenSubKey(EncapConfig.mApplications_KeyName, true);
                        if (appsKey == null)
                        {
                            // CreateSubKey needs the parent key opened writable, which is why
                            // DetectAllGstarVersionAndWriteRegedit passes writable true. The key
                            // it returns is writable.
                            appsKey = allZhcnKey[i].CreateSubKey(EncapConfig.mApplications_KeyName, true);
                        }

                        if (appsKey != null)
                        {
                            RegistryKey dwg2UgmDllKey = appsKey.OpenSubKey(EncapConfig.mDwg2Ugm_KeyName, true);
                            if (dwg2UgmDllKey == null)
                            {
                                dwg2UgmDllKey = appsKey.CreateSubKey(EncapConfig.mDwg2Ugm_KeyName, true);
                            }

                            if (dwg2UgmDllKey != null)
                            {
                                object loaderValue_Old = dwg2UgmDllKey.GetValue(EncapConfig.mLoader_ValueName);
                                object managedValue_Old = dwg2UgmDllKey.GetValue(EncapConfig.mManaged_ValueName);
                                object parJsonValue_Old = dwg2UgmDllKey.GetValue(EncapConfig.mParJson_ValueName);

                                // E.g. targetDir "D:\P" and suffix value "x.dll" give
                                // "D:\P\x.dll". ParJson is built the same way from
                                // mParJson_Suffix.
                                string loaderValue_New = $"{targetDir}\\{dwg2UgmDllSuffix}";
                                string parJsonValue_New = $"{targetDir}\\{EncapConfig.mParJson_Suffix}";

                                // The old values only choose between a SetValue and an UpdateValue
                                // log line; they never prevent the overwrite.
                                if (loaderValue_Old == null)
                                {
                                    logMsgs.Add($"            SetValue {EncapConfig.mLoader_ValueName} to: {loaderValue_New}");
                                }
                                else
                                {
                                    logMsgs.Add($"            UpdateValue {EncapConfig.mLoader_ValueName} from old: {loaderValue_Old.ToString()} to new: {loaderValue_New}");
                                }
                                if (managedValue_Old == null)
                                {
                                    logMsgs.Add($"            SetValue {EncapConfig.mManaged_ValueName} to: {1}");
                                }
                                else
                                {
                                    logMsgs.Add($"            UpdateValue {EncapConfig.mManaged_ValueName} from old: {managedValue_Old.ToString()} to new: {1}");
                                }
                                if (parJsonValue_Old == null)
                                {
                                    logMsgs.Add($"            SetValue {EncapConfig.mParJson_ValueName} to: {parJsonValue_New}");
                                }
                                else
                                {
                                    logMsgs.Add($"            UpdateValue {EncapConfig.mParJson_ValueName} from old: {parJsonValue_Old.ToString()} to new: {parJsonValue_New}");
                                }

                                dwg2UgmDllKey.SetValue(EncapConfig.mLoader_ValueName, loaderValue_New, RegistryValueKind.String);
                                // Managed is always written as the DWord 1, whatever its previous
                                // value or type.
                                dwg2UgmDllKey.SetValue(EncapConfig.mManaged_ValueName, 1, RegistryValueKind.DWord);
                                dwg2UgmDllKey.SetValue(EncapConfig.mParJson_ValueName, parJsonValue_New, RegistryValueKind.String);

                                // Only the child keys opened here are closed; the zhcn key handles
                                // stay open in the caller's list.
                                dwg2UgmDllKey.Close();
                            }

                            appsKey.Close();
                        }
                    }
                }
            }

            logMsgs.Add($"        -------->> WriteRegedit_Gstar() End <<--------");
            Logger.LogOut(logMsgs);
        }

        /// <summary>
        /// Takes the second-to-last path segment, e.g. "HKEY_USERS\&lt;sid&gt;\...\R24\zhCN" gives
        /// "R24", which yields 24. A path without a backslash, or a segment not starting with R,
        /// yields -1.
        /// </summary>
        private int GetVerNum_FromZhcnKeyPath_Gstar(string zhcnKeyPath)
        {
            int verNum = -1;

            if (zhcnKeyPath != null && zhcnKeyPath.Contains("\\"))
            {
                string[] zhcnKeyPathSplits = zhcnKeyPath.Split('\\');
                if (zhcnKeyPathSplits != null && zhcnKeyPathSplits.Length >= 2)
                {
                    string verNum_String = zhcnKeyPathSplits[zhcnKeyPathSplits.Length - 2]; // R24
                    if (verNum_String != null && verNum_String.StartsWith("R", StringComparison.OrdinalIgnoreCase))
                    {
                        verNum = int.Parse(verNum_String.Substring(1));
                    }
                }
            }

            return verNum;
        }

        /// <summary>
        /// 22 and 23 share mDwg2UgmDll_Gstar2022_3_Suffix, 24 uses mDwg2UgmDll_Gstar2024_Suffix,
        /// and every other number returns the empty string.
        /// </summary>
        private string GetDwg2UgmDllSuffix_FromVerNum_Gstar(int verNum)
        {
            string dwg2UgmDllSuffix = "";

            if (verNum == 22)
            {
                dwg2UgmDllSuffix = EncapConfig.mDwg2UgmDll_Gstar2022_3_Suffix;
            }
            else if (verNum == 23)
            {
                dwg2UgmDllSuffix = EncapConfig.mDwg2UgmDll_Gstar2022_3_Suffix;
            }
            else if (verNum == 24)
            {
                dwg2UgmDllSuffix = EncapConfig.mDwg2UgmDll_Gstar2024_Suffix;
            }

            return dwg2UgmDllSuffix;
        }

        // 用户用类型全局配置，输出自研插件实际已安装的中望CAD类型
        // ★主执行程序文件路径和自研插件动态链接库Loader执行程序的插件清单文件路径——不应该由自研插件实际已安装的中望CAD类型支配
        private string GetNewestExe_FilePath_Gstar(InstallTypeEnum installTypeEnum)
        {
            List<string> logMsgs = new List<string>
            {
                $"    ********>> GetNewestExe_FilePath_Gstar() Start <<********",
                $"    {DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"        function input installTypeEnum: {installTypeEnum.ToString()}",
                $"        installTypeEnum_ByJson: {EncapConfig.mInstallTypeEnum.ToString()}",
            };
            Logger.LogOut(logMsgs);

            string newestExe_FilePath = "";

            // 中望CAD开发者说：GcadInstall覆盖安装 ◈yolo◈
            if (installTypeEnum != InstallTypeEnum.Null)
            {
                newestExe_FilePath = GetNewestExe_FilePath_FromUsers2LocalMachine_Gstar(installTypeEnum);
            }
            // install为null情况下，将可能要调用的中望CAD主执行程序执行程序的主执行程序文件路径中在前路径覆写✊
            else
            {
                {
                    InstallTypeEnum type = EncapConfig.mInstallTypeEnum;
                    if (type != InstallTypeEnum.Null)
                    {
                        newestExe_FilePath = GetNewestExe_FilePath_FromUsers2LocalMachine_Gstar(type);
                    }
                    else
                    {
                        newestExe_FilePath = GetNewestExe_FilePath_FromUsers2LocalMachine_Gstar(InstallTypeEnum.GstarCAD);
                        if (newestExe_FilePath == "")
                        {
                            newestExe_FilePath = GetNewestExe_FilePath_FromUsers2LocalMachine_Gstar(InstallTypeEnum.GstarArch);
                        }
                    }
                }
            }

            List<string> fucReturnStrList = new List<string>
            {
                $"        newestExe_FilePath: {newestExe_FilePath}",
                $"    {DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"    ********>> GetNewestExe_FilePath_Gstar() End <<********",
            };
            Logger.LogOut(fucReturnStrList);

            return newestExe_FilePath;
        }
        /// <summary>
        /// Checks the Users hive first; LocalMachine is consulted only if Users gives no path. The
        /// result is the Location value plus a backslash plus mGcadExe_FileName, e.g. Location
        /// "C:\X" gives "C:\X\&lt;exe name&gt;". A missing Location value counts as not found.
        /// </summary>
        private string GetNewestExe_FilePath_FromUsers2LocalMachine_Gstar(InstallTypeEnum installTypeEnum)
        {
            string newestExe_FilePath = "";

            List<RegistryKey> allZhcnKey_Users = GetAllZhcnKey_Gstar(RegKeyTypeEnum.Users, installTypeEnum, false);
            RegistryKey newestZhcnKey_From_allZhcnKey_Users = GetNewestZhcnKey(allZhcnKey_Users);
            if (newestZhcnKey_From_allZhcnKey_Users != null)
            {
                object valueOut_allZhcnKey_Users = newestZhcnKey_From_allZhcnKey_Users.GetValue(EncapConfig.mLocation_ValueName);
                if (valueOut_allZhcnKey_Users != null)
                {
                    newestExe_FilePath = $"{valueOut_allZhcnKey_Users.ToString()}\\{EncapConfig.mGcadExe_FileName}";
                }
            }

            if (newestExe_FilePath == "")
            {
                List<RegistryKey> allZhcnKey_LocalMachine = GetAllZhcnKey_Gstar(RegKeyTypeEnum.LocalMachine, installTypeEnum, false);
                RegistryKey newestZhcnKey_From_allZhcnKey_LocalMachine = GetNewestZhcnKey(allZhcnKey_LocalMachine);
                if (newestZhcnKey_From_allZhcnKey_LocalMachine != null)
                {
                    object valueOut_allZhcnKey_LocalMachine = newestZhcnKey_From_allZhcnKey_LocalMachine.GetValue(EncapConfig.mLocation_ValueName);
                    if (valueOut_allZhcnKey_LocalMachine != null)
                    {
                        newestExe_FilePath = $"{valueOut_allZhcnKey_LocalMachine.ToString()}\\{EncapConfig.mGcadExe_FileName}";
                    }
                }
            }

            return newestExe_FilePath;
        }

        /// <summary>
        /// The strict greater-than keeps the first key among equal versions, e.g. R22, R24, R23
        /// selects R24. A null or empty list, or one with no parseable version, returns null.
        /// </summary>
        private RegistryKey GetNewestZhcnKey(List<RegistryKey> allZhcnKey)
        {
            int verNum_MaxKey = -1;
            RegistryKey newestZhcnKey = null;
            if (allZhcnKey != null)
            {
                for (int i = 0; i < allZhcnKey.Count; i++)
                {
                    if (allZhcnKey[i] != null)
                    {
                        string zhcnKeyPath = allZhcnKey[i].Name;

                        int verNum = GetVerNum_FromZhcnKeyPath_Gstar(zhcnKeyPath);

                        if (verNum != -1)
                        {
                            if (verNum > verNum_MaxKey)
                            {
                                verNum_MaxKey = verNum;
                                newestZhcnKey = allZhcnKey[i];
                            }
                        }
                    }
                }
            }

            return newestZhcnKey;
        }

        // 用户用类型全局配置
        private string GetParJson_FilePath_FromUsers_Gstar(InstallTypeEnum installTypeEnum)
        {
            // Only the Users hive is read, from the newest version's Applications\Dwg2Ugm key, the
            // same key WriteRegedit_Gstar writes to. After a successful write, this returns
            // targetDir plus mParJson_Suffix for that version.
            List<RegistryKey> allZhcnKey = GetAllZhcnKey_Gstar(RegKeyTypeEnum.Users, installTypeEnum, false);
            RegistryKey newestZhcnKey = GetNewestZhcnKey(allZhcnKey);

            string parJson_FilePath = "";

            if (newestZhcnKey != null)
            {
                RegistryKey dwg2UgmKey = newestZhcnKey.OpenSubKey(EncapConfig.mDwg2Ugm_KeyPath, false);
                if (dwg2UgmKey != null)
                {
                    object parJson_FilePath_Out = dwg2UgmKey.GetValue(EncapConfig.mParJson_ValueName);
                    if (parJson_FilePath_Out != null)
                    {
                        parJson_FilePath = parJson_FilePath_Out.ToString();
                    }
                }
            }

            return parJson_FilePath;
        }

        #endregion
    }
}
