// Part of the cloud stand-in: the routes CalvoRio's ApiRequest calls, in the shapes it parses.
using System;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CloudServer
{
    public partial class Server
    {
        [Route("/app/user/login", Auth.Token)]
        private object Login(Request r)
        {
            string companyNo = r.Need("company_no"), phone = r.Need("phone"), password = r.Need("password");
            var account = data.accounts.FirstOrDefault(a => a["company_no"] == companyNo && a["phone"] == phone && a["password"] == password);
            if (account == null)
            {
                throw new CloudError(CodeBadLogin, "账号或密码错误");
            }
            return new
            {
                user_id = account["user_id"],
                user_name = account["user_name"],
                company_id = account["company_id"],
                company_name = account["company_name"],
                sessionid = NewSession(account)
            };
        }

        /// <summary>
        /// The newest PCTA version of the channel above the device's one; versions with a
        /// check_value are offered only to a client sending that value. No newer one: "{}".
        /// </summary>
        [Route("/device/ota/pcta/check", Auth.Token)]
        private object CheckPcta(Request r)
        {
            string current = r.Need("device_sw_version"), channel = r.Need("distribution_channel");
            string checkValue = r.Form["check_value"];
            JObject best = null;
            foreach (JObject v in data.pctaVersions)
            {
                if ((string)v["distribution_channel"] != channel) continue;
                string needs = (string)v["check_value"];
                if (needs != null && needs != checkValue) continue;
                string no = (string)v["sw_version_no"];
                if (CompareVersions(no, current) > 0 && (best == null || CompareVersions(no, (string)best["sw_version_no"]) > 0))
                {
                    best = v;
                }
            }
            if (best == null)
            {
                return new JObject();
            }
            return new
            {
                sw_version_no = (string)best["sw_version_no"],
                release_notes = (string)best["release_notes"],
                download_url = FileUrl((string)best["file"])
            };
        }

        [Route("/app/ota/getOTAInfo", Auth.Session)]
        private object DeviceOta(Request r)
        {
            string channel = (string)JObject.Parse(r.Need("params"))["distributionChannel"];
            var otas = new JArray();
            foreach (JObject ota in data.deviceOtas.Where(o => (string)o["distributionChannel"] == channel))
            {
                var copy = (JObject)ota.DeepClone();
                copy["downloadUrl"] = FileUrl((string)ota["file"]);
                copy.Remove("file");
                otas.Add(copy);
            }
            return new JObject { ["otas"] = otas };
        }

        [Route("/app/company/getProfiles", Auth.Session)]
        private object CompanyProfiles(Request r)
        {
            JObject profile;
            if (r.Session.Account == null || !data.companyProfiles.TryGetValue(r.Session.Account["company_id"], out profile))
            {
                throw new CloudError(CodeNotFound, "没有公司配置");
            }
            return profile;
        }

        /// <summary>Fresh temporary storage keys, valid for an hour.</summary>
        [Route("/storage/aliyun/getAccessToken", Auth.Session)]
        private object AccessToken(Request r)
        {
            return new
            {
                accessKeyId = "STS." + Guid.NewGuid().ToString("N").Substring(0, 16),
                accessKeySecret = Guid.NewGuid().ToString("N"),
                securityToken = Convert.ToBase64String(Guid.NewGuid().ToByteArray()),
                expiration = DateTime.UtcNow.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ")
            };
        }

        [Route("/public/pcta/profiles/updatePCTAPlugin", Auth.Session)]
        private object UpdatePlugin(Request r)
        {
            ConsoleOnly(r);
            string name = r.Need("name"), version = r.Need("version"), checkSum = r.Need("checkSum");
            lock (sync)
            {
                JArray plugins;
                if (!data.profiles.TryGetValue("PCTAPlugins", out plugins))
                {
                    data.profiles["PCTAPlugins"] = plugins = new JArray();
                }
                var plugin = plugins.OfType<JObject>().FirstOrDefault(p => (string)p["name"] == name);
                if (plugin == null)
                {
                    plugins.Add(plugin = new JObject { ["name"] = name });
                }
                plugin["version"] = version;
                plugin["checkSum"] = checkSum;
                return plugins.ToString(Formatting.None);
            }
        }

        [Route("/public/pcta/profiles/findByKey", Auth.Session)]
        private object FindProfile(Request r)
        {
            ConsoleOnly(r);
            string key = r.Need("profileKey");
            lock (sync)
            {
                JArray value;
                if (!data.profiles.TryGetValue(key, out value))
                {
                    throw new CloudError(CodeNotFound, "没有配置:" + key);
                }
                return value.ToString(Formatting.None);
            }
        }

        /// <summary>Download URLs for storage paths (comma separated), in the same order.</summary>
        [Route("/public/history/getFileUrl", Auth.None)]
        private object FileUrls(Request r)
        {
            return string.Join(",", r.Need("fileUrls").Split(',').Select(p => FileUrl(p.Trim())));
        }

        private void ConsoleOnly(Request r)
        {
            if (r.Session.Account != null)
            {
                throw new CloudError("10003", "无权限");
            }
        }

        private string FileUrl(string key)
        {
            return key == null ? null : BaseUrl + "/files/" + string.Join("/", key.Split('/').Select(Uri.EscapeDataString));
        }

        private static int CompareVersions(string a, string b)
        {
            int[] x = Numbers(a), y = Numbers(b);
            for (int i = 0; i < Math.Max(x.Length, y.Length); i++)
            {
                int c = (i < x.Length ? x[i] : 0).CompareTo(i < y.Length ? y[i] : 0);
                if (c != 0) return c;
            }
            return 0;
        }

        private static int[] Numbers(string version)
        {
            return (version ?? "").Split('-')[0].Split('.').Select(p => int.TryParse(p, out int n) ? n : 0).ToArray();
        }
    }
}
