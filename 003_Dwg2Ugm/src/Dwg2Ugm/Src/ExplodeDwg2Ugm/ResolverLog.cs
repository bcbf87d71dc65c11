/*
 * Tracks progress and entity counts while model-space entities are resolved, and writes them to
 * log files. ResolverStatistic holds counters that callers fill in, and appends a start stamp and
 * a closing summary to a statistics file. ResolverSchedule first totals the model-space entities
 * with InitSch. Each UpdateSch call then advances a progress count and writes a percentage string
 * to ResolverMainGenerator.mStatus every ten entities. It also appends that shared status to the
 * application log every fifth of the total and at most every twenty seconds. InitSch must run
 * before UpdateSch, because mAllSch is the divisor for both the percentage and the log step.
 */
using System;
using System.IO;
using System.Collections.Generic;
using Aliyun.OSS;
using OpenCvSharp;
using Gssoft.Gscad;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.EditorInput;
using Newtonsoft.Json;
using WildcardMatch;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// Plain saved-versus-seen counters; nothing in this class increments them, so WriteEnd2Log
    /// reports whatever callers stored.
    /// </summary>
    public class ResolverStatistic
    {
        public int mCountTextSaved;
        public int mCountTextAll;

        public int mCountLineSaved;
        public int mCountLineAll;

        public int mCountArcAll;
        public int mCountElArcAll;
        public int mCountCircleAll;

        public ResolverStatistic()
        {
            mCountLineSaved = 0;
            mCountLineAll = 0;
            mCountTextSaved = 0;
            mCountTextAll = 0;
            mCountArcAll = 0;
            mCountElArcAll = 0;
            mCountCircleAll = 0;
        }

        /// <summary>
        /// Opens the file in append mode, so lines from earlier runs are kept and a missing file is
        /// created.
        /// </summary>
        public void WriteStart2Log(string statisticLog_FilePath)
        {
            using (StreamWriter sw = new StreamWriter(statisticLog_FilePath, true))
            {
                sw.WriteLine(string.Format("BeginTime: {0}\n", DateTime.Now.ToString("yyyyMMdd-hhmmss")));

                sw.Flush();
                sw.Close();
            }
        }

        public void WriteEnd2Log(string statisticLog_FilePath)
        {
            using (StreamWriter sw = new StreamWriter(statisticLog_FilePath, true))
            {
                sw.WriteLine(string.Format("Filter line (saved/all): {0}/{1}\n",
                    mCountLineSaved, mCountLineAll));
                sw.WriteLine(string.Format("Filter text (saved/all): {0}/{1}\n",
                    mCountTextSaved, mCountTextAll));

                // Arcs, elliptical arcs and circles are written with a saved count of 0 beside
                // their totals, since this class keeps no saved counter for them.
                sw.WriteLine(string.Format("Filter arc (saved/all): {0}/{1}\n",
                    0, mCountArcAll));
                sw.WriteLine(string.Format("Filter ellipseArc (saved/all): {0}/{1}\n",
                    0, mCountElArcAll));
                sw.WriteLine(string.Format("Filter circle (saved/all): {0}/{1}\n",
                    0, mCountCircleAll));

                sw.WriteLine(string.Format("EndTime: {0}",
                    DateTime.Now.ToString("yyyyMMdd-hhmmss")));

                sw.Flush();
                sw.Close();
            }
        }
    }

    /// <summary>
    /// mAllSch is the total from InitSch and mCurSch_Count the progress so far; the mLast fields
    /// mark where the status string and each log entry last fired, so every threshold is measured
    /// from the previous firing.
    /// </summary>
    public class ResolverSchedule
    {
        public int mAllSch;
        public int mCurSch_Count;
        public int mLastSch_Count;
        public int mLastSch_Count2Log;

        public DateTime mCurSch_Time2Log;
        public DateTime mLastSch_Time2Log;

        public ResolverSchedule()
        {
            mAllSch = 0;
            mCurSch_Count = 0;
            mLastSch_Count = 0;
            mLastSch_Count2Log = 0;
            mCurSch_Time2Log = DateTime.Now;
            mLastSch_Time2Log = DateTime.MinValue;
        }

        /// <summary>
        /// Adds one for each object in the record that opens as an Entity; it adds to the existing
        /// total instead of resetting it, so a second call on the same space doubles mAllSch.
        /// </summary>
        public void InitSch(BlockTableRecord modelSpace)
        {
            foreach (ObjectId objId in modelSpace)
            {
                Entity ent = objId.GetObject(OpenMode.ForRead) as Entity;
                if (ent != null)
                {
                    mAllSch++;
                }
            }
        }

        /// <summary>
        /// The attribute lets the catch below also receive corrupted-state exceptions, such as
        /// access violations raised while reading BlockName, which the runtime would otherwise not
        /// hand to a managed catch block.
        /// </summary>
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        [System.Security.SecurityCritical]
        public void UpdateSch(Entity entity)
        {
            BlockBegin blockBegin = entity as BlockBegin;
            BlockEnd blockEnd = entity as BlockEnd;

            // Block begin and end markers are skipped so only real entities count; a null entity
            // leaves every field unchanged.
            if (entity != null && blockBegin == null && blockEnd == null)
            {
                try
                {
                    // Only entities whose owner block name matches the model-space pattern advance
                    // the count; if reading the name throws, the exception is swallowed and the
                    // entity is not counted.
                    if ("*Model_Space".WildcardMatch(entity.BlockName, true))
                    {
                        mCurSch_Count++;
                    }
                }
                catch (System.Exception)
                {
                }

                // Example: with mAllSch 200, the status string is refreshed at counts 10, 20, 30
                // and so on, reading 5.0000% at 10; with mAllSch still 0 the double division
                // yields Infinity.
                if ((mCurSch_Count - mLastSch_Count) >= 10)
                {
                    double percent = (double)mCurSch_Count / mAllSch * 100.0;
                    string schInfo = string.Format("######## Resolving: {0}_{1}_{2}%",
                        DateTime.Now.ToString("yyyyMMdd-hhmmss-ffff"), mCurSch_Count, percent.ToString("0.0000"));
                    ResolverMainGenerator.mStatus.mResult = schInfo;

                    mLastSch_Count = mCurSch_Count;
                }

                // The step uses integer division: a total of 200 logs every 40 entities, while a
                // total below 5 gives a step of 0, so every call writes a log entry.
                if ((mCurSch_Count - mLastSch_Count2Log) >= (mAllSch / 5))
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                        new List<string>
                        {
                            string.Format("ThreadId: {0}",
                                System.Threading.Thread.CurrentThread.ManagedThreadId),
                            string.Format("StatusEnum: {0}",
                                ResolverMainGenerator.mStatus.mStatEnum.ToString()),
                            string.Format("StatusResult: {0}",
                                ResolverMainGenerator.mStatus.mResult),
                        });
                    mLastSch_Count2Log = mCurSch_Count;
                }

                // Because mLastSch_Time2Log starts at DateTime.MinValue, the first qualifying call
                // writes this entry; later ones wait at least 20 seconds, checked only when an
                // entity arrives.
                mCurSch_Time2Log = DateTime.Now;
                if ((mCurSch_Time2Log - mLastSch_Time2Log).TotalMilliseconds >= 20000.0)
                {
                    UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                        new List<string>
                        {
                            string.Format("ThreadId: {0}",
                                System.Threading.Thread.CurrentThread.ManagedThreadId),
                            string.Format("StatusEnum: {0}",
                                ResolverMainGenerator.mStatus.mStatEnum.ToString()),
                            string.Format("StatusResult: {0}",
                                ResolverMainGenerator.mStatus.mResult),
                            string.Format("mCurSch_Time2Log: {0}",
                                this.mCurSch_Time2Log.ToString("yyyyMMdd-hhmmss-ffff")),
                        });

                    mLastSch_Time2Log = mCurSch_Time2Log;
                }
            }
        }
    }
}
