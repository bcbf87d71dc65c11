/*
 * Manages one M2Mqtt client connection per instance. The constructor fixes the client id, the
 * topics to subscribe to and their QoS levels. Connect opens the connection to the configured
 * endpoint, signs in with an HMAC-SHA1 signature of the client id, and then subscribes. Incoming
 * publishes are decoded as UTF-8 and passed to onMessageReceived, and pushMessage publishes UTF-8
 * text. Connect sets the isConnect flag and the client field; Close clears them, whether called
 * directly or when the library reports that the connection closed.
 */
using System;
using System.Text;
using uPLibrary.Networking.M2Mqtt;
using uPLibrary.Networking.M2Mqtt.Messages;
using CalvoRio.Logging;

namespace CalvoRio.Mqtt
{
    public class MqttHelper
    {
        #region Property

        /// <summary>
        /// Read from the MqttEndPoint app setting, with a fixed host used when the setting is
        /// absent.
        /// </summary>
        private static readonly string MQTT_END_POINT = System.Configuration.ConfigurationManager.AppSettings["MqttEndPoint"] ?? "YOUR_MQTT_INSTANCE_ID.mqtt.aliyuncs.com";//设置不同点位使用不同的EndPoint请求连接 

        private static readonly string LANTERIO_MQTT_ACCESSKEY = "YOUR_MQTT_ACCESS_KEY";
        private static readonly string LANTERIO_MQTT_ID = "YOUR_MQTT_INSTANCE_ID";
        private static readonly string LANTERIO_MQTT_SECRET = "YOUR_MQTT_SECRET";

        private static readonly string LANTERIO_MQTT_TOPIC = "LANTERIO-CNHZ-ARM";
        private static readonly string LANTERIO_MQTT_REPORT_CLIENT_INFO = "REPORT_CLIENT_INFO";


        public delegate void onMessageReceivedDel(string topic, string message);
        /// <summary>
        /// Public field that callers assign. While it is null, received messages are only logged.
        /// </summary>
        public onMessageReceivedDel onMessageReceived = null;

        private bool isConnect = false;
        private MqttClient client = null;
        private string clientId = null;
        private string[] subTopicArray = null;
        private byte[] qosLevels = null;

        #endregion


        public bool IsConnect()
        {
            return isConnect;
        }


        /// <summary>
        /// subTopicArray and qosLevels are passed together to Subscribe, one QoS level per topic.
        /// </summary>
        public MqttHelper(string clientId, string[] subTopicArray, byte[] qosLevels)
        {
            this.clientId = clientId;
            this.subTopicArray = subTopicArray;
            this.qosLevels = qosLevels;
        }

        /// <summary>
        /// Returns true at once if already connected, and false without trying if there is no
        /// client id. Otherwise any failure while creating, connecting or subscribing is logged,
        /// the client is dropped, and false is returned.
        /// </summary>
        public bool Connect()
        {
            if (isConnect)
            {
                return true;
            }

            if (clientId == null)
            {
                return false;
            }

            try
            {
                client = new MqttClient(MQTT_END_POINT);
                //注册消息接收处理事件  
                client.MqttMsgPublishReceived += new MqttClient.MqttMsgPublishEventHandler(client_recvMsg);
                //注册Publish成功后的消息处理事件  
                client.MqttMsgPublished += new MqttClient.MqttMsgPublishedEventHandler(client_publishSuccess);
                //注册连接关闭消息的处理事件  
                client.ConnectionClosed += new MqttClient.ConnectionClosedEventHandler(client_connectLose);
                
                // The user name joins "Signature", the access key and the instance id with "|".
                // The password is the Base64 HMAC-SHA1 of the client id keyed by the secret, so it
                // differs for each client id.
                string userName = "Signature" + "|" + LANTERIO_MQTT_ACCESSKEY + "|" + LANTERIO_MQTT_ID;
                string passWord = HMACSHA1(LANTERIO_MQTT_SECRET, clientId);
                // true asks for a clean session, and 60 is the keep-alive period in seconds.
                client.Connect(clientId, userName, passWord, true, 60);
                if(subTopicArray!=null)
                {
                    Subscribe(subTopicArray);
                }
              
                // Set only after both connect and subscribe succeed; an exception in either leaves
                // it false.
                isConnect = true;
                OutLog.info("[MqttHelper][connect] sucess");
                return true;
                
            }
            catch (Exception ex)
            {
                OutLog.info("[MqttHelper][connect] err:"+ ex.Message);
                OutLog.info(ex.StackTrace);
            }
            client = null;
            return false;
        }
        private void Subscribe(string[] subTopicArray)
        {
            if (client != null)
            {
                client.Subscribe(subTopicArray, qosLevels);
            }
           
        }

