using System.Net.Http;
using Newtonsoft.Json;
using CalvoRio.Util;
using System;
using CalvoRio.Logging;

namespace CalvoRio.Saas
{
    /// <summary>
    /// Envelope for results from the cloud service: when result is false, data is default and
    /// errorMsg explains why.
    /// </summary>
    public class CloudResult<T>
    {
        /// <summary>
        /// 成功标志
        /// </summary>
        public bool result { get; set; }

        /// <summary>
        /// 成功响应的数据
        /// </summary>
        public T data { get; set; }

        /// <summary>
        /// 失败响应的错误信息
        /// </summary>
        public string errorMsg { get; set; }
    }

    /// <summary>
    /// The raw response, with data left as a string for later deserialization.
    /// </summary>
    public class HttpResponse
    {
        public string result { get; set; }
        public string data { get; set; }

    }
    public class HttpErrorResponse
    {
        public string code { get; set; }

        public string msg { get; set; }
    }


    /// <summary>
    /// 自定义服务端异常
    /// </summary>
    public class FromServerException : Exception
    {
        /// <summary>
        /// Carries the error message returned by the server so callers can tell it apart from local
        /// failures.
        /// </summary>
        public FromServerException(string message) : base(message)
        {

        }
    }

    #region OTA

    /// <summary>
    /// 固件信息
    /// </summary>
    public class OTACheckReturn
    {
        /// <summary>
        /// 固件版本号
        /// </summary>
        public string sw_version_no { set; get; }

        /// <summary>
        /// 发布的git log
        /// </summary>
        public string release_notes { set; get; }

        /// <summary>
        /// 固件下载地址
        /// </summary>
        public string download_url { set; get; }
    }
    /// <summary>
    /// 向服务器请求的固件升级信息
    /// </summary>
    public class DeviceOTAInfo
    {
        /// <summary>
        /// 校验值
        /// </summary>
        public int checkValue;

        /// <summary>
        /// 下载地址
        /// </summary>
        public string downloadUrl;

        /// <summary>
        /// 是否强制更新
        /// </summary>
        public int forceUpgrade;

        /// <summary>
        /// L2固件版本号
        /// </summary>
        public string mcuVersionNo;

        /// <summary>
        /// 固件备注信息
        /// </summary>
        public string releaseNotes;

        /// <summary>
        /// 发版日期
        /// </summary>
        public string releaseTime;

        /// <summary>
        /// 发版标志，1是
        /// </summary>
        public int releaseType;

        /// <summary>
        /// 固件大小
        /// </summary>
        public string size;

        /// <summary>
        /// 指定客户才可更新
        /// </summary>
        public string specifiedCustomers;

        /// <summary>
        /// 指定的设备硬件版本
        /// </summary>
        public string specifiedDevices;

        /// <summary>
        /// 指定的L2版本
        /// </summary>
        public string specifiedMcuVersions;

        /// <summary>
        /// 指定的软件版本
        /// </summary>
        public string specifiedSwVersions;
        /// <summary>
        /// Kept as the server sends it; this code doesn't interpret it.
        /// </summary>
        public string state;

        /// <summary>
        /// 服务器记录的id
        /// </summary>
        public string swVersionId;

        /// <summary>
        /// 固件更新版本
        /// </summary>
        public string swVersionNo;

        /// <summary>
        /// 应用场景
        /// </summary>
        public string whereUsed;
    }
    #endregion
    /// <summary>
    /// 设备配置
    /// </summary>
    public class CompanyProfile
    {
        /// <summary>
        /// One configuration entry as a key/value string pair; values are not typed here.
        /// </summary>
        public string profile_key { set; get; }
        public string profile_value { set; get; }
      
    }
}
