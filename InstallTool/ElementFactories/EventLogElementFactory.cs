using System.Linq;
using System.Xml.Linq;

namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
  /// <summary>
  /// Builds "eventlog" script elements that create or delete event sources and logs.
  /// </summary>
  public static class EventLogElementFactory
    {
        #region Creation Methods
        /// <summary>
        /// deletes an event source (will delete the event log if its the last)
        /// </summary>
        /// <param name="source">the name of the event source to delete</param>
        public static XElement DeleteEventSource(string source)
        {
            return new XElement("eventlog",
                        new XAttribute("action", "deletesource"),
                        new XAttribute("source", source));
        }

        /// <summary>
        /// creates an event source, retrieve from EventLog.SourceExists
        /// </summary>
        /// <param name="logname">the name of the log</param>
        /// <param name="source">the name of the event source</param>
        public static XElement AddEventSource(string logname, string source)
        {
            return new XElement("eventlog",
                                new XAttribute("action", "createsource"),
                                new XAttribute("logname", logname),
                                new XAttribute("source", source));
        }

        /// <summary>
        /// creates an event log, retrieve from EventLog
        /// </summary>
        /// <param name="logname">the name of the log to create</param>
        public static XElement AddEventLog(string logname)
        {
            // Uses the "createsource" action with no source attribute, so only the log name
            // reaches the step.
            return new XElement("eventlog",
                                new XAttribute("action", "createsource"),
                                new XAttribute("logname", logname));
        }
        
        /// <summary>
        /// deletes an event log, retrieve from EventLog
        /// </summary>
        /// <param name="logname">the name of the log to delete</param>
        public static XElement DeleteEventLog(string logname)
        {
            return new XElement("eventlog",
                                new XAttribute("action", "deletelog"),
                                new XAttribute("logname", logname));
        }
        #endregion
    }
}
