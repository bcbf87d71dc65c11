// Stands in for the message constants and event arguments of the M2Mqtt library
// (uPLibrary.Networking.M2Mqtt.Messages) that its callers use.
using System;

namespace uPLibrary.Networking.M2Mqtt.Messages
{
    public abstract class MqttMsgBase
    {
        public const byte QOS_LEVEL_AT_LEAST_ONCE = 0x01;
        public const byte QOS_LEVEL_EXACTLY_ONCE = 0x02;
    }

    public class MqttMsgConnack : MqttMsgBase
    {
        public const byte CONN_ACCEPTED = 0x00;
    }

    /// <summary>A message the broker delivered on a subscribed topic.</summary>
    public class MqttMsgPublishEventArgs : EventArgs
    {
        public MqttMsgPublishEventArgs(string topic, byte[] message)
        {
            Topic = topic;
            Message = message;
        }

        public string Topic { get; }
        public byte[] Message { get; }
    }

    /// <summary>The end of one Publish: sent (QoS 0) or acknowledged by the broker (QoS 1, 2).</summary>
    public class MqttMsgPublishedEventArgs : EventArgs
    {
    }
}
