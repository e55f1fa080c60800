/*
 * Starts or stops operating-system processes for a script element whose action is start or stop,
 * with every setting read through GetParam on each access. Start launches Command, or an engine
 * with Command placed before the arguments, and stores the pid. It then either waits up to Timeout
 * seconds, killing the process tree and failing on timeout, or, when asynch is set, registers a
 * stop on rollback. The exit code is stored once the process has ended. Stop kills by pid, by
 * process name or by full executable path, optionally with the child tree, and ContinueOnError
 * decides whether kill failures throw or are logged.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using Fendelor.InstallManager.InstallTool.Rollback;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class ProcessCommand : ScriptCommandBase, IScriptCommand
    {
        /// <summary>
        /// In seconds; used when TimeOut is empty or not an integer.
        /// </summary>
        private const int DefaultProcessTimeout = 300;
        private const string PidKey = "pid";
        private const string ReturnCodeKey = "returncode";
        private Process _process;

        public ProcessCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.Process;
            ParseXML(xml);
        }

        private bool Asynch
        {
            // Only the text true, in any case, makes the start asynchronous.
            get { return (GetParam("asynch").ToLower() == "true"); }
        }

        private string Arguments
        {
            get
            {
                // Example: engine cscript.exe, command setup.vbs and arguments /q give the
                // argument line setup.vbs /q.
                if (GetParam("engine") != string.Empty)
                {
                    return string.Format("{0} {1}", GetParam("command"), GetParam("arguments"));
                }
                return GetParam("arguments");
            }
        }


        private bool Shell
        {
            get
            {
                if (GetParam("shell") != string.Empty)
                {
                    if (GetParam("shell").ToLower() == "true")
                    {
                        return true;
                    }
                }
                return false;
            }
        }


        private bool Visible
        {
            get
            {
                // Visible defaults to true; only the text false, in any case, hides the window.
                if (GetParam("visible") != string.Empty)
                {
                    if (GetParam("visible").ToLower() == "false")
                    {
                        return false;
                    }
                }

                return true;
            }
        }

        private string PidVarOut
        {
            get { return GetParam("pidvarout"); }
        }

        protected bool Recursive
        {
            get { return (GetParam("recursive").ToLower() == "true"); }
        }

        protected bool UsePath
        {
            get
            {
                bool blnResult = false;
                string value = GetParam("UsePath");

                // bool.TryParse accepts true or True; anything else, including an empty value,
                // means false.
                if (!bool.TryParse(value, out blnResult))
                {
                    return false;
                }

                return blnResult;
            }
        }

        protected string Command
        {
            get { return GetParam("command"); }
        }

        private int PID
        {
            get
            {
                int pid;
                // -1 means no pid was given, which StopProcess takes as stop by name.
                if (int.TryParse(GetParam(PidKey), out pid))
                {
                    return pid;
                }
                return -1;
            }
        }

        protected int Timeout
        {
            get
            {
                string value = GetParam("TimeOut");
                int result;

                // Example: TimeOut 60 gives 60 seconds, while abc or an empty value falls back to
                // 300.
                if (value == string.Empty || !int.TryParse(value, out result))
                {
                    return DefaultProcessTimeout;
                }

                return result;
            }
        }

        protected string Type
        {
            get { return GetParam("Type"); }
        }


        public override void Start()
        {
            // Action is matched ignoring case, and base.Start runs only after the chosen action
            // returns without throwing.
            switch (Action.ToLower())
            {
                case "start":
                    StartProcess();
                    break;
                case "stop":
                    if (UsePath)
                    {
                        StopProcessByPath();
                    }
                    else
                    {
                        StopProcess();
                    }

                    break;
                default:
                    InvalidAction();
                    break;
            }

            base.Start();
        }

        private void StartProcess()
        {
            int pid = 0;

            ProcessStartInfo startInfo = new ProcessStartInfo();

            // Command is checked with ValidateFile even when an engine runs it, because it is then
            // passed as the engine's first argument.
            InstallUtility.ValidateFile(Command, LineNumber);

            // With an engine, the engine runs and the command goes ahead of its arguments.
            startInfo.FileName = GetParam("engine") != string.Empty ? GetParam("engine") : Command;

            // Example: "C:\Program Files\" /q becomes "C:\Program Files" /q. Under standard
            // Windows argument parsing, a backslash right before a closing quote would otherwise
            // escape that quote.
            var correctedArguments = Arguments.Replace("\\ ", " ").Replace("\\\" ", "\" " );

            startInfo.Arguments = correctedArguments;

            startInfo.WindowStyle = ProcessWindowStyle.Normal;
            startInfo.UseShellExecute = Shell;
            // CreateNoWindow takes effect only when UseShellExecute is false, so with shell set to
            // true, Visible has no effect.
            startInfo.CreateNoWindow = !Visible;

            using (_process = new Process())
            {
                _process.StartInfo = startInfo;


                _process.Start();
                pid = _process.Id;

                // The pid is stored right after the start and before any wait, so it is set even
                // if the wait later times out.
                SetComplexVarOut(PidKey, pid);

                if (!Asynch)
                {        
                    // Timeout is in seconds, so the default 300 becomes a 300000 millisecond wait.
                    bool timedOut = !_process.WaitForExit(Timeout * 1000);
                    if (timedOut)
                    {
                        // -1 is stored as output before the tree is killed and the command fails.
                        SetVarOut(-1);
                        ProcessUtility.KillTree(pid);

                        //will wait another second for it to die
                        _process.WaitForExit(1000);
                        throw new Exception(ErrorString("Process timed out"));
                    }
                }
                else
                {
                    // Only a process left running can be stopped on rollback; a finished one's
                    // id may belong to another process by then.
                    Context.Rollback.ProcessOps.StopProcessOnRollback(_process.Id).Commit();
                }

                // A process still running asynchronously has no exit code yet, so returncode is
                // left unset.
                if (_process.HasExited)
                {
                    SetComplexVarOut(ReturnCodeKey, _process.ExitCode);
                }
            }
        }

        /// <summary>
        /// Stops processes by pid when one is given, otherwise by process name equal to Command;
        /// by name, it afterwards fails if any process with that name remains.
        /// </summary>
        protected void StopProcess()
        {
            Process[] procs;

            // A pid with no running process makes GetProcessById throw here, outside the
            // ContinueOnError handling below.
            if (PID != -1)
            {
                procs = new Process[] { Process.GetProcessById(PID) };
            }
            else
            {
                // GetProcessesByName takes a name without extension, so Command must look like
                // notepad, not notepad.exe, to match anything.
                procs = Process.GetProcessesByName(Command);
            }

            if (procs.Length > 0)
            {
                foreach (Process p in procs)
                {
                    if (p != null)
                    {
                        // KillTree is not inside the try, so its failures propagate regardless of
                        // ContinueOnError.
                        if (Recursive)
                        {
                            KillTree(p.Id);
                        }
                        else
                        {
                            try
                            {
                                p.Kill();
                                // Waits up to Timeout seconds for each killed process to exit.
                                p.WaitForExit(Timeout * 1000);
                            }
                            catch (Exception ex)
                            {
                                var message = string.Format("Error killing process {0}", p.StartInfo.FileName);

                                if (ContinueOnError)
                                {
                                    LogAndNotify(message, ex);
                                }
                                else
                                {
                                    throw new Exception(ErrorString(message), ex);
                                }
                            }
                        }
                    }
                }
            }

            // A given pid that could not be killed has already been reported above.
            if (PID != -1)
            {
                return;
            }

            // Every process named Command must be gone; with ContinueOnError it is logged.
            procs = Process.GetProcessesByName(Command);
            if (procs.Length > 0)
            {
                string message = String.Format("Not all processes of pattern {0} could be killed.", Command);
                if (ContinueOnError)
                {
                    LogAndNotify(message, null);
                }
                else
                {
                    throw new Exception(message);
                }
            }
        }

        /// <summary>
        /// Matches by file name without extension, then keeps only processes whose main module path
        /// equals Command, ignoring case; a process that cannot be inspected is passed over.
        /// </summary>
        protected void StopProcessByPath()
        {
            // Example: Command C:\App\svc.exe looks up processes named svc, then keeps only those
            // whose main module is C:\App\svc.exe.
            var filename = Path.GetFileNameWithoutExtension(Command);
            var procs = Process.GetProcessesByName(filename);

            if (procs.Length > 0)
            {
                foreach (Process p in procs)
                {
                    string moduleFileName;
                    try
                    {
                        moduleFileName = p.MainModule.FileName;
                    }
                    catch (Exception)
                    {
                        continue;
                    }
                    if (p != null && string.Equals(moduleFileName, Command, StringComparison.OrdinalIgnoreCase))
                    {
                        if (Recursive)
                        {
                            KillTree(p.Id);
                        }
                        else
                        {
                            try
                            {
                                // Unlike StopProcess, no wait follows Kill here, and no check for
                                // remaining processes comes afterwards.
                                p.Kill();
                            }
                            catch (Exception ex)
                            {
                                string message = string.Format("Error killing process {0}", p.StartInfo.FileName);

                                if (ContinueOnError)
                                {
                                    LogAndNotify(message, ex);
                                }
                                else
                                {
                                    throw new Exception(ErrorString(message), ex);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Kills each id that ProcessUtility.GetChildProcessIds returns for pid, then pid itself,
        /// waiting up to Timeout seconds after each kill. A process that has already ended before
        /// its turn makes GetProcessById throw.
        /// </summary>
        private void KillTree(int pid)
        {
            List<int> childProcessIds = ProcessUtility.GetChildProcessIds(pid);
            foreach (int childId in childProcessIds)
            {
                using (Process process = Process.GetProcessById(childId))
                {
                    process.Kill();
                    process.WaitForExit(Timeout * 1000);
                }
            }

            using (Process process = Process.GetProcessById(pid))
            {
                process.Kill();
                process.WaitForExit(Timeout * 1000);
            }
        }

        /// <summary>
        /// Stores processId under the lower-cased pidvarout name, and only when that name is
        /// non-empty.
        /// </summary>
        private void SetPidVarOut(int processId)
        {
            var varName = PidVarOut.ToLower();
            if (!String.IsNullOrEmpty(varName))
            {
                var processIdStr = processId.ToString();
                Context.VariableManager.SetVariable(varName, processIdStr);
            }
        }
    }
}
