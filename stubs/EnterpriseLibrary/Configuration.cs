// Stand-in for Enterprise Library's configuration and assembler types (not served here):
// only what Fendelor.Logging uses. A listener's settings come from the attributes of its
// <add> element under loggingConfiguration/listeners; the AssemblerAttribute on its data type
// names the class that builds it.
using System;
using System.ComponentModel;
using System.Configuration;
using System.Diagnostics;
using System.Reflection;
using System.Xml;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration.ObjectBuilder;
using Microsoft.Practices.EnterpriseLibrary.Logging.Formatters;
using Microsoft.Practices.EnterpriseLibrary.Logging.TraceListeners;
using Microsoft.Practices.ObjectBuilder2;

namespace Microsoft.Practices.ObjectBuilder2
{
    /// <summary>
    /// Empty here, unlike ObjectBuilder2's interface, which carries the build context's members;
    /// this stub's assembler never reads it.
    /// </summary>
    public interface IBuilderContext { }
}

namespace Microsoft.Practices.EnterpriseLibrary.Common.Configuration.ObjectBuilder
{
    public class ConfigurationReflectionCache { }
}

namespace Microsoft.Practices.EnterpriseLibrary.Common.Configuration
{
    [AttributeUsage(AttributeTargets.Class, Inherited = false)]
    public class AssemblerAttribute : Attribute
    {
        public AssemblerAttribute(Type assemblerType) { AssemblerType = assemblerType; }
        public Type AssemblerType { get; private set; }
    }

    /// <summary>
    /// Sections are raw XML elements here, unlike Enterprise Library, whose GetSection returns a
    /// ConfigurationSection.
    /// </summary>
    public interface IConfigurationSource
    {
        /// <summary>The named section's XML element, or null.</summary>
        XmlElement GetSection(string sectionName);
    }

    /// <summary>Reads sections from the running application's config file.</summary>
    public class SystemConfigurationSource : IConfigurationSource
    {
        public XmlElement GetSection(string sectionName)
        {
            return ConfigurationManager.GetSection(sectionName) as XmlElement;
        }
    }

    /// <summary>Section handler that hands the section's XML on as it stands.</summary>
    public class XmlSectionHandler : IConfigurationSectionHandler
    {
        public object Create(object parent, object configContext, XmlNode section) { return section; }
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Logging.Configuration
{
    public class TraceListenerData
    {
        public string Name { get; set; }

        /// <summary>Sets each property named by an attribute of the element (case ignored).</summary>
        internal void Load(XmlElement element)
        {
            foreach (XmlAttribute attribute in element.Attributes)
            {
                PropertyInfo property = GetType().GetProperty(attribute.Name,
                    BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (property != null && property.CanWrite)
                    property.SetValue(this, TypeDescriptor.GetConverter(property.PropertyType).ConvertFromInvariantString(attribute.Value), null);
            }
        }
    }

    [Assembler(typeof(RollingTraceListenerAssembler))]
    public class RollingFlatFileTraceListenerData : TraceListenerData
    {
        public RollingFlatFileTraceListenerData()
        {
            FileName = "rolling.log";
            Header = "----------------------------------------";
            Footer = "----------------------------------------";
            TimeStampPattern = "yyyy-MM-dd";
            RollFileExistsBehavior = RollFileExistsBehavior.Overwrite;
            RollInterval = RollInterval.None;
        }

        public string FileName { get; set; }
        public string Header { get; set; }
        public string Footer { get; set; }
        public string Formatter { get; set; }
        public int RollSizeKB { get; set; }
        public string TimeStampPattern { get; set; }
        public RollFileExistsBehavior RollFileExistsBehavior { get; set; }
        public RollInterval RollInterval { get; set; }
    }

    public class RollingTraceListenerAssembler
    {
        public virtual TraceListener Assemble(IBuilderContext context, TraceListenerData objectConfiguration,
            IConfigurationSource configurationSource, ConfigurationReflectionCache reflectionCache)
        {
            RollingFlatFileTraceListenerData data = (RollingFlatFileTraceListenerData)objectConfiguration;
            return new RollingFlatFileTraceListener(data.FileName, data.Header, data.Footer,
                GetFormatter(context, data.Formatter, configurationSource, reflectionCache),
                data.RollSizeKB, data.TimeStampPattern, data.RollFileExistsBehavior, data.RollInterval);
        }

        /// <summary>
        /// Builds the formatter named under loggingConfiguration/formatters: its type is created
        /// with its template attribute. No name gives a TextFormatter with the default template.
        /// </summary>
        protected ILogFormatter GetFormatter(IBuilderContext context, string formatterName,
            IConfigurationSource configurationSource, ConfigurationReflectionCache reflectionCache)
        {
            if (string.IsNullOrEmpty(formatterName))
                return new TextFormatter(null);
            XmlElement section = configurationSource.GetSection(LoggingSettings.SectionName);
            XmlElement element = section == null ? null
                : section.SelectSingleNode("formatters/add[@name='" + formatterName + "']") as XmlElement;
            if (element == null)
                throw new ConfigurationErrorsException("Formatter " + formatterName + " is not configured.");
            Type type = Type.GetType(element.GetAttribute("type"), true);
            string template = element.HasAttribute("template") ? element.GetAttribute("template") : null;
            return (ILogFormatter)Activator.CreateInstance(type, template);
        }
    }
}
