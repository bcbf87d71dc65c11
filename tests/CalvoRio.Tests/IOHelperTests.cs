/*
 * Exercises IOHelper's zipping, cleaning, reading and copying helpers, and UserInfoHelper's
 * saved-login reader, on temporary folders made by JobTests.TempDir. Archive contents are checked
 * through JobTests.EntryNames. Each test builds its own files, calls a helper and then inspects
 * the result on disk. The zip and login tests delete their folder at the end, while the cleaning
 * test removes its folder through CleanDirectory itself.
 */
using System.Collections.Generic;
using System.IO;
using CalvoRio.Model;
using Xunit;

namespace CalvoRio.Tests
{
    /// <summary>Zip entry names, cleaning around occupied files, and the saved login's error paths.</summary>
    public class IOHelperTests
    {
        [Fact]
        public void Zip_entry_names_start_at_each_input_or_at_the_static_root()
        {
            string dir = JobTests.TempDir(), scan = Path.Combine(dir, "scan");
            IOHelper.CreateDirectory(Path.Combine(scan, "sub"));
            File.WriteAllText(Path.Combine(scan, "sub", "b.txt"), "b");
            File.WriteAllText(Path.Combine(dir, "c.txt"), "c");
            string zip = Path.Combine(dir, "a.zip");
            // The list mixes a folder, a file, a path that does not exist and a null, and the call
            // still returns true. Only the two existing inputs appear, each named from its own
            // parent: the folder keeps its "scan/" prefix and the file sits at the root.
            Assert.True(IOHelper.zipFiles(new[] { scan, Path.Combine(dir, "c.txt"), Path.Combine(dir, "none"), null }, zip));
            Assert.Equal(new[] { "c.txt", "scan/sub/b.txt" }, JobTests.EntryNames(zip));
            // With scan as the third argument, names are taken from scan's parent instead, so
            // zipping only "sub" still yields "scan/sub/b.txt". The same zip path is rewritten,
            // leaving just that one entry.
            Assert.True(IOHelper.zipFiles(new[] { Path.Combine(scan, "sub") }, zip, scan));
            Assert.Equal(new[] { "scan/sub/b.txt" }, JobTests.EntryNames(zip));

            string custom = Path.Combine(dir, "custom.zip");
            var files = new List<string> { Path.Combine(dir, "c.txt"), Path.Combine(scan, "sub", "b.txt") };
            // CompressFileCustom pairs each file with the entry name at the same index.
            Assert.True(IOHelper.CompressFileCustom(files, new List<string> { "12345_Scan/c.txt", "12345_Scan/x/b.txt" }, custom));
            Assert.Equal(new[] { "12345_Scan/c.txt", "12345_Scan/x/b.txt" }, JobTests.EntryNames(custom));
            // With fewer names than files the call returns false, yet the archive is still
            // rewritten with the one paired entry.
            Assert.False(IOHelper.CompressFileCustom(files, new List<string> { "only.txt" }, custom));
            Assert.Equal(new[] { "only.txt" }, JobTests.EntryNames(custom));
            IOHelper.DeleteDirectory(dir);
        }

        [Fact]
        public void Clean_keeps_occupied_files_and_the_top_folder_when_asked()
        {
            string dir = JobTests.TempDir();
            IOHelper.CreateDirectory(Path.Combine(dir, "sub", "deep"));
            File.WriteAllText(Path.Combine(dir, "sub", "deep", "x.txt"), "x");
            File.WriteAllText(Path.Combine(dir, "free.txt"), "f");
            string held = Path.Combine(dir, "held.txt");
            File.WriteAllText(held, "h");
            // free.txt is made read-only, so the clean below must remove read-only files too.
            File.SetAttributes(Path.Combine(dir, "free.txt"), FileAttributes.ReadOnly);
            // Opening held.txt with FileShare.None locks it while CleanDirectory runs with false.
            // The locked file survives; the read-only file and the nested folders go, and dir
            // itself stays.
            using (File.Open(held, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
            {
                Assert.True(IOHelper.IsFileOccupied(held));
                IOHelper.CleanDirectory(dir, false);
            }
            Assert.Equal(new[] { held }, Directory.GetFileSystemEntries(dir));
            // A file that does not exist also counts as occupied.
            Assert.True(IOHelper.IsFileOccupied(Path.Combine(dir, "none.txt")));
            // With the default argument, and the lock released, the folder itself is removed.
            IOHelper.CleanDirectory(dir);
            Assert.False(Directory.Exists(dir));
        }

        [Fact]
        public void Unreadable_or_absent_saved_login_reads_as_none()
        {
            string dir = JobTests.TempDir();
            // Both without a config folder and with a user.json that isn't valid JSON,
            // getLastUserInfo returns null.
            Assert.Null(UserInfoHelper.getLastUserInfo(dir));
            Directory.CreateDirectory(Path.Combine(dir, "config"));
            File.WriteAllText(Path.Combine(dir, "config", "user.json"), "{not json");
            Assert.Null(UserInfoHelper.getLastUserInfo(dir));
            // Reading, base64-reading and copying a missing file yield null, null and false.
            Assert.Null(IOHelper.readFile(Path.Combine(dir, "none.txt")));
            Assert.Null(IOHelper.ReadFileViaBase64Str(Path.Combine(dir, "none.txt")));
            Assert.False(IOHelper.CopyFileByPath(Path.Combine(dir, "none.txt"), Path.Combine(dir, "c.txt")));
            IOHelper.DeleteDirectory(dir);
        }

        [Fact]
        public void Special_characters_are_told_apart_from_plain_path_parts()
        {
            // Slashes, backslashes, a drive colon and dots count as plain; a space or non-ASCII
            // letters count as special.
            Assert.False(IOHelper.ContainsSpecialCharacters("/data/scan/result.zip"));
            Assert.False(IOHelper.ContainsSpecialCharacters(@"D:\scan\result.zip"));
            Assert.True(IOHelper.ContainsSpecialCharacters("/data/scan 1/result.zip"));
            Assert.True(IOHelper.ContainsSpecialCharacters("/data/扫描/result.zip"));
        }
    }
}
