// Part of the cloud stand-in: listener, routing and the reply envelope ApiRequest parses:
// {"result":"success","data":"<json text>"} or {"result":"fail","data":"{\"code\":..,\"msg\":..}"}.
// Routes are methods marked [Route]; another part's routes go in a partial file of their own.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Web;
using Newtonsoft.Json;

namespace CloudServer
{
    public enum Auth
    {
        // No token or session asked.
        None,
        // Signed token (timestamp + MD5 of the sorted values and the console key).
        Token,
        // Signed token and a live user session or the console session.
        Session
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class RouteAttribute : Attribute
    {
        public RouteAttribute(string path, Auth auth)
        {
            Path = path;
            Auth = auth;
        }

        public string Path { get; }
        public Auth Auth { get; }
    }

    /// <summary>A refusal that goes back to the client as {code, msg}.</summary>
    public class CloudError : Exception
    {
        public CloudError(string code, string msg) : base(msg)
        {
            Code = code;
        }

        public string Code { get; }
    }

    public class Request
    {
        public NameValueCollection Form;
        public string Body;
        public Session Session;
        public string BaseUrl;

        public string Need(string name)
        {
            string value = Form[name];
            if (string.IsNullOrEmpty(value))
            {
                throw new CloudError(Server.CodeMissing, "缺少参数:" + name);
            }
            return value;
        }
    }

    public class Session
    {
        public Dictionary<string, string> Account; // null for the console session
        public DateTime LastUse;
    }

    public partial class Server
    {
        public const string CodeBadToken = "10001";
        public const string CodeMissing = "10004";
        public const string CodeBadLogin = "12001";
        public const string CodeSessionExpired = "12005";
        public const string CodeNotFound = "14004";

        private readonly HttpListener listener = new HttpListener();
        private readonly Dictionary<string, KeyValuePair<RouteAttribute, MethodInfo>> routes =
            new Dictionary<string, KeyValuePair<RouteAttribute, MethodInfo>>();
        private readonly Dictionary<string, Session> sessions = new Dictionary<string, Session>();
        private readonly object sync = new object();
        private readonly CloudData data;

        public Server(int port, CloudData data)
        {
            this.data = data;
            BaseUrl = "http://127.0.0.1:" + port;
            listener.Prefixes.Add(BaseUrl + "/");
            foreach (MethodInfo method in GetType().GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
            {
                var route = method.GetCustomAttribute<RouteAttribute>();
                if (route != null)
                {
                    routes[route.Path] = new KeyValuePair<RouteAttribute, MethodInfo>(route, method);
                }
            }
        }

        public string BaseUrl { get; }

        public void Start()
        {
            listener.Start();
        }

        public void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }

        private void Handle(HttpListenerContext context)
        {
            try
            {
                string path = context.Request.Url.AbsolutePath;
                if (context.Request.HttpMethod == "GET" && path.StartsWith("/files/"))
                {
                    ServeFile(context, Uri.UnescapeDataString(path.Substring("/files/".Length)));
                    return;
                }
                KeyValuePair<RouteAttribute, MethodInfo> route;
                if (context.Request.HttpMethod != "POST" || !routes.TryGetValue(path, out route))
                {
                    Reply(context, 404, "text/plain", "no such route: " + path);
                    return;
                }
                string body;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                {
                    body = reader.ReadToEnd();
                }
                var request = new Request { Form = HttpUtility.ParseQueryString(body, Encoding.UTF8), Body = body, BaseUrl = BaseUrl };
                string answer;
                try
                {
                    Check(route.Key.Auth, request);
                    object result = route.Value.Invoke(this, new object[] { request });
                    answer = JsonConvert.SerializeObject(new { result = "success", data = result as string ?? JsonConvert.SerializeObject(result) });
                }
                catch (Exception e) when ((e as TargetInvocationException)?.InnerException is CloudError || e is CloudError)
                {
                    var error = (CloudError)((e as TargetInvocationException)?.InnerException ?? e);
                    answer = JsonConvert.SerializeObject(new { result = "fail", data = JsonConvert.SerializeObject(new { code = error.Code, msg = error.Message }) });
                }
                Console.WriteLine("POST " + path);
                Reply(context, 200, "application/json", answer);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e);
                try { Reply(context, 500, "text/plain", e.Message); } catch (Exception) { }
            }
        }

        private void Check(Auth auth, Request request)
        {
            if (auth == Auth.None)
            {
                return;
            }
            string token = request.Need("token");
            request.Need("timestamp");
            if (token != Sign(request.Form, data.consoleAccessKey))
            {
                throw new CloudError(CodeBadToken, "签名错误");
            }
            if (auth == Auth.Session)
            {
                string id = request.Form["sessionid"];
                lock (sync)
                {
                    Session session = null;
                    if (id == data.consoleSession)
                    {
                        session = new Session();
                    }
                    else if (id == null || !sessions.TryGetValue(id, out session)
                        || (DateTime.UtcNow - session.LastUse).TotalMinutes > data.sessionMinutes)
                    {
                        if (id != null) sessions.Remove(id);
                        throw new CloudError(CodeSessionExpired, "登录超期，请重新登录");
                    }
                    session.LastUse = DateTime.UtcNow;
                    request.Session = session;
                }
            }
        }

        /// <summary>The client's token: the values of every other field in key order, then the key, MD5, lower case.</summary>
        public static string Sign(NameValueCollection form, string key)
        {
            var values = form.AllKeys.Where(k => k != "token").OrderBy(k => k).Select(k => form[k]);
            using (var md5 = MD5.Create())
            {
                byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(string.Concat(values) + key));
                return string.Concat(hash.Select(b => b.ToString("x2")));
            }
        }

        private string NewSession(Dictionary<string, string> account)
        {
            string id = Guid.NewGuid().ToString("N");
            lock (sync)
            {
                sessions[id] = new Session { Account = account, LastUse = DateTime.UtcNow };
            }
            return id;
        }

        private void ServeFile(HttpListenerContext context, string key)
        {
            string store = Environment.GetEnvironmentVariable("OSS_STORE_DIR");
            store = string.IsNullOrEmpty(store) ? Path.Combine(Path.GetTempPath(), "oss-store") : store;
            string path = Path.GetFullPath(Path.Combine(store, data.fileBucket ?? "", key));
            if (key.Split('/').Contains("..") || !File.Exists(path))
            {
                Reply(context, 404, "text/plain", "no such file: " + key);
                return;
            }
            context.Response.StatusCode = 200;
            context.Response.ContentType = "application/octet-stream";
            using (var fs = File.OpenRead(path))
            {
                context.Response.ContentLength64 = fs.Length;
                fs.CopyTo(context.Response.OutputStream);
            }
            context.Response.Close();
        }

        private static void Reply(HttpListenerContext context, int status, string type, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            context.Response.StatusCode = status;
            context.Response.ContentType = type + "; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }
    }
}
