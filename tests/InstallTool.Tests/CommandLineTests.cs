/*
 * Runs InstallTool.exe the way a user would, through ScriptRunner, on a script given as a file or
 * packed in a password-protected archive, and checks its exit code and console output. Each test
 * gets its own runner, which xUnit disposes after the test. Relative paths resolve against the
 * runner's folder.
 */
using System;
using System.IO;
using Ionic.Zip;
using Xunit;

namespace InstallTool.Tests
{
    /// <summary>InstallTool.exe as a user starts it.</summary>
    public class CommandLineTests : IDisposable
    {
        readonly ScriptRunner runner = new ScriptRunner();

        public void Dispose() { runner.Dispose(); }

        /// <summary>
        /// The info event prints its message with %who% replaced by the variable given on the
        /// command line.
        /// </summary>
        const string Script = @"<executionScript>
<section name='install'>
  <event type='info' message='hello %who%'/>
</section>
</executionScript>";

        [Fact]
        public void RunsAScriptFromAFolderAndPrintsItsVariables()
        {
            Directory.CreateDirectory(runner.PathOf("scripts"));
            File.WriteAllText(runner.PathOf("scripts/main.xml"), Script);
            string output;
            // -v takes comma-separated name=value pairs with spaces around = trimmed, and
            // --printvars lists them back as name = value.
            Assert.Equal(0, runner.Tool("-s install -x scripts/main.xml -v \"who = world, n=1\" --nolemssservervars --printvars", out output));
            Assert.Contains("*** [Script Event] Type:Info Msg:hello world ***", output);
            Assert.Contains("who = world", output);
            Assert.Contains("n = 1", output);
            // No numbered copy of the script is left beside it after the run.
            Assert.False(File.Exists(runner.PathOf("scripts/LM_NumberedScriptFile.xml")));
        }

        [Fact]
        public void RunsTheMainScriptOfAnArchive()
        {
            using (ZipFile zip = new ZipFile())
            {
                zip.Password = "secret";
                zip.AddEntry("Scripts/MainScript.xml", Script.Replace("<event", "<file action='extract' filename='payload/*.txt' destination='" + runner.Folder + "'/>\n  <event"));
                zip.AddEntry("payload/a.txt", "payload");
                Directory.CreateDirectory(runner.PathOf("sub"));
                zip.Save(runner.PathOf("sub/package.zip"));
            }
            string output;
            // -section= works like -s, and -p supplies the archive password.
            Assert.Equal(0, runner.Tool("-section=install -a sub/package.zip -p secret -v who=archive", out output));
            Assert.Contains("Msg:hello archive", output);
            Assert.Equal("payload", File.ReadAllText(runner.PathOf("a.txt")));
        }

        [Fact]
        public void HelpAndBadInputEndWithMinusOne()
        {
            string output;
            // Failure exits with -1, which the parent sees as 255 once only the low eight bits of
            // the status remain.
            Assert.Equal(255, runner.Tool("", out output));
            Assert.Contains("Usage:", output);
            Assert.Equal(255, runner.Tool("-x script.xml", out output));

            File.WriteAllText(runner.PathOf("script.xml"), Script);
            // A variable without = is rejected as wrongly formatted.
            Assert.Equal(255, runner.Tool("-s install -x script.xml -v novalue", out output));
            Assert.Contains("Exception message: Variables is in wrong format.", output);
            Assert.Equal(255, runner.Tool("-s deploy -x script.xml", out output));
            Assert.Contains("Section deploy not found", output);
        }
    }
}
