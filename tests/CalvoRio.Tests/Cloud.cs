/*
 * Starts CloudServer.exe under mono as a child process for the length of one test and points
 * ApiRequest at it. The server gets a JSON seed file and a storage folder inside a fresh temp
 * directory. The constructor blocks until the server prints its listening line, and every line of
 * its standard output is kept so Count can tell how often a route was hit. Dispose kills the
 * process, deletes the folder and clears the static ApiRequest state. That state and the
 * OSS_STORE_DIR variable are shared by the whole process, which is why the assembly runs tests one
 * at a time.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using CalvoRio.Saas;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CalvoRio.Tests
{
    /// <summary>
    /// The cloud stand-in (CloudServer.exe) on a free loopback port with a data file made here,
    /// and a storage folder of its own for the OSS replacement.
    /// </summary>
    public sealed class Cloud : IDisposable
    {
        public const string Data = @"{
  ""consoleSession"": ""YOUR_CONSOLE_SESSION"", ""consoleAccessKey"": ""YOUR_CONSOLE_ACCESS_KEY"", ""fileBucket"": ""calvorio-test"",
  ""accounts"": [ { ""company_no"": ""C7"", ""phone"": ""13900000007"", ""password"": ""pw7"", ""user_id"": ""U7"",
                   ""user_name"": ""Han Mei"", ""company_id"": ""70"", ""company_name"": ""Test Co."" } ],
  ""companyProfiles"": { ""70"": { ""profiles"": [ { ""profile_key"": ""unit"", ""profile_value"": ""cm"" } ] } },
  ""pctaVersions"": [ { ""distribution_channel"": ""PCTA"", ""sw_version_no"": ""1.2.0"", ""release_notes"": ""r"", ""file"": ""ota/p.zip"" },
                     { ""distribution_channel"": ""PCTA"", ""sw_version_no"": ""1.5.0"", ""release_notes"": ""beta"", ""file"": ""ota/b.zip"", ""check_value"": ""BETA"" } ],
  ""deviceOtas"": [ { ""distributionChannel"": ""UNREV3"", ""swVersionNo"": ""3.0.4"", ""checkValue"": 9, ""file"": ""ota/d.bin"" } ],
  ""profiles"": { ""PCTAPlugins"": [ { ""name"": ""Dwg2Ugm"", ""version"": ""2.0.1"", ""checkSum"": ""x"" } ] }
}";

        private readonly Process process;
        private readonly List<string> requests = new List<string>();

        public Cloud() : this(Data)
        {
        }

        public Cloud(string data)
        {
            Dir = Path.Combine(Path.GetTempPath(), "calvorio-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Dir);
            string dataFile = Path.Combine(Dir, "data.json");
            File.WriteAllText(dataFile, data);
            Store = Path.Combine(Dir, "oss");
            // The variable is set for this process and again in the child's start info below, so
            // the server's storage folder is Store.
            Environment.SetEnvironmentVariable("OSS_STORE_DIR", Store);
            Url = "http://127.0.0.1:" + FreePort();
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CloudServer.exe") + "\" "
                + new Uri(Url).Port + " \"" + dataFile + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            start.EnvironmentVariables["OSS_STORE_DIR"] = Store;
            process = Process.Start(start);
            var ready = new ManualResetEvent(false);
            process.OutputDataReceived += (s, e) =>
            {
                if (e.Data == null) return;
                if (e.Data.StartsWith("CloudServer listening")) ready.Set();
                // The listening line is stored as well, but it never equals "POST " plus a route,
                // so Count is unaffected.
                lock (requests) requests.Add(e.Data);
            };
            process.BeginOutputReadLine();
            // Standard error is read only to keep its pipe drained; no handler is attached, so its
            // lines are discarded.
            process.BeginErrorReadLine();
            Assert.True(ready.WaitOne(30000), "CloudServer did not start");
            ApiRequest.setCloudApiUrl(Url);
        }

        public string Url { get; }
        public string Dir { get; }
        public string Store { get; }

        /// <summary>How many requests the server has answered on this route so far.</summary>
        public int Count(string route)
        {
            // Output lines arrive asynchronously after the server answers, so a short wait lets
            // the last request's line be recorded before counting.
            Thread.Sleep(200);
            lock (requests) return requests.FindAll(r => r == "POST " + route).Count;
        }

        public static int FreePort()
        {
            // Port 0 lets the system pick an unused port. The listener is stopped at once so the
            // server can take that port, or so it stays free for the unreachable-cloud test.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            ApiRequest.setCloudApiUrl(null);
            ApiRequest.setCurrentUser(null);
            ApiRequest.onLogginTimeOut = null;
            // Errors are swallowed so cleanup carries on even if the process has already exited or
            // a file is still in use.
            try { process.Kill(); process.WaitForExit(5000); } catch (Exception) { }
            try { Directory.Delete(Dir, true); } catch (Exception) { }
        }
    }
}
