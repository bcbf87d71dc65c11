/*
 * Each test drives the static ApiRequest client against one of two things: a Cloud server seeded
 * with Cloud.Data, or a loopback port where nothing listens. It then checks what the client
 * returns, a CloudResult for login and an exception or null for the other calls. ApiRequest keeps
 * its address, user and timeout handler in static members, so every test restores them: Cloud does
 * it in Dispose, and the last test in its finally block.
 */
using System;
using CalvoRio.Model;
using CalvoRio.Saas;
using Xunit;

namespace CalvoRio.Tests
{
    /// <summary>How ApiRequest turns the cloud's error codes and a missing cloud into results.</summary>
    public class ApiRequestTests
    {
        [Fact]
        public void Refused_login_carries_the_server_message()
        {
            using (new Cloud())
            {
                CloudResult<UserInfo> result = ApiRequest.login("C7", "wrong", "13900000007");
                Assert.False(result.result);
                Assert.Null(result.data);
                Assert.Equal("账号或密码错误", result.errorMsg);
            }
        }

        [Fact]
        public void Expired_session_12005_calls_onLogginTimeOut_once_else_passes_the_message()
        {
            using (new Cloud())
            {
                // The stale session id leads to the expired-session reply checked below. The first
                // call runs with no onLogginTimeOut handler set, and its message differs from the
                // one seen once a handler is set.
                ApiRequest.setCurrentUser(new UserInfo { sessionId = "stale" });
                Assert.Equal("登录超期，请重新登录", Assert.Throws<FromServerException>(() => ApiRequest.getCompanyProfile()).Message);

                int calls = 0;
                ApiRequest.onLogginTimeOut = () => calls++;
                Assert.Equal("登录超期", Assert.Throws<FromServerException>(() => ApiRequest.getCompanyProfile()).Message);
                Assert.Null(ApiRequest.CheckDeviceOTA());
                // There are two calls: one from getCompanyProfile, and one from CheckDeviceOTA,
                // which returns null rather than throwing.
                Assert.Equal(2, calls);
            }
        }

        // The local zone is one on summer time today: Sydney from October to April, else Berlin.
        [Fact]
        public void Timestamp_is_unix_milliseconds_also_on_summer_time()
        {
            string tz = Environment.GetEnvironmentVariable("TZ");
            // Picking whichever zone is on daylight saving right now lets the first assertion hold
            // all year. A timestamp built from local time with the offset dropped would be off by
            // at least 3,600,000 ms, far outside the 60,000 ms window.
            bool sydney = TimeZoneInfo.FindSystemTimeZoneById("Australia/Sydney").IsDaylightSavingTime(DateTime.UtcNow);
            Environment.SetEnvironmentVariable("TZ", sydney ? "Australia/Sydney" : "Europe/Berlin");
            // TimeZoneInfo caches the local zone, so the cache is cleared here for the new TZ to
            // take effect, and cleared again in finally.
            TimeZoneInfo.ClearCachedData();
            try
            {
                Assert.True(TimeZoneInfo.Local.IsDaylightSavingTime(DateTime.Now));
                Assert.InRange(long.Parse(ApiRequest.getTimestamp()) - DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), -60000, 60000);
            }
            finally
            {
                Environment.SetEnvironmentVariable("TZ", tz);
                TimeZoneInfo.ClearCachedData();
            }
        }

        [Fact]
        public void Unreachable_cloud_gives_the_network_error_and_nulls()
        {
            ApiRequest.setCloudApiUrl("http://127.0.0.1:" + Cloud.FreePort());
            try
            {
                CloudResult<UserInfo> result = ApiRequest.login("C7", "pw7", "13900000007");
                Assert.False(result.result);
                Assert.Equal("网络连接出错，请重试", result.errorMsg);
                Assert.Null(ApiRequest.checkOTA());
                Assert.Null(ApiRequest.CheckDeviceOTA());
                Assert.Throws<Exception>(() => ApiRequest.getCompanyProfile());
                Assert.Throws<Exception>(() => ApiRequest.getAccessToken());
                string dead = ApiRequest.getCloudApiUrl();
                Assert.False(ApiRequest.updatePCTAPlugin(dead, "n", "v", "c"));
                Assert.Null(ApiRequest.findByKey(dead));
                Assert.Null(ApiRequest.getFileUrl(dead, "a/b.zip"));
            }
            finally
            {
                ApiRequest.setCloudApiUrl(null);
            }
        }
    }
}
