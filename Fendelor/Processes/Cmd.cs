using System;
using System.Diagnostics;
using System.Threading;
using Fendelor.Tuple;

namespace Fendelor.Processes
{
	public class Cmd
	{
		public static Pair<bool, string> Run(string exeName, string args, int milliseconds)
		{
			string outPutString = String.Empty;
			Process proc = new Process();
			proc.StartInfo.FileName = exeName;
			proc.StartInfo.Arguments = args;
			proc.StartInfo.UseShellExecute = false;
			proc.StartInfo.RedirectStandardOutput = true;
			proc.StartInfo.CreateNoWindow = true;
			proc.Start();

			// Output is read while waiting, so the time limit covers a child that keeps its output open.
			System.Threading.Tasks.Task<string> output = proc.StandardOutput.ReadToEndAsync();
			proc.WaitForExit(milliseconds);
			if (!proc.HasExited)
			{
				proc.Kill();
				proc.WaitForExit();
			}
			outPutString = output.Result;

			return new Pair<bool, string>(proc.ExitCode == 0, outPutString);
		}

		/// <summary>
		/// Runs the specified cmd
		/// </summary>
		/// <param name="exeName"></param>
		/// <param name="args"></param>
		/// <param name="timeout">time in seconds before we abort waiting for the process to end. Send <= 0 to wait forever.</param>
		/// <param name="showWindow">show the process window to the user</param>
		/// <returns></returns>
		public static string Run(string exeName, string args, int timeout, bool showWindow)
		{
			string outPutString = String.Empty;
			Process proc = new Process();
			proc.StartInfo.FileName = exeName;
			proc.StartInfo.Arguments = args;
			proc.StartInfo.UseShellExecute = false;

			if (!showWindow)
			{
				proc.StartInfo.CreateNoWindow = true;
			}
			// Output is redirected only when the window is hidden, so a visible window always
			// returns an empty string.
			proc.StartInfo.RedirectStandardOutput = !showWindow;
			proc.Start();
			System.Threading.Tasks.Task<string> output = null;

			if (timeout <= 0)
			{
				if (!showWindow)
				{
					outPutString = proc.StandardOutput.ReadToEnd();
				}
				proc.WaitForExit();
				return outPutString;
			}
			else
			{
				// Output is read while waiting, so a child that fills the pipe is not blocked.
				output = showWindow ? null : proc.StandardOutput.ReadToEndAsync();
				int remaining = timeout;
				// Polls once per second, so the limit is counted in whole seconds; a timeout of 5
				// waits about 5 seconds.
				while (remaining > 0 && !proc.HasExited)
				{
					Thread.Sleep(TimeSpan.FromSeconds(1));
					remaining--;
				}
			}

			if (proc.HasExited)
			{
				if (!showWindow)
				{
					outPutString = output.Result;
				}
				return outPutString;
			}
			else
			{
				proc.Kill();
				// A timeout returns a message in place of the output, so callers cannot tell it
				// from the process output by type.
				return "Timed out at " + timeout + " seconds waiting for " + exeName + " to exit.";
			}
		}
	}
}
