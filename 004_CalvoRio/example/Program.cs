// Example caller of CalvoRio.dll: runs the library's jobs the way a client program would.
// Start the cloud stand-in and mosquitto first (see the README), then
//   mono CalvoRioExample.exe [log|files|login|cloud|storage|mqtt|licence|logout|all] [company_no phone password]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using CalvoRio;
using CalvoRio.Aliyun.Auth;
using CalvoRio.License;
using CalvoRio.Logging;
using CalvoRio.Model;
using CalvoRio.Mqtt;
using CalvoRio.Saas;
using DRAREVO.OSS;
using ICSharpCode.SharpZipLib.Zip;

namespace CalvoRioExample
{
    public static class Program
    {
        private static string companyNo = "C1001", phone = "13800000001", password = "secret1";
        private static readonly string work = Path.Combine(Environment.CurrentDirectory, "example-work");

        public static int Main(string[] args)
        {
            // The first argument picks one job by its key; with no arguments every job runs, so
            // "mqtt" runs only Mqtt while no argument at all runs the eight jobs in turn.
            string job = args.Length > 0 ? args[0] : "all";
            // The sign-in is replaced only when the job name is followed by all three values; with
            // one or two extra arguments the defaults stay in use.
            if (args.Length > 3)
            {
                companyNo = args[1]; phone = args[2]; password = args[3];
            }
            // Set before any job runs, so the handler is in place for the cloud calls of every
            // job.
            ApiRequest.onLogginTimeOut = () => Console.WriteLine("!! session expired, please log in again");
            // Logout is listed last, so under "all" the login that Login saves is still there when
            // Cloud and Storage run.
            var jobs = new Dictionary<string, Func<bool>>
            {
                ["log"] = Log, ["files"] = Files, ["login"] = Login, ["cloud"] = Cloud,
                ["storage"] = Storage, ["mqtt"] = Mqtt, ["licence"] = Licence, ["logout"] = Logout
            };
            bool ok = true;
            // A job name that matches no key selects nothing, so no job runs, ok stays true and
            // the program exits with 0.
            foreach (var pair in jobs.Where(j => job == "all" || j.Key == job))
            {
                Console.WriteLine("== " + pair.Key);
                bool done = pair.Value();
                Console.WriteLine("== " + pair.Key + (done ? " OK" : " FAILED"));
                // A failed job does not stop the loop; the later jobs still run and the result
                // only records that one failed.
                ok &= done;
            }
            // Exit code 0 when every selected job passed, 1 when any failed.
            return ok ? 0 : 1;
        }

        // OutLog writes through NLog into logs/ beside the exe (NLog.config).
        private static bool Log()
        {
            OutLog.info("[example] info line");
            OutLog.warn("[example] warn line");
            string logs = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs");
            // Pending log writes are flushed first, so the file read below already holds the lines
            // just logged.
            NLog.LogManager.Flush();
            // Takes the last file name in sort order; a missing logs folder gives null, and the
            // job then fails.
            string file = Directory.Exists(logs) ? Directory.GetFiles(logs).OrderBy(f => f).LastOrDefault() : null;
            Console.WriteLine("log file: " + file);
            return file != null && File.ReadAllText(file).Contains("[example] warn line");
        }

