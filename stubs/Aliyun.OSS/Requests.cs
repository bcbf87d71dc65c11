// Stands in for the request and result classes of the Aliyun OSS SDK that callers use:
// PutObjectRequest, DownloadObjectRequest, OssObject, CannedAccessControlList and
// StreamTransferProgressArgs.
using System;
using System.IO;

namespace Aliyun.OSS
{
    public class PutObjectRequest
    {
        public PutObjectRequest(string bucketName, string key, Stream content)
        {
            BucketName = bucketName;
            Key = key;
            Content = content;
        }

        public string BucketName { get; set; }
        public string Key { get; set; }
        public Stream Content { get; set; }
    }

    public class DownloadObjectRequest
    {
        public DownloadObjectRequest(string bucketName, string key, string downloadFile)
        {
            BucketName = bucketName;
            Key = key;
            DownloadFile = downloadFile;
        }

        public string BucketName { get; set; }
        public string Key { get; set; }
        public string DownloadFile { get; set; }
        public long? PartSize { get; set; }
        public int ParallelThreadCount { get; set; } = 3;
        public string CheckpointDir { get; set; }
    }

    public class OssObject : IDisposable
    {
        internal OssObject(Stream content)
        {
            Content = content;
        }

        public Stream Content { get; }

        public void Dispose()
        {
            Content.Dispose();
        }
    }

    public enum CannedAccessControlList
    {
        Private,
        PublicRead,
        Default
    }

    /// <summary>
    /// With no constructor or setters, both counts here always stay 0, unlike the SDK's class,
    /// which is built with the bytes transferred and the total.
    /// </summary>
    public class StreamTransferProgressArgs : EventArgs
    {
        public long TransferredBytes { get; }
        public long TotalBytes { get; }
    }
}
