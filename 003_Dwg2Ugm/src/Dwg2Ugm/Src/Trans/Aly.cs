/*
 * Uploads and downloads files against an OSS bucket using short-lived credentials fetched from a
 * web service. The constructor picks one of three static config sets and copies app id, secret,
 * base URL, endpoint and bucket into instance fields, with the device id set to the machine name.
 * GetAliyunKey signs a form POST with the timestamp and MD5 token from CreateToken, then returns
 * the access key id, access key secret and security token in that order. Upload2Aly and
 * DownloadFromAly pass those three values to an OssClient bound to the configured endpoint and
 * bucket. Results go back to callers as a bool plus a message string passed by reference.
 */
using System;
using System.Text;

using System.IO;
using System.Security.Cryptography;

using Newtonsoft.Json.Linq;
using RestSharp;
using System.Net;

using Aliyun.OSS;
using Aliyun.OSS.Common;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Comm;

namespace Dwg2Ugm.Src.Trans
{
    public class Aly
    {
        // 用于参与计算Token的参数------begin
        public String mAppId = "";
        /// <summary>
        /// CreateToken only ever hashes the secret into the token; GetAliyunKey never sends it as a
        /// form field.
        /// </summary>
        public String mAppSecret = "";
        // 用于参与计算Token的参数------end

        //远程web服务地址 -- 构建URL地址时用到------begin
        public String mBaseUrl = "";
        // 用于设置server端 endpoint , 这样 client 向不同server端 发送请求
        public String mEndPoint = "";
        // 用于设置server端 bucket , 这样 client 向不同server端 发送请求
        public String mBucketName = "";
        //远程web服务地址 -- 构建URL地址时用到------end

        public String mDeviceId = "";
        /// <summary>
        /// Sent as the params form field and also hashed into the token, so both must see the same
        /// value; every Set*Config method resets it to empty.
        /// </summary>
        public String mParams = "";

        /// <summary>
        /// An enum value matching none of the three branches leaves every field at its empty-string
        /// initializer, so later requests use an empty base URL, endpoint and bucket.
        /// </summary>
        public Aly(AlyConfigEnum alyXConfig)
        {
            if (alyXConfig == AlyConfigEnum.AlyCadConfig)
            {
                SetAlyCadConfig();
            }
            else if (alyXConfig == AlyConfigEnum.AlyUcl360Config)
            {
                SetAlyUcl360Config();
            }
            else if (alyXConfig == AlyConfigEnum.AlyUcl360DevConfig)
            {
                SetAlyUcl360DevConfig();
            }
        }

        public void SetAlyCadConfig()
        {
            mAppId = AlyCadConfig.mAppId;
            mAppSecret = AlyCadConfig.mAppSecret;

            mBaseUrl = AlyCadConfig.mBaseUrl;
            mEndPoint = AlyCadConfig.mEndPoint;
            mBucketName = AlyCadConfig.mBucketName;

            // The machine name becomes the device id, which is both a form field and part of the
            // token hash.
            mDeviceId = Environment.MachineName;
            mParams = "";
        }
        public void SetAlyUcl360Config()
        {
            mAppId = AlyUcl360Config.mAppId;
            mAppSecret = AlyUcl360Config.mAppSecret;

            mBaseUrl = AlyUcl360Config.mBaseUrl;
            mEndPoint = AlyUcl360Config.mEndPoint;
            mBucketName = AlyUcl360Config.mBucketName;

            mDeviceId = Environment.MachineName;
            mParams = "";
        }

        public void SetAlyUcl360DevConfig()
        {
            mAppId = AlyUcl360DevConfig.mAppId;
            mAppSecret = AlyUcl360DevConfig.mAppSecret;

            mBaseUrl = AlyUcl360DevConfig.mBaseUrl;
            mEndPoint = AlyUcl360DevConfig.mEndPoint;
            mBucketName = AlyUcl360DevConfig.mBucketName;

            mDeviceId = Environment.MachineName;
            mParams = "";
        }