        // Folders, text files, zip, base64, copy, occupied test, clean and delete.
        private static bool Files()
        {
            string src = Path.Combine(work, "files", "scan");
            // Removing the earlier run's folder first keeps old files out of the zip listing and
            // out of the clean check at the end.
            IOHelper.DeleteDirectory(Path.Combine(work, "files"));
            IOHelper.CreateDirectory(Path.Combine(src, "sub"));
            IOHelper.writeFile(Path.Combine(src, "a.txt"), "first file");
            IOHelper.writeFile(Path.Combine(src, "sub", "b.txt"), "second file");
            Console.WriteLine("read back: " + IOHelper.readFile(Path.Combine(src, "a.txt")));
            string zip = Path.Combine(work, "files", "scan.zip");
            bool zipped = IOHelper.zipFiles(new[] { src }, zip);
            Console.WriteLine("zipFiles: " + zipped);
            using (var zf = new ZipFile(zip))
            {
                foreach (ZipEntry e in zf) Console.WriteLine("  entry " + e.Name + " (" + e.Size + " bytes)");
            }
            string custom = Path.Combine(work, "files", "custom.zip");
            // The second list gives, index for index, the name each file of the first list gets
            // inside the zip; the listing below prints those names.
            IOHelper.CompressFileCustom(new List<string> { Path.Combine(src, "a.txt") }, new List<string> { "12345_Scan/a.txt" }, custom);
            using (var zf = new ZipFile(custom))
            {
                foreach (ZipEntry e in zf) Console.WriteLine("  custom entry " + e.Name);
            }
            Console.WriteLine("base64 of a.txt: " + IOHelper.ReadFileViaBase64Str(Path.Combine(src, "a.txt")));
            string copy = Path.Combine(work, "files", "a-copy.txt");
            Console.WriteLine("copy: " + IOHelper.CopyFileByPath(Path.Combine(src, "a.txt"), copy));
            // The copy is held by nothing yet, so the job expects false here.
            bool free = IOHelper.IsFileOccupied(copy);
            bool held;
            // Opening with FileShare.None holds the file for the using block, and the check inside
            // is expected to report it occupied; it is released before the next lines run.
            using (File.Open(copy, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
            {
                held = IOHelper.IsFileOccupied(copy);
            }
            Console.WriteLine("occupied: free file " + free + ", held file " + held);
            Console.WriteLine("special characters in path: " + IOHelper.ContainsSpecialCharacters(copy));
            // The job then expects the scan folder to be empty, sub folder included, while the
            // folder itself stays, since GetFileSystemEntries throws on a missing folder.
            IOHelper.CleanDirectory(src, false);
            Console.WriteLine("cleaned, left in scan: " + Directory.GetFileSystemEntries(src).Length);
            return zipped && !free && held && Directory.GetFileSystemEntries(src).Length == 0;
        }

        // Login: sign in, keep the session, save the login and read it back, log out.
        private static bool Login()
        {
            // Note the argument order: company number, then password, then phone.
            CloudResult<UserInfo> result = ApiRequest.login(companyNo, password, phone);
            // result.data is read only when result is true; on failure errorMsg is printed
            // instead.
            Console.WriteLine("login: " + result.result + " " + (result.result ? result.data.userName + " of " + result.data.companyName : result.errorMsg));
            if (!result.result) return false;
            ApiRequest.setCurrentUser(result.data);
            IOHelper.CreateDirectory(Path.Combine(Environment.CurrentDirectory, "config"));
            UserInfoHelper.saveUserInfo(result.data);
            UserInfo last = UserInfoHelper.getLastUserInfo();
            Console.WriteLine("saved login: " + last.account + " / " + last.companyNo + " session " + last.sessionId);
            // Passes when the login read back carries the same session as the one just received.
            return last.sessionId == result.data.sessionId;
        }

        // Log out drops the saved login.
        private static bool Logout()
        {
            UserInfoHelper.logout();
            UserInfo last = UserInfoHelper.getLastUserInfo();
            Console.WriteLine("after logout, saved login: " + (last == null ? "none" : last.account));
            // Passes only when no saved login is left.
            return last == null;
        }

        // The other cloud calls, with the saved login's session.
        private static bool Cloud()
        {
            UserInfo user = UserInfoHelper.getLastUserInfo();
            // Login runs only when nothing is saved; its failure ends the job.
            if (user == null && !Login()) return false;
            // The saved login is read again rather than using user, which is still null when Login
            // has just saved one.
            ApiRequest.setCurrentUser(UserInfoHelper.getLastUserInfo());
            string cloud = ApiRequest.getCloudApiUrl();
            OTACheckReturn ota = ApiRequest.checkOTA();
            // A null answer counts as a failure; an answer without a version number is printed as
            // up to date.
            Console.WriteLine("checkOTA: " + (ota == null ? "failed" : ota.sw_version_no == null ? "up to date" : ota.sw_version_no + " " + ota.download_url));
            List<DeviceOTAInfo> otas = ApiRequest.CheckDeviceOTA();
            Console.WriteLine("CheckDeviceOTA: " + (otas == null ? "failed" : string.Join(", ", otas.Select(o => o.swVersionNo + " " + o.downloadUrl))));
            var profile = ApiRequest.getCompanyProfile();
            Console.WriteLine("getCompanyProfile: " + profile.ToString(Newtonsoft.Json.Formatting.None));
            AliYunKeys keys = ApiRequest.getAccessToken();
            Console.WriteLine("getAccessToken: " + keys.accessKeyId);
            // Registers version 2.0.2 of the plug-in, which findByKey's answer must then contain
            // for the job to pass.
            bool updated = ApiRequest.updatePCTAPlugin(cloud, "Dwg2Ugm", "2.0.2", "abc123");
            Console.WriteLine("updatePCTAPlugin: " + updated);
            string plugins = ApiRequest.findByKey(cloud);
            Console.WriteLine("findByKey: " + plugins);
            string url = ApiRequest.getFileUrl(cloud, "lanterio/42/readme.txt");
            Console.WriteLine("getFileUrl: " + url);
            return ota != null && otas != null && keys != null && updated && plugins != null && plugins.Contains("2.0.2") && url != null;
        }

        // Upload a zip every way the library offers and download it back.
        private static bool Storage()
        {
            string dir = Path.Combine(work, "storage");
            IOHelper.CreateDirectory(dir);
            string file = Path.Combine(dir, "model.zip");
            // The example's own assembly is zipped, so the upload has real content to compare
            // after the download.
            IOHelper.zipFiles(new[] { typeof(Program).Assembly.Location }, file);
            var keys = AliYunHelper.GetYunKeys();
            Console.WriteLine("GetYunKeys: " + (keys == null ? "none" : keys.accessKeyId));
            string key1 = AliYunUpLoad.uploadFile(file, "T7", "42");
            string key2 = AliYunUpLoad.uploadFile2(file, "lanterio/42/T7/raw/model.zip");
            string key3 = AliYunUpLoad.uploadModelingFileRepeat(file, "", "T7", "42", "zip");
            int code = 0;
            // code is filled through ref and is printed only when no file info comes back.
            UploadFileInfo info = AliYunUpLoad.uploadFileToOSS(file, "result.zip", "T7", "42", ref code, "zip", "modeling", true);
            string key4 = AliYunUpLoad.uploadFileByRepeat(file, "lanterio/42/T7/share/model.zip", true);
            string key5 = AliYunUpLoad.uploadFileProd(file, "lanterio/42/T7/prod/model.zip");
            // A file that does not exist; the job passes only if this call's result differs from
            // the five real uploads.
            string missing = AliYunUpLoad.uploadFile(Path.Combine(dir, "nothing.zip"), "T7", "42");
            Console.WriteLine("uploadFile: " + key1 + "\nuploadFile2: " + key2 + "\nuploadModelingFileRepeat: " + key3
                + "\nuploadFileToOSS: " + (info == null ? "code " + code : info.file_url) + "\nuploadFileByRepeat: " + key4
                + "\nuploadFileProd: " + key5 + "\nmissing file: '" + missing + "'");
            string back = Path.Combine(dir, "model-back.zip");
            // Downloads the first upload again, from the bucket named in the app settings, keeping
            // resume checkpoints in their own folder.
            bool got = AliYunUpLoad.DownloadBreakPoint(key1, back, System.Configuration.ConfigurationManager.AppSettings["BucketName"], Path.Combine(dir, "checkpoints"));
            // The bytes are read only when the download succeeded, so a failed download never
            // reads a missing file.
            bool same = got && File.ReadAllBytes(back).SequenceEqual(File.ReadAllBytes(file));
            Console.WriteLine("DownloadBreakPoint: " + got + ", same bytes: " + same);
            // An object that was never uploaded: the job passes only when this download reports
            // false.
            bool gone = AliYunUpLoad.DownloadBreakPoint("lanterio/42/none.zip", back + ".2", "lanterio-dev");
            Console.WriteLine("DownloadBreakPoint of a missing object: " + gone);
            string url = ApiRequest.getFileUrl(ApiRequest.getCloudApiUrl(), key2);
            // Fetches the second upload through the address the cloud hands out and compares it
            // byte for byte in the final check; .Result blocks until the download ends.
            byte[] viaUrl = new HttpClient().GetByteArrayAsync(url).Result;
            Console.WriteLine("getFileUrl " + url + ": " + viaUrl.Length + " bytes");
            return new[] { key1, key2, key3, key4, key5 }.All(k => k != "") && info != null && missing == "" && same && !gone
                && viaUrl.SequenceEqual(File.ReadAllBytes(file));
        }

        // Connect, receive what we publish on our own topic, close.
        private static bool Mqtt()
        {
            // A random eight-character suffix gives each run its own topic, so messages from other
            // runs or clients are not taken for this one.
            string topic = "calvorio/example/" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var received = new ManualResetEvent(false);
            string text = null;
            // One subscription with QoS 1 (at least once); the topic and QoS arrays pair up by
            // index.
            var mqtt = new MqttHelper("example-" + System.Diagnostics.Process.GetCurrentProcess().Id, new[] { topic }, new byte[] { 1 });
            // The handler may run on another thread; text is stored before the event is set, so it
            // is in place once WaitOne returns.
            mqtt.onMessageReceived = (t, m) => { text = m; received.Set(); };
            bool connected = mqtt.Connect();
            Console.WriteLine("Connect: " + connected);
            bool pushed = mqtt.pushMessage(topic, "{\"task\":\"T7\",\"state\":\"finish\"}");
            // Waits at most five seconds for the message to come back; a timeout gives false and
            // fails the job.
            bool got = received.WaitOne(5000);
            Console.WriteLine("pushMessage: " + pushed + ", received: " + text);
            mqtt.Close();
            Console.WriteLine("closed, IsConnect: " + mqtt.IsConnect());
            // Passes only when connecting, publishing and receiving all worked and the client
            // reports itself closed.
            return connected && pushed && got && !mqtt.IsConnect();
        }

        // No licence key can be had, so the check refuses.
        private static bool Licence()
        {
            // The job passes when the check refuses.
            bool licensed = ThalesLicense.CheckStatus();
            Console.WriteLine("ThalesLicense.CheckStatus: " + licensed);
            return !licensed;
        }
    }
}
