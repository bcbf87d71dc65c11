// Part of the cloud stand-in: the accounts, OTA versions, profiles and file bucket it answers
// from, read from the JSON data file given on the command line.
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CloudServer
{
    public class CloudData
    {
        public string consoleSession;
        public string consoleAccessKey;
        public int sessionMinutes = 120;
        // Bucket under OSS_STORE_DIR whose objects /files/<key> serves (download URLs).
        public string fileBucket;
        public List<Dictionary<string, string>> accounts = new List<Dictionary<string, string>>();
        public Dictionary<string, JObject> companyProfiles = new Dictionary<string, JObject>();
        public List<JObject> pctaVersions = new List<JObject>();
        public List<JObject> deviceOtas = new List<JObject>();
        public Dictionary<string, JArray> profiles = new Dictionary<string, JArray>();

        public static CloudData Load(string path)
        {
            return JsonConvert.DeserializeObject<CloudData>(File.ReadAllText(path));
        }
    }
}