        /// <summary>
        /// Fetches fresh credentials on each call, then uploads the whole local file under objName.
        /// The key log is appended to contectUpload first, but every later path assigns
        /// contectUpload again, so the caller receives only the final status text.
        /// </summary>
        public bool Upload2Aly(String local_FilePath, String objName, ref String contectUpload)
        {
            String contectKey = "";
            String[] key = GetAliyunKey(ref contectKey);
            contectUpload = contectUpload + contectKey;
            // GetAliyunKey returns null on any failure and a three-element array on success, so
            // this check separates the two.
            if (key != null && key.Length >= 3)
            {
                String accessKeyId = key[0];
                String accessKeySecret = key[1];
                String securityToken = key[2];

                //创建OSSClient实例
                var client = new OssClient(mEndPoint, accessKeyId, accessKeySecret, securityToken);

                //上传文件
                try
                {
                    // FileMode.Open requires the file to exist; a missing file throws into the
                    // general catch and gives false with the exception message.
                    using (var fs = File.Open(local_FilePath, FileMode.Open))
                    {
                        var putObjectRequest = new PutObjectRequest(mBucketName, objName, fs);

                        client.PutObject(putObjectRequest);
                    }
                    contectUpload = String.Format("Put object succeeded:{0}", objName);
                }
                catch (OssException ex)
                {
                    contectUpload = String.Format("Failed with error code:{0}\nError info:{1}\nRequestID:{2}\nHostID:{3}", ex.ErrorCode, ex.Message, ex.RequestId, ex.HostId);
                    return false;
                }
                catch (Exception ex)
                {
                    contectUpload = String.Format("Failed with error info:\nStackTrace:{0}\nMessage:{1}", ex.StackTrace, ex.Message);
                    return false;
                }
                return true;
            }
            contectUpload = String.Format("GetAliyunKey failed.");
            return false;
        }

