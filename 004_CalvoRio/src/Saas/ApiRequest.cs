/*
 * Calls the cloud HTTP API and turns its replies into values for the rest of the program. Most
 * calls build a parameter dictionary and hand it to doPost. doPost adds a timestamp, the current
 * session id and the content language, then signs the set with an MD5 token over the sorted values
 * plus the access key. It posts the set as a form and unwraps the JSON envelope in parseResponse.
 * doPost2 posts its parameters without adding or signing anything. The user, base URL and language
 * set by the static setters are shared by all requests. Server errors surface as
 * FromServerException; other failures are logged and replaced by a generic exception.
 */
using Aliyun.OSS.Common.Communication;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.Security;
using CalvoRio.Aliyun.Auth;
using CalvoRio.Logging;
using CalvoRio.Model;

namespace CalvoRio.Saas
{
    public class ApiRequest
    {
        /// <summary>
        /// Fixed session id that getAccessToken, updatePCTAPlugin and findByKey send in place of a
        /// user session.
        /// </summary>
        public static readonly string CONSOLE_SESSION_FOR_SERVER = "YOUR_CONSOLE_SESSION";

        private static readonly string DES_KEY = "YOUR_KEY";
        /// <summary>
        /// Appended as the secret in every token that doPost builds.
        /// </summary>
        public static readonly string CONSOLE_ACCESS_KEY = "YOUR_CONSOLE_ACCESS_KEY";

        public delegate void OnLogginTimeOutDel();
        /// <summary>
        /// parseResponse invokes this when the server returns error code "12005", just before it
        /// throws. While it is null, no callback runs.
        /// </summary>
        public static OnLogginTimeOutDel onLogginTimeOut;
        /// <summary>
        /// Once set, it supplies the sessionid parameter for signed requests unless the caller
        /// already gave one. While it is null, no session is added.
        /// </summary>
        private static UserInfo currentUser = null;
        private static String cloudApiUrl = null;
        private static String contentLanguage = null;

        /// <summary>
        /// Maps "zh-CHS" to "zh-CN" and stores any other value unchanged. Storing null stops the
        /// Content-Language parameter from being sent.
        /// </summary>
        public static void setContentLanguage(string _contentLanguage)
        {
            if ("zh-CHS".Equals(_contentLanguage))
            {
                contentLanguage = "zh-CN";
                return;
            }
            contentLanguage = _contentLanguage;
        }

        public static void setCurrentUser(UserInfo _user)
        {
            currentUser = _user;
        }

        public static void setCloudApiUrl(string url)
        {
            cloudApiUrl = url;
        }

        /// <summary>
        /// A value set by setCloudApiUrl wins over the CloudApiUrl app setting, and null and empty
        /// both count as unset. If neither is usable it throws, so every request that needs a base
        /// URL fails until one is given.
        /// </summary>
        public static string getCloudApiUrl()
        {
            String url = ConfigurationManager.AppSettings["CloudApiUrl"];
            if (cloudApiUrl != null && (!cloudApiUrl.Equals("")))
            {
                return cloudApiUrl;
            }
            if (url != null && (!url.Equals("")))
            {
                return url;
            }
            throw new Exception("CloudApiUrl not assigned");
        }

