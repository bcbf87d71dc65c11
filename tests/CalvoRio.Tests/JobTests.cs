/*
 * Drives the CalvoRio library the way a client would: files and zips through IOHelper, the saved
 * login, cloud API calls and object storage against a Cloud instance, MQTT publish and receive,
 * the licence check, and logging through NLog. TempDir and EntryNames are helpers that the other
 * test classes call too. Tests that change process-wide state, such as the current directory or
 * OutLog's enable flag, set it back before they end.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using CalvoRio.License;
using CalvoRio.Logging;
using CalvoRio.Model;
using CalvoRio.Mqtt;
using CalvoRio.Saas;
using DRAREVO.OSS;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;

namespace CalvoRio.Tests
{
    /// <summary>One test per job, through the library's public calls as a client makes them.</summary>
    public class JobTests
    {
        /// <summary>
        /// Creates a fresh folder under the system temp path, named with a dashless GUID so tests
        /// don't share files. Callers delete it themselves.
        /// </summary>
        public static string TempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "calvorio-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Returns a zip's entry names sorted, so assertions don't depend on write order. The
        /// ZipFile is disposed before returning so the archive can then be rewritten or deleted.
        /// </summary>
        public static string[] EntryNames(string zip)
        {
            using (var zf = new ZipFile(zip))
            {
                return zf.Cast<ZipEntry>().Select(e => e.Name).OrderBy(n => n).ToArray();
            }
        }

        [Fact]
        public void Files_are_written_zipped_read_copied_and_deleted()
        {
            string dir = TempDir(), scan = Path.Combine(dir, "scan");
            IOHelper.CreateDirectory(Path.Combine(scan, "sub"));
            IOHelper.writeFile(Path.Combine(scan, "a.txt"), "alpha");
            IOHelper.writeFile(Path.Combine(scan, "sub", "b.txt"), "beta");
            Assert.Equal("alpha", IOHelper.readFile(Path.Combine(scan, "a.txt")));

            string zip = Path.Combine(dir, "scan.zip");
            // Zipping a folder keeps the folder's own name as the first path segment, with forward
            // slashes.
            Assert.True(IOHelper.zipFiles(new[] { scan }, zip));
            Assert.Equal(new[] { "scan/a.txt", "scan/sub/b.txt" }, EntryNames(zip));
            // ReadFileViaBase64Str must equal the standard base64 of the file's raw bytes.
            Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(zip)), IOHelper.ReadFileViaBase64Str(zip));

            string copy = Path.Combine(dir, "copy.zip");
            Assert.True(IOHelper.CopyFileByPath(zip, copy));
            // A freshly copied file is not left held open.
            Assert.False(IOHelper.IsFileOccupied(copy));
            IOHelper.DeleteDirectory(dir);
            Assert.False(Directory.Exists(dir));
        }

        [Fact]
        public void Login_is_saved_loaded_and_logged_out()
        {
            string dir = TempDir(), cwd = Environment.CurrentDirectory;
            try
            {
                // saveUserInfo and the parameterless getLastUserInfo use a config folder relative
                // to the current directory. The test therefore switches into its temp folder, and
                // finally restores the directory before deleting.
                Environment.CurrentDirectory = dir;
                Directory.CreateDirectory("config");
                UserInfoHelper.saveUserInfo(new UserInfo { account = "139", companyNo = "C7", sessionId = "s1", autoLogin = true });
                UserInfo last = UserInfoHelper.getLastUserInfo();
                Assert.Equal(new object[] { "139", "C7", "s1", true }, new object[] { last.account, last.companyNo, last.sessionId, last.autoLogin });
                // After logout the saved login reads as null.
                UserInfoHelper.logout();
                Assert.Null(UserInfoHelper.getLastUserInfo());
            }
            finally
            {
                Environment.CurrentDirectory = cwd;
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void Cloud_api_calls_answer_after_login()
        {
            // The returned download URLs begin with cloud.Url, so these calls are answered by this
            // Cloud instance.
            using (var cloud = new Cloud())
            {
                CloudResult<UserInfo> login = ApiRequest.login("C7", "pw7", "13900000007");
                Assert.True(login.result, login.errorMsg);
                Assert.Equal(new[] { "U7", "Han Mei", "70", "Test Co." }, new[] { login.data.userId, login.data.userName, login.data.companyId, login.data.companyName });
                // The remaining calls are made after setCurrentUser stores the login result.
                ApiRequest.setCurrentUser(login.data);

                OTACheckReturn ota = ApiRequest.checkOTA();
                Assert.Equal("1.2.0", ota.sw_version_no);
                Assert.Equal(cloud.Url + "/files/ota/p.zip", ota.download_url);
                Assert.Equal("3.0.4", ApiRequest.CheckDeviceOTA().Single().swVersionNo);
                Assert.Equal("cm", (string)ApiRequest.getCompanyProfile()["profiles"][0]["profile_value"]);
                Assert.False(string.IsNullOrEmpty(ApiRequest.getAccessToken().securityToken));
                Assert.True(ApiRequest.updatePCTAPlugin(cloud.Url, "Dwg2Ugm", "2.0.9", "c9"));
                // The version sent by updatePCTAPlugin is read back from findByKey's JSON text.
                Assert.Contains("\"version\":\"2.0.9\"", ApiRequest.findByKey(cloud.Url));
                Assert.Equal(cloud.Url + "/files/a/b.zip", ApiRequest.getFileUrl(cloud.Url, "a/b.zip"));
            }
        }

        [Fact]
        public void Uploaded_file_downloads_back_the_same()
        {
            using (var cloud = new Cloud())
            {
                string file = Path.Combine(cloud.Dir, "model.zip");
                // 100000 bytes of the pattern i*7 truncated to a byte give a file large enough to
                // compare byte by byte after the round trip.
                File.WriteAllBytes(file, Enumerable.Range(0, 100000).Select(i => (byte)(i * 7)).ToArray());
                string key = AliYunUpLoad.uploadFile(file, "T1", "70");
                // The key is built under lanterio/ from the company id and the task id, followed
                // by a numeric suffix.
                Assert.Matches(new Regex(@"^lanterio/70/T1_\d+\.zip$"), key);

                string back = Path.Combine(cloud.Dir, "back.zip");
                // DownloadBreakPoint is given a checkpoint folder as its fourth argument here.
                Assert.True(AliYunUpLoad.DownloadBreakPoint(key, back, "calvorio-test", Path.Combine(cloud.Dir, "cp")));
                Assert.Equal(File.ReadAllBytes(file), File.ReadAllBytes(back));
            }
        }

        [Fact]
        public void Mqtt_message_published_is_received()
        {
            string topic = "calvorio/test/" + Guid.NewGuid().ToString("N");
            var mqtt = new MqttHelper("calvorio-test-" + Guid.NewGuid().ToString("N").Substring(0, 8), new[] { topic }, new byte[] { 1 });
            var got = new ManualResetEvent(false);
            string received = null;
            // The handler may run on another thread, so it signals an event that the test thread
            // waits on for up to ten seconds.
            mqtt.onMessageReceived = (t, m) => { received = t + " " + m; got.Set(); };
            Assert.True(mqtt.Connect());
            Assert.True(mqtt.pushMessage(topic, "{\"state\":\"finish\"}"));
            Assert.True(got.WaitOne(10000));
            Assert.Equal(topic + " {\"state\":\"finish\"}", received);
            mqtt.Close();
            // After Close, IsConnect reports false.
            Assert.False(mqtt.IsConnect());
        }

        [Fact]
        public void Licence_check_refuses_without_a_key()
        {
            // With no key present the check returns false.
            Assert.False(ThalesLicense.CheckStatus());
        }

        [Fact]
        public void Outlog_writes_through_nlog()
        {
            string mark = Guid.NewGuid().ToString("N");
            OutLog.info("info " + mark);
            // While logging is disabled, info is dropped but warn is still written, as the
            // assertions below require.
            OutLog.setEnableLog(false);
            OutLog.info("hidden " + mark);
            OutLog.warn("warn " + mark);
            OutLog.setEnableLog(true);
            // Flush makes NLog write pending entries before the file is read.
            NLog.LogManager.Flush();
            // Entries land in logs/calvorio.log under the base directory, with the upper-case
            // level before the message.
            string log = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs", "calvorio.log"));
            Assert.Contains("INFO info " + mark, log);
            Assert.Contains("WARN warn " + mark, log);
            Assert.DoesNotContain("hidden " + mark, log);
        }
    }
}
