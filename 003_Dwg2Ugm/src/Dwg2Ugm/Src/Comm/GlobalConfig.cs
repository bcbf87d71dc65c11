/*
 * Fills the public static fields of GlobalConfig from a JSON file by reflection. Each field
 * matches a key equal to its name without the leading character, and only int and string fields
 * are set. After that, SetGlobalConfig derives the function-type enum and a version string from
 * the loaded values and the assembly's write time. It may switch the shared application log to a
 * copy whose name carries the function type. It then appends every field's name and value to that
 * log. The static constructor runs the whole sequence once on first use.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.IO;

using System.Reflection;

using Newtonsoft.Json.Linq;

using Dwg2Ugm.Src.Log;

namespace Dwg2Ugm.Src.Comm
{
    public class GlobalConfig
    {
        /// <summary>
        /// The fields have no initializers, so until SetGlobalConfig assigns them, strings are null
        /// and ints are 0. Any key missing from the JSON leaves its field at that default.
        /// </summary>
        static GlobalConfig()
        {
            mGlobalConfig_JObj = null;

            SetGlobalConfig();
        }


        /// <summary>
        /// Does its work only while the JObject is null. After a successful parse, later calls
        /// return at once. If no path is set, the JObject stays null and every call re-checks and
        /// does nothing.
        /// </summary>
        public static void SetGlobalConfig()
        {
            // [2]
            if (mGlobalConfig_JObj == null)
            {
                // [2.1]
                if ( GlobalFixedConfig.mGlobalConfigJson_FilePath != null 
                    && GlobalFixedConfig.mGlobalConfigJson_FilePath != "" 
                    && mGlobalConfig_JObj == null )
                {
                    string mGlobalConfigJson_Contents = File.ReadAllText(GlobalFixedConfig.mGlobalConfigJson_FilePath);
                    mGlobalConfig_JObj = JObject.Parse(mGlobalConfigJson_Contents);
                }

                // [2.2]
                if ( mGlobalConfig_JObj != null )
                {
                    // GetMembers returns only public members, so only the public static fields
                    // below take part. The JObject field is excluded by its type.
                    MemberInfo[] tMemberInfoAry = typeof(GlobalConfig).GetMembers();
                    for ( int i = 0; i < tMemberInfoAry.Length; ++i )
                    {
                        if ( tMemberInfoAry[i] != null )
                        {
                            FieldInfo? tFieldInfo_tmp = tMemberInfoAry[i] as FieldInfo;
                            if ( tFieldInfo_tmp != null 
                                 && tFieldInfo_tmp.FieldType != typeof(JObject) )
                            {
                                // Drops the first character of the field name to form the JSON
                                // key; for example, field mMqtt_Port reads key "Mqtt_Port".
                                string strVarName = tFieldInfo_tmp.Name.Substring(1);
                                if (mGlobalConfig_JObj.ContainsKey(strVarName) )
                                {
                                    string strValue = mGlobalConfig_JObj[strVarName].ToString();
                                    // Only int and string fields are assigned. The FuncTypeEnum
                                    // field is never set from JSON, and a non-numeric value for an
                                    // int field makes Convert.ToInt32 throw.
                                    if (tFieldInfo_tmp.FieldType == typeof(int) )
                                    {
                                        tFieldInfo_tmp.SetValue(null, Convert.ToInt32(strValue) );
                                    }
                                    else if (tFieldInfo_tmp.FieldType == typeof(string) )
                                    {
                                        tFieldInfo_tmp.SetValue(null, strValue);
                                    }
                                }
                            } // end of if ( tFieldInfo_tmp != null )
                        } // end of if ( tMemberInfoAry[i] != null )
                    } // end of for

                    // Maps the text loaded from JSON onto the enum. Any other value, including
                    // null, leaves the enum at its default of zero.
                    if (mRootDll_IsDwg2UgmDll_FuncTypeStr == "MQTT")
                    {
                        mRootDll_IsDwg2UgmDll_FuncTypeEnum = FuncTypeEnum.MQTT;
                    }
                    else if (mRootDll_IsDwg2UgmDll_FuncTypeStr == "PCTA")
                    {
                        mRootDll_IsDwg2UgmDll_FuncTypeEnum = FuncTypeEnum.PCTA;
                    }
                    else if (mRootDll_IsDwg2UgmDll_FuncTypeStr == "Debug")
                    {
                        mRootDll_IsDwg2UgmDll_FuncTypeEnum = FuncTypeEnum.Debug;
                    }

                    // The timestamp comes from this assembly's file on disk, giving a string such
                    // as GraphJsonGenerator_MQTT_<VerNum>_<yyyyMMdd-HHmmss>. It overwrites any
                    // value JSON gave mSoftwareVerNum.
                    DateTime tmpDateTime = File.GetLastWriteTime(Assembly.GetAssembly(typeof(GlobalConfig)).Location);
                    mSoftwareVerNum = $"GraphJsonGenerator_{mRootDll_IsDwg2UgmDll_FuncTypeEnum.ToString()}_{mRootDll_IsDwg2UgmDll_VerNum}_{tmpDateTime.ToString("yyyyMMdd-HHmmss")}";
                    
                    string txtFileNameStr = $"{mSoftwareVerNum}.txt";
                    // Only the path is computed here; no file is created at it.
                    mSoftwareVerNumTxt_FilePath = Path.Combine(GlobalFixedConfig.mRootProduct_IsCADPlugIn_FolderPath, txtFileNameStr);

                    if ( File.Exists(GlobalFixedConfig.mAppLog_FilePath) )
                    {
                        string tmp_FileName = Path.GetFileName(GlobalFixedConfig.mAppLog_FilePath);
                        string tmp_Path = Path.GetDirectoryName(GlobalFixedConfig.mAppLog_FilePath);

                        // The null check keeps Contains from being called with null. An empty
                        // function type matches every name, so no rename happens.
                        if (mRootDll_IsDwg2UgmDll_FuncTypeStr != null && !tmp_FileName.Contains(mRootDll_IsDwg2UgmDll_FuncTypeStr) )
                        {
                            // Inserts the function type after the first five characters of the
                            // file name. For example, "Log1_run.txt" with "MQTT" becomes
                            // "Log1_MQTT_run.txt". A name shorter than five characters makes
                            // Insert throw.
                            string targetFileNameStr = tmp_FileName.Insert(5, $"{mRootDll_IsDwg2UgmDll_FuncTypeStr}_");

                            string targetFilePath = Path.Combine(tmp_Path, targetFileNameStr);
                            // The original log is copied, not moved. If the target already exists,
                            // the shared path is left pointing at the original file.
                            if ( !File.Exists(targetFilePath) )
                            {
                                File.Copy(GlobalFixedConfig.mAppLog_FilePath, targetFilePath);

                                List<string> wContent4AppLogList = new List<string>
                                {
                                    "\n\n================================================\n\n",
                                    $"ThreadId: {System.Threading.Thread.CurrentThread.ManagedThreadId}",
                                    $"Rename GlobalFixedConfig.mAppLog_FilePath from {GlobalFixedConfig.mAppLog_FilePath} to {targetFilePath}"
                                };
                                UniversalLogGenerator.AppendContents2LogFile4Share(targetFilePath, wContent4AppLogList);

                                // Redirects all later logging, including the field dump below, to
                                // the renamed copy.
                                GlobalFixedConfig.mAppLog_FilePath = targetFilePath;
                            }
                        }
                    }

                    List<string> wContent4AppLogList_1 = new List<string>
                    {
                        $"ThreadId: {System.Threading.Thread.CurrentThread.ManagedThreadId}"
                    };

                    // A second reflection pass, made after all derived values are set, so the dump
                    // shows the final state, including the enum and version string. A null field
                    // is logged with an empty value.
                    MemberInfo[] tMemberInfoAry_1 = typeof(GlobalConfig).GetMembers();
                    for (int i = 0; i < tMemberInfoAry_1.Length; ++i)
                    {
                        if (tMemberInfoAry_1[i] != null)
                        {
                            FieldInfo? tFieldInfo_tmp = tMemberInfoAry_1[i] as FieldInfo;
                            if (tFieldInfo_tmp != null
                                 && tFieldInfo_tmp.FieldType != typeof(JObject))
                            {
                                string strVarName = tFieldInfo_tmp.Name;
                                string strValue = tFieldInfo_tmp.GetValue(null)?.ToString();
                                wContent4AppLogList_1.Add($"    {strVarName}: {strValue}");
                            }
                        }
                    }

                    wContent4AppLogList_1.Add($"********>> GlobalConfig.SetGlobalConfig() <<********");
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, wContent4AppLogList_1);
                }
            }
        }


        // [1]
        public static JObject mGlobalConfig_JObj;

        // [2.0.1]
        public static string mMingDao_Old_Ip;
        // [2.0.2]
        public static int mMingDao_Old_ApartCombi_Port;
        // [2.0.3]
        public static int mMingDao_Old_NotApartCombi_Port;

        // [2.0.4]
        public static string mMingDao_SelfBuild_Ip;
        // [2.0.5]
        public static int mMingDao_SelfBuild_ApartCombi_Port;
        // [2.0.6]
        public static int mMingDao_SelfBuild_NotApartCombi_Port;


        // [2.0.7]
        public static string mMingDao_UploadRules_Suffix;
        // [2.0.8]
        public static string mMingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Suffix;
        // [2.0.9]
        public static string mMingDao_ApartCombiOrNot_UpdateProjectDrawingState_Suffix;
        // [2.0.10]
        public static string mMingDao_DeepenDesign_UpdateDrawingROIState_Suffix;
        // [2.0.11]
        public static string mMingDao_DeepenDesign_UpdateDrawingNotROIState_Suffix;


        // [2.0.12]
        public static string mRawGraphJson_AlyPrefix;


        // [2.0.13.1]
        public static string mMqtt_Ip;
        // [2.0.13.2]
        public static int mMqtt_Port;


        // [2.0.14]
        public static string mRawGraphJson4Copy_FileNameSuffix;
        // [2.0.15]
        public static string mAxisGridJson4Copy_FileNameSuffix;
        // [2.0.16.1]
        public static string mRawGraphJson4Trans_FileNameSuffix;
        // [2.0.16.2]
        public static string mAxisGridJson4Trans_FileNameSuffix;
        // [2.0.17]
        public static string mStatsLog_FileNameSuffix;


        // [2.0.18.1]
        public static string mRootDll_IsDwg2UgmDll_FuncTypeStr;
        // [2.0.18.2]
        public static string mRootDll_IsDwg2UgmDll_VerNum;

        // [2.2.18.3]
        public static FuncTypeEnum mRootDll_IsDwg2UgmDll_FuncTypeEnum;

        // [2.3]
        public static string mSoftwareVerNum;
        /// <summary>
        /// Derived in SetGlobalConfig from mSoftwareVerNum and the plug-in folder path, replacing
        /// any value read from JSON.
        /// </summary>
        public static string mSoftwareVerNumTxt_FilePath;
    }
}