        /// <summary>
        /// Milliseconds since the Unix epoch in UTC, rounded, as a decimal string. For example, one
        /// second past the epoch gives "1000".
        /// </summary>
        public static string getTimestamp()
        {
            DateTime UNIX_Time = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

            long timestamp = (long)Math.Round((DateTime.UtcNow - UNIX_Time).TotalMilliseconds, MidpointRounding.AwayFromZero);
            return timestamp.ToString();

        }
        /// <summary>
        /// DES in ECB mode with PKCS7 padding, keyed by the UTF-8 bytes of DES_KEY, which must come
        /// to exactly 8 bytes or setting Key throws. The output is Base64. For example, a 5-byte
        /// input pads to one 8-byte block and gives 12 Base64 characters.
        /// </summary>
        public static string DesEncrypt(string plainData)
        {
            using (DESCryptoServiceProvider DES = new DESCryptoServiceProvider())
            {
                byte[] bytes = Encoding.UTF8.GetBytes(plainData);

                DES.Key = Encoding.UTF8.GetBytes(DES_KEY);

                DES.IV = Encoding.UTF8.GetBytes(DES_KEY);

                //加密模式
                DES.Padding = PaddingMode.PKCS7; //可不写,默认PKCS7

                DES.Mode = CipherMode.ECB;

                MemoryStream ms = new MemoryStream();
                string getvalue = "";

                using (CryptoStream dse = new CryptoStream(ms, DES.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    dse.Write(bytes, 0, bytes.Length);
                    dse.FlushFinalBlock();
                    dse.Close();
                }
                getvalue = Convert.ToBase64String(ms.ToArray());
                ms.Close();

                return getvalue;
            }
        }

        /// <summary>
        /// FormsAuthentication returns the MD5 digest as uppercase hex, and buildToken lowercases
        /// it.
        /// </summary>
        public static string Md5Encrypt(string plainData)
        {
            return FormsAuthentication.HashPasswordForStoringInConfigFile(plainData, "MD5");
        }

        /// <summary>
        /// Orders the parameters by key with the default string comparer, joins only their values
        /// in that order, appends the secret, and returns the lowercase MD5 hex. For example,
        /// {b:"2", a:"1"} with secret "s" hashes "12s". Keys never enter the hash, and a null value
        /// adds nothing.
        /// </summary>
        public static string buildToken(Dictionary<string, string> dicParams, string secret)

        {
            var dicSorted = from entry in dicParams orderby entry.Key ascending select entry;
            var dic = dicSorted.ToDictionary(o => o.Key, p => p.Value);

            string sortedParamString = string.Empty;
            foreach (var item in dic)
            {
                sortedParamString = sortedParamString + item.Value;
            }

            sortedParamString = sortedParamString + secret;

            return Md5Encrypt(sortedParamString).ToLower();
        }

        private static List<KeyValuePair<string, string>> wrapperHttpParameters(Dictionary<string, string> dicParams)

        {
            // Adds entries to the caller's dictionary in place. Add throws if timestamp or token
            // is already present, so a dictionary used in one doPost cannot be passed to another.
            // doPost reports that throw as its generic error.
            dicParams.Add("timestamp", getTimestamp());

            // A sessionid supplied by the caller, such as the fixed server session, takes
            // precedence over the current user's.
            if (currentUser != null && (!dicParams.ContainsKey("sessionid")))
            {
                dicParams.Add("sessionid", currentUser.sessionId);
            }

            if (contentLanguage != null && (!dicParams.ContainsKey("Content-Language")))
            {
                dicParams.Add("Content-Language", contentLanguage);
            }

            //生成token 并加入dicParams
            string token = buildToken(dicParams, CONSOLE_ACCESS_KEY);

            // The token covers every parameter added so far, including timestamp, session and
            // language, but not the token itself.
            dicParams.Add("token", token);

            List<KeyValuePair<string, string>> lstParams = new List<KeyValuePair<string, string>>();
            foreach (var item in dicParams)
            {
                lstParams.Add(new KeyValuePair<string, string>(item.Key, item.Value));
            }

            return lstParams;
        }

        /// <summary>
        /// Expects a JSON envelope with result and data fields. On "success" it returns data as the
        /// payload string. Otherwise it parses data as an error object and throws
        /// FromServerException carrying its msg.
        /// </summary>
        private static string parseResponse(string response)
        {

            HttpResponse httpResponse = JsonConvert.DeserializeObject<HttpResponse>(response);
            if (httpResponse.result.Equals("success"))
            {
                return httpResponse.data;
            }
            else
            {

                HttpErrorResponse httpErrorResponse = JsonConvert.DeserializeObject<HttpErrorResponse>(httpResponse.data);
                // The callback fires only when msg is non-null, the code is "12005" and a callback
                // is registered. In every other case the server's msg is thrown as is.
                if ((httpErrorResponse.msg != null)
                    && ("12005".Equals(httpErrorResponse.code))
                    && (onLogginTimeOut != null))
                {
                    onLogginTimeOut();
                    throw new FromServerException("登录超期");
                }
                throw new FromServerException(httpErrorResponse.msg);
            }
        }

        /// <summary>
        /// isAsync only chooses between blocking on PostAsync with .Result and calling PostSync, so
        /// both wait for the reply. timeout is in seconds, with 0 meaning the HttpClient default,
        /// and only the sync path uses it. A FromServerException is rethrown as a new one with the
        /// same message. Any other failure is logged and replaced by a generic exception with a
        /// fixed message.
        /// </summary>
        public static string doPost(String url, Dictionary<string, string> dicParams, bool isAsync = false, int timeout = 0)
        {
            try
            {
                List<KeyValuePair<string, string>> lstParams = wrapperHttpParameters(dicParams);

                //doPost
                string response = string.Empty;
                if (isAsync)
                {
                    response = PostAsync(url, lstParams).Result;
                }
                else
                {
                    response = PostSync(url, lstParams, null, timeout);
                }

                if (response == null)
                {

                    throw new Exception(string.Format("Http response is null"));

                }
                return parseResponse(response);
            }
            catch (FromServerException e)
            {
                throw new FromServerException(e.Message);
            }
            catch (Exception e)
            {
                OutLog.info("[CloudService][Http][doPost] ERROR {");
                {
                    OutLog.info(String.Format("Http url: {0}", getCloudApiUrl() + url));
                    OutLog.info("Http Params:");
                    // The dictionary has usually been through wrapperHttpParameters by now, so
                    // timestamp and token are listed too. Values for password and sessionid are
                    // masked.
                    foreach (var item in dicParams)
                    {
                        OutLog.info(String.Format("key：{0},value：{1}", item.Key, ("password".Equals(item.Key) || "sessionid".Equals(item.Key)) ? "******" : item.Value));
                    }
                    OutLog.info(String.Format("Http error: {0}", e.Message));
                    OutLog.info(String.Format("Error details: {0}", e.StackTrace));
                }
                OutLog.info("} [CloudService][Http][doPost] ERROR ");

                throw new Exception("网络连接出错，请重试");
            }


        }

        /// <summary>
        /// A url starting with "http" is used as is; any other url is appended to getCloudApiUrl.
        /// getCloudApiUrl runs first either way, so even an absolute url needs a base URL to be
        /// configured.
        /// </summary>
        public static string PostSync(string url, List<KeyValuePair<string, string>> lstParams, Dictionary<string, string> header = null, int timeout = 0)
        {
            string fullUrl = getCloudApiUrl() + url;
            if (url.StartsWith("http"))
            {
                fullUrl = url;
            }

            // Cookies are turned off, so nothing carries over between requests; the session
            // travels in the form parameters.
            var handler = new HttpClientHandler
            {
                UseCookies = false
            };
            
            var httpClient = new HttpClient(handler);

            if (timeout > 0)
            {
                httpClient.Timeout = TimeSpan.FromSeconds(timeout);
            }

            HttpContent httpContent = new FormUrlEncodedContent(lstParams);

            // Supplied headers replace the client's defaults. With null, no headers are added.
            if (header != null)
            {
                httpClient.DefaultRequestHeaders.Clear();
                foreach (var item in header)
                {
                    httpClient.DefaultRequestHeaders.Add(item.Key, item.Value);
                }
            }

            // Do the actual request and await the response
            var httpResponse = httpClient.PostAsync(fullUrl, httpContent).Result;

            // If the response contains content we want to read it!
            httpResponse.EnsureSuccessStatusCode();

            // A non-success status has already thrown, so only bodies of 2xx replies are returned,
            // without parseResponse.
            return httpResponse.Content.ReadAsStringAsync().Result;
        }

        /// <summary>
        /// Uses the same URL and header rules as the form overload, but sends bodyParam as a UTF-8
        /// JSON body and asks for JSON in Accept. It takes no timeout and returns the raw reply.
        /// </summary>
        public static string PostSync(string url, string bodyParam, Dictionary<string, string> header = null)
        {
            string fullUrl = getCloudApiUrl() + url;
            if (url.StartsWith("http"))
            {
                fullUrl = url;
            }
            OutLog.info("CloudRequest][PostSync] fullUrl:" + fullUrl);

            var handler = new HttpClientHandler { UseCookies = false };

            var httpClient = new HttpClient(handler);

            HttpContent httpContent = new StringContent(bodyParam, Encoding.UTF8, "application/json");

            if (header != null)
            {
                httpClient.DefaultRequestHeaders.Clear();
                foreach (var item in header)
                {
                    httpClient.DefaultRequestHeaders.Add(item.Key, item.Value);
                }
            }
            httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

            // Do the actual request and await the response
            var httpResponse = httpClient.PostAsync(fullUrl, httpContent).Result;
            // If the response contains content we want to read it!
            httpResponse.EnsureSuccessStatusCode();
            return httpResponse.Content.ReadAsStringAsync().Result;
        }

        /// <summary>
        /// Awaiting form-post counterpart of PostSync, with no timeout. doPost blocks on it when
        /// isAsync is true.
        /// </summary>
        public static async System.Threading.Tasks.Task<string> PostAsync(string url, List<KeyValuePair<string, string>> lstParams, Dictionary<string, string> header = null)
        {
            string fullUrl = getCloudApiUrl() + url;
            if (url.StartsWith("http"))
            {
                fullUrl = url;
            }
            var handler = new HttpClientHandler { UseCookies = false };
            var httpClient = new HttpClient(handler);
            HttpContent httpContent = new FormUrlEncodedContent(lstParams);

            if (header != null)
            {
                httpClient.DefaultRequestHeaders.Clear();
                foreach (var item in header)
                {
                    httpClient.DefaultRequestHeaders.Add(item.Key, item.Value);
                }
            }

            // Do the actual request and await the response
            var httpResponse = await httpClient.PostAsync(fullUrl, httpContent);

            // If the response contains content we want to read it!
            httpResponse.EnsureSuccessStatusCode();

            return await httpResponse.Content.ReadAsStringAsync();
        }

        /// <summary>
        /// Awaiting counterpart of the JSON PostSync, following the same URL, header and Accept
        /// rules.
        /// </summary>
        public static async System.Threading.Tasks.Task<string> PostAsync(string url, string bodyParam, Dictionary<string, string> header = null)
        {
            string fullUrl = getCloudApiUrl() + url;
            if (url.StartsWith("http"))
            {
                fullUrl = url;
            }
            var handler = new HttpClientHandler { UseCookies = false };
            var httpClient = new HttpClient(handler);

            HttpContent httpContent = new StringContent(bodyParam, Encoding.UTF8, "application/json");

            if (header != null)
            {
                httpClient.DefaultRequestHeaders.Clear();
                foreach (var item in header)
                {
                    httpClient.DefaultRequestHeaders.Add(item.Key, item.Value);
                }
            }
            httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

            // Do the actual request and await the response
            var httpResponse = await httpClient.PostAsync(fullUrl, httpContent);

            // If the response contains content we want to read it!
            httpResponse.EnsureSuccessStatusCode();

            return await httpResponse.Content.ReadAsStringAsync();
        }

        /// <summary>
        /// Sends the Version, DistributionChannel and versionCode app settings to the OTA check
        /// endpoint. check_value is added only when versionCode differs from the "BBBBBBBBBB"
        /// literal. Any failure is logged and returned as null.
        /// </summary>
        public static OTACheckReturn checkOTA()
        {
            try
            {
                string result = string.Empty;

                string requestAPI = "/device/ota/pcta/check";
                OutLog.info("[checkOTA] url：" + requestAPI);

                Dictionary<string, string> dicParams = new Dictionary<string, string>();
                dicParams.Add("device_sw_version", ConfigurationManager.AppSettings["Version"]);

                dicParams.Add("distribution_channel", ConfigurationManager.AppSettings["DistributionChannel"]);

                string checkValue = ConfigurationManager.AppSettings["versionCode"];
                if (!("BBBBBBBBBB".Equals(checkValue)))
                {
                    dicParams.Add("check_value", checkValue);
                }
                OutLog.info("[checkOTA]device_sw_version:" + ConfigurationManager.AppSettings["Version"]);
                OutLog.info("[checkOTA]distribution_channel:" + ConfigurationManager.AppSettings["DistributionChannel"]);
                OutLog.info("[checkOTA]checkValue:" + checkValue);
                result = doPost(requestAPI, dicParams);

                OutLog.info("[checkOTA] response：" + result);

                OTACheckReturn otaCheckReturn = JsonConvert.DeserializeObject<OTACheckReturn>(result);

                return otaCheckReturn;

            }
            catch (FromServerException e)
            {
                OutLog.info("[checkOTA] server error:" + e.Message);
                return null;
            }
            catch (Exception e)
            {
                OutLog.info("[checkOTA] error:" + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Sends the credentials with is_remember "1" and the account as phone. It builds a
        /// UserInfo from the returned user, company and session fields, and takes the account and
        /// company number from the arguments. It never throws: a failure comes back as result false
        /// with errorMsg set. The result is not passed to setCurrentUser here, so later signed
        /// requests carry its session only after a caller does that.
        /// </summary>
        public static CloudResult<UserInfo> login(string company_no, string password, string account)
        {
            CloudResult<UserInfo> cloudResult = new CloudResult<UserInfo>();
            try
            {
                string result = string.Empty;

                string requestAPI = "/app/user/login";

                OutLog.info("[login] url：" + requestAPI);

                Dictionary<string, string> dicParams = new Dictionary<string, string>();
                dicParams.Add("company_no", company_no);
                dicParams.Add("password", password);
                dicParams.Add("is_remember", "1");
                dicParams.Add("phone", account);
                result = doPost(requestAPI, dicParams);

                OutLog.info("[login] response received");

                UserInfo userInfo = new UserInfo();
                userInfo.account = account;
                userInfo.companyNo = company_no;
                try
                {
                    // Value<string> gives null for a missing key, so absent fields become null.
                    // Only data that is not a JSON object reaches the format-error branch.
                    Newtonsoft.Json.Linq.JObject jsonObj = Newtonsoft.Json.Linq.JObject.Parse(result);
                    userInfo.userId = jsonObj.Value<string>("user_id");
                    userInfo.userName = jsonObj.Value<string>("user_name");
                    userInfo.companyId = jsonObj.Value<string>("company_id");
                    userInfo.companyName = jsonObj.Value<string>("company_name");
                    userInfo.sessionId = jsonObj.Value<string>("sessionid");
                }
                catch (Exception)
                {
                    OutLog.warn("[login] Format error");
                    cloudResult.result = false;
                    cloudResult.errorMsg = "返回数据不符合要求！";
                    return cloudResult;
                }
                cloudResult.result = true;
                cloudResult.data = userInfo;
                return cloudResult;
            }
            catch (FromServerException e)
            {
                OutLog.warn("[login] server error:" + e.Message);
                cloudResult.result = false;
                cloudResult.errorMsg = e.Message;
                return cloudResult;
            }
            catch (Exception e)
            {
                OutLog.warn("[login] error:" + e.Message);
                cloudResult.result = false;
                cloudResult.errorMsg = e.Message;
                return cloudResult;
            }
        }

        /// <summary>
        /// Prefixes cloudUrl to the path and signs with the fixed server session. If cloudUrl is
        /// null, the path stays relative and getCloudApiUrl supplies the base. Exceptions reach the
        /// caller, unlike in the other wrappers.
        /// </summary>
        public static AliYunKeys getAccessToken(string cloudUrl = null)
        {
            string requestAPI = cloudUrl + "/storage/aliyun/getAccessToken";

            Dictionary<string, string> dicParams = new Dictionary<string, string>();
            dicParams.Add("sessionid", CONSOLE_SESSION_FOR_SERVER);

            string result = doPost(requestAPI, dicParams);
            AliYunKeys info = JsonConvert.DeserializeObject<AliYunKeys>(result);

            return info;
        }

        /// <summary>
        /// Sends params as the JSON string {"distributionChannel":"UNREV3"} plus an empty appId,
        /// then maps the reply's otas array to DeviceOTAInfo.
        /// </summary>
        public static List<DeviceOTAInfo> CheckDeviceOTA()
        {
            try
            {
                string requestAPI = "/app/ota/getOTAInfo";
                Dictionary<string, string> dicParams = new Dictionary<string, string>();
                Dictionary<string, string> dicParams1 = new Dictionary<string, string>();
                dicParams1.Add("distributionChannel", "UNREV3");
                dicParams.Add("params", JsonConvert.SerializeObject(dicParams1));
                dicParams.Add("appId", "");
                string result = doPost(requestAPI, dicParams);

                Console.WriteLine(result);

                // If the reply has no otas array, ToString throws, and the catch below turns that
                // into null.
                var trains = Newtonsoft.Json.Linq.JObject.Parse(result).Value<Newtonsoft.Json.Linq.JArray>("otas").ToString();

                return JsonConvert.DeserializeObject<List<DeviceOTAInfo>>(trains);
            }
            catch (FromServerException e)
            {
                OutLog.info("[CheckDeviceOTA] server error:" + e.Message);
                return null;
            }
            catch (Exception e)
            {
                OutLog.info("[CheckDeviceOTA] error:" + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Sends only the parameters that doPost adds itself. Errors are logged and rethrown.
        /// </summary>
        public static Newtonsoft.Json.Linq.JObject getCompanyProfile()
        {
            try
            {
                string requestAPI = "/app/company/getProfiles";
                Dictionary<string, string> dicParams = new Dictionary<string, string>();
                Dictionary<string, string> dicParams1 = new Dictionary<string, string>();
                string result = doPost(requestAPI, dicParams);
                Console.WriteLine("[getProfiles]:" + result);

                return Newtonsoft.Json.Linq.JObject.Parse(result);
            }
            catch (FromServerException e)
            {
                OutLog.info("[getCompanyProfile] server error:" + e.Message);
                throw e;
            }
            catch (Exception e)
            {
                OutLog.info("[getCompanyProfile] error:" + e.Message);
                throw e;
            }
        }

        /// <summary>
        /// Returns true once doPost completes without throwing, ignoring the reply data, and false
        /// after any failure. Non-server errors go only to the console.
        /// </summary>
        public static bool updatePCTAPlugin(string cloudUrl, string name, string version, string checkSum)
        {
            try
            {
                string requestAPI = cloudUrl + "/public/pcta/profiles/updatePCTAPlugin";
                Dictionary<string, string> dicParams = new Dictionary<string, string>();
                dicParams.Add("sessionid", CONSOLE_SESSION_FOR_SERVER);
                dicParams.Add("name", name);
                dicParams.Add("version", version);
                dicParams.Add("checkSum", checkSum);
                doPost(requestAPI, dicParams);
                return true;
            }
            catch (FromServerException e)
            {
                OutLog.info("[updatePCTAPlugin] server error:" + e.Message);
            }
            catch (Exception e)
            {
                Console.WriteLine("[updatePCTAPlugin] error:" + e.Message);
            }
            return false;
        }

        /// <summary>
        /// Returns the raw data string for the "PCTAPlugins" profile key, or null after any
        /// failure.
        /// </summary>
        public static string findByKey(string cloudUrl)
        {
            try
            {
                string requestAPI = cloudUrl + "/public/pcta/profiles/findByKey";
                Dictionary<string, string> dicParams = new Dictionary<string, string>();
                dicParams.Add("sessionid", CONSOLE_SESSION_FOR_SERVER);
                dicParams.Add("profileKey", "PCTAPlugins");
                return doPost(requestAPI, dicParams);
            }
            catch (FromServerException e)
            {
                OutLog.info("[findByKey] server error:" + e.Message);
            }
            catch (Exception e)
            {
                Console.WriteLine("[findByKey] error:" + e.Message);
            }
            return null;
        }

        /// <summary>
        /// Posts the parameters as given, adding no timestamp, session, language or token, and does
        /// not change the caller's dictionary. Reply unwrapping and error conversion match doPost,
        /// but the logged url is not prefixed.
        /// </summary>
        public static string doPost2(string url, Dictionary<string, string> dicParams, int timeout = 0)
        {
            try
            {
                List<KeyValuePair<string, string>> lstParams = new List<KeyValuePair<string, string>>();
                foreach (var item in dicParams)
                {
                    lstParams.Add(new KeyValuePair<string, string>(item.Key, item.Value));
                }

                //doPost
                string response = string.Empty;
                response = PostSync(url, lstParams, null, timeout);

                if (response == null)
                {
                    throw new Exception(string.Format("Http response is null"));
                }
                return parseResponse(response);
            }
            catch (FromServerException e)
            {
                throw new FromServerException(e.Message);
            }
            catch (Exception e)
            {
                OutLog.info("[CloudService][Http][doPost] ERROR {");
                {
                    OutLog.info(String.Format("Http url: {0}", url));
                    OutLog.info("Http Params:");
                    foreach (var item in dicParams)
                    {
                        OutLog.info(String.Format("key：{0},value：{1}", item.Key, ("password".Equals(item.Key) || "sessionid".Equals(item.Key)) ? "******" : item.Value));
                    }
                    OutLog.info(String.Format("Http error: {0}", e.Message));
                    OutLog.info(String.Format("Error details: {0}", e.StackTrace));
                }
                OutLog.info("} [CloudService][Http][doPost] ERROR ");

                throw new Exception("网络连接出错，请重试");
            }


        }

        /// <summary>
        /// Sends ossPath as fileUrls, and isAccelerate "1" when requested, through the unsigned
        /// doPost2. Returns the data string, or null after any failure.
        /// </summary>
        public static string getFileUrl(string cloudUrl, string ossPath, bool useAccelerateDownload = false)
        {
            try
            {
                string requestAPI = cloudUrl + "/public/history/getFileUrl";
                Dictionary<string, string> dicParams = new Dictionary<string, string>();
                dicParams.Add("fileUrls", ossPath);
                if (useAccelerateDownload)
                {
                    dicParams.Add("isAccelerate", "1");
                }

                return doPost2(requestAPI, dicParams);
            }
            catch (FromServerException e)
            {
                OutLog.info("[getFileUrl] server error:" + e.Message);
            }
            catch (Exception e)
            {
                Console.WriteLine("[getFileUrl] error:" + e.Message);
            }
            return null;
        }
    }


}
