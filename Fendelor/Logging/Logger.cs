/*
 * Every Log overload funnels into the four-argument Log, which maps the LogLevel to a LogSeverity,
 * optionally prefixes the method, and hands the message to LogWrap with any exception swallowed.
 */
using System;
using System.Reflection;

namespace Fendelor.Logging
{
    /// <summary>
    /// Writes library messages through LogWrap. Never throws: callers log from inside catch blocks.
    /// </summary>
    public static class Logger
    {
        public static void Log(LogLevel level, Exception ex)
        {
            Log(level, ex, null, null);
        }

        public static void Log(LogLevel level, string message)
        {
            Log(level, null, message, null);
        }

        public static void Log(LogLevel level, Exception ex, MethodBase method)
        {
            Log(level, ex, null, method);
        }

        public static void Log(LogLevel level, string message, MethodBase method)
        {
            Log(level, null, message, method);
        }

        public static void Log(LogLevel level, Exception ex, string message, MethodBase method)
        {
            try
            {
                // Debug maps to Verbose; any other level must name a LogSeverity member, or
                // Enum.Parse throws and nothing is written.
                LogSeverity severity = level == LogLevel.Debug ? LogSeverity.Verbose : (LogSeverity)Enum.Parse(typeof(LogSeverity), level.ToString());
                // With a method, "text" becomes "Ns.Type.Run: text"; a null message still gets the
                // prefix.
                if (method != null)
                    message = method.DeclaringType + "." + method.Name + ": " + message;
                LogWrap.Write(message, ex, severity, LogCategory.Functionality);
            }
            catch (Exception)
            {
                // Logging must not disturb the caller.
            }
        }
    }
}
