/*
 * Keeps the last signed-in UserInfo as JSON in config/user.json, under the given working directory
 * or else the process's current directory. saveUserInfo overwrites the file, getLastUserInfo reads
 * it back, and logout deletes it. All three build the path with getUserConfigFilePath, so they
 * touch the same file only when given the same workingHome.
 */
using Newtonsoft.Json;
using System;
using System.IO;
using CalvoRio.Logging;

namespace CalvoRio.Model
{
    public class UserInfoHelper
    {
        private static readonly string USER_PATH = "config/user.json";

        public static void saveUserInfo(UserInfo user, string workingHome = null)
        {
            // Passing false truncates any existing file instead of appending, so only the latest
            // user is kept. The config folder must already exist.
            using (StreamWriter sw = new StreamWriter(getUserConfigFilePath(workingHome), false))
            {
                sw.Write(JsonConvert.SerializeObject(user));
                sw.Close();
            }
        }

        public static UserInfo getLastUserInfo(string workingHome = null)
        {
            try
            {
                string path = getUserConfigFilePath(workingHome);
                // A missing file is not an error; the method falls through and returns null.
                if (File.Exists(path))
                {
                    String json = IOHelper.readFile(path);
                    return JsonConvert.DeserializeObject<UserInfo>(json);
                }
            }
            catch (Exception e)
            {
                // Read or parse failures are logged and also end in null, so callers get a single
                // "no saved user" result.
                OutLog.warn("[UserInfoHelper][getLastUserInfo] error:" + e.Message);
            }
            return null;

        }

        private static string getUserConfigFilePath(string workingHome = null)
        {
            string currentDir = string.Empty;
            if (workingHome != null)
            {
                currentDir = workingHome + "/" + UserInfoHelper.USER_PATH;
            }
            else
            {
                currentDir = System.Environment.CurrentDirectory + "/" + UserInfoHelper.USER_PATH;
            }

            return currentDir;
        }

        public static void logout(string workingHome = null)
        {
            string path = getUserConfigFilePath(workingHome);
            if (File.Exists(path))
            {
                File.Delete(path);
            }
        }
    }
}
