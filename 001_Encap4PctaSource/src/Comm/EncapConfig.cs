/*
 * Loads a JSON configuration file into public static fields by reflection and then derives
 * registry key paths from them. SetEncapConfig reads the file named by
 * EncapFixedConfig.mEncapConfigJson_FilePath and, for each public non-JObject field, looks up the
 * JSON key equal to the field name without its first character. It then maps the install-type
 * string onto mInstallTypeEnum, joins the key paths and logs every field value. The parsed JObject
 * acts as a loaded flag, so only the first call that finds a configured path does any work.
 */
using Encap4Pcta.Source.Log;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;

namespace Encap4Pcta.Source.Comm
{
    public class EncapConfig
    {
        /// <summary>
        /// Stays null until a file is parsed; once set, every later SetEncapConfig call returns
        /// immediately, so the fields are filled at most once per process.
        /// </summary>
        public static JObject mEncapConfig_JObj = null;

        public static string mInsatllTypeStr;
        /// <summary>
        /// Lower bound for R-numbered version subkeys; GetAllZhcnKey_Gstar skips versions below it,
        /// for example R20 when this is 22.
        /// </summary>
        public static int mInstallGstar_MinVerNum;

        public static string mGstarsoft_KeyPath;

        public static string mGstarCAD_KeyName;
        public static string mGstarArch_KeyName;
        public static string mzhCN_KeyName;
        public static string mzhcn_KeyName;

        public static string mApplications_KeyName;
        public static string mDwg2Ugm_KeyName;

        public static string mLoader_ValueName;
        public static string mManaged_ValueName;
        public static string mParJson_ValueName;
        public static string mLocation_ValueName;

        public static string mDwg2UgmDll_Gstar2022_3_Suffix;
        public static string mDwg2UgmDll_Gstar2024_Suffix;
        public static string mParJson_Suffix;

        public static string mGcadExe_FileName;
        public static string mDefaultGstarExe_FileNamePrefix;

        /// <summary>
        /// These four fields are not filled from JSON: the enum type is neither int nor string, and
        /// the paths are overwritten after the reflection pass.
        /// </summary>
        public static InstallTypeEnum mInstallTypeEnum;
        public static string mGstarCAD_KeyPath;
        public static string mGstarArch_KeyPath;
        public static string mDwg2Ugm_KeyPath;

        // .Net动态链接库的静态构造函数，默认执行一次(默认构造函数里会调用一次)，且只执行一次。
        static EncapConfig()
        {
            // The static constructor runs before the first access to any member. If the fixed
            // configuration path is not set yet, nothing loads, and a later explicit call can
            // still load it.
            SetEncapConfig();
        }

        public static void SetEncapConfig()
        {
            if (mEncapConfig_JObj == null)
            {
                // With a null or empty path, nothing is read and the object stays null, which
                // leaves every field at its default.
                if (EncapFixedConfig.mEncapConfigJson_FilePath != null && EncapFixedConfig.mEncapConfigJson_FilePath != "" && mEncapConfig_JObj == null)
                {
                    string encapConfigJsonStr = File.ReadAllText(EncapFixedConfig.mEncapConfigJson_FilePath);
                    mEncapConfig_JObj = JObject.Parse(encapConfigJsonStr);
                }

                if (mEncapConfig_JObj != null)
                {
                    // Type的实例方法GetMembers()[类型所有公共字段和属性和等]
                    MemberInfo[] memberInfos = typeof(EncapConfig).GetMembers();
                    for (int i = 0; i < memberInfos.Length; i++)
                    {
                        // MemberInfo 类为 工具类System.Reflection 命名空间中的 FieldInfo（字段）和 PropertyInfo（属性）和 EventInfo（事件） 类提供公共抽象父类
                        if (memberInfos[i] != null)
                        {
                            if (memberInfos[i] is FieldInfo fieldInfo && fieldInfo.FieldType != typeof(JObject))
                            {
                                // The JSON key is the field name minus its leading character, e.g.
                                // field mGcadExe_FileName reads key "GcadExe_FileName". A missing
                                // key leaves the field unchanged.
                                string bracketString = fieldInfo.Name.Substring(1);
                                if (mEncapConfig_JObj.ContainsKey(bracketString))
                                {
                                    string dest = mEncapConfig_JObj[bracketString].ToString();
                                    // Only int and string fields are assigned. int.Parse throws
                                    // FormatException if the JSON text is not an integer, which
                                    // aborts the rest of the load.
                                    if (fieldInfo.FieldType == typeof(int))
                                    {
                                        fieldInfo.SetValue(null, int.Parse(dest));
                                    }
                                    else if (fieldInfo.FieldType == typeof(string))
                                    {
                                        fieldInfo.SetValue(null, dest);
                                    }
                                }
                            }
                        }
                    }

                    // 为了避免GcadInstall.txt的installtype值设置与PCTA.json的install值因为写错导致赋值不正确，显式赋值以覆盖
                    {
                        // Any string other than the two listed leaves mInstallTypeEnum at its
                        // current value.
                        if (mInsatllTypeStr == "GstarCAD")
                        {
                            mInstallTypeEnum = InstallTypeEnum.GstarCAD;
                        }
                        else if (mInsatllTypeStr == "GstarArch")
                        {
                            mInstallTypeEnum = InstallTypeEnum.GstarArch;
                        }
                    }

                    {
                        // Joined with one backslash, e.g. mGstarsoft_KeyPath "Software\A" and
                        // mGstarCAD_KeyName "B" give "Software\A\B". mDwg2Ugm_KeyPath is the
                        // Applications\Dwg2Ugm pair that both the writer and the ParJson reader in
                        // Interface open.
                        mGstarCAD_KeyPath = $"{mGstarsoft_KeyPath}\\{mGstarCAD_KeyName}";
                        mGstarArch_KeyPath = $"{mGstarsoft_KeyPath}\\{mGstarArch_KeyName}";
                        mDwg2Ugm_KeyPath = $"{mApplications_KeyName}\\{mDwg2Ugm_KeyName}";
                    }

                    // Type的实例方法GetMembers()[类型全部公共字段和属性和等]
                    List<string> logMsgs = new List<string>
                    {
                        $"********>> EncapConfig.SetEncapConfig() Start <<********",
                        $"{DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff")}____ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                    };
                    // The second reflection pass only reads values for the log. It runs after the
                    // derived paths are set, so those appear with their final values.
                    memberInfos = typeof(EncapConfig).GetMembers();
                    for (int i = 0; i < memberInfos.Length; i++)
                    {
                        // MemberInfo 类为 工具类System.Reflection 命名空间中的 FieldInfo（字段）和 PropertyInfo（属性）和 EventInfo（事件） 类提供公共抽象父类
                        if (memberInfos[i] != null)
                        {
                            if (memberInfos[i] is FieldInfo fieldInfo && fieldInfo.FieldType != typeof(JObject))
                            {
                                string fieldName = fieldInfo.Name;
                                string fieldValue = fieldInfo.GetValue(null)?.ToString();
                                logMsgs.Add($"    {fieldName}: {fieldValue}");
                            }
                        }
                    }
                    logMsgs.Add($"********>> EncapConfig.SetEncapConfig() End <<********");
                    Logger.LogOut(logMsgs);
                }
            }
        }
    }
}
