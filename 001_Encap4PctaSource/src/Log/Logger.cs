/*
 * Sends log text through System.Diagnostics.Trace to the file listener that InitTraceListener
 * installs. LogOut takes either a single string or a list that it joins into one block.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Security.Cryptography;

namespace Encap4Pcta.Source.Log
{
    public class Logger
    {
        public static void InitTraceListener(string log_FilePath)
        {
            // Clearing also removes the default listener, so afterwards only the file receives
            // output. An empty path therefore leaves no listeners, and LogOut writes nothing.
            Trace.Listeners.Clear();
            Trace.AutoFlush = true;

            if (log_FilePath != null && log_FilePath != "" && Trace.Listeners.Count == 0)
            {
                Trace.Listeners.Add(new TextWriterTraceListener(log_FilePath));
            }
        }

        public static void LogOut(string msg)
        {
            if (Trace.Listeners.Count != 0)
            {
                try
                {
                    Trace.WriteLine(msg != null ? msg : "");
                }
                catch (Exception e)
                {
                    // Write failures are reported through Trace itself, with a timestamp and the
                    // exception text.
                    Trace.WriteLine($"{DateTime.Now:yyyy-MM-dd_HH:mm:ss} LoggerError:\n{e}");
                }
            }
        }

        public static void LogOut(List<string> msgs)
        {
            string msgConnected = "";
            for (int i = 0; i < msgs.Count; i++)
            {
                // Each entry ends with "\n", and WriteLine adds one more line end, so blocks in
                // the log are separated by a blank line.
                msgConnected += $"{msgs[i]}\n";
            }
            LogOut(msgConnected);
        }
    }
}
