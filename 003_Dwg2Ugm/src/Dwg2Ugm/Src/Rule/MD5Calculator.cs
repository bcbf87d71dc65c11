/*
 * Produces lowercase hexadecimal MD5 digests, either of a string's bytes or of a stream's
 * contents.
 */
using System.Security.Cryptography;
using System.Text;

namespace Dwg2Ugm.Src.Rule
{
    public class MD5Calculator
    {
        /// <summary>
        /// 字符串MD5计算
        /// </summary>
        /// <param name="str4CalcMD5">待计算的字符串</param>
        /// <returns></returns>
        public static string CalcMD5(string str4CalcMD5)
        {
            MD5 md5 = new MD5CryptoServiceProvider();
            // The bytes, and so the hash of any non-ASCII text, depend on what Encoding.Default is
            // on the running system.
            byte[] byteStr = Encoding.Default.GetBytes(str4CalcMD5);

            byte[] bytHash = md5.ComputeHash(byteStr);
            StringBuilder builder = new StringBuilder();
            for (int i = 0; i < bytHash.Length; i++)
            {
                // Two hex digits per byte, giving 32 characters for the 16-byte digest.
                builder.Append(bytHash[i].ToString("x2"));
            }

            string strMD5 = builder.ToString();
            return strMD5;

        }
        /// <summary>
        /// 流MD5计算
        /// </summary>
        /// <param name="inputStream">输入流</param>
        /// <returns></returns>
        public static string CalcMD5(System.IO.Stream inputStream)
        {
            MD5 md5 = new MD5CryptoServiceProvider();

            // Hashes from the stream's current position to its end.
            byte[] bytHash = md5.ComputeHash(inputStream);
            StringBuilder builder = new StringBuilder();
            for (int i = 0; i < bytHash.Length; i++)
            {
                builder.Append(bytHash[i].ToString("x2"));
            }

            string md5CodeFromWebSite = builder.ToString();
            return md5CodeFromWebSite;

        }
    }
}
