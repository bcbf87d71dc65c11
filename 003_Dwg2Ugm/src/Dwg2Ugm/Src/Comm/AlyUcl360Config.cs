/*
 * Reads a JSON settings file, named by GlobalFixedConfig, in a static constructor and publishes
 * five string values as static fields. The values are fixed for the life of the process once the
 * class is first used.
 */
using Newtonsoft.Json.Linq;

namespace Dwg2Ugm.Src.Comm
{
    public class AlyUcl360Config
    {
        // [1]
        public static JObject mAlyUcl360Config_JObj;

        // [2.1]
        public static string mAppId;
        public static string mAppSecret;
        // [2.2]
        public static string mBaseUrl;
        public static string mEndPoint;
        public static string mBucketName;


        /// <summary>
        /// Every field is first set to empty, so any field a later step does not overwrite reads as
        /// "" and never as null. An exception from reading or parsing escapes this constructor and
        /// leaves the type permanently unusable in the process.
        /// </summary>
        static AlyUcl360Config()
        {
            mAlyUcl360Config_JObj = null;
            
            mAppId = "";
            mAppSecret = "";
            
            mBaseUrl = "";
            mEndPoint = "";
            mBucketName = "";

            // With no path configured, nothing is read and the empty defaults remain.
            if ( GlobalFixedConfig.mAlyUcl360ConfigJson_FilePath != null 
                && GlobalFixedConfig.mAlyUcl360ConfigJson_FilePath != "" 
                && mAlyUcl360Config_JObj == null )
            {
                string mAlyUcl360ConfigJson_Contents = System.IO.File.ReadAllText(GlobalFixedConfig.mAlyUcl360ConfigJson_FilePath);
                mAlyUcl360Config_JObj = JObject.Parse(mAlyUcl360ConfigJson_Contents);
            }

            // The copy happens only when all five keys exist. One missing key, say EndPoint, keeps
            // all five fields empty even though the other four were present.
            if (mAlyUcl360Config_JObj != null 
                && mAlyUcl360Config_JObj.ContainsKey("AppId") 
                && mAlyUcl360Config_JObj.ContainsKey("AppSecret")
                && mAlyUcl360Config_JObj.ContainsKey("BaseUrl")
                && mAlyUcl360Config_JObj.ContainsKey("EndPoint")
                && mAlyUcl360Config_JObj.ContainsKey("BucketName") )
            {
                mAppId = mAlyUcl360Config_JObj["AppId"].ToString();
                mAppSecret = mAlyUcl360Config_JObj["AppSecret"].ToString();

                mBaseUrl = mAlyUcl360Config_JObj["BaseUrl"].ToString();
                mEndPoint = mAlyUcl360Config_JObj["EndPoint"].ToString();
                mBucketName = mAlyUcl360Config_JObj["BucketName"].ToString();
            }
        }
    }
}
