// Stands in for Aliyun.OSS.OssClient of the Aliyun OSS SDK (the storage service can't be had):
// buckets are folders and objects are files under the folder named by the environment variable
// OSS_STORE_DIR (default: <temp>/oss-store), so a put is seen by every later get on this machine.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using Aliyun.OSS.Common.Communication;

namespace Aliyun.OSS
{
    public class OssClient
    {
        private const long DefaultPartSize = 8 * 1024 * 1024;

        private readonly ObjectStore store;

        public OssClient(string endpoint, string accessKeyId, string accessKeySecret, string securityToken)
            : this(endpoint, accessKeyId, accessKeySecret, securityToken, new ClientConfiguration())
        {
        }

        /// <summary>
        /// The securityToken and configuration arguments are ignored here, while the SDK sends the
        /// token with each signed request and applies the configuration's settings, such as
        /// timeouts.
        /// </summary>
        public OssClient(string endpoint, string accessKeyId, string accessKeySecret, string securityToken, ClientConfiguration configuration)
        {
            store = new ObjectStore(endpoint, accessKeyId, accessKeySecret);
        }

        /// <summary>
        /// Both PutObject overloads here return nothing, unlike the SDK's, which give back a
        /// PutObjectResult.
        /// </summary>
        public void PutObject(string bucketName, string key, string fileToUpload)
        {
            using (var content = File.OpenRead(fileToUpload))
            {
                store.Put(bucketName, key, content);
            }
        }

        public void PutObject(PutObjectRequest putObjectRequest)
        {
            store.Put(putObjectRequest.BucketName, putObjectRequest.Key, putObjectRequest.Content);
        }

        public OssObject GetObject(string bucketName, string key)
        {
            string path = store.ExistingObjectPath(bucketName, key);
            return new OssObject(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read));
        }

        public bool DoesObjectExist(string bucketName, string key)
        {
            return File.Exists(store.ObjectPath(bucketName, key));
        }

        public void SetObjectAcl(string bucketName, string key, CannedAccessControlList acl)
        {
            store.ExistingObjectPath(bucketName, key);
            string aclPath = store.AclPath(bucketName, key);
            Directory.CreateDirectory(Path.GetDirectoryName(aclPath));
            File.WriteAllText(aclPath, acl.ToString());
        }

        /// <summary>
        /// Copies the object in parts of PartSize on ParallelThreadCount threads into a temporary
        /// file beside DownloadFile. With a CheckpointDir the finished parts are recorded there, so a
        /// download cut off midway goes on from the parts it already has if the object is unchanged.
        /// </summary>
        public void ResumableDownloadObject(DownloadObjectRequest request)
        {
            string source = store.ExistingObjectPath(request.BucketName, request.Key);
            var info = new FileInfo(source);
            long size = info.Length;
            long partSize = request.PartSize.HasValue && request.PartSize.Value > 0 ? request.PartSize.Value : DefaultPartSize;
            int partCount = (int)((size + partSize - 1) / partSize);
            string temp = request.DownloadFile + ".tmp";
            string stamp = size + "|" + info.LastWriteTimeUtc.Ticks;

            string checkpoint = null;
            var done = new HashSet<int>();
            if (!string.IsNullOrEmpty(request.CheckpointDir))
            {
                Directory.CreateDirectory(request.CheckpointDir);
                checkpoint = Path.Combine(request.CheckpointDir, ObjectStore.Md5Hex(request.BucketName + "/" + request.Key + "|" + Path.GetFullPath(request.DownloadFile)) + ".dcp");
                if (File.Exists(checkpoint) && File.Exists(temp) && new FileInfo(temp).Length == size)
                {
                    string[] lines = File.ReadAllLines(checkpoint);
                    if (lines.Length == 2 && lines[0] == stamp)
                    {
                        foreach (string part in lines[1].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                        {
                            done.Add(int.Parse(part));
                        }
                    }
                }
            }
            if (done.Count == 0)
            {
                using (var fs = new FileStream(temp, FileMode.Create, FileAccess.Write))
                {
                    fs.SetLength(size);
                }
            }

            var pending = new Queue<int>();
            for (int i = 0; i < partCount; i++)
            {
                if (!done.Contains(i)) pending.Enqueue(i);
            }
            Exception failure = null;
            var sync = new object();
            int threadCount = Math.Max(1, Math.Min(request.ParallelThreadCount, Math.Max(1, pending.Count)));
            var threads = new List<Thread>();
            for (int t = 0; t < threadCount; t++)
            {
                var thread = new Thread(() =>
                {
                    try
                    {
                        using (var src = new FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read))
                        using (var dst = new FileStream(temp, FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
                        {
                            var buffer = new byte[81920];
                            while (true)
                            {
                                int part;
                                lock (sync)
                                {
                                    if (failure != null || pending.Count == 0) return;
                                    part = pending.Dequeue();
                                }
                                long offset = part * partSize;
                                long left = Math.Min(partSize, size - offset);
                                src.Seek(offset, SeekOrigin.Begin);
                                dst.Seek(offset, SeekOrigin.Begin);
                                while (left > 0)
                                {
                                    int n = src.Read(buffer, 0, (int)Math.Min(buffer.Length, left));
                                    if (n <= 0) throw new IOException("object shrank while it was read: " + request.Key);
                                    dst.Write(buffer, 0, n);
                                    left -= n;
                                }
                                dst.Flush();
                                lock (sync)
                                {
                                    done.Add(part);
                                    if (checkpoint != null)
                                    {
                                        File.WriteAllLines(checkpoint, new[] { stamp, string.Join(",", done) });
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        lock (sync) { if (failure == null) failure = ex; }
                    }
                });
                threads.Add(thread);
                thread.Start();
            }
            threads.ForEach(t => t.Join());
            if (failure != null)
            {
                throw failure;
            }

            if (File.Exists(request.DownloadFile))
            {
                File.Delete(request.DownloadFile);
            }
            File.Move(temp, request.DownloadFile);
            if (checkpoint != null && File.Exists(checkpoint))
            {
                File.Delete(checkpoint);
            }
        }
    }
}
