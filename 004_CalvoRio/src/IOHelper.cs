/*
 * Gathers static file-system helpers for reading and writing text, base64 reading, copying,
 * creating and clearing directories, building zip archives with SharpZipLib and checking paths for
 * special characters. Directory removal runs in two stages: DeleteDirectory tries a recursive
 * delete and on failure hands the path to CleanDirectory, which walks the tree, clears read-only
 * flags and asks IsFileOccupied, a kernel32 _lopen probe, before deleting each file. Zipping runs
 * from zipFiles, which retries ZipFileCompress, which truncates the archive and feeds each
 * existing path to the recursive ZipCompress; CompressFileCustom builds an archive from explicit
 * entry names instead. Most helpers log and return null or false on error, while writeFile
 * rethrows.
 */
using System;
using System.IO;
using System.Collections.Generic;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Checksum;
using System.Runtime.InteropServices;
using CalvoRio.Logging;
using Microsoft.Win32;
using System.Text.RegularExpressions;

namespace CalvoRio
{
    /// <summary>
    /// IO helper
    /// </summary>
    public class IOHelper
    {
        /// <summary>
        /// 读取文件
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string readFile(string path)
        {
            try
            {
                // Read access with FileShare.ReadWrite lets a read-only file, or one held open by
                // another process, still be read.
                FileStream fileStream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                // StreamReader picks the encoding from a byte order mark and otherwise decodes as
                // UTF-8.
                StreamReader sr = new StreamReader(fileStream);
                string text = sr.ReadToEnd();
                sr.Close();
                fileStream.Close();
                return text;
            }
            catch (Exception ex)
            {
                OutLog.warn("[IOHelper][readFile] path:" + path);
                OutLog.warn("[IOHelper][readFile] error:" + ex.Message);
                // Null, not an empty string, marks failure, so callers can tell an unreadable file
                // from an empty one.
                return null;
            }
        }

        /// <summary>
        /// writeFile
        /// </summary>
        /// <param name="fileUrl"></param>
        /// <param name="data"></param>
        public static void writeFile(string fileUrl, string data)
        {
            FileStream stream = null;
            StreamWriter sw = null;
            try
            {
                //实例化一个文件流，与某个文件关联，如果存在将覆盖，不存在则创建
                stream = new FileStream(fileUrl, FileMode.Create);
                // 实例化一个StreamWriter与FileStream相关联
                sw = new StreamWriter(stream);
                // 开始写入
                sw.Write(data);
                // 清空缓冲区
                sw.Flush();
            }
            catch (Exception ex)
            {
                // The exception reaches the caller, while the finally block still closes the
                // writer and the stream.
                throw ex;
            }
            finally
            {
                // 关闭流
                if (sw != null)
                    sw.Close();
                // Closing the writer has already closed the underlying stream, so this second
                // Close has no further effect.
                if (stream != null)
                    stream.Close();
            }
        }

        /// <summary>
        /// CreateDirectory
        /// </summary>
        /// <param name="path"></param>
        public static void CreateDirectory(string path)
        {
            var dir = new DirectoryInfo(path);
            if (!dir.Exists)
            {

                // Walks up the tree to the first existing ancestor, then creates each level on the
                // way back down; a root that does not exist has no parent, so the path must lie
                // under an existing root.
                if (!dir.Parent.Exists)
                {
                    CreateDirectory(dir.Parent.FullName);
                }
                dir.Create();
            }
        }

       /// <summary>
       /// CleanDirectory
       /// </summary>
       /// <param name="dir"></param>
       /// <param name="isDeleteParent"></param>
        public static void CleanDirectory(String dir, bool isDeleteParent = true)
        {
            // Errors anywhere below are logged as warnings and never reach the caller; a failure
            // inside a subfolder's recursive call is handled there, and this level carries on with
            // its remaining entries.
            try
            {
                if (Directory.Exists(dir))
                {
                    DirectoryInfo directoryInfo = new DirectoryInfo(dir);
                    directoryInfo.Attributes = FileAttributes.Normal & FileAttributes.Directory;
                    // Clears flags such as read-only on the folder itself so that it can be
                    // deleted at the end.
                    File.SetAttributes(dir, FileAttributes.Normal);
                    if (Directory.Exists(dir))
                    {
                        // The entries include both files and subfolders; File.Exists tells the two
                        // apart.
                        foreach (string file in Directory.GetFileSystemEntries(dir))
                        {
                            if (File.Exists(file))
                            {
                                FileInfo f = new FileInfo(file);
                                if (f.IsReadOnly)
                                {
                                    // A read-only file cannot be deleted, so the flag is cleared
                                    // first.
                                    f.IsReadOnly = false;
                                }
                                // A file held open elsewhere is logged and left in place; its
                                // folder is then not empty, so the Directory.Delete below throws
                                // and is caught, keeping that folder and its ancestors while
                                // everything else is still removed.
                                if (!IsFileOccupied(file))
                                {
                                    File.Delete(file);
                                }
                                else
                                {
                                    CalvoRio.Logging.OutLog.info("sFileOccupied:" + file);
                                }
                            }
                            else
                            {
                                // Subfolders are always removed themselves, whatever
                                // isDeleteParent says for the top folder.
                                CleanDirectory(file, true);
                            }
                        }
                        // With isDeleteParent false the top folder survives empty; this
                        // Directory.Delete is not recursive and succeeds only once all contents
                        // are gone.
                        if (isDeleteParent)
                            Directory.Delete(dir);
                    }
                }
            }
            catch (Exception e)
            {
                CalvoRio.Logging.OutLog.warn(e.Message.ToString());
            }

        }

