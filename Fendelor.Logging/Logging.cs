using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Diagnostics.CodeAnalysis;
using System.Security.Principal;

using Microsoft.Practices.EnterpriseLibrary.Logging;
using Microsoft.Practices.EnterpriseLibrary.Logging.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Logging.Formatters;
using Microsoft.Practices.EnterpriseLibrary.Logging.TraceListeners;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration.ObjectBuilder;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;
using Microsoft.Practices.ObjectBuilder2;

namespace Fendelor.Logging
{
    /// <summary>
    /// Severity
    /// </summary>
    public enum LogSeverity
    {
        Critical,
        Error,
        Warning,
        Information,
        Verbose
    }

    /// <summary>
    /// Represents "known" category constants
    /// </summary>
    public class LogCategory
    {
        public static readonly string Functionality = "Functionality";
        public static readonly string Usability = "Usability";
        public static readonly string Reliability = "Reliability";
        public static readonly string Performance = "Performance";
        public static readonly string Supportability = "Supportability";
        public static readonly string Security = "Security";
        public static readonly string Common = "Common";
    }

    /// <summary>
    /// LogWrap is a wrapper around the EntLib Logger --- it presents the exact same signature as Logger, though 
    /// it hides the source param and hard-wires it to the passed in "source"; this saves a TON of copy/pasted code for VALNORO.
    /// </summary>
    public class LogWrap
    {
        /// <summary>
        /// Holds the single "LogSource" entry, passed as extended properties on every instance Log
        /// call.
        /// </summary>
        readonly Dictionary<string, object> logSourceMap;

        /// <param name="source"></param>
        public LogWrap(string source)
        {
            logSourceMap = new Dictionary<string, object>();
            logSourceMap.Add(sourceProp, source);
        }

        /// <remarks>
        /// Messages follow these guidelines:
        /// Essentially: 
        ///               Message: What were we trying to do; Component(class) & Method; any parameters are logged; optional verbosity.  
        ///               
        ///               Exception: what did the user do; what did we find specificially wrong? If I didn't do X, would this have made sense?; 
        ///               additional parameters if already known; Component(class) & Method; include the type of exception? 
        ///               
        ///             Independent Message: A helpful written note that denotes what the method is doing, or how to best get around the environment. e.g. why this is occuring at this point. 
        ///               
        /// If a parameter is a password or other sensitive information, include that it's a parameter(and what type), but don't include its value. 
        /// If a parameter is a complex class, use object.ToString() if that given class has been overridden; otherwise, log a list of relevant values.
        /// Do we need the current state of anything to be included in our performance profiler? 
        /// Do not use the constructors of eitherException or ArgumentException to create Message text, as this encourages structured development. 
        /// Do not use concatenated strings or StringBuilder to create Message text.
        ///  Do not create localizable resource strings for Message text.
        /// </remarks>
        /// <param name="msg"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        public void Log(string msg, LogSeverity severity, string category)
        {
            string title = FetchDetails(msg, null);
            // The parse works only because every LogSeverity name is also a TraceEventType member
            // name; renaming or adding a severity without a matching TraceEventType member makes
            // Enum.Parse throw ArgumentException on every call.
            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());

            // Overloads without a priority use 2; the event id is always 0.
            Logger.Write(title, category, 2, 0, eventType, msg, logSourceMap);
        }

        /// <param name="msg"></param>
        /// <param name="context"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        public void Log(string msg, object context, LogSeverity severity, string category)
        {
            string title = FetchDetails(msg, context);
            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());

