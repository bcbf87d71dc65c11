/*
 * Populates five static string settings from the JSON file at GlobalFixedConfig's path for this
 * class. The work happens once, in the static constructor, before any member is first read.
 * Callers never invoke a load step themselves; referencing a field is enough.
 */
using Newtonsoft.Json.Linq;

namespace Dwg2Ugm.Src.Comm
{
    public class AlyUcl360DevConfig
    {
        // [1]
        public static JObject mAlyUcl360DevConfig_JObj;

        // [2.1]
        public static string mAppId;
        public static string mAppSecret;
        // [2.2]
        public static string mBaseUrl;
        public static string mEndPoint;
        public static string mBucketName;


        /// <summary>
        /// Sets the empty defaults first, so fields are "" rather than null whenever the file is
        /// absent or incomplete. If ReadAllText or Parse throws here, the failure becomes a
        /// TypeInitializationException that repeats on each later access to the type.
        /// </summary>
        static AlyUcl360DevConfig()
        {
            mAlyUcl360DevConfig_JObj = null;
            
            mAppId = "";
            mAppSecret = "";
            
            mBaseUrl = "";
            mEndPoint = "";
            mBucketName = "";

            // A null or "" path skips the file entirely.
            if ( GlobalFixedConfig.mAlyUcl360DevConfigJson_FilePath != null 
                && GlobalFixedConfig.mAlyUcl360DevConfigJson_FilePath != "" 
                && mAlyUcl360DevConfig_JObj == null )
            {
                string mAlyUcl360DevConfigJson_Contents = System.IO.File.ReadAllText(GlobalFixedConfig.mAlyUcl360DevConfigJson_FilePath);
                mAlyUcl360DevConfig_JObj = JObject.Parse(mAlyUcl360DevConfigJson_Contents);
            }

            // The five keys are checked together, so all fields are filled or none are. For
            // example, a file without AppSecret leaves AppId, BaseUrl, EndPoint and BucketName
            // empty too.
            if (mAlyUcl360DevConfig_JObj != null 
                && mAlyUcl360DevConfig_JObj.ContainsKey("AppId") 
                && mAlyUcl360DevConfig_JObj.ContainsKey("AppSecret")
                && mAlyUcl360DevConfig_JObj.ContainsKey("BaseUrl")
                && mAlyUcl360DevConfig_JObj.ContainsKey("EndPoint")
                && mAlyUcl360DevConfig_JObj.ContainsKey("BucketName") )
            {
                mAppId = mAlyUcl360DevConfig_JObj["AppId"].ToString();
                mAppSecret = mAlyUcl360DevConfig_JObj["AppSecret"].ToString();

                mBaseUrl = mAlyUcl360DevConfig_JObj["BaseUrl"].ToString();
                mEndPoint = mAlyUcl360DevConfig_JObj["EndPoint"].ToString();
                mBucketName = mAlyUcl360DevConfig_JObj["BucketName"].ToString();
            }
        }
    }
}
