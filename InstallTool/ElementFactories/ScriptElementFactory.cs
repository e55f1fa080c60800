/*
 * Builds the "section" element, which carries a name, and the "executionscript" element, which
 * stores the interpreter version in its string form, such as "1.0".
 */
using System;
using System.Xml.Linq;

namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
  public static class ScriptElementFactory
  {

    public static XElement Section(string name)
    {
      return new XElement("section",
                          new XAttribute("name", name));
    }

    public static XElement ExecutionScript(Version interpreterversion)
    {
      return new XElement("executionscript",
                          new XAttribute("interpreterversion", interpreterversion));
    }

  }
}
