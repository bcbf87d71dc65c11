/*
 * Two plain data holders: one carries a drawing's output file paths plus a flag, the other carries
 * a processing state with text fields that Clear returns to the constructor's defaults.
 */
namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    // * these apply to each dwg.
    public class OutputsFilePath
    {
        public bool mFlag;
        public string mComplete_FileNamePrefix;
        public string mRawGraphJson_FilePath;
        public string mAxisGridJson_FilePath;
        public string mStatisticLog_FilePath;
    
        // constructor
        public OutputsFilePath()
        {
            // The default constructor leaves the flag false and every path null until the
            // five-argument constructor or direct assignment sets them.
            this.mFlag = false;
            this.mComplete_FileNamePrefix = null;
            this.mRawGraphJson_FilePath = null;
            this.mAxisGridJson_FilePath = null;
            this.mStatisticLog_FilePath = null;
        }
    
        public OutputsFilePath(bool _flag, string _complete_FileNamePrefix, string _rawGraphJson_FilePath
            , string _axisGridJson_FilePath, string _statisticLog_FilePath)
        {
            // Arguments are stored as given, with no null or path checks.
            this.mFlag = _flag;
            this.mComplete_FileNamePrefix = _complete_FileNamePrefix;
            this.mRawGraphJson_FilePath = _rawGraphJson_FilePath;
            this.mAxisGridJson_FilePath = _axisGridJson_FilePath;
            this.mStatisticLog_FilePath = _statisticLog_FilePath;
        }
    }


    // status
    public class Status
    {
        public StatEnum mStatEnum;
        public string mResult;
        public string mDwg_FilePath;
        public string mGraphJsonAly;
        public string mDateTime;
    
        public Status()
        {
            // The state starts Idle and the text fields start empty rather than null.
            this.mStatEnum = StatEnum.Idle;
            this.mResult = "";
            this.mDwg_FilePath = "";
            this.mGraphJsonAly = "";
            this.mDateTime = "";
        }
    
    
        public void Clear()
        {
            // Clear repeats the constructor's values, so a reused Status matches a fresh one; keep
            // both in step when fields are added.
            this.mStatEnum = StatEnum.Idle;
            this.mResult = "";
            this.mDwg_FilePath = "";
            this.mGraphJsonAly = "";
            this.mDateTime = "";
        }
    }
}
