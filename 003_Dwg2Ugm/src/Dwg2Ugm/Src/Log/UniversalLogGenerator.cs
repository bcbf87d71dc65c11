using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace Dwg2Ugm.Src.Log
{
    /// <summary>
    /// Writes the plug-in's text logs. One log file is shared by the threads of this CAD process
    /// and by other CAD processes that load the plug-in at the same time, so each call appends its
    /// lines as one block: threads of this process take turns on a lock, and other processes are
    /// kept out by a lock on the file itself while the block is written.
    /// </summary>
    public static class UniversalLogGenerator
    {
        private static readonly object mLock = new object();

        // A writer that finds the file locked by another process tries again after a short wait;
        // after this many tries the block is dropped rather than stalling the CAD.
        private const int mTryTimes = 200;
        private const int mTryWait_Ms = 25;

        /// <summary>
        /// Appends one block to the log: a time line, then each line of contents. The file and its
        /// folder are made when missing. A null or empty path writes nothing.
        /// </summary>
        public static void AppendContents2LogFile4Share(string logFilePath, List<string> contents)
        {
            if (logFilePath == null || logFilePath == "")
            {
                return;
            }

            StringBuilder block = new StringBuilder();
            block.Append($"[{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}]{Environment.NewLine}");
            if (contents != null)
            {
                for (int i = 0; i < contents.Count; i++)
                {
                    block.Append($"{contents[i]}{Environment.NewLine}");
                }
            }
            byte[] bytes = Encoding.UTF8.GetBytes(block.ToString());

            lock (mLock)
            {
                string folderPath = Path.GetDirectoryName(logFilePath);
                if (folderPath != null && folderPath != "" && !Directory.Exists(folderPath))
                {
                    Directory.CreateDirectory(folderPath);
                }

                for (int cot = 0; cot < mTryTimes; cot++)
                {
                    try
                    {
                        // Others may keep the file open for reading or writing; only the range
                        // lock below decides who writes now.
                        using (FileStream fs = new FileStream(logFilePath, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite | FileShare.Delete, Math.Max(bytes.Length, 1)))
                        {
                            fs.Lock(0, long.MaxValue);
                            try
                            {
                                fs.Seek(0, SeekOrigin.End);
                                fs.Write(bytes, 0, bytes.Length);
                                fs.Flush();
                            }
                            finally
                            {
                                fs.Unlock(0, long.MaxValue);
                            }
                        }
                        return;
                    }
                    catch (IOException)
                    {
                        // Locked by another process (or opened by it without sharing): wait a little.
                        Thread.Sleep(mTryWait_Ms);
                    }
                    catch (UnauthorizedAccessException)
                    {
                        Thread.Sleep(mTryWait_Ms);
                    }
                }
            }
        }

        /// <summary>
        /// Starts an empty log file at the path (an existing one is emptied), making its folder when
        /// missing.
        /// </summary>
        public static void CreateLogFile(string logFilePath)
        {
            lock (mLock)
            {
                string folderPath = Path.GetDirectoryName(logFilePath);
                if (folderPath != null && folderPath != "" && !Directory.Exists(folderPath))
                {
                    Directory.CreateDirectory(folderPath);
                }
                using (FileStream fs = new FileStream(logFilePath, FileMode.Create, FileAccess.Write, FileShare.ReadWrite | FileShare.Delete))
                {
                }
            }
        }

        /// <summary>
        /// Text for the log about the temporary storage keys {accessKeyId, accessKeySecret,
        /// securityToken}: no key is written whole, each shows at most its first and last four
        /// characters and its length. Null keys (the fetch failed) are said so.
        /// </summary>
        public static string GetKeyLog(string[] key)
        {
            string[] names = new string[] { "accessKeyId", "accessKeySecret", "securityToken" };
            if (key == null)
            {
                return "AliyunKey: null";
            }

            List<string> keyLog = new List<string>();
            for (int i = 0; i < key.Length; i++)
            {
                string name = i < names.Length ? names[i] : $"key{i}";
                keyLog.Add($"{name}: {MaskKey(key[i])}");
            }
            return string.Join("\n        ", keyLog);
        }

        private static string MaskKey(string key)
        {
            if (key == null)
            {
                return "null";
            }
            // Short keys are hidden whole; longer ones keep four characters at each end.
            if (key.Length <= 12)
            {
                return $"{new string('*', key.Length)} ({key.Length})";
            }
            return $"{key.Substring(0, 4)}{new string('*', key.Length - 8)}{key.Substring(key.Length - 4)} ({key.Length})";
        }
    }
}
