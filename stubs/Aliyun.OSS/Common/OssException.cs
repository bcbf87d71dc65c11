// Stands in for Aliyun.OSS.Common.OssException of the Aliyun OSS SDK: the error a storage call
// ends with, e.g. ErrorCode "NoSuchKey" for a missing object.
using System;

namespace Aliyun.OSS.Common
{
    public class OssException : Exception
    {
        public OssException(string errorCode, string message, string requestId, string hostId)
            : base(message)
        {
            ErrorCode = errorCode;
            RequestId = requestId;
            HostId = hostId;
        }

        public string ErrorCode { get; }
        public string RequestId { get; }
        public string HostId { get; }
    }
}
