/*
 * Builds a wait element that carries the given integer as its timeout attribute.
 */
namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
    using System.Xml.Linq;
    using Rollback;

    public static class MiscElementFactory
    {
        public static XElement Wait(int timeout)
        {
            return new XElement("wait", new XAttribute("timeout", timeout));
        }
    }
}
