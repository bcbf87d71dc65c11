/*
 * Reports drawing-processing results to remote HTTP endpoints chosen by request origin and request
 * source. The constructor maps the origin (null or "Old", or "SelfBuild") and the source
 * ("ApartCombi", "NotApartCombi", "DeepenDesign") to an IP and port from GlobalConfig. From these
 * it builds five endpoint URLs, or leaves all of them empty when either lookup fails. Update_Encap
 * is the public entry: it uses the stored source and two flags to pick one of four private POST
 * methods, each sending a small JSON body through RestSharp. Each request method writes a start
 * entry and an end entry to the shared application log and reports success as a bool; a fifth
 * private method posts rules data as a multipart form through HttpClient.
 */
using System;
using System.Collections.Generic;

using System.Net.Http;

using RestSharp;

using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;

namespace Dwg2Ugm.Src.Trans
{
    public class MingDao
    {
        //用于 MingDao_Encapsulation<Origin, ReqSrc> : 来源 Old/SelfBuild
        public String mReqOrigin;

        //用于 MingDao_Encapsulation<Origin, ReqSrc> : 请求来源 
        public String mReqSrc;

        // Url  and Suffix
        public String mMingDao_UploadRules_Url;
        public String mMingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Url;
        public String mMingDao_ApartCombiOrNot_UpdateProjectDrawingState_Url;
        public String mMingDao_DeepenDesign_UpdateDrawingROIState_Url;
        public String mMingDao_DeepenDesign_UpdateDrawingNotROIState_Url;

        /// <summary>
        /// A null origin is handled exactly like "Old". Only the port depends on the source; the IP
        /// depends on the origin alone.
        /// </summary>
        public MingDao(String _reqOrigin, String _reqSrc)
        {
            //// Url
            String ip = "";
            int port = -1;

            if (_reqOrigin == null || _reqOrigin == "Old")
            {
                ip = GlobalConfig.mMingDao_Old_Ip;

                if (_reqSrc == "ApartCombi")
                {
                    port = GlobalConfig.mMingDao_Old_ApartCombi_Port;
                }
                else if (_reqSrc == "NotApartCombi")
                {
                    port = GlobalConfig.mMingDao_Old_NotApartCombi_Port;
                }
                else if (_reqSrc == "DeepenDesign")
                {
                    // DeepenDesign shares the ApartCombi port here, so both sources reach the same
                    // host and port and differ only by URL suffix.
                    port = GlobalConfig.mMingDao_Old_ApartCombi_Port;
                }
            }
            else if (_reqOrigin == "SelfBuild")
            {
                ip = GlobalConfig.mMingDao_SelfBuild_Ip;

                if (_reqSrc == "ApartCombi")
                {
                    port = GlobalConfig.mMingDao_SelfBuild_ApartCombi_Port;
                }
                else if (_reqSrc == "NotApartCombi")
                {
                    port = GlobalConfig.mMingDao_SelfBuild_NotApartCombi_Port;
                }
                else if (_reqSrc == "DeepenDesign")
                {
                    // As in the Old branch, DeepenDesign reuses the SelfBuild ApartCombi port.
                    port = GlobalConfig.mMingDao_SelfBuild_ApartCombi_Port;
                }
            }
            // An unrecognised origin leaves ip empty and an unrecognised source leaves port at -1;
            // either case blanks every URL.
            if (ip != "" && port != -1)
            {
                mMingDao_UploadRules_Url = string.Format("http://{0}:{1}/{2}", ip, port, GlobalConfig.mMingDao_UploadRules_Suffix);

                mMingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Url = string.Format("http://{0}:{1}/{2}", ip, port, GlobalConfig.mMingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Suffix);
                mMingDao_ApartCombiOrNot_UpdateProjectDrawingState_Url = string.Format("http://{0}:{1}/{2}", ip, port, GlobalConfig.mMingDao_ApartCombiOrNot_UpdateProjectDrawingState_Suffix);

                mMingDao_DeepenDesign_UpdateDrawingROIState_Url = string.Format("http://{0}:{1}/{2}", ip, port, GlobalConfig.mMingDao_DeepenDesign_UpdateDrawingROIState_Suffix);
                mMingDao_DeepenDesign_UpdateDrawingNotROIState_Url = string.Format("http://{0}:{1}/{2}", ip, port, GlobalConfig.mMingDao_DeepenDesign_UpdateDrawingNotROIState_Suffix);
            }
            else
            {
                // Empty strings rather than null, so the log entries and the URL passed to each
                // request are empty text.
                mMingDao_UploadRules_Url = "";

                mMingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Url = "";
                mMingDao_ApartCombiOrNot_UpdateProjectDrawingState_Url = "";

                mMingDao_DeepenDesign_UpdateDrawingROIState_Url = "";
                mMingDao_DeepenDesign_UpdateDrawingNotROIState_Url = "";
            }

            //// Req
            mReqOrigin = _reqOrigin;
            // mReqOrigin is stored as given, null included; mReqSrc drives the dispatch in
            // Update_Encap.
            mReqSrc = _reqSrc;
        }

