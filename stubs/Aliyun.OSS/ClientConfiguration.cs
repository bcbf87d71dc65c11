// Stands in for Aliyun.OSS.ClientConfiguration of the Aliyun OSS SDK: the settings its callers
// set. The file store behind OssClient opens no connection, so they change nothing there.
namespace Aliyun.OSS
{
    public class ClientConfiguration
    {
        public int ConnectionTimeout { get; set; } = 5000;

        public bool UseNewServiceClient { get; set; } = true;
    }
}
