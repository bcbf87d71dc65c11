/*
 * Runs the plug-in's MQTT mode end to end: gcad.exe is started with MQTT configured, and the test
 * waits until its log shows the task subscription. It then connects to the local broker as a
 * requester, publishes three tasks and collects the JSON replies on "finish". Finally it checks
 * the replies, the downloaded drawing, the uploaded graph files and the status line sent to the
 * cloud.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using uPLibrary.Networking.M2Mqtt;
using uPLibrary.Networking.M2Mqtt.Messages;
using Xunit;

namespace Dwg2Ugm.Tests
{
    [Collection("PlugIn")]
    public class MqttModeTests
    {
        // gcad.exe with GlobalConfig's mode MQTT (it pumps WinForms messages: needs the display test.sh starts) takes
        // tasks from the broker on 127.0.0.1:1883; the drawing comes from the object store, the graph goes back to
        // it, and "finish" carries each task's time stamp and end state. A message naming no drawing is dropped; a
        // failed task does not stop the next one.
        [Fact]
        public void MqttTasks_FetchConvertUploadAndPublishFinish()
        {
            using (CadSite site = new CadSite("MQTT"))
            {
                // Only plan.dwg is placed in the store, so M2's dwgAlyPath resolves and M1's
                // dwg/none.dwg has no file to download.
                site.Drawing("plan.dwg", "oss/dwg2ugm-local/dwg/plan.dwg");
                Process gcad = site.StartGcad(true);
                var finished = new List<JObject>();
                var requester = new MqttClient("127.0.0.1", 1883, false, null, null, MqttSslProtocols.None);
                try
                {
                    // Polls up to 600 × 100 ms (60 s) until the Cache folder exists and the log
                    // shows the subscription, so no task is published before the CAD side listens.
                    for (int i = 0; i < 600 && !(Directory.Exists(site.DllDir + "/Cache") && site.Log.Contains("Mqtt subscribed: task")); i++)
                    {
                        Thread.Sleep(100);
                    }
                    // The handler is attached before Subscribe so no reply arrives unhandled; the
                    // lock guards the list because the client raises this event off the test
                    // thread.
                    requester.MqttMsgPublishReceived += (s, e) =>
                    {
                        lock (finished) finished.Add(JObject.Parse(Encoding.UTF8.GetString(e.Message)));
                    };
                    requester.Connect("Dwg2Ugm.Tests.Mqtt");
                    requester.Subscribe(new[] { "finish" }, new[] { MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE });
                    // m-0 names no drawing and gets no reply, so two replies are expected for
                    // three tasks.
                    Publish(requester, "{\"timeStamp\":\"m-0\",\"rowId\":\"no drawing\"}");
                    Publish(requester, "{\"timeStamp\":\"m-1\",\"dwgAlyPath\":\"dwg/none.dwg\",\"rowId\":\"M1\",\"reqOrigin\":\"Old\"," +
                        "\"reqSrc\":\"ApartCombi\",\"drawingType\":\"Architecture\"}");
                    Publish(requester, "{\"timeStamp\":\"m-2\",\"dwgAlyPath\":\"dwg/plan.dwg\",\"rectUserInput\":[[-2500,-2500,0],[14500,10500,0]]," +
                        "\"rowId\":\"M2\",\"reqOrigin\":\"SelfBuild\",\"reqSrc\":\"DeepenDesign\",\"drawingType\":\"Architecture\"}");
                    // Waits up to 1200 × 100 ms (120 s) for both replies.
                    for (int i = 0; i < 1200 && finished.Count < 2; i++)
                    {
                        Thread.Sleep(100);
                    }
                }
                finally
                {
                    // Kill throws InvalidOperationException if gcad.exe has already exited;
                    // catching it lets the disconnect still run.
                    try { gcad.Kill(); } catch (System.InvalidOperationException) { }
                    if (requester.IsConnected) requester.Disconnect();
                }

                Assert.Equal(2, finished.Count);
                Assert.Equal(("m-1", "Fail"), ((string)finished[0]["timeStamp"], (string)finished[0]["status"]));
                Assert.Contains("download from Aliyun fail", (string)finished[0]["result"]);
                Assert.Equal(("m-2", "Success"), ((string)finished[1]["timeStamp"], (string)finished[1]["status"]));
                // Shows M2 was handled after M1 had failed.
                Assert.Contains("This is not first task!", site.Log);
                Assert.True(File.Exists(Path.Combine(site.DataFolder, "plan.dwg")));
                Assert.True(File.Exists(Path.Combine(site.Store, "dwg2ugm-local", "dwg2ugm", "M2_AxisGrid.json")));
                Assert.Contains(CadSite.Nodes(CadSite.Json(Path.Combine(site.Store, "dwg2ugm-local", "dwg2ugm", "M2_RawGraph.json")), "Text"),
                    t => (string)t["content"] == "客厅");
                Assert.True(site.CloudSaid("STATE updateDrawingROIState M2 roi Architecture"));
            }
        }

        private static void Publish(MqttClient client, string task)
        {
            client.Publish("task", Encoding.UTF8.GetBytes(task), MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE, false);
        }
    }
}
