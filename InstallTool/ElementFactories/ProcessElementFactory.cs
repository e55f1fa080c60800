/*
 * Builds "process" script elements. StopProcess names a process by its pid, and StartProcess by
 * command and arguments, each with an action attribute.
 */
using System.Xml.Linq;

namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
  public static class ProcessElementFactory
  {
    public static XElement StopProcess(int pid)
    {
      return new XElement("process",
                          new XAttribute("action", "stop"),
                          new XAttribute("pid", pid));
    }

    /// <summary>
    /// XAttribute rejects a null value, so both command and arguments must be at least empty
    /// strings.
    /// </summary>
    internal static XElement StartProcess(string command, string arguments)
    {
      return new XElement("process",
                          new XAttribute("action", "start"),
                          new XAttribute("command", command),
                          new XAttribute("arguments", arguments));
    }
  }
}