        /// <summary>
        /// Publishes at QoS 0 without retain. It checks client rather than isConnect. It returns
        /// false when there is no client or when Publish throws, and true only means the client
        /// accepted the message.
        /// </summary>
        public bool pushMessage(string topic, string message)
        {
            try
            {
                if (client != null)
                {
                    client.Publish(topic, Encoding.UTF8.GetBytes(message), byte.MinValue, false);
                    return true;
                }
            }
            catch (Exception ex)
            {
                OutLog.info("[MqttHelper][pushMessage] err:" + ex.Message);
                OutLog.info(ex.StackTrace);
            }
            OutLog.info("[MqttHelper][pushMessage] fail");
            return false;
        }

        /// <summary>
        /// Does nothing unless isConnect is true. The flag is cleared before Disconnect, so if
        /// Disconnect raises ConnectionClosed, the re-entered Close finds it false and returns.
        /// Errors from Disconnect are ignored so that client is still cleared.
        /// </summary>
        public void Close()
        {
            OutLog.info("[MqttHelper][close] start");
            if (isConnect)
            {
                isConnect = false;
             
                if (client != null)
                {
                    try
                    {
                       client.Disconnect();
                    }
                    catch (Exception)
                    {
                    }
                    client = null;
                    
                }

            }
        }

        #region 接收消息处理事件  
        /// <summary>
        /// The payload is decoded as UTF-8 and logged in full before being forwarded to the
        /// delegate.
        /// </summary>
        private void client_recvMsg(object sender, MqttMsgPublishEventArgs e)
        {
            string messageText = Encoding.UTF8.GetString(e.Message);

            OutLog.info("[MqttHelper]Recv Msg : Topic is " + e.Topic + " ,Body is " + messageText);

            if (onMessageReceived != null)
            {
                onMessageReceived(e.Topic, messageText);
            }

        }
        #endregion

        #region 消息发布成功事件  
        private void client_publishSuccess(object sender, MqttMsgPublishedEventArgs e)
        {
            OutLog.info("[MqttHelper]Publish Msg  Success");
        }
        #endregion

        #region 连接异常中断事件  
        private void client_connectLose(object sender, EventArgs e)
        {
            OutLog.info("[MqttHelper]Connect Lost");

            // Resets the connection state so that IsConnect reports false and a later Connect
            // builds a new client. Nothing here reconnects on its own.
            Close();
        } 
        #endregion

        /// <summary>
        /// Keys HMAC-SHA1 with the UTF-8 bytes of key, hashes the UTF-8 bytes of dataToSign, and
        /// returns Base64. The 20-byte digest always gives a 28-character string.
        /// </summary>
        public static String HMACSHA1(String key, String dataToSign)
        {
            var hmacsha1 = new System.Security.Cryptography.HMACSHA1(Encoding.UTF8.GetBytes(key));
            var dataBuffer = Encoding.UTF8.GetBytes(dataToSign);
            var hashBytes = hmacsha1.ComputeHash(dataBuffer);
            return Convert.ToBase64String(hashBytes);
        }
    }
}
