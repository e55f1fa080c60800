using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace Fendelor.InstallManager.InstallTool.Utility
{
    public static class ProcessUtility
    {
        /// <summary>
        /// The ids of the process's direct children, read from each process's parent id in
        /// /proc/[pid]/stat.
        /// </summary>
        public static List<int> GetChildProcessIds(int pid)
        {
            List<int> children = new List<int>();
            foreach (string directory in Directory.GetDirectories("/proc"))
            {
                int id;
                if (!int.TryParse(Path.GetFileName(directory), out id))
                {
                    continue;
                }
                try
                {
                    // "pid (name) state ppid ...": the name may hold spaces, so fields are counted
                    // after its closing parenthesis.
                    string stat = File.ReadAllText(Path.Combine(directory, "stat"));
                    string[] fields = stat.Substring(stat.LastIndexOf(')') + 2).Split(' ');
                    if (int.Parse(fields[1]) == pid)
                    {
                        children.Add(id);
                    }
                }
                catch (IOException)
                {
                    // The process ended while the list was read.
                }
            }
            return children;
        }

        /// <summary>
        /// Kills the process and all its descendants, children first.
        /// </summary>
        public static void KillTree(int pid)
        {
            foreach (int child in GetChildProcessIds(pid))
            {
                KillTree(child);
            }
            try
            {
                Process.GetProcessById(pid).Kill();
            }
            catch (ArgumentException)
            {
                // Already exited.
            }
            catch (InvalidOperationException)
            {
                // Already exited.
            }
        }
    }
}
