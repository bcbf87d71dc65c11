/*
 * Checks a HASP license feature against the local license manager and reports true only when the
 * login returns StatusOk.
 */
using Aladdin.HASP;
using System;
namespace CalvoRio.License
{
    /// <summary>
    /// butt license
    /// </summary>
    public class ThalesLicense
    {
        /// <summary>
        /// Limits the login to the license manager on localhost, so keys served from other machines
        /// are not searched.
        /// </summary>
        public const string localScope= "<?xml version=\"1.0\" encoding=\"UTF-8\" ?>"
            + " <haspscope>"
            + "    <license_manager hostname =\"localhost\" />"
            + " </haspscope>";

        private const string vendorCodeString = "<VENDOR_CODE>";
        public static bool CheckStatus()
        {
            try
            {
                HaspFeature feature = new HaspFeature(10);//授权需要的功能码(feature code)
                using (Hasp hasp = new Hasp(feature))
                {
                    HaspStatus status = hasp.Login(vendorCodeString, localScope); // Login to feature, decrements session counter, etc...

                    System.Console.WriteLine("ThalesLicense" + status);

                    // Any other status, and any exception, gives false; the status is also written
                    // to the console.
                    if (status == HaspStatus.StatusOk)
                        return true;
                }
            }
            catch (Exception ex)
            {
                CalvoRio.Logging.OutLog.info("[ThalesLicense]Exception:" + ex.Message);
                return false;
            }
            return false;

        }

    }
}
