/*
 * Checks MqttHelper's guards: a null client id blocks both connecting and publishing, Connect can
 * be called twice on a live client, and publishing after Close returns false.
 */
using CalvoRio.Mqtt;
using Xunit;

namespace CalvoRio.Tests
{
    public class MqttHelperTests
    {
        [Fact]
        public void No_client_id_or_no_connection_means_nothing_is_sent()
        {
            var noId = new MqttHelper(null, null, null);
            Assert.False(noId.Connect());
            Assert.False(noId.pushMessage("calvorio/test", "x"));

            var helper = new MqttHelper("calvorio-rule-test", null, null);
            Assert.True(helper.Connect());
            Assert.True(helper.Connect());
            helper.Close();
            Assert.False(helper.IsConnect());
            Assert.False(helper.pushMessage("calvorio/test", "x"));
        }
    }
}
