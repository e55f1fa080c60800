using System;
using System.Collections.Generic;
using Fendelor.Logging;
using Fendelor.InstallManager.InstallTool.Rollback;
using Fendelor.InstallManager.InstallTool.ScriptCommands;
namespace Fendelor.InstallManager.InstallTool
{
    /// <summary>
    /// A context for use by the install script classes
    /// </summary>
    public class InstallToolContext : IDisposable
    {
        /// <summary>
        /// Wraps the logger created from the configured event source; every Log overload and
        /// OnScriptEvent writes through it under the Functionality category.
        /// </summary>
        private LogWrap _logWrap;
        public event ScriptEventHandler ScriptEvent;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="config">Script configuration</param>
        public InstallToolContext(InstallToolConfig config)
        {
            this.Config = config;
            // Reads config.EventSource without a null check, so a null config fails here before
            // any other member is set.
            _logWrap = new LogWrap(config.EventSource);
            // The callback is attached only when configured, so with none ScriptEvent has no
            // subscribers and OnScriptEvent just logs.
            if (config.ScriptEventCallback != null)
                this.ScriptEvent += config.ScriptEventCallback;
            this.VariableManager = new VariableManager(config);
            this.Rollback = new RollbackManager(config.RollbackDirectory);
        }
        /// <summary>
        /// Script Configuration
        /// </summary>
        public InstallToolConfig Config { get; private set; }
        /// <summary>
        /// After a "Success" or "Warning", no further script commands will be run.
        /// </summary>
        public bool QuitFast {get;set;}
        /// <summary>
        /// Stores all the variables used by the script
        /// </summary>
        public VariableManager VariableManager { get; set; }
        /// <summary>
        /// Handles Rollback for this script install
        /// </summary>
        public RollbackManager Rollback { get; private set; }
        /// <summary>
        /// Keyed by group name with the default ordinal comparison, so lookups are case-sensitive
        /// and adding a duplicate name throws.
        /// </summary>
        private Dictionary<string, GroupCommand> _groupDictionary = new Dictionary<string, GroupCommand>();
        /// <summary>
        /// This is a lookup table for Group Commands. This is required for any Group Call commands in the script.
        /// </summary>
        public Dictionary<string, GroupCommand> GroupDictionary { get { return _groupDictionary; } }
        /// <summary>
        /// Logs a message
        /// </summary>
        /// <param name="message">The message to log</param>
        /// <param name="severity">The severity of the message. Error messages are added as note messages to MSI if this is used in an MSI</param>
        /// <param name="ex">A System.Exception object. This is useful if an error occurs in your script command.</param>
        public void Log(string message, LogSeverity severity, Exception ex)
        {
            // The exception is passed as an object so a null ex is logged without detail rather
            // than refused.
            _logWrap.Log(message, ex, severity, LogCategory.Functionality);
        }
        /// <summary>
        /// Logs an information message 
        /// </summary>
        /// <param name="message">The message to log</param>
        /// <param name="severity">The severity of the message. Error messages are added as note messages to MSI if this is used in an MSI</param>
        public void Log(string message, LogSeverity severity)
        {
            _logWrap.Log(message, severity, LogCategory.Functionality);
        }
        /// <summary>
        /// Raises ScriptEvent for subscribers, then always logs the message at Info whatever the
        /// event type.
        /// </summary>
        public void OnScriptEvent(EventType eventType, string message)
        {
            // Checked first because raising an event with no handlers would throw a
            // NullReferenceException.
            if (ScriptEvent != null)
                ScriptEvent(eventType, message);
            _logWrap.Log(message, LogSeverity.Information, LogCategory.Functionality);
        }
        /// <summary>
        /// Only the rollback manager is released; the logger and event subscriptions are left as
        /// they are.
        /// </summary>
        public void Dispose()
        {
            // Rollback is set in the constructor, so this check only matters if construction
            // failed partway.
            if (Rollback != null)
                Rollback.Dispose();
        }
    }
}