        /// <summary>
        /// Same upload as the overload above, but with credentials the caller already holds,
        /// ordered accessKeyId, accessKeySecret, securityToken as GetAliyunKey returns them. The
        /// indexing sits outside the try, so a null or shorter array throws to the caller instead
        /// of returning false.
        /// </summary>
        public bool Upload2Aly(String[] key, String local_FilePath, String objName, ref String contect)
        {
            String accessKeyId = key[0];
            String accessKeySecret = key[1];
            String securityToken = key[2];

            //创建OSSClient实例
            var client = new OssClient(mEndPoint, accessKeyId, accessKeySecret, securityToken);

            //上传文件
            try
            {
                using (var fs = File.Open(local_FilePath, FileMode.Open))
                {
                    var putObjectRequest = new PutObjectRequest(mBucketName, objName, fs);

                    client.PutObject(putObjectRequest);
                }
                contect = String.Format("Put object succeeded:{0}", objName);
            }
            catch (OssException ex)
            {
                contect = String.Format("Failed with error code:{0}\nError info:{1}\nRequestID:{2}\nHostID:{3}", ex.ErrorCode, ex.Message, ex.RequestId, ex.HostId);
                return false;
            }
            catch (Exception ex)
            {
                contect = String.Format("Failed with error info:\nStackTrace:{0}\nMessage:{1}", ex.StackTrace, ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Overwrites download_FilePath. Create truncates an existing file, so no old tail bytes
        /// remain past the new content.
        /// </summary>
        public bool DownloadFromAly(String accessKeyId, String accessKeySecret, String securityToken, String objName, String download_FilePath, ref String contectDownload)
        {
            ClientConfiguration cc = new ClientConfiguration();
            cc.UseNewServiceClient = false;
            var client = new OssClient(mEndPoint, accessKeyId, accessKeySecret, securityToken, cc);
            try
            {
                // Any failure while fetching the object, opening the target or copying lands in
                // the single catch below; a target file already opened keeps whatever bytes were
                // written before the failure.
                var obj = client.GetObject(mBucketName, objName);
                using (var requestStream = obj.Content)
                {
                    using (var fs = File.Open(download_FilePath, FileMode.Create))
                    {
                        int length = 1024;
                        byte[] buf = new byte[length];
                        int bytesRead = 0;
                        // Read returns 0 only at end of stream, so the loop copies in chunks of up
                        // to 1024 bytes and writes just bytesRead each time; e.g. a 2500-byte
                        // object is written as 1024, 1024, then 452.
                        while ((bytesRead = requestStream.Read(buf, 0, length)) != 0)
                        {
                            fs.Write(buf, 0, bytesRead);
                        }
                    }
                }

                contectDownload = String.Format("Get object success.");
            }
            catch (Exception ex)
            {
                contectDownload = String.Format("Get object failed:\nStackTrace:{0}\nMessage:{1}", ex.StackTrace, ex.Message);
                return false;
            }
            return true;
        }

        // 用于StreamProgressCallback
        private void StreamProgressCallback(object sender, StreamTransferProgressArgs args)
        {
            // Integer percentage: 512 transferred of 2048 total gives 512*100/2048 = 25.
            Console.WriteLine("ProgressCallback_Progress:{0}%\nTransferredBytes:{1}\nTotalBytes:{2}", args.TransferredBytes * 100 / args.TotalBytes, args.TransferredBytes, args.TotalBytes);
        }

        //获取key--SSR[AccessKeyId，AccessKeySecret，SecurityToken]
        public String[] GetAliyunKey(ref String contectKey)
        {
            // The timestamp sent below must be the same one hashed into the token, so both come
            // from this single call.
            String[] tokenStr = CreateToken();

            // 构建url地址
            RestClient client = new RestClient(mBaseUrl);
            client.Timeout = -1;
            RestRequest request = new RestRequest(Method.POST);

            // 构建请求体/Body数据
            request.AddHeader("Content-Type", "application/x-www-form-urlencoded");
            request.AddParameter("appId", mAppId);
            request.AddParameter("deviceId", mDeviceId);
            request.AddParameter("params", mParams);
            request.AddParameter("timestamp", tokenStr[0]);
            request.AddParameter("token", tokenStr[1]);

            // 获取
            try
            {
                IRestResponse response = client.Execute(request);

                if (response.StatusCode == HttpStatusCode.OK)
                {
                    // 请求成功，读取返回的  response.Content 数据
                    JObject tokenJObj = JObject.Parse(response.Content);
                    // The body must be JSON whose result is "success"; a missing result or data
                    // key makes the indexer return null, ToString then throws, and the outer catch
                    // reports a failure.
                    if (tokenJObj["result"].ToString() == "success")
                    {
                        // 具体内容在 tokenJObj["data"] 中，继续读取数据
                        JObject dataJObj = JObject.Parse(tokenJObj["data"].ToString());
                        String accessKeyId = dataJObj["accessKeyId"].ToString();
                        String accessKeySecret = dataJObj["accessKeySecret"].ToString();
                        String securityToken = dataJObj["securityToken"].ToString();

                        // Order matters: both Upload2Aly overloads and TryDownloadFromAly read
                        // index 0 as key id, 1 as secret, 2 as security token.
                        String[] key = new String[3] { accessKeyId, accessKeySecret, securityToken };
                        String keyLog = UniversalLogGenerator.GetKeyLog(key);

                        contectKey = string.Format("Get AliyunKey success.\n        {0}", keyLog);

                        return key;
                    }
                    else
                    {
                        contectKey = string.Format("Get AliyunKey failed.\n        {0}\n        {1}",
                            response.StatusCode.ToString(), response.Content);
                    }
                }
                else
                {
                    contectKey = string.Format("Get AliyunKey failed.\n        {0}\n        {1}",
                            response.StatusCode.ToString(), response.Content);
                }

            }
            catch (Exception ex)
            {
                String keyLog = UniversalLogGenerator.GetKeyLog(null);

                contectKey = string.Format("Get AliyunKey failed.\n        {0}\n        StackTrace:{1}\n        Message:{2}",
                    keyLog, ex.StackTrace, ex.Message);

            }
            // Reached on a non-200 status, a result other than "success", or any exception;
            // contectKey then holds the reason.
            return null;
        }

        //创建token，生成的token用于构造调用Rpc的请求url
        private String[] CreateToken()
        {
            // Milliseconds since the Unix epoch in UTC, rounded to a whole number by
            // Convert.ToInt64 and sent as decimal text.
            TimeSpan ts = DateTime.Now.ToUniversalTime() - new DateTime(1970, 1, 1, 0, 0, 0, 0);
            String timestamp = Convert.ToInt64(ts.TotalMilliseconds).ToString();

            // Concatenation order is appId, deviceId, params, timestamp, secret with no
            // separators; e.g. appId "a", deviceId "d", empty params, timestamp "1000" and secret
            // "s" hash the string "ad1000s".
            String md5Str = mAppId + mDeviceId + mParams + timestamp + mAppSecret;
            String md5Str32 = GalcMD5(md5Str);

            // Index 0 is the timestamp and index 1 the token, as GetAliyunKey reads them.
            String[] str = new string[2] { timestamp, md5Str32 };
            return str;
        }

        private static string GalcMD5(string content)
        {
            MD5 m = new MD5CryptoServiceProvider();
            // UTF-8 bytes go in and a 16-byte MD5 digest comes out, rendered as 32 lowercase hex
            // characters; "x2" pads each byte, so 0x0A becomes "0a".
            byte[] contentByte = Encoding.UTF8.GetBytes(content);
            byte[] md5Byte = m.ComputeHash(contentByte);
            string md5Str = "";
            for (int i = 0; i < md5Byte.Length; i++)
            {
                md5Str += md5Byte[i].ToString("x2");
            }
            return md5Str;
        }
    }
}
