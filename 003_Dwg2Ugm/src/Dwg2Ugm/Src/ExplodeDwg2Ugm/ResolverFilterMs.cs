/*
 * Holds eight length and text-height thresholds read from the JSON file at
 * GlobalFixedConfig.mMsFltJson_FilePath. They are loaded once in the static constructor and read
 * as static fields; the class has no instance behaviour.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Windows.Forms;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.Runtime;
using Exception = System.Exception;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Support;
using static Dwg2Ugm.Src.Support.SupportUniversal;

using Newtonsoft.Json.Linq;


namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    public class ResolverFilterMs
    {
        /// <summary>
        /// Skips loading when the path is null or empty or the file does not exist.
        /// </summary>
        static ResolverFilterMs()
        {
            mMsFlt_JObj = null;
            if (GlobalFixedConfig.mMsFltJson_FilePath != null
                && GlobalFixedConfig.mMsFltJson_FilePath != ""
                && mMsFlt_JObj == null
                && System.IO.File.Exists(GlobalFixedConfig.mMsFltJson_FilePath))
            {
                var tJsonContents = System.IO.File.ReadAllText(GlobalFixedConfig.mMsFltJson_FilePath);
                mMsFlt_JObj = JObject.Parse(tJsonContents);
            }

            // All eight keys must be present, or none is read and every threshold keeps its
            // default of 0.
            if (mMsFlt_JObj != null
                && mMsFlt_JObj.ContainsKey("BigPoly_LongExt_MinExtLim_ROI")
                && mMsFlt_JObj.ContainsKey("Line_LongOrMidLen_MinLenLim_ROI")
                && mMsFlt_JObj.ContainsKey("Line_MidLen_MinLenLim_NotROI")
                && mMsFlt_JObj.ContainsKey("Line_MidLen_MaxLenLim_NotROI")
                && mMsFlt_JObj.ContainsKey("BBox_LongOrMidLen_MinLenLim")
                && mMsFlt_JObj.ContainsKey("BrBBox_LongOrMidLen_MinLenLim_NotROI")
                && mMsFlt_JObj.ContainsKey("Text_BigHei_MinHeiLim_NotROI")
                && mMsFlt_JObj.ContainsKey("Text_MidHei_MinHeiLim_NotROI"))
            {
                // The explicit double cast on each token throws if that value cannot be converted
                // to a number.
                mBigPoly_LongExt_MinExtLim_ROI = (double)mMsFlt_JObj["BigPoly_LongExt_MinExtLim_ROI"];
                mLine_LongOrMidLen_MinLenLim_ROI = (double)mMsFlt_JObj["Line_LongOrMidLen_MinLenLim_ROI"];
                mLine_MidLen_MinLenLim_NotROI = (double)mMsFlt_JObj["Line_MidLen_MinLenLim_NotROI"];
                mLine_MidLen_MaxLenLim_NotROI = (double)mMsFlt_JObj["Line_MidLen_MaxLenLim_NotROI"];
                mBBox_LongOrMidLen_MinLenLim = (double)mMsFlt_JObj["BBox_LongOrMidLen_MinLenLim"];
                mBrBBox_LongOrMidLen_MinLenLim_NotROI = (double)mMsFlt_JObj["BrBBox_LongOrMidLen_MinLenLim_NotROI"];
                mText_BigHei_MinHeiLim_NotROI = (double)mMsFlt_JObj["Text_BigHei_MinHeiLim_NotROI"];
                mText_MidHei_MinHeiLim_NotROI = (double)mMsFlt_JObj["Text_MidHei_MinHeiLim_NotROI"];
            }
        }

        /// <summary>
        /// Keeps the whole parsed document, or null when nothing was loaded.
        /// </summary>
        public static JObject mMsFlt_JObj;

        public static double mBigPoly_LongExt_MinExtLim_ROI;

        public static double mLine_LongOrMidLen_MinLenLim_ROI;

        public static double mLine_MidLen_MinLenLim_NotROI;

        public static double mLine_MidLen_MaxLenLim_NotROI;

        public static double mBBox_LongOrMidLen_MinLenLim;

        public static double mBrBBox_LongOrMidLen_MinLenLim_NotROI;

        public static double mText_BigHei_MinHeiLim_NotROI;

        public static double mText_MidHei_MinHeiLim_NotROI;
    }
}
