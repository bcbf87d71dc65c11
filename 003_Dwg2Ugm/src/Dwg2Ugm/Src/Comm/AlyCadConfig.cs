/*
 * Loads five string settings once, inside the static constructor, from the JSON file whose path
 * GlobalFixedConfig holds. It then exposes them as public static fields. The first touch of any
 * member runs that load, and other code then reads the fields directly.
 */
using Newtonsoft.Json.Linq;

namespace Dwg2Ugm.Src.Comm
{
    public class AlyCadConfig
    {
        // [1]
        public static JObject mAlyCadConfig_JObj;

        // [2.1]
        public static string mAppId;
        public static string mAppSecret;
        // [2.2]
        public static string mBaseUrl;
        public static string mEndPoint;
        public static string mBucketName;


        /// <summary>
        /// Runs once per process. A missing file or malformed JSON makes ReadAllText or
        /// JObject.Parse throw, which reaches callers as a TypeInitializationException on every
        /// later access to this class.
        /// </summary>
        static AlyCadConfig()
        {
            mAlyCadConfig_JObj = null;
            
            mAppId = "";
            mAppSecret = "";
            
            mBaseUrl = "";
            mEndPoint = "";
            mBucketName = "";

            // A null or empty path skips reading, so the JObject stays null and every string stays
            // "".
            if ( GlobalFixedConfig.mAlyCadConfigJson_FilePath != null 
                && GlobalFixedConfig.mAlyCadConfigJson_FilePath != "" 
                && mAlyCadConfig_JObj == null )
            {
                string mAlyCadConfigJson_Contents = System.IO.File.ReadAllText(GlobalFixedConfig.mAlyCadConfigJson_FilePath);
                mAlyCadConfig_JObj = JObject.Parse(mAlyCadConfigJson_Contents);
            }

            // The keys are all-or-nothing: a file that has AppId but lacks BucketName leaves AppId
            // as "" as well.
            if (mAlyCadConfig_JObj != null 
                && mAlyCadConfig_JObj.ContainsKey("AppId") 
                && mAlyCadConfig_JObj.ContainsKey("AppSecret")
                && mAlyCadConfig_JObj.ContainsKey("BaseUrl")
                && mAlyCadConfig_JObj.ContainsKey("EndPoint")
                && mAlyCadConfig_JObj.ContainsKey("BucketName") )
            {
                mAppId = mAlyCadConfig_JObj["AppId"].ToString();
                mAppSecret = mAlyCadConfig_JObj["AppSecret"].ToString();

                mBaseUrl = mAlyCadConfig_JObj["BaseUrl"].ToString();
                mEndPoint = mAlyCadConfig_JObj["EndPoint"].ToString();
                mBucketName = mAlyCadConfig_JObj["BucketName"].ToString();
            }
        }
    }
}
