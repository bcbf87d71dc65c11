/*
 * Tests UniversalLogGenerator in two ways. AppendContents2LogFile4Share is run from eight threads
 * while another handle keeps the file open, and each call's lines must stay together and appear
 * once. GetKeyLog must not output any key part whole.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Dwg2Ugm.Src.Log;
using Xunit;

namespace Dwg2Ugm.Tests
{
    [Collection("PlugIn")]
    public class UniversalLogGeneratorTests
    {
        private readonly PlugInFixture mFixture;

        public UniversalLogGeneratorTests(PlugInFixture fixture)
        {
            mFixture = fixture;
        }

        [Fact]
        public void AppendContents2LogFile4Share_ThreadsSharingOneFile_EachBlockStaysWhole()
        {
            // The folder does not exist yet; another reader keeps the file open while threads write.
            string logPath = Path.Combine(mFixture.mTemp_FolderPath, "SharedLog", "shared.log");
            // The first call creates the missing folder and file, so the reader below can open it
            // with FileMode.Open.
            UniversalLogGenerator.AppendContents2LogFile4Share(logPath, new List<string> { "first" });
            const int threads = 8, blocks = 40, lines = 5;
            // The reader's share flags let the writers append while it stays open.
            using (FileStream reader = new FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
            {
                // 8 threads × 40 blocks gives 320 calls, each writing 5 lines tagged
                // "thread:block:line".
                Thread[] writers = Enumerable.Range(0, threads).Select(t => new Thread(() =>
                {
                    for (int b = 0; b < blocks; b++)
                    {
                        UniversalLogGenerator.AppendContents2LogFile4Share(logPath,
                            Enumerable.Range(0, lines).Select(l => $"{t}:{b}:{l}").ToList());
                    }
                })).ToArray();
                foreach (Thread w in writers) w.Start();
                foreach (Thread w in writers) w.Join();
            }

            string[] all = File.ReadAllLines(logPath);
            // Each call writes a header line before its lines, so "first" is at index 1 and later
            // blocks start at index 2, every lines + 1 = 6 lines.
            Assert.Equal("first", all[1]);
            var seen = new HashSet<string>();
            for (int i = 2; i < all.Length; i += lines + 1)
            {
                Assert.StartsWith("[", all[i]);
                // The block id is the first content line without its trailing ":line" part, for
                // example "3:17".
                string block = all[i + 1].Substring(0, all[i + 1].LastIndexOf(':'));
                for (int l = 0; l < lines; l++)
                {
                    Assert.Equal($"{block}:{l}", all[i + 1 + l]);
                }
                // Add returns false on a repeat, so no block may appear twice; the count check
                // then needs all 320.
                Assert.True(seen.Add(block));
            }
            Assert.Equal(threads * blocks, seen.Count);
        }

        [Fact]
        public void GetKeyLog_WritesNoKeyWhole()
        {
            string[] key = { "STS.NUxh2bE3kTq9Lm8vR5aW", "7fGhJ2kLmN4pQrS6tUvW8xYz", "CAIS8wF1q6Ft5B2yfSjIr5bkKtbTr" };

            // The three parts are passed as one key array.
            string keyLog = UniversalLogGenerator.GetKeyLog(key);

            foreach (string k in key)
            {
                Assert.DoesNotContain(k, keyLog);
            }
            // A prefix of the first part stays readable after the accessKeyId label.
            Assert.Contains("accessKeyId: STS.", keyLog);
        }
    }
}
