/*
 * Uploads local files to Aliyun OSS and downloads objects from it, reporting failure through an
 * empty string, false or null rather than through exceptions from the storage calls. Each
 * single-shot method obtains a key pair plus security token, builds its own OssClient against the
 * shared endpoint and, for uploads, confirms the put with an existence check before handing back
 * the object key. Most uploads take the bucket from the BucketName app setting; uploadFile2
 * accepts one from the caller, and uploadFileProd uses a bucket fixed in code with credentials
 * from a separate token service. The Repeat methods retry the single-shot uploads, and
 * uploadFileToOSS wraps the modeling retry in a result object with numeric error codes.
 */
using System;
using System.IO;
using System.Configuration;
using System.Security.Cryptography;
using Aliyun.OSS.Common;
using Aliyun.OSS;
using CalvoRio.Logging;
using CalvoRio.Util;
using CalvoRio.Aliyun.Auth;
using CalvoRio.Model;

namespace DRAREVO.OSS
{
    public class AliYunUpLoad
    {
        /// <summary>
        /// Shared by every client built in this class, so all uploads and downloads go to this one
        /// region whatever bucket is named.
        /// </summary>
        private static readonly string endpoint = "https://oss-cn-hangzhou.aliyuncs.com";

        /// <summary>
        /// uploadFile
        /// </summary>
        /// <param name="file"></param>
        /// <param name="taskid"></param>
        /// <param name="companyId"></param>
        /// <returns></returns>
        public static string uploadFile(string file, string taskid, string companyId)
        {
            // Stays empty until the upload is verified; the method returns the object key, not a
            // URL, and an empty string stands for every failure path.
            string objectName = string.Empty;
         
            FileInfo fi = new FileInfo(file);
            // A missing local file is reported as empty before any credentials are requested.
            if (!fi.Exists)
            {
                return string.Empty;
            }

            //dynamic aliyun key
            var resAccess = AliYunHelper.GetYunKeys();
            // Without credentials there is nothing to sign the requests with, so the upload is
            // abandoned with an empty result.
            if (null == resAccess)
            {
                return string.Empty;
            }

            try
            { 
                // The security token is passed alongside the key pair, as temporary credentials
                // require; the same construction is repeated in each upload method.
                OssClient client = new OssClient(endpoint, resAccess.accessKeyId, resAccess.accessKeySecret, resAccess.securityToken);

                var arrayinfo = fi.Name.Split('.');
                string type = string.Empty;
                if (arrayinfo.Length > 1)
                {
                    type = arrayinfo[arrayinfo.Length - 1];
                }
                // The bucket comes from the BucketName app setting, the same one
                // uploadModelingFile and uploadFile3 use.
                string bucketName = System.Configuration.ConfigurationManager.AppSettings["BucketName"];
                // The key is always given a .zip suffix whatever the local file is, and the
                // timestamp keeps repeated uploads of one task from overwriting each other, e.g.
                // lanterio/42/T7_<timestamp>.zip.
                objectName = "lanterio/" + companyId + "/" + taskid + "_" +  CalvoRio.Saas.ApiRequest.getTimestamp() + ".zip";

                // Uploads the local file by path, so the SDK reads it from disk during this call.
                client.PutObject(bucketName, objectName, file);

                // The put is confirmed with a separate existence request; only a true answer lets
                // the key be returned, so an object that cannot be found afterwards still yields
                // empty.
                bool exist = client.DoesObjectExist(bucketName, objectName);
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] objectName={0}, exist={1}", objectName, exist));
                if (exist)
                {
                    return objectName;
                }
            }
            catch (Aliyun.OSS.Common.OssException ex1)
            {
                // OSS service errors carry a request id and host id, logged so the failing call
                // can be traced on the service side; the method then falls through to the empty
                // return.
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Failed with error code: {0}; Error info: {1}. \nRequestID:{2}\t,HostID:{3}",
                    ex1.ErrorCode, ex1.Message, ex1.RequestId, ex1.HostId));
            }
            catch (Exception ex)
            {
                // Any other failure, such as a network or file read error, is logged with message
                // and stack trace and also ends in an empty result.
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Put object failed Msg: {0}", ex.Message));
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Put object failed Trace: {0}", ex.StackTrace));
            }

            return string.Empty;
        }

        /// <summary>
        /// Uploads under a caller-chosen key rather than a generated one; a null bucketName falls
        /// back to the BucketName setting, while an empty string is passed to OSS as it is.
        /// </summary>
        public static string uploadFile2(string file, string objectName, string bucketName = null)
        {
            FileInfo fi = new FileInfo(file);
            if (!fi.Exists)
            {
                return string.Empty;
            }

            //dynamic aliyun key
            var resAccess = AliYunHelper.GetYunKeys();
            if (null == resAccess)
            {
                return string.Empty;
            }

            try
            {
                OssClient client = new OssClient(endpoint, resAccess.accessKeyId, resAccess.accessKeySecret, resAccess.securityToken);
                
                var arrayinfo = fi.Name.Split('.');
                string type = string.Empty;
                if (arrayinfo.Length > 1)
                {
                    type = arrayinfo[arrayinfo.Length - 1];
                }
                var buckName = bucketName == null ? System.Configuration.ConfigurationManager.AppSettings["BucketName"] : bucketName;

                // The key is not made unique here, so uploading twice with the same objectName
                // replaces the earlier object.
                client.PutObject(buckName, objectName, file);

                bool exist = client.DoesObjectExist(buckName, objectName);
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile2] objectName={0}, exist={1}", objectName, exist));
                if (exist)
                {
                    return objectName;
                }
            }
            catch (Aliyun.OSS.Common.OssException ex1)
            {
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Failed with error code: {0}; Error info: {1}. \nRequestID:{2}\t,HostID:{3}",
                    ex1.ErrorCode, ex1.Message, ex1.RequestId, ex1.HostId));
            }
            catch (Exception ex)
            {
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Put object failed Msg: {0}", ex.Message));
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Put object failed Trace: {0}", ex.StackTrace));
            }

            return string.Empty;
        }

        /// <summary>
        ///  下载文件断点续传
        /// </summary>
        /// <param name="objectName">远程文件</param>
        /// <param name="downloadFilename">下载后的文件名</param>
        /// <param name="bucketName">BUCKET</param>
        /// <returns></returns>
        public static bool DownloadBreakPoint(string objectName, string downloadFilename, string bucketName, string checkpointDir = null)
        {
            // Without credentials the download is skipped and false returned before anything is
            // logged.
            var resAccess = AliYunHelper.GetYunKeys();
            if (null == resAccess)
            {
                return false;
            }

            var accessKeyID = resAccess.accessKeyId;
            var accessKeySecret = resAccess.accessKeySecret;
            var securityToken = resAccess.securityToken;
                    
            OutLog.info("DownloadBreakPoint objectName:" + objectName);
            
            // Only the connection timeout is changed, to 15 000 ms; every other client setting
            // keeps its SDK default.
            ClientConfiguration conf = new ClientConfiguration();
            conf.ConnectionTimeout = 15 * 1000;       //连接超时（默认为 5 秒)
            // The client is created before the try, so only failures of the download itself are
            // turned into false by the catches below.
            OssClient client = new OssClient(endpoint, accessKeyID, accessKeySecret, securityToken, conf);
            try
            {
                // With a checkpoint directory the SDK records which parts are finished, so an
                // interrupted download can be resumed by calling again with the same arguments; a
                // null directory is handed to the SDK unchanged.
                var request = new DownloadObjectRequest(bucketName, objectName, downloadFilename)
                {
                    PartSize = 8 * 1024 * 1024, //8M
                    ParallelThreadCount = 3, //3个线程下载
                    CheckpointDir = checkpointDir

                };
                // Blocks until every part has been written to downloadFilename; reaching the next
                // line means the whole object arrived.
                client.ResumableDownloadObject(request);
                OutLog.info("DownloadBreakPoint Resumable download  succeeded:" + objectName);

                return true;
              
            }
            catch (Aliyun.OSS.Common.OssException ex)
            {     
                // Service errors are logged field by field and reported as false.
                OutLog.info("DownloadBreakPoint Error info Error info:"   + ex.ErrorCode);
                OutLog.info("DownloadBreakPoint Error info ex.Message:" + ex.Message);
                OutLog.info("DownloadBreakPoint Error info ex.RequestId:" + ex.RequestId);
                OutLog.info("DownloadBreakPoint Error info ex.HostId:" + ex.HostId);
                return false;
            }
            catch (Exception ex)
            {
                // Any other exception is logged by message only and also reported as false.
                OutLog.info("DownloadBreakPoint Failed with error info:" + ex.Message);
                return false;
            }

        }


        /// <summary>
        /// uploadModelingFileRepeat
        /// </summary>
        /// <returns></returns>
        public static string uploadModelingFileRepeat(string localFilePath, string remoteFileName, string taskid, string companyid,
           string file_type,string taskType = "modeling", int repeatCount = 3,  bool isPublicRead = false)
        {
            string remoteFilePath = string.Empty;
            int i = 0;
            // Stops at the first non-empty key or after repeatCount attempts; the count is checked
            // after each try, so even a repeatCount of 0 makes one attempt. With the default 3,
            // results empty, empty, key return that key after three calls, while three empties
            // return empty.
            while (remoteFilePath == string.Empty)
            {
                remoteFilePath = uploadModelingFile(localFilePath, remoteFileName, taskid, companyid, file_type , taskType,isPublicRead);
                i++;
                if(i >= repeatCount)
                {
                    break;
                }
            }
            return remoteFilePath;
        }


        /// <summary>
        /// uploadModelingFile
        /// </summary>
        /// <returns></returns>
        public static string uploadModelingFile(string localFilePath, string remoteFileName, string taskid, string companyid,
            string file_type, string taskType = "modeling",  bool isPublicRead = false)
        {
            // The key built below is returned only after the upload is verified; every failure
            // path returns empty.
            string objectName = string.Empty;

            System.IO.FileInfo fi = new System.IO.FileInfo(localFilePath);
            if (!fi.Exists)
            {
                return string.Empty;
            }
            //dynamic aliyun key
            var resAccess = AliYunHelper.GetYunKeys();
            
            if (null == resAccess)
            {
                return string.Empty;
            }

            try
            {
                OssClient client = new OssClient(endpoint, resAccess.accessKeyId, resAccess.accessKeySecret, resAccess.securityToken);
           

                var arrayinfo = fi.Name.Split('.');
                string type = string.Empty;
                if (arrayinfo.Length > 1)
                {
                    type = arrayinfo[arrayinfo.Length - 1];
                }
                string bucketName = System.Configuration.ConfigurationManager.AppSettings["BucketName"];

                // The key has the layout lanterio/{company}/{task}/{taskType}/{name}; an empty
                // remoteFileName falls back to the local file name, and a null one throws inside
                // the try and is logged.
                objectName = "lanterio/" + companyid + "/" + taskid + "/" + taskType + "/"
                    + (remoteFileName.Equals(string.Empty) ? fi.Name : remoteFileName) ;
                 
                 client.PutObject(bucketName, objectName, localFilePath);

                // Public read is granted only after the put; if setting the ACL throws, the catch
                // below returns empty even though the object has already been stored.
                if (isPublicRead)
                {
                    client.SetObjectAcl(bucketName, objectName, Aliyun.OSS.CannedAccessControlList.PublicRead);
                }

                bool exist = client.DoesObjectExist(bucketName, objectName);
                OutLog.info(string.Format("[AliYunUpLoad][uploadModelingFile] objectName={0}, exist={1}", objectName, exist));
                if (exist)
                {
                    return objectName;
                }
            }
            catch (Aliyun.OSS.Common.OssException ex1)
            {
                OutLog.info(string.Format("[AliYunUpLoad][uploadModelingFile] Failed with error code: {0}; Error info: {1}. \nRequestID:{2}\t,HostID:{3}",
                    ex1.ErrorCode, ex1.Message, ex1.RequestId, ex1.HostId));
            }
            catch (Exception ex)
            {
                OutLog.info(string.Format("[AliYunUpLoad][uploadModelingFile] Put object failed Msg: {0}", ex.Message));
                OutLog.info(string.Format("[AliYunUpLoad][uploadModelingFile] Put object failed Trace: {0}", ex.StackTrace));
            }

            return string.Empty;
        }


        /// <summary>
        /// Same retry scheme as uploadModelingFileRepeat, wrapped around uploadFile3, with at least
        /// one attempt; here repeatCount comes after isPublicRead in the parameter list.
        /// </summary>
        public static string uploadFileByRepeat(string localFilePath , string objectName, bool isPublicRead = false , int repeatCount = 3)
        {
            string url = string.Empty;
            int i = 0;
            while(url == string.Empty)
            {
                url = uploadFile3(localFilePath,objectName, isPublicRead);
                i++;
                if(i >= repeatCount)
                {
                    break;
                }
            }
            return url;
        }
         /// <summary>
         /// Uploads to the BucketName bucket under the exact key the caller gives, optionally
         /// making it publicly readable; an existing object with that key is replaced.
         /// </summary>
         public static string uploadFile3(string localFilePath , string objectName, bool isPublicRead = false)
        {
            System.IO.FileInfo fi = new System.IO.FileInfo(localFilePath);
            if (!fi.Exists)
            {
                return string.Empty;
            }
            //dynamic aliyun key
            var resAccess = AliYunHelper.GetYunKeys();
            if (null == resAccess)
            {
                return string.Empty;
            }

            try
            {
                OssClient client = new OssClient(endpoint, resAccess.accessKeyId, resAccess.accessKeySecret, resAccess.securityToken);

                var arrayinfo = fi.Name.Split('.');
                string type = string.Empty;
                if (arrayinfo.Length > 1)
                {
                    type = arrayinfo[arrayinfo.Length - 1];
                }
                string bucketName = System.Configuration.ConfigurationManager.AppSettings["BucketName"];

                client.PutObject(bucketName, objectName, localFilePath);

                if (isPublicRead)
                {
                    client.SetObjectAcl(bucketName, objectName, Aliyun.OSS.CannedAccessControlList.PublicRead);
                }

                bool exist = client.DoesObjectExist(bucketName, objectName);
                OutLog.info(string.Format("[AliYunUpLoad][uploadModelingFile] objectName={0}, exist={1}", objectName, exist));
                if (exist)
                {
                    return objectName;
                }
            }
            catch (Aliyun.OSS.Common.OssException ex1)
            {
                OutLog.info(string.Format("[AliYunUpLoad][uploadModelingFile] Failed with error code: {0}; Error info: {1}. \nRequestID:{2}\t,HostID:{3}",
                    ex1.ErrorCode, ex1.Message, ex1.RequestId, ex1.HostId));
            }
            catch (Exception ex)
            {
                OutLog.info(string.Format("[AliYunUpLoad][uploadModelingFile] Put object failed Msg: {0}", ex.Message));
                OutLog.info(string.Format("[AliYunUpLoad][uploadModelingFile] Put object failed Trace: {0}", ex.StackTrace));
            }

            return string.Empty;
        }


        /// <summary>
        /// uploadFileToOSS
        /// </summary>
        /// <param name="localFilePath"></param>
        /// <param name="remoteFileName"></param>
        /// <param name="taskId"></param>
        /// <param name="companyId"></param>
        /// <param name="code"></param>
        /// <param name="type"></param>
        /// <param name="taskType"></param>
        /// <param name="isPublicRead"></param>
        /// <returns></returns>
        public static UploadFileInfo uploadFileToOSS(string localFilePath, string remoteFileName, string taskId, string companyId, ref int code, string type, string taskType, bool isPublicRead = false)
        {
            // Checking up front lets a missing file be told apart by code 1003 from an upload
            // failure; code is written only on failure and left unchanged on success.
            if (!System.IO.File.Exists(localFilePath))
            {
                code = 1003;
                OutLog.info("[SocketActions][uploadFile] file not exist:" + localFilePath);
                return null;
            }
            // Runs up to three upload attempts; an empty key after all of them becomes code 1002.
            string filePath = AliYunUpLoad.uploadModelingFileRepeat(localFilePath, remoteFileName, taskId, companyId, type, taskType, 3, isPublicRead);

            if (filePath == string.Empty)
            {
                code = 1002;
                OutLog.info("[SocketActions][uploadFile] uploadModelingFile fail:" + localFilePath);
                return null;
            }
            // file_url receives the object key returned by the upload, not a full web address.
            return new UploadFileInfo()
            {
                file_type = type,
                file_url = filePath
            };
        }

        /// <summary>
        /// Uploads under a caller-given key to a bucket fixed in code, taking credentials from a
        /// token service instead of AliYunHelper.
        /// </summary>
        public static string uploadFileProd(string file, string objectName)
        {
            FileInfo fi = new FileInfo(file);
            if (!fi.Exists)
            {
                return string.Empty;
            }

            // The token service address comes from the ProdCloudApiUrl setting, with a built-in
            // default when that setting is absent; a null answer aborts with empty.
            var resAccess = CalvoRio.Saas.ApiRequest.getAccessToken(ConfigurationManager.AppSettings["ProdCloudApiUrl"] ?? "https://api.cloud-service.example");
            if (null == resAccess)
            {
                return string.Empty;
            }

            try
            {
                OssClient client = new OssClient(endpoint, resAccess.accessKeyId, resAccess.accessKeySecret, resAccess.securityToken);

                var arrayinfo = fi.Name.Split('.');
                string type = string.Empty;
                if (arrayinfo.Length > 1)
                {
                    type = arrayinfo[arrayinfo.Length - 1];
                }
                // This path ignores the BucketName setting, so it writes to the same bucket
                // whatever the configuration says.
                string bucketName = "lanterio-ucl360";

                client.PutObject(bucketName, objectName, file);

                bool exist = client.DoesObjectExist(bucketName, objectName);
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile2] objectName={0}, exist={1}", objectName, exist));
                if (exist)
                {
                    return objectName;
                }
            }
            catch (Aliyun.OSS.Common.OssException ex1)
            {
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Failed with error code: {0}; Error info: {1}. \nRequestID:{2}\t,HostID:{3}",
                    ex1.ErrorCode, ex1.Message, ex1.RequestId, ex1.HostId));
            }
            catch (Exception ex)
            {
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Put object failed Msg: {0}", ex.Message));
                OutLog.info(string.Format("[AliYunUpLoad][uploadFile] Put object failed Trace: {0}", ex.StackTrace));
            }

            return string.Empty;
        }

}
}
