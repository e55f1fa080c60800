/*
 * These tests read back the log file in the current folder's logs folder to check LogWrap's output
 * for instance calls, static calls and exceptions.
 */
using System;
using System.IO;
using Fendelor.Logging;
using Xunit;

namespace Fendelor.Logging.Tests
{
    public class LogWrapTests
    {
        /// <summary>
        /// The file name includes the AppDomain's friendly name. A missing file gives an empty
        /// string, so the Contains checks fail rather than throw.
        /// </summary>
        static string LogText()
        {
            // The configured "logs/LoggingTests.log" keeps its folder.
            string path = Path.Combine(Directory.GetCurrentDirectory(), "logs", "LoggingTests_" + AppDomain.CurrentDomain.FriendlyName + ".log");
            return File.Exists(path) ? File.ReadAllText(path) : "";
        }

        [Fact]
        public void InstanceAndStaticCallsReachTheUserScopedFile()
        {
            new LogWrap("TestSource").Log("instance message", LogSeverity.Warning, LogCategory.Functionality);
            LogWrap.Write("static message", LogSeverity.Error, LogCategory.Functionality);

            string text = LogText();
            // After the '|', both entries must carry the calling test's frame. The instance entry
            // then names its source, while the static one is followed directly by '---'.
            string at = Environment.NewLine + "   at Fendelor.Logging.Tests.LogWrapTests.InstanceAndStaticCallsReachTheUserScopedFile(.)|";
            Assert.Contains("Warning [Functionality] instance message|" + at + Environment.NewLine + "LogSource: TestSource", text);
            Assert.Contains("Error [Functionality] static message|" + at + Environment.NewLine + "---", text);
        }

        [Fact]
        public void ExceptionContextGivesItsTextAndExtraProperties()
        {
            // Win32Exception's HResult is 0x80004005 whatever its native code. So that value shows
            // in the header, and 5 appears as NativeErrorCode.
            string text = LogWrap.FormatException(new System.ComponentModel.Win32Exception(5, "denied"));

            Assert.StartsWith("System.ComponentModel.Win32Exception (0x80004005): denied", text);
            Assert.Contains("Additional Exception Details:", text);
            Assert.Contains("  NativeErrorCode: 5", text);
            Assert.Contains("WindowsIdentity: ", text);

            LogWrap.Log("Src", null, new InvalidOperationException("broken"), LogSeverity.Critical, LogCategory.Functionality);
            Assert.Contains("Critical [Functionality] |System.InvalidOperationException: broken", LogText());
        }

        [Fact]
        public void MissingMessageIsNamed()
        {
            Assert.StartsWith("Log command did not contain message", LogWrap.Verbose(null));
        }
    }
}