        /// <summary>
        /// Posts drawing_task_id, rules_url and rules_state as multipart form fields to the rules
        /// URL, and returns whether the response had a 2xx status. Only HttpRequestException,
        /// AggregateException and InvalidOperationException are caught here; any other exception
        /// reaches the caller.
        /// </summary>
        private bool TransferRulesJsonUrlAndState2Rules(String drawingTaskId, String rulesJsonParm, String rulesState)
        {
            // AppendContents2LogFile_Share - Start
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                        string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                        string.Format("Transfer RulesJsonUrl and RuleState to MingDao Start:"),
                        string.Format("drawing_task_id: {0}", drawingTaskId),
                        string.Format("rules_url: {0}", rulesJsonParm),
                        string.Format("rules_state: {0}", rulesState),
                        string.Format("url: {0}", mMingDao_UploadRules_Url),
                }
            );

            // Stays false unless the post completes and the status check passes.
            bool isSuccess = false;
            // The using block disposes the HttpClient once this single request finishes.
            using (var httpClient = new HttpClient())
            {
                try
                {
                    var content = new MultipartFormDataContent();
                    content.Add(new StringContent(drawingTaskId), "drawing_task_id");
                    content.Add(new StringContent(rulesJsonParm), "rules_url");
                    content.Add(new StringContent(rulesState), "rules_state");

                    //触发post
                    var postTask = httpClient.PostAsync(mMingDao_UploadRules_Url, content);
                    // Blocks synchronously on the async post. Exceptions arrive wrapped in
                    // AggregateException.
                    postTask.Wait();
                    // EnsureSuccessStatusCode throws HttpRequestException on a non-2xx status, so
                    // the IsSuccessStatusCode read below runs only when it is true; failures
                    // arrive through the catches.
                    postTask.Result.EnsureSuccessStatusCode();

                    //使用返回结果的 IsSuccessStatusCode 属性来判断返回结果
                    isSuccess = postTask.Result.IsSuccessStatusCode;
                }
                catch (HttpRequestException)
                {
                    isSuccess = false;
                }
                catch (AggregateException)
                {
                    isSuccess = false;
                }
                catch (InvalidOperationException)
                {
                    isSuccess = false;
                }
            }

