/*
 * Sends application log messages to NLog and, through the public OutLog wrapper, also to the
 * console. NLogLogging exposes static level methods over one shared NLog logger. OutLog calls it:
 * warn always writes to both the console and NLog, while info writes to both only while the shared
 * static enableLog flag is true.
 */
using NLog;
using System;

namespace CalvoRio.Logging
{
    internal class NLogLogging
    {
        /// <summary>
        /// One logger for the whole class. NLog names it after this class, so every message from
        /// the level methods carries that logger name.
        /// </summary>
        private static Logger _logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// The private constructor keeps callers on the static methods.
        /// </summary>
        private NLogLogging()
        {

        }

        public static void Trace(string strMsg)
        {

            _logger.Trace(strMsg);

        }
        public static void Debug(string strMsg)
        {
            _logger.Debug(strMsg);
        }
        public static void Info(string strMsg)
        {
            _logger.Info(strMsg);
        }
        public static void Warn(string strMsg)
        {
            _logger.Warn(strMsg);
        }

        public static void Error(string strMsg)
        {
            _logger.Error(strMsg);
        }

        public static void Fatal(string strMsg)
        {
            _logger.Fatal(strMsg);
        }
    }

    public class OutLog
    {
        /// <summary>
        /// Any caller can change this flag directly. It gates info output only; warn is never
        /// affected.
        /// </summary>
        public static bool enableLog = true;
        /// <summary>
        /// enable/disable log out put
        /// </summary>
        /// <param name="enable"></param>
        public static void setEnableLog(bool enable)
        {
            // The change is logged at warn level first, so it is recorded even when logging is
            // being turned off.
            warn("[OutLog][setEnableLog] enable:" + enable.ToString());
            enableLog = enable;
        }
        /// <summary>
        /// always output warn level log message in cmd
        /// </summary>
        /// <param name="message"></param>
        public static void warn(string message)
        {
            Console.WriteLine(message);
            NLogLogging.Warn(message);
        }
        /// <summary>
        /// output info level log message in cmd by setting.
        /// </summary>
        /// <param name="message"></param>
        public static void info(string message)
        {
            if (enableLog)
            {
                Console.WriteLine(message);
            }
            if (enableLog)
            {
                NLogLogging.Info(message);
            }
        }
    }
}
