namespace CalvoRio.Aliyun.Auth
{
    /// <summary>
    /// Temporary storage credentials as the cloud's getAccessToken JSON carries them.
    /// </summary>
    public class AliYunKeys
    {
        public string accessKeyId { get; set; }
        public string accessKeySecret { get; set; }
        public string securityToken { get; set; }
    }
}
