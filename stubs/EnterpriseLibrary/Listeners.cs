// Stand-in for Enterprise Library's text formatter and rolling flat-file trace listener
// (not served here): only what Fendelor.Logging uses.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Logging;

namespace Microsoft.Practices.EnterpriseLibrary.Logging.Formatters
{
    public interface ILogFormatter
    {
        string Format(LogEntry log);
    }

    /// <summary>
    /// Fills a template's tokens from the entry: {timestamp}, {message}, {category}, {priority},
    /// {eventid}, {severity}, {title}, {dictionary} (the extended properties, a "key: value" line each).
    /// </summary>
    public class TextFormatter : ILogFormatter
    {
        public const string DefaultTemplate =
            "Timestamp: {timestamp}\r\nMessage: {message}\r\nCategory: {category}\r\nPriority: {priority}\r\n" +
            "EventId: {eventid}\r\nSeverity: {severity}\r\nTitle: {title}\r\nExtended Properties: {dictionary}";

        readonly string template;

        public TextFormatter(string template)
        {
            this.template = string.IsNullOrEmpty(template) ? DefaultTemplate : template;
        }

        /// <summary>
        /// Only the tokens listed above are replaced. Tokens that Enterprise Library's
        /// TextFormatter also fills, such as {machine}, {timestamp(local)} or a {dictionary(...)}
        /// with its own item template, stay here as literal text.
        /// </summary>
        public string Format(LogEntry log)
        {
            StringBuilder properties = new StringBuilder();
            foreach (KeyValuePair<string, object> pair in log.ExtendedProperties)
                properties.Append(Environment.NewLine).Append(pair.Key).Append(": ").Append(pair.Value);
            return template.Replace("\r\n", Environment.NewLine)
                .Replace("{timestamp}", log.TimeStamp.ToString("u", CultureInfo.InvariantCulture))
                .Replace("{message}", Convert.ToString(log.Message, CultureInfo.InvariantCulture))
                .Replace("{category}", string.Join(", ", log.Categories))
                .Replace("{priority}", log.Priority.ToString(CultureInfo.InvariantCulture))
                .Replace("{eventid}", log.EventId.ToString(CultureInfo.InvariantCulture))
                .Replace("{severity}", log.Severity.ToString())
                .Replace("{title}", log.Title)
                .Replace("{dictionary}", properties.ToString());
        }
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Logging.TraceListeners
{
    using Microsoft.Practices.EnterpriseLibrary.Logging.Formatters;

    /// <summary>What happens when the rolled file's name is taken already.</summary>
    public enum RollFileExistsBehavior
    {
        Overwrite,
        Increment
    }

    public enum RollInterval
    {
        None,
        Minute,
        Hour,
        Day,
        Week,
        Month,
        Year,
        Midnight
    }

    /// <summary>
    /// Writes header, formatted entry and footer to a file, and first rolls the file when it has
    /// reached RollSizeKB or its RollInterval has passed: the old file is renamed to
    /// name.timestamp.ext (Increment adds .1, .2, ... where that name is taken; Overwrite replaces it).
    /// </summary>
    public class RollingFlatFileTraceListener : TraceListener
    {
        readonly string fileName, header, footer, timeStampPattern;
        readonly ILogFormatter formatter;
        readonly int rollSizeKB;
        readonly RollFileExistsBehavior rollFileExistsBehavior;
        readonly RollInterval rollInterval;
        readonly object sync = new object();

        public RollingFlatFileTraceListener(string fileName, string header, string footer, ILogFormatter formatter,
            int rollSizeKB, string timeStampPattern, RollFileExistsBehavior rollFileExistsBehavior, RollInterval rollInterval)
        {
            this.fileName = Path.GetFullPath(fileName);
            this.header = header;
            this.footer = footer;
            this.formatter = formatter;
            this.rollSizeKB = rollSizeKB;
            this.timeStampPattern = timeStampPattern;
            this.rollFileExistsBehavior = rollFileExistsBehavior;
            this.rollInterval = rollInterval;
        }

        public string FileName { get { return fileName; } }

        /// <summary>
        /// Unlike the base TraceListener.TraceData, this override never consults Filter, and
        /// eventCache, source, eventType and id play no part in what is written.
        /// </summary>
        public override void TraceData(TraceEventCache eventCache, string source, TraceEventType eventType, int id, object data)
        {
            LogEntry entry = data as LogEntry;
            string text = entry != null && formatter != null ? formatter.Format(entry) : Convert.ToString(data, CultureInfo.InvariantCulture);
            lock (sync)
            {
                RollIfDue();
                if (!string.IsNullOrEmpty(header)) WriteLine(header);
                WriteLine(text);
                if (!string.IsNullOrEmpty(footer)) WriteLine(footer);
            }
        }

        public override void Write(string message)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(fileName));
            File.AppendAllText(fileName, message);
        }

        public override void WriteLine(string message)
        {
            Write(message + Environment.NewLine);
        }

        void RollIfDue()
        {
            FileInfo file = new FileInfo(fileName);
            if (!file.Exists) return;
            bool bySize = rollSizeKB > 0 && file.Length >= rollSizeKB * 1024L;
            bool byTime = rollInterval != RollInterval.None && DateTime.Now >= NextRoll(file.CreationTime);
            if (!bySize && !byTime) return;

            string stem = Path.Combine(file.DirectoryName, Path.GetFileNameWithoutExtension(fileName));
            if (!string.IsNullOrEmpty(timeStampPattern))
                stem += "." + DateTime.Now.ToString(timeStampPattern, CultureInfo.InvariantCulture);
            string target = stem + file.Extension;
            if (File.Exists(target))
            {
                if (rollFileExistsBehavior == RollFileExistsBehavior.Overwrite)
                    File.Delete(target);
                else
                    for (int n = 1; File.Exists(target); n++)
                        target = stem + "." + n + file.Extension;
            }
            File.Move(fileName, target);
        }

        DateTime NextRoll(DateTime start)
        {
            switch (rollInterval)
            {
                case RollInterval.Minute: return start.AddMinutes(1);
                case RollInterval.Hour: return start.AddHours(1);
                case RollInterval.Day: return start.AddDays(1);
                case RollInterval.Week: return start.AddDays(7);
                case RollInterval.Month: return start.AddMonths(1);
                case RollInterval.Year: return start.AddYears(1);
                default: return start.Date.AddDays(1);
            }
        }
    }
}