        /// <summary>
        /// ZipCompress
        /// </summary>
        /// <param name="strFile"></param>
        /// <param name="outstream"></param>
        /// <param name="staticFile"></param>
        public static void ZipCompress(string strFile, ZipOutputStream outstream, string staticFile)
        {
            // Entry names are cut after the last slash or backslash in staticFile: for staticFile
            // C:\data\scan and file C:\data\scan\b.txt the last separator sits at index 7, giving
            // scan\b.txt. A staticFile with no separator gives index 0, so the full path becomes
            // the name. Each file is read whole into memory.
            Crc32 crc32 = new Crc32();
            //在其中进行的路径判断是为了选择直接压缩文件夹，还是压缩文件夹里的文件
            //如果是文件夹的话
            if (Directory.Exists(strFile))
            {
                //遍历每一个子节点
                foreach (string filePath in Directory.GetFileSystemEntries(strFile))
                {
                    // Folders contribute no entries of their own; each child recurses with the
                    // same staticFile, so an empty folder adds nothing to the archive.
                    ZipCompress(filePath, outstream, staticFile);
                }
        }
            else
            {
                //创建压缩文件流
                using (FileStream fileStream = new FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    //定义一个字节数组用于存储临时需要压缩的数据
                    byte[] buffer = new byte[fileStream.Length];
                    //将数据读到buffer中
                    fileStream.Read(buffer, 0, buffer.Length);
                    //实例化数据entry并将当前时间赋值给它，即为压缩包里的文件添加时间
                    ZipEntry entry = new ZipEntry(strFile.Substring(Math.Max(staticFile.LastIndexOf("\\"), staticFile.LastIndexOf("/")) + 1));
                    // Entries are stamped with the time of zipping, not the file's own
                    // modification time; Size and Crc are set before PutNextEntry so the entry
                    // header carries them.
                    entry.DateTime = DateTime.Now;
                    //将entry长度设置为文件流的长度
                    entry.Size = fileStream.Length;
                    //关闭文件流
                    fileStream.Close();
                    //重置crc的值为0
                    crc32.Reset();
                    //跟新crc32文件流，用buffer更新
                    crc32.Update(buffer);
                    //entry的crc值等于当前crc32的值
                    entry.Crc = crc32.Value;
                    //向压缩包实例ZipOutputStream putNextEntry下一个节点
                    outstream.PutNextEntry(entry);
                    //调用write写入
                    outstream.Write(buffer, 0, buffer.Length);
                }
            }
        }