            // AppendContents2LogFile_Share - End
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                            string.Format("ThreadName:{0}", System.Threading.Thread.CurrentThread.Name),
                            string.Format("ThreadId:{0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                            string.Format("Transfer RulesJsonUrl and RuleState to MingDao Complete: {0}", isSuccess ? "Success":"Fail"),
                            string.Format("url: {0}", mMingDao_UploadRules_Url),
                }
            );

            return isSuccess;
        }

        /// <summary>
        /// Dispatches on mReqSrc. DeepenDesign goes to the ROI or non-ROI state update, while
        /// ApartCombi and NotApartCombi go to the recognition-task or project-drawing update.
        /// isTangent matters only on the ApartCombi/NotApartCombi non-ROI path, and drawingType
        /// only on the DeepenDesign ROI path. Any other source, null included, sends nothing and
        /// returns false.
        /// </summary>
        public bool Update_Encap(bool isROI, bool isTangent, String rowId, String drawingType)
        {
            bool isSuccess_TransDetailedDrawingId = false;

            if (mReqSrc == "DeepenDesign")
            {
                if (isROI)
                {
                    isSuccess_TransDetailedDrawingId =
                        Update_DeepenDesign_DrawingROIState(rowId, drawingType);
                }
                else
                {
                    isSuccess_TransDetailedDrawingId =
                            Update_DeepenDesign_DrawingNotROIState(rowId);
                }                
            }
            else if (mReqSrc == "ApartCombi" || mReqSrc == "NotApartCombi")
            {
                if (isROI)
                {
                    // Only the id is passed, so the posted ugm field takes its default empty
                    // string.
                    isSuccess_TransDetailedDrawingId = Update_AparCombiOrNot_DrawingRecogTaskState(rowId);
                }
                else
                {
                    // The flag becomes the literal "tangent" or "notTangent", which is posted as
                    // tangentSign.
                    String tangentSign = isTangent ? "tangent" : "notTangent";
                    isSuccess_TransDetailedDrawingId = Update_AparCombiOrNot_ProjectDrawingState(rowId, tangentSign);
                }
            }

            return isSuccess_TransDetailedDrawingId;
        }

        /// <summary>
        /// Posts {"taskid": id, "ugm": path} as JSON; e.g. id "r1" with the default path sends
        /// {"taskid":"r1","ugm":""}. The log entries before and after carry the thread id, so
        /// entries from different threads can be matched up.
        /// </summary>
        private bool Update_AparCombiOrNot_DrawingRecogTaskState(String drawingRecogTaskId, String rawGraphJson_AlyPath = "")
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                        string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                        string.Format("Transfer drawingRecogTaskState to MingDao Start:"),
                        string.Format("drawingRecogTaskId: {0}", drawingRecogTaskId),
                        string.Format("rawGraphJson_AlyPath {0}", rawGraphJson_AlyPath),
                        string.Format("mingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Url: {0}", mMingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Url)
                }
            );

            // 构建url地址
            bool isSuccess = false;

            try
            {
                // The client is built inside the try, so an exception raised while constructing it
                // is also reported as false.
                RestClient client = new RestClient(mMingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Url);
                client.Timeout = -1;

                RestRequest request = new RestRequest(RestSharp.Method.POST);

                //构建请求体 Body
                // 1, 先构建一个 Json
                Newtonsoft.Json.Linq.JObject json = new Newtonsoft.Json.Linq.JObject();
                json.Add("taskid", drawingRecogTaskId);
                json.Add("ugm", rawGraphJson_AlyPath);

                // 2, 再把 Json 转换为string，添加到Body
                request.AddHeader("Content-Type", "application/json");
                // With ParameterType.RequestBody the JSON text becomes the raw request body, sent
                // with the application/json content type.
                request.AddParameter("application/json", json.ToString(), ParameterType.RequestBody);

                IRestResponse response = client.Execute(request);

                // Success
                isSuccess = response.IsSuccessful;
            }
            catch (Exception)
            {
                isSuccess = false;
            }

            // ThreadName is null for unnamed threads, and string.Format then renders it as empty
            // text.
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                                string.Format("ThreadName:{0}", System.Threading.Thread.CurrentThread.Name),
                                string.Format("ThreadId:{0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                                string.Format("Transfer drawingRecogTaskState to MingDao Complete: {0}", isSuccess? "Success":"Fail"),
                                string.Format("mingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Url: {0}", mMingDao_ApartCombiOrNot_UpdateDrawingRecogTaskState_Url)
                }
            );

            return isSuccess;
        }

        /// <summary>
        /// Same flow as the recognition-task update, posting {"projectDrawingRowId": id,
        /// "tangentSign": sign}; e.g. id "p7" for a tangent drawing sends
        /// {"projectDrawingRowId":"p7","tangentSign":"tangent"}.
        /// </summary>
        private bool Update_AparCombiOrNot_ProjectDrawingState(String projectDrawingId, String tangentSign)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                    string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                    string.Format("Transfer projectDrawingState to MingDao Start:"),
                    string.Format("projectDrawingId: {0}", projectDrawingId),
                    string.Format("tangentSign: {0}", tangentSign),
                    string.Format("mingDao_ApartCombiOrNot_UpdateProjectDrawingState_Url: {0}", mMingDao_ApartCombiOrNot_UpdateProjectDrawingState_Url)
                }
            );

            // 构建url地址
            bool isSuccess = false;

            try
            {
                RestClient client = new RestClient(mMingDao_ApartCombiOrNot_UpdateProjectDrawingState_Url);
                client.Timeout = -1;

                RestRequest request = new RestRequest(RestSharp.Method.POST);

                //构建请求体 Body
                // 1, 先构建一个 Json
                Newtonsoft.Json.Linq.JObject json = new Newtonsoft.Json.Linq.JObject();
                json.Add("projectDrawingRowId", projectDrawingId);
                json.Add("tangentSign", tangentSign);

                // 2, 再把 Json 转换为string，添加到Body
                request.AddHeader("Content-Type", "application/json");
                request.AddParameter("application/json", json.ToString(), ParameterType.RequestBody);

                IRestResponse response = client.Execute(request);

                // Success
                isSuccess = response.IsSuccessful;
            }
            catch (Exception)
            {
                isSuccess = false;
            }

            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                    string.Format("ThreadName:{0}", System.Threading.Thread.CurrentThread.Name),
                    string.Format("ThreadId:{0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                    string.Format("Transfer projectDrawingState to MingDao Complete: {0}", isSuccess? "Success":"Fail"),
                    string.Format("mingDao_ApartCombiOrNot_UpdateProjectDrawingState_Url: {0}", mMingDao_ApartCombiOrNot_UpdateProjectDrawingState_Url)
                }
            );

            return isSuccess;
        }

        /// <summary>
        /// Posts {"taskid": id, "drawingType": type} to the DeepenDesign ROI URL; drawingType goes
        /// into the body but into neither log entry.
        /// </summary>
        private bool Update_DeepenDesign_DrawingROIState(string detailedDrawingId, string drawingType)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                    string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                    string.Format("Transfer deepenDesignDrawingROIState to MingDao Start:"),
                    string.Format("detailedDrawingId: {0}", detailedDrawingId),
                    string.Format("mingDao_DeepenDesign_UpdateDrawingROIState_Url: {0}", mMingDao_DeepenDesign_UpdateDrawingROIState_Url)
                }
            );

            // 构建url地址
            bool isSuccess = false;

            try
            {
                RestClient client = new RestClient(mMingDao_DeepenDesign_UpdateDrawingROIState_Url);
                client.Timeout = -1;

                RestRequest request = new RestRequest(RestSharp.Method.POST);

                //构建请求体 Body
                // 1, 先构建一个 Json
                Newtonsoft.Json.Linq.JObject json = new Newtonsoft.Json.Linq.JObject();
                // The id is sent under the key taskid, the same key the recognition-task update
                // uses, though it goes to a different URL.
                json.Add("taskid", detailedDrawingId);
                json.Add("drawingType", drawingType);

                // 2, 再把 Json 转换为string，添加到Body
                request.AddHeader("Content-Type", "application/json");
                request.AddParameter("application/json", json.ToString(), ParameterType.RequestBody);

                IRestResponse response = client.Execute(request);

                // Success
                isSuccess = response.IsSuccessful;
            }
            catch (Exception)
            {
                isSuccess = false;
            }

            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
               new List<string>
               {
                   string.Format("ThreadName:{0}", System.Threading.Thread.CurrentThread.Name),
                   string.Format("ThreadId:{0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                   string.Format("Transfer deepenDesignDrawingROIState to MingDao Complete: {0}", isSuccess? "Success":"Fail"),
                   string.Format("mingDao_DeepenDesign_UpdateDrawingROIState_Url: {0}", mMingDao_DeepenDesign_UpdateDrawingROIState_Url)
               }
           );

            return isSuccess;
        }
        /// <summary>
        /// Posts only {"taskid": id} to the DeepenDesign non-ROI URL, with the same success rule
        /// and exception handling as the other update methods.
        /// </summary>
        private bool Update_DeepenDesign_DrawingNotROIState(string simplifyDrawingId)
        {
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                    string.Format("ThreadId: {0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                    string.Format("Transfer deepenDesignDrawingNotROIState to MingDao Start:"),
                    string.Format("simplifyDrawingId: {0}", simplifyDrawingId),
                    string.Format("mingDao_DeepenDesign_UpdateDrawingNotROIState_Url: {0}", mMingDao_DeepenDesign_UpdateDrawingNotROIState_Url)
                }
            );

            // 构建url地址
            bool isSuccess = false;

            try
            {
                RestClient client = new RestClient(mMingDao_DeepenDesign_UpdateDrawingNotROIState_Url);
                client.Timeout = -1;

                RestRequest request = new RestRequest(RestSharp.Method.POST);

                //构建请求体 Body
                // 1, 先构建一个 Json
                Newtonsoft.Json.Linq.JObject json = new Newtonsoft.Json.Linq.JObject();
                json.Add("taskid", simplifyDrawingId);

                // 2, 再把 Json 转换为string，添加到Body
                request.AddHeader("Content-Type", "application/json");
                request.AddParameter("application/json", json.ToString(), ParameterType.RequestBody);

                IRestResponse response = client.Execute(request);

                // Success
                isSuccess = response.IsSuccessful;
            }
            catch (Exception)
            {
                isSuccess = false;
            }

            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath,
                new List<string>
                {
                    string.Format("ThreadName:{0}", System.Threading.Thread.CurrentThread.Name),
                    string.Format("ThreadId:{0}", System.Threading.Thread.CurrentThread.ManagedThreadId),
                    string.Format("Transfer deepenDesignDrawingNotROIState to MingDao Complete: {0}", isSuccess? "Success":"Fail"),
                    string.Format("mingDao_DeepenDesign_UpdateDrawingNotROIState_Url: {0}", mMingDao_DeepenDesign_UpdateDrawingNotROIState_Url)
                }
            );

            return isSuccess;
        }
    }
}
