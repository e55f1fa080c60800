/*
 * Gives each test its own temporary folder, writes a script into it as script.xml and runs it
 * through Installer.ExecuteScript, recording every script event in Events as a "type: message"
 * string. After a run, Installer holds the instance that ran, so Var reads that run's variables.
 * Rollback and Tool instead use a fresh Installer, or the built assembly under mono, with the
 * folder as the current directory.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Fendelor.InstallManager.InstallTool;
using Fendelor.InstallManager.InstallTool.ScriptCommands;

namespace InstallTool.Tests
{
    /// <summary>
    /// Runs a script as the program does (Installer.ExecuteScript on a script file), or the program
    /// itself, in a temporary folder.
    /// </summary>
    public class ScriptRunner : IDisposable
    {
        /// <summary>
        /// The "N" format gives 32 hex digits without hyphens, so each runner gets a distinct
        /// folder under the system temp path.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "it-" + Guid.NewGuid().ToString("N"));
        public readonly List<string> Events = new List<string>();
        public Installer Installer;

        public ScriptRunner()
        {
            Directory.CreateDirectory(Folder);
        }

        public string PathOf(string name)
        {
            return Path.Combine(Folder, name);
        }

        public InstallToolConfig Config(string script, string section = "install")
        {
            // Each call overwrites the same script.xml, so a runner holds only one script at a
            // time.
            File.WriteAllText(PathOf("script.xml"), script);
            return new InstallToolConfig
            {
                InitialScriptPath = PathOf("script.xml"),
                SectionName = section,
                IsCommandLoggingEnabled = true,
                ScriptEventCallback = (type, message) => Events.Add(type + ": " + message)
            };
        }

        public ScriptRunner Run(string script, string section = "install")
        {
            return Run(Config(script, section));
        }

        public ScriptRunner Run(InstallToolConfig config)
        {
            // A new Installer is made for each run, and Var reads from it, so Var must be called
            // after Run because Installer is null before then.
            Installer = new Installer();
            Installer.ExecuteScript(config);
            return this;
        }

        /// <summary>Runs the section with rollback recorded, then returns the rollback folder.</summary>
        public string RunWithRollback(string body)
        {
            InstallToolConfig config = Config("<executionScript>\n<section name='install'>\n" + body + "\n</section>\n</executionScript>");
            config.RollbackDirectory = PathOf("rollback");
            Run(config);
            return config.RollbackDirectory;
        }

        /// <summary>Runs the recorded rollback as a caller does, from the test folder.</summary>
        public void Rollback(string rollbackDirectory)
        {
            string current = Environment.CurrentDirectory;
            // The current directory is shared by the whole process, so the finally restores it
            // even when Rollback throws, keeping later tests unaffected.
            Environment.CurrentDirectory = Folder;
            try { new Installer().Rollback(rollbackDirectory); }
            finally { Environment.CurrentDirectory = current; }
        }

        public string Var(string name)
        {
            return Installer.GetVariableValue(name);
        }

        /// <summary>Starts InstallTool.exe under mono in the folder; returns its exit code and output.</summary>
        public int Tool(string arguments, out string output)
        {
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + typeof(Installer).Assembly.Location + "\" " + arguments)
            {
                WorkingDirectory = Folder,
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardInput = true
            };
            using (Process process = Process.Start(start))
            {
                // Closing stdin lets a tool that reads input see end of stream instead of waiting,
                // and reading all output before WaitForExit keeps a full pipe from blocking the
                // child.
                process.StandardInput.Close();
                output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                return process.ExitCode;
            }
        }

        public void Dispose()
        {
            // Deletes recursively, taking script.xml and any rollback folder with it.
            Directory.Delete(Folder, true);
        }
    }
}
