/*
 * Wraps the OSS download and upload in at most two attempts each, building a fresh Aly with the
 * CAD config and fetching fresh credentials for every attempt. Each method logs a start entry and
 * collects the per-attempt messages in a list. At the end it writes those messages after a final
 * status line as one log entry. The download also treats an already present local file as done,
 * and it removes a file it wrote itself when every attempt fails.
 */
using System;
using System.Collections.Generic;

using System.IO;

using RestSharp;
using Newtonsoft.Json.Linq;

using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Comm;


namespace Dwg2Ugm.Src.Trans
{
    public class TryEncapsulation
    {
        /// <summary>
        /// Returns true if the file existed at the first check or a download attempt succeeded.
        /// Trace: attempt one fails partway and leaves a partial file; attempt two skips the
        /// existence check because downloadStarted is set and downloads over it; if that attempt
        /// fails too, the file is deleted below.
        /// </summary>
        public static bool TryDownloadFromAly(String objName, String download_FilePath)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<String>
                {
                    String.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                    String.Format("DownloadFromAly_Try Start:"),
                    String.Format("objName: {0}", objName),
                    String.Format("download_FilePath: {0}", download_FilePath)
                });
            List<String> contectList = new List<String>();

            bool isSuccess = false;
            // Separates a file this call wrote from one that was already there, so that only the
            // former is ever deleted.
            bool downloadStarted = false;
            // A failed key fetch also uses up an attempt; with downloadStarted still false, the
            // next attempt checks again whether the file exists.
            for (int cot = 0; cot < 2; cot++)
            {
                try
                {
                    // An existing local file counts as success and skips the download; a file left
                    // by an earlier failed attempt of this call is downloaded again over it.
                    if (downloadStarted || !File.Exists(download_FilePath))
                    {
                        //获取 SSR
                        Aly aly = new Aly(AlyConfigEnum.AlyCadConfig);

                        String contectKey = "";
                        String[] ssr = aly.GetAliyunKey(ref contectKey);
                        // Kept even on failure, so the final log shows why the key fetch failed.
                        contectList.Add(contectKey);

                        // A null result means the key fetch failed; isSuccess stays false and the
                        // loop moves on to the next attempt.
                        if (ssr != null && ssr.Length >= 3)
                        {
                            // accessKeyId，accessKeySecret，securityToken
                            String accessKeyId = ssr[0];
                            String accessKeySecret = ssr[1];
                            String securityToken = ssr[2];

                            //DownloadFromAly
                            String contectDownload = "";
                            // A failed write may leave a partial file, which the next attempt
                            // overwrites and which is removed when all attempts fail.
                            downloadStarted = true;
                            isSuccess = aly.DownloadFromAly(accessKeyId, accessKeySecret, securityToken, objName, download_FilePath, ref contectDownload);
                            contectList.Add(contectDownload);

                            if (isSuccess)
                            {
                                break;
                            }
                        }
                    }
                    else
                    {
                        UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                            new List<String>
                                {
                                    String.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                                    String.Format("Dwg has exist: {0}", download_FilePath),
                                }
                        );
                        isSuccess = true;
                        break;
                    }
                }
                catch (Exception e)
                {
                    // The exception is recorded and the loop goes on, so the second attempt still
                    // runs.
                    contectList.Add(String.Format("Exception:\nStackTrace:{0}\nMessage:{1}\n", e.StackTrace, e.Message));
                    isSuccess = false;
                }
            }

            // When both attempts fail before any download starts, downloadStarted is false and
            // nothing is deleted.
            if (!isSuccess && downloadStarted)
            {
                try
                {
                    if (File.Exists(download_FilePath))
                    {
                        File.Delete(download_FilePath);
                    }
                }
                catch (Exception e)
                {
                    // A failed delete is only logged; the method still returns false.
                    contectList.Add(String.Format("Exception:\nStackTrace:{0}\nMessage:{1}\n", e.StackTrace, e.Message));
                }
            }

            // 写Log - Start
            List<String> contectListFinal = new List<String>
            {
                String.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                String.Format("DownloadFromAly_Try {0}:", (isSuccess?"success":"fail")),
                String.Format("objName: {0}", objName),
                String.Format("download_FilePath: {0}", download_FilePath)
            };

            // Per-attempt messages follow the status line, so the entry reads in attempt order.
            contectListFinal.AddRange(contectList);

            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, contectListFinal);
            // 写Log - End

            return isSuccess;
        }

        /// <summary>
        /// Up to two uploads, each through the Upload2Aly overload that fetches its own
        /// credentials. Unlike the download, there is no local-file check, so a missing file fails
        /// both attempts and returns false.
        /// </summary>
        public static bool TryUpload2Aly(String local_FilePath, String objName)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<String>
                {
                    String.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                    String.Format("Upload2Aly_Try Start:"),
                    String.Format("local_FilePath: {0}", local_FilePath),
                    String.Format("objName: {0}", objName)
                }
            );
            List<String> contectList = new List<String>();


            bool isSuccess = false;
            for (int cot = 0; cot < 2; cot++)
            {
                try
                {
                    Aly aly = new Aly(AlyConfigEnum.AlyCadConfig);
                    String contectUpload = "";
                    isSuccess = aly.Upload2Aly(local_FilePath, objName, ref contectUpload);
                    contectList.Add(contectUpload);

                    if (isSuccess)
                    {
                        break;
                    }
                }
                catch (Exception e)
                {
                    // Anything thrown out of Upload2Aly is recorded here, and the loop still makes
                    // its second attempt.
                    contectList.Add(String.Format("Exception:\nStackTrace:{0}\nMessage:{1}\n", e.StackTrace, e.Message));

                    isSuccess = false;
                }
            }

            // 写Log - Start
            List<String> contectListFinal = new List<String>
            {
                String.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                String.Format("Upload2Aly_Try {0}:", (isSuccess?"success":"fail")),
                String.Format("local_FilePath: {0}", local_FilePath),
                String.Format("objName: {0}", objName)
            };

            contectListFinal.AddRange(contectList);
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, contectListFinal);
            // 写Log - End
            return isSuccess;
        }
    }
}
