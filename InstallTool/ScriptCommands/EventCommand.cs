/*
 * Script command that raises a script event carrying a type and message taken from its XML
 * parameters. Start checks the type, hands the event to the context, and then runs the base start.
 * The type parameter is matched by prefix, and any other value throws.
 */
using System;
using System.Management;
using Microsoft.Win32;

using Fendelor.InstallManager.InstallTool.ElementFactories;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class EventCommand : ScriptCommandBase, IScriptCommand
    {
        public EventCommand(string xml, InstallToolContext context) : base(context)
        {
            _installtype = eInstallType.Event;
            ParseXML(xml);
        }

        public override void Start()
        {
			// Reading EventType here already throws for an unknown type, so no event is raised in
			// that case.
			InstallUtility.ValidateParameter(EventType, "type", LineNumber);
            Context.OnScriptEvent(EventType, Message);

            base.Start();
        }

        private EventType EventType
        {
            get
            {
                string type = GetParam("type");
                // Prefix match as written and case-sensitive: "info" or "information" gives Info,
                // and "er", "err" or "error" gives Error.
                if (type.StartsWith("info"))
                {
                    return EventType.Info;
                }
                if (type.StartsWith("er"))
                {
                    return EventType.Error;
                }
                throw new Exception(ErrorString("Unknown event type specified: " + type));
            }
        }

        private string Message
        {
            get { return GetParam("message"); }
        }

    }
}
