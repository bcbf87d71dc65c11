using System.Text;
using System.Threading;
using Dwg2Ugm.Src.Comm;
using Dwg2Ugm.Src.MQTT;
using uPLibrary.Networking.M2Mqtt;
using uPLibrary.Networking.M2Mqtt.Messages;
using Xunit;

namespace Dwg2Ugm.Tests
{
    // UMQTT: tasks come from the broker named in GlobalConfig (127.0.0.1:1883, started by test.sh); the end of a task
    // is published back.
    [Collection("PlugIn")]
    public class ClientTests
    {
        public ClientTests(PlugInFixture fixture)
        {
        }

        [Fact]
        public void Client_TaskFromBroker_IsQueuedAndFinishIsPublished()
        {
            Client.Init_Client();
            MqttClient requester = new MqttClient(GlobalConfig.mMqtt_Ip, GlobalConfig.mMqtt_Port, false, null, null, MqttSslProtocols.None);
            string finish = null;
            ManualResetEventSlim finished = new ManualResetEventSlim();
            requester.MqttMsgPublishReceived += (s, e) => { finish = Encoding.UTF8.GetString(e.Message); finished.Set(); };
            Assert.Equal(MqttMsgConnack.CONN_ACCEPTED, requester.Connect("Dwg2Ugm.Tests"));
            requester.Subscribe(new[] { "finish" }, new[] { MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE });

            // A message that is no task is dropped; the task after it is queued.
            requester.Publish("task", Encoding.UTF8.GetBytes("{\"rowId\":\"no drawing\"}"), MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE, false);
            requester.Publish("task", Encoding.UTF8.GetBytes(
                "{\"timeStamp\":\"t-1\",\"dwgAlyPath\":\"dwg/plan.dwg\",\"rectUserInput\":[[0,0,0],[100,50,0]]," +
                "\"rowId\":\"r1\",\"reqOrigin\":\"Old\",\"reqSrc\":\"ApartCombi\",\"drawingType\":\"Plan\"}"),
                MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE, false);
            for (int i = 0; i < 100 && Client.mDrawingTaskParams.Count == 0; i++)
            {
                Thread.Sleep(50);
            }

            Assert.Single(Client.mDrawingTaskParams);
            DrawingTaskParam task = Client.mDrawingTaskParams.Dequeue();
            Assert.Equal(("t-1", "dwg/plan.dwg", "r1", "Old", "ApartCombi", "Plan"),
                (task.mTimeStamp, task.mDwg_AlyPath, task.mRowId, task.mReqOrigin, task.mReqSrc, task.mDrawingType));
            Assert.Equal(50, task.mRectUserInput[1].Y);

            Client.ClientPublish("finish", task.mTimeStamp);
            Assert.True(finished.Wait(5000));
            Assert.Contains("\"timeStamp\":\"t-1\"", finish);
            requester.Disconnect();
        }
    }
}
