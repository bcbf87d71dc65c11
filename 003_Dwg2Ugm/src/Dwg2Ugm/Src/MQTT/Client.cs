using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Text;
using System.Threading;

using Newtonsoft.Json.Linq;
using uPLibrary.Networking.M2Mqtt;
using uPLibrary.Networking.M2Mqtt.Messages;

using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.Log;
using Dwg2Ugm.Src.Support;
using Dwg2Ugm.Src.ExplodeDwg2Ugm;

namespace Dwg2Ugm.Src.MQTT
{
    /// <summary>
    /// The plug-in's MQTT client (UMQTT mode): connects to the broker at GlobalConfig's
    /// Mqtt_Ip/Mqtt_Port, takes conversion tasks from the topic "task" into mDrawingTaskParams and
    /// publishes a message when a task ends.
    /// A task message is a JSON object: {"timeStamp", "dwgAlyPath", "rectUserInput": [[x,y,z],[x,y,z]],
    /// "rowId", "reqOrigin", "reqSrc", "drawingType"}; "dwgAlyPath" is required.
    /// </summary>
    public static class Client
    {
        private static string mTaskTopic = "task";

        private static MqttClient mMqttClient;

        // Messages arrive on the MQTT library's thread; they wait here until the CAD's thread,
        // the only one that reads mDrawingTaskParams, takes them over.
        private static readonly ConcurrentQueue<DrawingTaskParam> mReceived = new ConcurrentQueue<DrawingTaskParam>();
        private static readonly Queue<DrawingTaskParam> mTasks = new Queue<DrawingTaskParam>();

        /// <summary>
        /// Tasks waiting to run, oldest first. Read it on one thread only (the CAD's main loop).
        /// </summary>
        public static Queue<DrawingTaskParam> mDrawingTaskParams
        {
            get
            {
                while (mReceived.TryDequeue(out DrawingTaskParam item))
                {
                    mTasks.Enqueue(item);
                }
                return mTasks;
            }
        }

        /// <summary>
        /// Connects and subscribes to the task topic. A second call while connected does nothing.
        /// A failed connection is logged and leaves the client unconnected (no task arrives).
        /// </summary>
        public static void Init_Client()
        {
            if (mMqttClient != null && mMqttClient.IsConnected)
            {
                return;
            }

            string clientId = $"Dwg2Ugm_{Environment.MachineName}_{System.Diagnostics.Process.GetCurrentProcess().Id}";
            List<string> appLogContents = new List<string>()
            {
                $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"Mqtt broker: {GlobalConfig.mMqtt_Ip}:{GlobalConfig.mMqtt_Port}",
                $"Mqtt clientId: {clientId}",
            };
            try
            {
                mMqttClient = new MqttClient(GlobalConfig.mMqtt_Ip, GlobalConfig.mMqtt_Port, false, null, null, MqttSslProtocols.None);
                mMqttClient.MqttMsgPublishReceived += new MqttClient.MqttMsgPublishEventHandler(Client_RecvMsg);
                byte connack = mMqttClient.Connect(clientId);
                if (connack == MqttMsgConnack.CONN_ACCEPTED)
                {
                    mMqttClient.Subscribe(new string[] { mTaskTopic }, new byte[] { MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE });
                    appLogContents.Add($"Mqtt subscribed: {mTaskTopic}");
                    appLogContents.Add("********>> Client.Init_Client() Success <<********");
                }
                else
                {
                    mMqttClient = null;
                    appLogContents.Add($"Mqtt connection refused: {connack}");
                    appLogContents.Add("********>> Client.Init_Client() Fail <<********");
                }
            }
            catch (Exception e)
            {
                mMqttClient = null;
                appLogContents.Add($"Exception:\nStackTrace:{e.StackTrace}\nMessage:{e.Message}");
                appLogContents.Add("********>> Client.Init_Client() Fail <<********");
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, appLogContents);
        }

        /// <summary>
        /// Publishes to the topic named by topicOrKind ("finish") the task's timestamp with the
        /// generator's final status: {"timeStamp", "status", "result"}. Not connected: logged only.
        /// </summary>
        public static void ClientPublish(string topicOrKind, string dateTime)
        {
            JObject msg_JObj = new JObject
            {
                ["timeStamp"] = dateTime,
                ["status"] = ResolverMainGenerator.mStatus.mStatEnum.ToString(),
                ["result"] = ResolverMainGenerator.mStatus.mResult
            };
            string msg = msg_JObj.ToString(Newtonsoft.Json.Formatting.None);

            bool isSuccess = false;
            string error = "";
            try
            {
                if (mMqttClient != null && mMqttClient.IsConnected)
                {
                    mMqttClient.Publish(topicOrKind, Encoding.UTF8.GetBytes(msg), MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE, false);
                    isSuccess = true;
                }
                else
                {
                    error = "Not connected";
                }
            }
            catch (Exception e)
            {
                error = $"Exception:\nStackTrace:{e.StackTrace}\nMessage:{e.Message}";
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>()
            {
                $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"Mqtt publish {(isSuccess ? "success" : "fail")}: {topicOrKind} {msg}",
                error
            });
        }

        private static void Client_RecvMsg(object sender, MqttMsgPublishEventArgs e)
        {
            string msg = Encoding.UTF8.GetString(e.Message);
            DrawingTaskParam task = ResolveTask(msg);
            if (task != null)
            {
                mReceived.Enqueue(task);
            }
            UniversalLogGenerator.AppendContents2LogFile4Share(GlobalFixedConfig.mAppLog_FilePath, new List<string>()
            {
                $"ThreadId: {Thread.CurrentThread.ManagedThreadId}",
                $"Mqtt received {(task != null ? "task" : "invalid task")}: {e.Topic} {msg}"
            });
        }

        /// <summary>
        /// Reads one task message; null when it is not a JSON object or names no drawing.
        /// </summary>
        private static DrawingTaskParam ResolveTask(string msg)
        {
            JObject task_JObj;
            try
            {
                task_JObj = JObject.Parse(msg);
            }
            catch (Newtonsoft.Json.JsonException)
            {
                return null;
            }

            DrawingTaskParam task = new DrawingTaskParam
            {
                mTimeStamp = task_JObj["timeStamp"]?.ToString() ?? "",
                mDwg_AlyPath = task_JObj["dwgAlyPath"]?.ToString() ?? "",
                mRowId = task_JObj["rowId"]?.ToString() ?? "",
                mReqOrigin = task_JObj["reqOrigin"]?.ToString() ?? "",
                mReqSrc = task_JObj["reqSrc"]?.ToString() ?? "",
                mDrawingType = task_JObj["drawingType"]?.ToString() ?? "",
                mRectUserInput = SupportPctaPar.ResolveRectUserInput(task_JObj["rectUserInput"] as JArray)
            };
            if (task.mDwg_AlyPath == "")
            {
                return null;
            }
            return task;
        }
    }
}
