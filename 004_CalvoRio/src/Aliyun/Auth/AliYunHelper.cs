using System;
using CalvoRio.Logging;
using CalvoRio.Saas;

namespace CalvoRio.Aliyun.Auth
{
    public class AliYunHelper
    {
        /// <summary>
        /// Fetches fresh temporary storage keys from the cloud at CloudApiUrl; null when the cloud
        /// can't be reached or refuses, so callers give up before any storage call.
        /// </summary>
        public static AliYunKeys GetYunKeys()
        {
            try
            {
                AliYunKeys keys = ApiRequest.getAccessToken();
                if (keys == null || string.IsNullOrEmpty(keys.accessKeyId) || string.IsNullOrEmpty(keys.accessKeySecret))
                {
                    OutLog.info("[AliYunHelper][GetYunKeys] no keys in the answer");
                    return null;
                }
                return keys;
            }
            catch (Exception e)
            {
                OutLog.info("[AliYunHelper][GetYunKeys] error:" + e.Message);
                return null;
            }
        }
    }
}
