/*
 * Converts a text file to a GZip file and back, holding the whole text in memory as a string on
 * the way.
 */
using System.IO;
using System.IO.Compression;

namespace Dwg2Ugm.Src.OperateUgm
{
    public class Compressor
    {
        public static void CompressGZip(string ori_FilePath,string gZip_FilePath)
        {
            var output_JStr = File.ReadAllText(ori_FilePath);
            // FileMode.Create overwrites any existing file at the target path.
            using (FileStream fs = new FileStream(gZip_FilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite))
            {
                using (GZipStream gs = new GZipStream(fs, CompressionMode.Compress))
                {
                    StreamWriter writer = new StreamWriter(gs);
                    writer.Write(output_JStr);
                    // Closing the writer flushes its buffer and closes the GZip stream, which
                    // writes the GZip trailer before the file itself is closed.
                    writer.Close();
                }
            }
        }

        public static void DecompressGZip(string gZip_FilePath, string result_FilePath)
        {
            string output_JStr = "";
            using (FileStream fs = new FileStream(gZip_FilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                using (GZipStream gs = new GZipStream(fs, CompressionMode.Decompress))
                {
                    StreamReader reader = new StreamReader(gs);
                     output_JStr=reader.ReadToEnd();
                    reader.Close();
                }
            }
            // The text is written out only after both streams have been closed.
            File.WriteAllText(result_FilePath, output_JStr);
        }
    }
}