        /// <summary>
        /// Returns true for a folder as well as a file, which lets ZipFileCompress accept both
        /// kinds of path.
        /// </summary>
        public static bool FileExists(string path)
        {
            if (Directory.Exists(path))
            {
                return true;
            }
            if (File.Exists(path))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// 压缩文件，失败时重试
        /// </summary>
        public static bool zipFiles(string[] strFiles, string strZip, string staticFile = null)
        {
            // Up to three attempts, 500 ms apart; success sets Count to 4, a value the failure
            // path never reaches, so only Count == 3 means every attempt failed. For example,
            // fail, fail, succeed gives 1, 2, then 4 and returns true.
            int Count = 0;
            while (Count < 3)
            {
                try
                {
                    if (!ZipFileCompress(strFiles, strZip, staticFile))
                    {
                        Count++;
                        System.Threading.Thread.Sleep(500);
                        CalvoRio.Logging.OutLog.info("[zipFiles]zip compress fail count" + Count);
                    }
                    else
                    {
                        Count = 4;
                    }
                }
                catch (Exception)
                {
                    // Exceptions escaping ZipFileCompress, such as one from creating the archive
                    // before its own try, count as a failed attempt too.
                    Count++;
                    System.Threading.Thread.Sleep(500);
                    CalvoRio.Logging.OutLog.info("[zipFiles]zip compress error count" + Count);
                }
            }
            if (Count == 3)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// ZipFileCompress
        /// </summary>
        /// <param name="strFiles"></param>
        /// <param name="strZip"></param>
        /// <param name="staticFile"></param>
        /// <returns></returns>
        public static bool ZipFileCompress(string[] strFiles, string strZip, string staticFile = null)
        {
            //创建一个空的Zip文件
            File.Create(strZip).Close();

            //创建压缩文件流
            ZipOutputStream outstream = new ZipOutputStream(File.OpenWrite(strZip));

            // The archive was truncated above, so OpenWrite starts on an empty file; exceptions
            // from those two calls occur before this try and reach the caller.
            try
            {
                //压缩率从0（无压缩）到9（压缩比）
                outstream.SetLevel(9);


                // Null or missing paths are skipped silently, so the result can be true with fewer
                // entries than paths, or none at all.
                foreach (string strFile in strFiles)
                {
                    //在其中调用了压缩数据的方法
                    if (strFile != null && FileExists(strFile))
                    {
                        // Without staticFile each path names itself, so a single file keeps just
                        // its file name and a folder's name becomes the first segment of its
                        // entries.
                        ZipCompress(strFile, outstream, staticFile == null ? strFile : staticFile);
                    }

                }
                // The true result is fixed here, but the finally block still finishes the archive
                // before the method returns.
                return true;


            }
            catch (Exception ex)
            {
                CalvoRio.Logging.OutLog.info("[ZipFileCompress] error: " + ex.Message);
                return false;
            }
            finally
            {
                // Finish writes the archive's central directory and runs on success and failure
                // alike; Close then releases the file.
                outstream.Finish();
                outstream.Close();
            }

        }

        /// <summary>
        /// 字符形式压缩包
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string ReadFileViaBase64Str(string path)
        {
            try
            {
                // The whole file is loaded at once and encoded; base64 output is about four thirds
                // of the byte count, since every 3 bytes become 4 characters.
                FileStream fileR = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                //以二进制形式读文件
                byte[] buffer = new byte[fileR.Length];
                fileR.Read(buffer, 0, buffer.Length);
                String xString = Convert.ToBase64String(buffer);
                fileR.Close();
                return xString;
            }
            catch (Exception ex)
            {
                OutLog.warn("[IOHelper][readFile] path:" + path);
                OutLog.warn("[IOHelper][readFile] error:" + ex.Message);
                // Returns null on failure, like readFile.
                return null;
            }
        }


        /// <summary>
        /// The value _lopen returns when it cannot open the file.
        /// </summary>
        public static readonly IntPtr HFILE_ERROR = new IntPtr(-1);//用来判断的变量

        /// <summary>
        /// Flags for _lopen that open for reading and writing without denying other processes any
        /// access.
        /// </summary>
        public const int OF_READWRITE = 0x00000002;
        public const int OF_SHARE_DENY_NONE = 0x00000040;

        [DllImport("kernel32.dll", EntryPoint = "_lopen")]
        public static extern IntPtr _lopen(string lpPathName, int iReadWrite);

        [DllImport("kernel32.dll", EntryPoint = "CloseHandle")]
        public static extern bool CloseHandle(IntPtr hObject);



        /// <summary>
        /// 是否文件被占用
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns>true代表已被打开</returns>
        public static bool IsFileOccupied(string filePath)
        {
            // Tries to open the file for reading and writing; any failure, including a missing
            // file or denied access, is reported as occupied.
            IntPtr vHandle = _lopen(filePath, OF_READWRITE | OF_SHARE_DENY_NONE);//得到结果
            int vResult = unchecked((int)vHandle.ToInt64());
            CloseHandle(new IntPtr(vResult));//关闭系统句柄，如果不关闭则会导致资源浪费
            // The handle was narrowed to an int above, so it is compared as Int32; -1 means the
            // open failed.
            if (vResult != HFILE_ERROR.ToInt32())
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 删除文件夹如果被占用则强制删除
        /// </summary>
        /// <param name="path"></param>
        public static void DeleteDirectory(string path)
        {

            // A recursive delete is tried first; if it throws, for example on a read-only or open
            // file, CleanDirectory removes what it can and logs the rest.
            try
            {

                DirectoryInfo di = new DirectoryInfo(path);
                di.Delete(true);

            }
            catch (Exception)
            {
                //强行删除
                CleanDirectory(path);
            }
        }


        /// <summary>
        /// CopyFileByPath
        /// </summary>
        /// <param name="srcFile"></param>
        /// <param name="destFile"></param>
        /// <returns></returns>
        public static bool CopyFileByPath(string srcFile, string destFile)
        {
            string FileName = Path.GetFileName(srcFile);

            // A missing source returns false early; other failures, such as a missing destination
            // folder, are caught below and also return false.
            if (!File.Exists(srcFile))
            {
                OutLog.info("[IOHelper][CopyFileByPath] File not exist:" + srcFile);
                return false;
            }
            try
            {
                //拷贝文件
                FileInfo fileInfo = new FileInfo(srcFile);
                // An existing destination file is overwritten.
                fileInfo.CopyTo(destFile, true);
            }
            catch (Exception ex)
            {
                OutLog.info("[IOHelper][CopyFileByPath] error:" + ex.Message);
                OutLog.info("[IOHelper][CopyFileByPath] src:" + srcFile + "dst:" + destFile);
                OutLog.info(ex.StackTrace);
                return false;
            }
            return true;
        }



        /// <summary>
        ///  自定义压缩、目标结构的压缩
        /// eg: 创建文件夹 LanterioPointCloudImporter_pack/12345_Scan , 把12345_Scan.fls 压缩到包里 就相当于可以>直接解压出12345_Scan的包了
        /// 
        /// </summary>
        /// <param name="strFiles"></param>
        /// <param name="zipEntrys"></param>
        /// <param name="strZip"></param>
        /// <returns></returns>
        public static bool CompressFileCustom(List<string> strFiles, List<string> zipEntrys, string strZip)
        {
            //创建一个空的Zip文件
            File.Create(strZip).Close();

            //创建压缩文件流
            ZipOutputStream outstream = new ZipOutputStream(File.OpenWrite(strZip));

            // The archive was truncated above; exceptions from File.Create and OpenWrite occur
            // before this try and reach the caller.
            try
            {
                //压缩率从0（无压缩）到9（压缩比）
                outstream.SetLevel(9);
                // zipEntrys must match strFiles index for index, and entry names may hold folder
                // paths, so extraction recreates that layout; a shorter zipEntrys list throws and
                // the catch returns false.
                for (int i = 0; i < strFiles.Count; i++)
                {
                    string strFile = strFiles[i];
                    Crc32 crc32 = new Crc32();
                    //创建压缩文件流

                    FileStream fileStream = new FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    //定义一个字节数组用于存储临时需要压缩的数据
                    byte[] buffer = new byte[fileStream.Length];
                    //将数据读到buffer中
                    fileStream.Read(buffer, 0, buffer.Length);
                    //实例化数据entry并将当前时间赋值给它，即为压缩包里的文件添加时间
                    ZipEntry entry = new ZipEntry(zipEntrys[i]);  // "12345_Scan/12345_Scan.fls"
                    // Unlike ZipCompress, a missing file is not skipped here; opening it throws
                    // and ends the whole call with false.
                    entry.DateTime = DateTime.Now;
                    //将entry长度设置为文件流的长度
                    entry.Size = fileStream.Length;
                    //关闭文件流
                    fileStream.Close();
                    //重置crc的值为0
                    crc32.Reset();
                    //跟新crc32文件流，用buffer更新
                    crc32.Update(buffer);
                    //entry的crc值等于当前crc32的值
                    entry.Crc = crc32.Value;
                    //向压缩包实例ZipOutputStream putNextEntry下一个节点
                    outstream.PutNextEntry(entry);
                    //调用write写入
                    outstream.Write(buffer, 0, buffer.Length);
                }

                // True means every listed file was added; the finally block still finishes the
                // archive.
                return true;
            }
            catch (Exception e)
            {
                CalvoRio.Logging.OutLog.info("[CompressFileCustom] error: " + e.Message);
                return false;
            }
            finally
            {
                outstream.Finish();
                outstream.Close();
            }
        }



        /// <summary>
        /// 判断文件或者目录是否存在含有特殊字符
        /// </summary>
        /// <param name="path">文件的绝对路径</param>
        /// <returns>true 包含特殊字符，false没有包含特殊字符</returns>
        public static bool ContainsSpecialCharacters(string path)
        {
            // Any space, hyphen, underscore or other punctuation counts; dots and the folder
            // separators do not, so a plain absolute path such as C:\scan\a.zip returns false.
            Regex regex = new Regex("[ \\[ \\] \\^ \\-_*×――(^)$%~!＠@＃#$…&%￥—+=<>《》!！??？：•`·、。，；,;'\"{}（）‘’“”-]");
            // Matches characters in the CJK Unified Ideographs range U+4E00 to U+9FA5, so a path
            // holding Chinese characters returns true even without any punctuation.
            Regex reg = new Regex(@"[\u4e00-\u9fa5]");
            if (regex.IsMatch(path) || reg.IsMatch(path))//如果含有特殊字符
            {
                return true;
            }
            else
            {
                return false;
            }
        }


    }
}
