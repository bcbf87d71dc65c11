/*
 * Reports whether the current Windows identity has the built-in Administrators role, so callers
 * can skip registry writes without it.
 */
using Encap4Pcta.Source.Log;
using System;
using System.Security.Principal;

namespace Encap4Pcta.Source.Support
{
    // PowerShell检测是否以管理员权限运行工具👍
    public class SupportUniversal
    {
        /// <returns>是否以管理员身份启动PowerShell</returns>
        public static bool IsAdministrator()
        {
            bool isAdministrator;
            try
            {
                WindowsIdentity identity = WindowsIdentity.GetCurrent();
                WindowsPrincipal principal = new WindowsPrincipal(identity);
                // Any failure in the identity lookup is treated as not being an administrator.
                isAdministrator = principal.IsInRole(WindowsBuiltInRole.Administrator);
            }
            // 若非管理员启动，PCTA_DepsFile版无法继续运行
            catch (Exception)
            {
                isAdministrator = false;
            }

            return isAdministrator;
        }
    }
}