            Logger.Write(title, category, 2, 0, eventType, msg, logSourceMap);
        }

        /// <param name="msg"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        /// <param name="priority"></param>
        public void Log(string msg, LogSeverity severity, string category, int priority)
        {
            string title = FetchDetails(msg, null);
            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());

            Logger.Write(title, category, priority, 0, eventType, msg, logSourceMap);
        }

        /// <param name="msg"></param>
        /// <param name="context"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        /// <param name="priority"></param>
        public void Log(string msg, object context, LogSeverity severity, string category, int priority)
        {
            string title = FetchDetails(msg, context);
            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());

            Logger.Write(title, category, priority, 0, eventType, msg, logSourceMap);
        }

        /// <param name="source"></param>
        /// <param name="msg"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        public static void Log(string source, string msg, LogSeverity severity, string category)
        {
            string title = FetchDetails(msg, null);

            Dictionary<string, object> src = new Dictionary<string, object>();
            src.Add(sourceProp, source);

            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());
            Logger.Write(title, category, 2, 0, eventType, msg, src);
        }

        /// <param name="source"></param>
        /// <param name="msg"></param>
        /// <param name="context"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        public static void Log(string source, string msg, object context, LogSeverity severity, string category)
        {
            string title = FetchDetails(msg, context);

            Dictionary<string, object> src = new Dictionary<string, object>();
            src.Add(sourceProp, source);

            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());
            Logger.Write(title, category, 2, 0, eventType, msg, src);
        }

        /// <param name="source"></param>
        /// <param name="msg"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        /// <param name="priority"></param>
        public static void Log(string source, string msg, LogSeverity severity, string category, int priority)
        {
            string title = FetchDetails(msg, null);

            Dictionary<string, object> src = new Dictionary<string, object>();
            src.Add(sourceProp, source);

            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());
            Logger.Write(title, category, priority, 0, eventType, msg, src);
        }

        /// <param name="source"></param>
        /// <param name="msg"></param>
        /// <param name="context"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        /// <param name="priority"></param>
        public static void Log(string source, string msg, object context, LogSeverity severity, string category, int priority)
        {
            string title = FetchDetails(msg, context);

            Dictionary<string, object> src = new Dictionary<string, object>();
            src.Add(sourceProp, source);

            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());
            Logger.Write(title, category, priority, 0, eventType, msg, src);
        }

        /// <param name="msg"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        public static void Write(string msg, LogSeverity severity, string category)
        {
            string title = FetchDetails(msg, null);
            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());

            Logger.Write(title, category, 2, 0, eventType, msg);
        }

        /// <param name="msg"></param>
        /// <param name="context"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        public static void Write(string msg, object context, LogSeverity severity, string category)
        {
            string title = FetchDetails(msg, context);
            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());

            Logger.Write(title, category, 2, 0, eventType, msg);
        }

        /// <param name="msg"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        /// <param name="priority"></param>
        public static void Write(string msg, LogSeverity severity, string category, int priority)
        {
            string title = FetchDetails(msg, null);
            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());

            Logger.Write(title, category, priority, 0, eventType, msg);
        }

        /// <param name="msg"></param>
        /// <param name="context"></param>
        /// <param name="severity"></param>
        /// <param name="category"></param>
        /// <param name="priority"></param>
        public static void Write(string msg, object context, LogSeverity severity, string category, int priority)
        {
            string title = FetchDetails(msg, context);
            TraceEventType eventType = (TraceEventType)Enum.Parse(typeof(TraceEventType), severity.ToString());

            Logger.Write(title, category, priority, 0, eventType, msg);
        }        

        /// <summary>
        /// Determine who spawned this call
        /// </summary>
        /// <param name="title"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string FetchDetails(string title, object context)
        {
            string log_msg = string.Empty;

            // The title never contains the message text, which goes separately to Logger.Write;
            // the title starts empty unless both message and context are missing.
            if (string.IsNullOrEmpty(title) && context == null)
            {
                log_msg = noMessage;
            }

            // An Exception context replaces the whole title, including the missing-message text,
            // with the expanded exception. Any other non-null context is ignored apart from
            // suppressing the missing-message text.
            if (context is Exception)
            {
                log_msg = FormatException(context as Exception);
            }
            else
            {
                // Frame 0 is FetchDetails and frame 1 is the public Log, Write or Verbose
                // overload, so frame 2 is that overload's caller. This holds only while
                // FetchDetails is called directly from a public overload; NoInlining keeps this
                // method's own frame on the stack.
                StackFrame frame = new StackTrace().GetFrame(2);
                string type = frame.GetMethod().DeclaringType.FullName;
                string method = frame.GetMethod().Name;

                // For example, a call from Foo.Bar.Run gives a newline followed by "   at
                // Foo.Bar.Run(.)".
                log_msg += string.Format(Environment.NewLine + "   at {0}.{1}(.)", type, method);
            }

            return log_msg;
        }

        static readonly string sourceProp = "LogSource";
        static readonly string noMessage = "Log command did not contain message";
        static string FetchWindowsIdentity()
        {
            // The {0} placeholder is filled with the user name, or with a fixed text when reading
            // the identity is refused.
            string info = "\n\nWindowsIdentity: {0}";

            try
            {
                info = string.Format(info, WindowsIdentity.GetCurrent().Name);
            }
            catch (System.Security.SecurityException)
            {
                info = string.Format(info, "{Permission Denied}");
            }

            return info;
        }

        public static string FormatException(System.Exception currException)
        {
            StringBuilder stackTrace = new StringBuilder(currException.ToString());
            string exMsg = currException.Message ?? "";
            // Extra properties are listed only when the exception message is a single line.
            if (!exMsg.Contains(Environment.NewLine))
            {
                bool first = false;
                foreach (PropertyInfo pi in currException.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
                {
                    // Only public instance properties declared on a subclass of Exception are
                    // considered, because Message and StackTrace are already part of ToString().
                    if (pi.Name != "Message" && pi.Name != "StackTrace" && pi.DeclaringType != typeof(Exception))
                    {
                        if (pi.PropertyType.IsPrimitive || pi.PropertyType == typeof(string))
                        {
                            object obj = null;
                            try
                            {
                                // A getter that throws is wrapped in TargetInvocationException;
                                // the value then stays null.
                                obj = pi.GetValue(currException, null);
                            }
                            catch (TargetInvocationException)
                            {
                                //user doesnt have permission to get value of this property. ignore the value.                            
                            }

                            string objString = obj as string;                        
                            // Primitives are always listed, even when the getter failed and the
                            // value prints empty; strings are listed only when non-empty. For
                            // example, an int ErrorCode of 5 is appended as "  ErrorCode: 5".
                            if (pi.PropertyType.IsPrimitive || !string.IsNullOrEmpty(objString))
                            {
                                // The header is written once, before the first listed property;
                                // each later property goes on a new line.
                                if (first == false)
                                {
                                    stackTrace.AppendLine("\n\nAdditional Exception Details:");
                                    first = true;
                                }
                                else
                                {
                                    stackTrace.AppendLine();
                                }

                                stackTrace.AppendFormat("  {0}: {1}", pi.Name, obj);
                            }
                        }
                    }
                }
            }          

            // The Windows identity is always appended last, whether or not any properties were
            // listed.
            stackTrace.Append(FetchWindowsIdentity());

            return stackTrace.ToString();
        }

        /// <summary>
        /// Adds the 'source' via reflection; then, formats the string you need within this class. Return value may not be used; it's provided as 
        /// a convenience. 
        /// </summary>
        /// <param name="msg"></param>
        /// <returns></returns>
        public static string Verbose(string msg)
        {
            msg = FetchDetails(msg, null);
            return msg;
        }

        /// <summary>
        /// Adds the 'source' via reflection; then, formats the string you need within this class. Return value may not be used; it's provided as 
        /// a convenience. 
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="atts"></param>
        /// <returns></returns>
        public static string Verbose(string msg, params object[] atts)
        {
            if (atts != null && atts.Length > 0)
            {
                // Arguments are formatted into msg before the caller location is added; without
                // arguments, braces in msg are left as they are.
                msg = string.Format(msg, atts);
            }

            msg = FetchDetails(msg, null);

            return msg;
        }

        /// <summary>
        /// Adds the 'source' via reflection; then, formats the string you need within this class. Return value may not be used; it's provided as 
        /// a convenience. 
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="ex"></param>
        /// <returns></returns>
        public static string Verbose(string msg, Exception ex)
        {
            return FetchDetails(msg, ex);
        }
    }

    /// <summary>
    /// A rolling flat-file listener whose file name includes the current AppDomain's friendly name,
    /// so each application writes to its own file.
    /// </summary>
    public class UserScopeRollingFileListener : RollingFlatFileTraceListener
    {

        public UserScopeRollingFileListener(string fileName,
                                            string header,
                                            string footer,
                                            ILogFormatter formatter,
                                            int rollSizeKB,
                                            string timeStampPattern,
                                            RollFileExistsBehavior rollFileExistsBehavior,
                                            RollInterval rollInterval)
            : base(GetUserScopedFilePath(fileName), header, footer, formatter, rollSizeKB, timeStampPattern, rollFileExistsBehavior, rollInterval)
        {
        }

        protected static string GetUserScopedFilePath(string logFileName)
        {
            AppDomain domain = Thread.GetDomain();

            // The AppDomain friendly name goes before the extension, in the configured folder. For
            // example, "logs\app.log" in domain "MyApp.exe" becomes "logs\app_MyApp.exe.log"; a
            // relative folder resolves against the current directory.
            return Path.Combine(Path.GetDirectoryName(logFileName) ?? string.Empty, Path.GetFileNameWithoutExtension(logFileName) +
                                 "_" + domain.FriendlyName + Path.GetExtension(logFileName));
        }
    }
    #region User-scoped Trace listener Configuration Source Elements
    /// <summary>
    /// This attribute is how Enterprise Library finds the assembler that builds a listener from
    /// this configuration element.
    /// </summary>
    [AssemblerAttribute(typeof(UserScopedRollingTraceListenerAssembler))]
    public class UserScopedRollingTraceListenerData : RollingFlatFileTraceListenerData
    {
        public UserScopedRollingTraceListenerData()
            : base()
        {
        }
    }
    #endregion

    [SuppressMessage("Microsoft.Design", "CA1058:TypesShouldNotExtendCertainBaseTypes")]
    public class UserScopedRollingTraceListenerAssembler : RollingTraceListenerAssembler
    {
        public UserScopedRollingTraceListenerAssembler()
            : base()
        {
        }

        [SuppressMessage("Microsoft.Contracts", "CA2000")]
        public override TraceListener Assemble(IBuilderContext context, TraceListenerData objectConfiguration,
            IConfigurationSource configurationSource, ConfigurationReflectionCache reflectionCache)
        {
            // The cast throws InvalidCastException if this assembler is given any other listener
            // configuration type.
            UserScopedRollingTraceListenerData castedObjectConfiguration
                = (UserScopedRollingTraceListenerData)objectConfiguration;

            ILogFormatter formatter = base.GetFormatter(context, castedObjectConfiguration.Formatter, configurationSource, reflectionCache);

            // The configured FileName is passed as given; the listener constructor adds the
            // AppDomain name to it.
            UserScopeRollingFileListener listener =
                new UserScopeRollingFileListener(
                    castedObjectConfiguration.FileName,
                    castedObjectConfiguration.Header,
                    castedObjectConfiguration.Footer,
                    formatter,
                    castedObjectConfiguration.RollSizeKB,
                    castedObjectConfiguration.TimeStampPattern,
                    castedObjectConfiguration.RollFileExistsBehavior,
                    castedObjectConfiguration.RollInterval);

            return listener;
        }
    }

}
