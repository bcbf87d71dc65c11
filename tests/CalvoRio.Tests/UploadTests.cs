/*
 * Tests AliYunUpLoad's upload calls against a Cloud instance: the object keys each call builds,
 * which calls return empty or null on failure, and how often the key endpoint is asked.
 * Cloud.Count counts the requests made to a path, which exposes retries and early exits. Stored
 * confirms that an object exists by downloading it.
 */
using System.IO;
using CalvoRio.Model;
using DRAREVO.OSS;
using Xunit;

namespace CalvoRio.Tests
{
    /// <summary>AliYunUpLoad's object keys, retries and failure results.</summary>
    public class UploadTests
    {
        private static string MakeFile(Cloud cloud, string name)
        {
            string file = Path.Combine(cloud.Dir, name);
            File.WriteAllText(file, "payload of " + name);
            return file;
        }

        /// <summary>
        /// Returns true only if the key can be downloaded from the given bucket, which defaults to
        /// calvorio-test.
        /// </summary>
        private static bool Stored(Cloud cloud, string key, string bucket = "calvorio-test")
        {
            return AliYunUpLoad.DownloadBreakPoint(key, Path.Combine(cloud.Dir, "check.bin"), bucket);
        }

        [Fact]
        public void Object_keys_follow_company_task_and_type()
        {
            using (var cloud = new Cloud())
            {
                string file = MakeFile(cloud, "scan.fls");
                // Keys take the form lanterio/<company>/<task>/<folder>/<name>. An empty name
                // falls back to the local file's name, and uploadModelingFile uses the modeling
                // folder.
                Assert.Equal("lanterio/70/T2/modeling/scan.fls", AliYunUpLoad.uploadModelingFile(file, "", "T2", "70", "fls"));
                Assert.Equal("lanterio/70/T2/preview/p.fls", AliYunUpLoad.uploadModelingFileRepeat(file, "p.fls", "T2", "70", "fls", "preview", 3, true));
                int code = 0;
                UploadFileInfo info = AliYunUpLoad.uploadFileToOSS(file, "r.fls", "T2", "70", ref code, "fls", "result");
                Assert.Equal(new[] { "fls", "lanterio/70/T2/result/r.fls" }, new[] { info.file_type, info.file_url });
                Assert.Equal(0, code);
                Assert.Equal("x/y.fls", AliYunUpLoad.uploadFile2(file, "x/y.fls"));
                Assert.True(Stored(cloud, "x/y.fls"));
                Assert.Equal("x/z.fls", AliYunUpLoad.uploadFile2(file, "x/z.fls", "other-bucket"));
                Assert.True(Stored(cloud, "x/z.fls", "other-bucket"));
                // An empty bucket name makes uploadFile2 return an empty string.
                Assert.Equal("", AliYunUpLoad.uploadFile2(file, "x/e.fls", ""));
                // uploadFileProd stores into the lanterio-ucl360 bucket.
                Assert.Equal("p/q.fls", AliYunUpLoad.uploadFileProd(file, "p/q.fls"));
                Assert.True(Stored(cloud, "p/q.fls", "lanterio-ucl360"));
            }
        }

        [Fact]
        public void Missing_local_file_or_object_fails_without_asking_for_keys()
        {
            using (var cloud = new Cloud())
            {
                string none = Path.Combine(cloud.Dir, "none.zip");
                // A missing local file fails each call before any key is fetched, so the key
                // endpoint's count stays zero.
                Assert.Equal("", AliYunUpLoad.uploadFile(none, "T", "70"));
                Assert.Equal("", AliYunUpLoad.uploadFile3(none, "k/none.zip"));
                Assert.Equal("", AliYunUpLoad.uploadFileProd(none, "k/none.zip"));
                int code = 0;
                Assert.Null(AliYunUpLoad.uploadFileToOSS(none, "", "T", "70", ref code, "zip", "modeling"));
                // uploadFileToOSS reports a missing file as code 1003 and returns null.
                Assert.Equal(1003, code);
                Assert.Equal(0, cloud.Count("/storage/aliyun/getAccessToken"));
                Assert.False(Stored(cloud, "k/none.zip"));
            }
        }

        [Fact]
        public void Refused_keys_are_retried_repeatCount_times_at_least_once()
        {
            // Replacing the session string in Cloud.Data makes the key requests get refused, so
            // every upload below fails at the key step.
            using (var cloud = new Cloud(Cloud.Data.Replace("\"YOUR_CONSOLE_SESSION\"", "\"OTHER_SESSION\"")))
            {
                string file = MakeFile(cloud, "m.zip");
                Assert.Equal("", AliYunUpLoad.uploadModelingFileRepeat(file, "", "T", "70", "zip", "modeling", 3));
                // repeatCount 3 gives three attempts. With repeatCount 0 the next call still tries
                // once, bringing the count to 4.
                Assert.Equal(3, cloud.Count("/storage/aliyun/getAccessToken"));
                Assert.Equal("", AliYunUpLoad.uploadFileByRepeat(file, "k/m.zip", false, 0));
                Assert.Equal(4, cloud.Count("/storage/aliyun/getAccessToken"));
                int code = 0;
                Assert.Null(AliYunUpLoad.uploadFileToOSS(file, "", "T", "70", ref code, "zip", "modeling"));
                // Refused keys give code 1002, and uploadFileToOSS made three more requests: 4 + 3
                // = 7.
                Assert.Equal(1002, code);
                Assert.Equal(7, cloud.Count("/storage/aliyun/getAccessToken"));
                // uploadFileProd throws FromServerException rather than returning empty.
                Assert.Throws<CalvoRio.Saas.FromServerException>(() => AliYunUpLoad.uploadFileProd(file, "k/m.zip"));
                Assert.False(AliYunUpLoad.DownloadBreakPoint("k/m.zip", Path.Combine(cloud.Dir, "b.zip"), "calvorio-test"));
            }
        }
    }
}
