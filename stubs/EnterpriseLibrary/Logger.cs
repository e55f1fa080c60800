// Stand-in for Enterprise Library's Logger (not served here): only what Fendelor.Logging uses.
// The running application's config file holds a loggingConfiguration section:
//   <section name="loggingConfiguration" type="Microsoft.Practices.EnterpriseLibrary.Common.Configuration.XmlSectionHandler, EnterpriseLibrary"/>
//   <loggingConfiguration defaultCategory="General">
//     <listeners><add name="..." listenerDataType="type name" fileName="..." formatter="..." .../></listeners>
//     <formatters><add name="..." type="type name" template="..."/></formatters>
//     <categorySources><add name="category"><listeners><add name="listener name"/></listeners></add></categorySources>
//   </loggingConfiguration>
// An entry goes to the listeners of each of its categories; an unlisted category goes to the
// defaultCategory's listeners. Without the section nothing is written.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Xml;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration.ObjectBuilder;
using Microsoft.Practices.EnterpriseLibrary.Logging.Configuration;
using Microsoft.Practices.ObjectBuilder2;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public class LogEntry
    {
        public LogEntry()
        {
            TimeStamp = DateTime.UtcNow;
            ExtendedProperties = new Dictionary<string, object>();
        }

        /// <summary>
        /// Message is an object here; in Enterprise Library, LogEntry.Message is a string.
        /// </summary>
        public object Message { get; set; }
        public ICollection<string> Categories { get; set; }
        public int Priority { get; set; }
        public int EventId { get; set; }
        public TraceEventType Severity { get; set; }
        public string Title { get; set; }
        public DateTime TimeStamp { get; set; }
        public IDictionary<string, object> ExtendedProperties { get; set; }
    }

    static class LoggingSettings
    {
        public const string SectionName = "loggingConfiguration";
    }

    public static class Logger
    {
        class BuilderContext : IBuilderContext { }

        static readonly object sync = new object();
        static Dictionary<string, List<TraceListener>> categories;
        static List<TraceListener> defaultListeners;

        public static void Write(object message, string category, int priority, int eventId, TraceEventType severity, string title)
        {
            Write(message, category, priority, eventId, severity, title, null);
        }

        public static void Write(object message, string category, int priority, int eventId, TraceEventType severity, string title,
            IDictionary<string, object> properties)
        {
            LogEntry entry = new LogEntry
            {
                Message = message,
                Categories = new[] { category },
                Priority = priority,
                EventId = eventId,
                Severity = severity,
                Title = title
            };
            if (properties != null)
                entry.ExtendedProperties = new Dictionary<string, object>(properties);

            // The section's logFilters and tracingEnabled settings are never read, so every entry
            // reaches its listeners; Enterprise Library's Logger applies them first.
            List<TraceListener> listeners;
            lock (sync)
            {
                if (categories == null) Load();
                if (!categories.TryGetValue(category ?? "", out listeners))
                    listeners = defaultListeners;
            }
            foreach (TraceListener listener in listeners)
            {
                listener.TraceData(new TraceEventCache(), title, severity, eventId, entry);
                listener.Flush();
            }
        }

        static void Load()
        {
            IConfigurationSource source = new SystemConfigurationSource();
            XmlElement section = source.GetSection(LoggingSettings.SectionName);
            Dictionary<string, List<TraceListener>> loaded = new Dictionary<string, List<TraceListener>>(StringComparer.OrdinalIgnoreCase);
            if (section != null)
            {
                Dictionary<string, TraceListener> listeners = new Dictionary<string, TraceListener>(StringComparer.OrdinalIgnoreCase);
                foreach (XmlElement element in section.SelectNodes("listeners/add"))
                    listeners[element.GetAttribute("name")] = Build(element, source);
                foreach (XmlElement element in section.SelectNodes("categorySources/add"))
                {
                    List<TraceListener> list = new List<TraceListener>();
                    foreach (XmlElement reference in element.SelectNodes("listeners/add"))
                    {
                        TraceListener listener;
                        if (!listeners.TryGetValue(reference.GetAttribute("name"), out listener))
                            throw new ConfigurationErrorsException("Listener " + reference.GetAttribute("name") + " is not configured.");
                        list.Add(listener);
                    }
                    loaded[element.GetAttribute("name")] = list;
                }
            }
            string defaultCategory = section == null ? "" : section.GetAttribute("defaultCategory");
            if (!loaded.TryGetValue(defaultCategory, out defaultListeners))
                defaultListeners = new List<TraceListener>();
            categories = loaded;
        }

        static TraceListener Build(XmlElement element, IConfigurationSource source)
        {
            Type dataType = Type.GetType(element.GetAttribute("listenerDataType"), true);
            TraceListenerData data = (TraceListenerData)Activator.CreateInstance(dataType);
            data.Load(element);
            AssemblerAttribute attribute = (AssemblerAttribute)Attribute.GetCustomAttribute(dataType, typeof(AssemblerAttribute));
            if (attribute == null)
                throw new ConfigurationErrorsException(dataType.FullName + " names no assembler.");
            // Only listener data whose assembler is a RollingTraceListenerAssembler can be built,
            // because the cast fails for any other type; Enterprise Library builds whatever
            // listener type the configuration names.
            RollingTraceListenerAssembler assembler = (RollingTraceListenerAssembler)Activator.CreateInstance(attribute.AssemblerType);
            TraceListener listener = assembler.Assemble(new BuilderContext(), data, source, new ConfigurationReflectionCache());
            listener.Name = data.Name;
            return listener;
        }
    }
}
