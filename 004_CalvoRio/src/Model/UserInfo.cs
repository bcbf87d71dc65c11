/*
 * Plain public fields for a user, company and session; login fills them and UserInfoHelper saves
 * them.
 */
namespace CalvoRio.Model
{
    public class UserInfo
    {
        public string userId;
        public string userName;
        public string account;

        public string password;

        public string companyId;
        public string companyNo;
        public string companyName;

        public string sessionId;
        public bool autoLogin;
    }
}
