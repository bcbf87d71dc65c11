// Part of the replacement for the Aliyun OSS SDK: where the SDK talks to the storage service,
// this keeps bucket <b> object <k> as the file OSS_STORE_DIR/<b>/<k> and checks names and keys.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace Aliyun.OSS.Common.Communication
{
    internal class ObjectStore
    {
        public const string RootVariable = "OSS_STORE_DIR";
        private static readonly Regex BucketPattern = new Regex("^[a-z0-9][a-z0-9-]{1,61}[a-z0-9]$");

        private readonly string host;
        private readonly string root;
        private readonly bool signed;

        public ObjectStore(string endpoint, string accessKeyId, string accessKeySecret)
        {
            Uri uri;
            host = endpoint != null && Uri.TryCreate(endpoint, UriKind.Absolute, out uri) ? uri.Host : (endpoint ?? "");
            string dir = Environment.GetEnvironmentVariable(RootVariable);
            root = Path.GetFullPath(string.IsNullOrEmpty(dir) ? Path.Combine(Path.GetTempPath(), "oss-store") : dir);
            // Any non-empty id and secret count as valid here, unlike the OSS service, which
            // checks the pair against its accounts and refuses an unknown id with
            // InvalidAccessKeyId.
            signed = !string.IsNullOrEmpty(accessKeyId) && !string.IsNullOrEmpty(accessKeySecret);
        }

        public string ObjectPath(string bucketName, string key)
        {
            if (!signed)
            {
                throw Error("InvalidAccessKeyId", "The access key id and secret must not be empty.", bucketName);
            }
            if (bucketName == null || !BucketPattern.IsMatch(bucketName))
            {
                throw Error("InvalidBucketName", "The specified bucket is not valid: " + bucketName, bucketName);
            }
            if (string.IsNullOrEmpty(key) || key.StartsWith("/") || key.StartsWith("\\")
                || Array.IndexOf(key.Split('/', '\\'), "..") >= 0)
            {
                throw Error("InvalidObjectName", "The specified object name is not valid: " + key, bucketName);
            }
            return Path.Combine(root, bucketName, key.Replace('\\', '/'));
        }

        public string ExistingObjectPath(string bucketName, string key)
        {
            string path = ObjectPath(bucketName, key);
            if (!File.Exists(path))
            {
                throw Error("NoSuchKey", "The specified key does not exist: " + key, bucketName);
            }
            return path;
        }

        public string AclPath(string bucketName, string key)
        {
            ObjectPath(bucketName, key);
            return Path.Combine(root, ".acl", bucketName, key.Replace('\\', '/'));
        }

        public void Put(string bucketName, string key, Stream content)
        {
            string path = ObjectPath(bucketName, key);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            string temp = path + "." + Guid.NewGuid().ToString("N") + ".part";
            using (var fs = new FileStream(temp, FileMode.CreateNew, FileAccess.Write))
            {
                content.CopyTo(fs);
            }
            if (File.Exists(path))
            {
                File.Delete(path);
            }
            File.Move(temp, path);
        }

        private OssException Error(string code, string message, string bucketName)
        {
            // The request id is a random GUID made here for each error, not one issued by the OSS
            // service.
            return new OssException(code, message, Guid.NewGuid().ToString("N").ToUpperInvariant(),
                string.IsNullOrEmpty(bucketName) ? host : bucketName + "." + host);
        }

        public static string Md5Hex(string text)
        {
            using (var md5 = MD5.Create())
            {
                var sb = new StringBuilder();
                foreach (byte b in md5.ComputeHash(Encoding.UTF8.GetBytes(text)))
                {
                    sb.Append(b.ToString("x2"));
                }
                return sb.ToString();
            }
        }
    }
}
