// Part of the cloud stand-in: the routes 003 Dwg2Ugm calls. Trans/Aly.cs fetches temporary storage keys from
// /sts/getAliyunKey (form: appId, deviceId, params, timestamp, token = MD5 of appId + deviceId + params + timestamp +
// the app's secret); Trans/MingDao.cs posts task states as JSON to the workflow platform's /api/update* routes.
// The apps and their secrets are read from dwg2ugm-apps.json beside the exe ({"<appId>": "<secret>"}).
// Every state a task is given is kept while the server runs and printed as "STATE <route> <id> <state>".
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CloudServer
{
    public partial class Server
    {
        private Dictionary<string, string> dwg2UgmApps;
        private readonly Dictionary<string, string> taskStates = new Dictionary<string, string>();

        /// <summary>Keys for a signed request of a known app, whose timestamp is at most ten minutes off.</summary>
        [Route("/sts/getAliyunKey", Auth.None)]
        private object AliyunKey(Request r)
        {
            string appId = r.Need("appId"), deviceId = r.Need("deviceId"), timestamp = r.Need("timestamp"), token = r.Need("token");
            string secret;
            if (!Dwg2UgmApps().TryGetValue(appId, out secret))
            {
                throw new CloudError(CodeBadToken, "未知应用:" + appId);
            }
            using (var md5 = MD5.Create())
            {
                byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(appId + deviceId + (r.Form["params"] ?? "") + timestamp + secret));
                if (token != string.Concat(hash.Select(b => b.ToString("x2"))))
                {
                    throw new CloudError(CodeBadToken, "签名错误");
                }
            }
            long ms;
            if (!long.TryParse(timestamp, out ms)
                || Math.Abs((DateTime.UtcNow - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds - ms) > 600000)
            {
                throw new CloudError(CodeBadToken, "时间戳过期");
            }
            return AccessToken(r);
        }

        [Route("/api/updateDrawingRecogTaskState", Auth.None)]
        private object DrawingRecogTaskState(Request r)
        {
            JObject body = JsonBody(r, "taskid");
            return SetState("updateDrawingRecogTaskState", (string)body["taskid"], "recognized " + (string)body["ugm"]);
        }

        [Route("/api/updateProjectDrawingState", Auth.None)]
        private object ProjectDrawingState(Request r)
        {
            JObject body = JsonBody(r, "projectDrawingRowId", "tangentSign");
            string sign = (string)body["tangentSign"];
            if (sign != "tangent" && sign != "notTangent")
            {
                throw new ArgumentException("tangentSign: " + sign);
            }
            return SetState("updateProjectDrawingState", (string)body["projectDrawingRowId"], sign);
        }

        [Route("/api/updateDrawingROIState", Auth.None)]
        private object DrawingRoiState(Request r)
        {
            JObject body = JsonBody(r, "taskid", "drawingType");
            return SetState("updateDrawingROIState", (string)body["taskid"], "roi " + (string)body["drawingType"]);
        }

        [Route("/api/updateDrawingNotROIState", Auth.None)]
        private object DrawingNotRoiState(Request r)
        {
            JObject body = JsonBody(r, "taskid");
            return SetState("updateDrawingNotROIState", (string)body["taskid"], "whole");
        }

        // A body that is not a JSON object or lacks a field fails the request (status 500: not a success).
        private static JObject JsonBody(Request r, params string[] fields)
        {
            JObject body = JObject.Parse(r.Body);
            foreach (string field in fields)
            {
                if (string.IsNullOrEmpty((string)body[field]))
                {
                    throw new ArgumentException("missing " + field);
                }
            }
            return body;
        }

        private object SetState(string route, string id, string state)
        {
            lock (sync)
            {
                string old;
                taskStates.TryGetValue(route + " " + id, out old);
                taskStates[route + " " + id] = state;
                Console.WriteLine($"STATE {route} {id} {state}");
                return new { id, state, previous = old };
            }
        }

        private Dictionary<string, string> Dwg2UgmApps()
        {
            lock (sync)
            {
                if (dwg2UgmApps == null)
                {
                    string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dwg2ugm-apps.json");
                    dwg2UgmApps = File.Exists(path)
                        ? JsonConvert.DeserializeObject<Dictionary<string, string>>(File.ReadAllText(path))
                        : new Dictionary<string, string>();
                }
                return dwg2UgmApps;
            }
        }
    }
}
