/*
 * Holds the same eight threshold names as ResolverFilterMs, read from a separate JSON file at
 * GlobalFixedConfig.mPsFltJson_FilePath into separate static fields, so the two sets can differ.
 * They are loaded once in the static constructor.
 */
using System;
using System.IO;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;
using Gssoft.Gscad.Runtime;
using Exception = System.Exception;
using Newtonsoft.Json.Linq;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Support;
using static Dwg2Ugm.Src.Support.SupportUniversal;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    public class ResolverFilterPs
    {
        /// <summary>
        /// Loading is skipped when the path is null, empty, or names a file that does not exist.
        /// </summary>
        static ResolverFilterPs()
        {
            mPsFlt_JObj = null;
            if (GlobalFixedConfig.mPsFltJson_FilePath != null
                && GlobalFixedConfig.mPsFltJson_FilePath != ""
                && System.IO.File.Exists(GlobalFixedConfig.mPsFltJson_FilePath)
                && mPsFlt_JObj == null)
            {
                var tJsonContents = System.IO.File.ReadAllText(GlobalFixedConfig.mPsFltJson_FilePath);
                mPsFlt_JObj = JObject.Parse(tJsonContents);
            }

            // Values are read only if all eight keys are present; otherwise every field keeps its
            // default of 0.
            if (mPsFlt_JObj != null
                && mPsFlt_JObj.ContainsKey("BigPoly_LongExt_MinExtLim_ROI")
                && mPsFlt_JObj.ContainsKey("Line_LongOrMidLen_MinLenLim_ROI")
                && mPsFlt_JObj.ContainsKey("Line_MidLen_MinLenLim_NotROI")
                && mPsFlt_JObj.ContainsKey("Line_MidLen_MaxLenLim_NotROI")
                && mPsFlt_JObj.ContainsKey("BBox_LongOrMidLen_MinLenLim")
                && mPsFlt_JObj.ContainsKey("BrBBox_LongOrMidLen_MinLenLim_NotROI")
                && mPsFlt_JObj.ContainsKey("Text_BigHei_MinHeiLim_NotROI")
                && mPsFlt_JObj.ContainsKey("Text_MidHei_MinHeiLim_NotROI"))
            {
                // The explicit double cast on each token throws if that value cannot be converted
                // to a number.
                mBigPoly_LongExt_MinExtLim_ROI = (double)mPsFlt_JObj["BigPoly_LongExt_MinExtLim_ROI"];
                mLine_LongOrMidLen_MinLenLim_ROI = (double)mPsFlt_JObj["Line_LongOrMidLen_MinLenLim_ROI"];
                mLine_MidLen_MinLenLim_NotROI = (double)mPsFlt_JObj["Line_MidLen_MinLenLim_NotROI"];
                mLine_MidLen_MaxLenLim_NotROI = (double)mPsFlt_JObj["Line_MidLen_MaxLenLim_NotROI"];
                mBBox_LongOrMidLen_MinLenLim = (double)mPsFlt_JObj["BBox_LongOrMidLen_MinLenLim"];
                mBrBBox_LongOrMidLen_MinLenLim_NotROI = (double)mPsFlt_JObj["BrBBox_LongOrMidLen_MinLenLim_NotROI"];
                mText_BigHei_MinHeiLim_NotROI = (double)mPsFlt_JObj["Text_BigHei_MinHeiLim_NotROI"];
                mText_MidHei_MinHeiLim_NotROI = (double)mPsFlt_JObj["Text_MidHei_MinHeiLim_NotROI"];
            }
        }

        /// <summary>
        /// Keeps the parsed document, or null when nothing was loaded.
        /// </summary>
        public static JObject mPsFlt_JObj;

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
