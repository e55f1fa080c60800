/*
 * Builds a service element whose action attribute is start or stop; both public methods delegate
 * to Service, which adds the service name and timeout as attributes.
 */
using System.Xml.Linq;

namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
    public static class ServiceElementFactory
    {
        public static XElement StartService(string serviceName, int timeout)
        {
            return Service("start", serviceName, timeout);
        }

        public static XElement StopService(string serviceName, int timeout)
        {
            return Service("stop", serviceName, timeout);
        }

        private static XElement Service(string action, string serviceName, int timeout)
        {
            // The int timeout is written as text, so 30 gives timeout="30".
            return new XElement("service",
                                new XAttribute("action", action),
                                new XAttribute("servicename", serviceName),
                                new XAttribute("timeout", timeout));
        }
    }
}
