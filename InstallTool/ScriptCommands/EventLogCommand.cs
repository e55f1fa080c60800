/*
 * Creates or deletes Windows event log sources and deletes whole event logs, registering rollback
 * steps through Context.Rollback.EventLogOps. Each operation first checks whether its target
 * exists and does nothing otherwise. Rollback instances that undo a deletion are built before the
 * deletion and committed only after it returns, so a failed deletion leaves none of them
 * committed.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Fendelor.InstallManager.InstallTool.Utility;
using Microsoft.Win32;
using Fendelor.InstallManager.InstallTool.Rollback;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class EventLogCommand : ScriptCommandBase, IScriptCommand
    {
        string Source
        {
            get
            {
                return GetParam("source");
            }
        } // Source...

        string Logname
        {
            get
            {
                return GetParam("logname");
            }
        } // LogName...
        
        
        public EventLogCommand(string xml, InstallToolContext context)
            : base(context)
        {
 			_installtype = eInstallType.EventLog;
            ParseXML(xml);
        }

        public override void Start()
        {
            // Unlike the other commands here, Action is validated before the switch.
            InstallUtility.ValidateParameter(Action, "Action", LineNumber);
            switch (Action.ToLower())
            {
                case "createsource":
                    CreateSource();
                    break;
                case "deletesource":
                    DeleteSource();
                    break;
                case "deletelog":
                    DeleteLog();
                    break;
                default:
                    InvalidAction();
                    break;

            } // switch...

            base.Start();
        }
        
        private void DeleteLog()
        {
            InstallUtility.ValidateParameter(Logname, "logname", LineNumber);
            if( EventLog.Exists(this.Logname) )
            {
                List<RollbackInstance> instanceList = new List<RollbackInstance>();
                // The log's sources are read from the subkeys of its registry key under the
                // eventlog service key.
                string eventKey = RegistryUtility.AdjustKey(HiveType.LocalMachine, string.Format(@"SYSTEM\CurrentControlSet\services\eventlog\{0}"
                    ,this.Logname), RegistryMode.Auto);

                // Get all the Event Sources for this log
                string[] subkeys;
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(eventKey))
                {
                    subkeys = key.GetSubKeyNames();
                }

                // Build a rollback instance for each event
                foreach (string sKeyName in subkeys)
                {
                    // Every source under the log gets its own re-add step, because deleting the
                    // log also removes its sources.
                    instanceList.Add(Context.Rollback.EventLogOps.AddEventSourceOnRollback(sKeyName));
                } // foreach...

                // Now just delete the Log we need
                EventLog.Delete(this.Logname);

                // Commit the rollback instances
                foreach (RollbackInstance instance in instanceList)
                {
                    instance.Commit();
                } // foreach...
                // Either this works or it entirely doesn't. This action 
                //  may not be atomic.
            } // if...
        } // DeleteLog...

        private void CreateSource()
        {
            InstallUtility.ValidateParameter(this.Source, "source", LineNumber);
            InstallUtility.ValidateParameter(this.Logname, "logname", LineNumber);
            if (!EventLog.SourceExists(this.Source))
            {
                // The log's removal is recorded only when this call will create the log, so no
                // delete step is recorded for a log that already existed.
                if (!EventLog.Exists(this.Logname))
                {
                    // This step is committed before CreateEventSource runs, while the source's own
                    // step is committed only after that call succeeds.
                    Context.Rollback.EventLogOps.DeleteEventLogOnRollback(this.Logname).Commit();
                } // if...
                // CreateEventSource also creates the log when it does not exist yet.
                EventLog.CreateEventSource(this.Source, this.Logname);
                Context.Rollback.EventLogOps.DeleteEventSourceOnRollback(this.Source).Commit();
            }
        } // CreateSource...

        private void DeleteSource()
        {
            InstallUtility.ValidateParameter(this.Source, "source", LineNumber);
            // A missing source is skipped silently, with no error and no rollback step.
            if (EventLog.SourceExists(this.Source))
            {
                RollbackInstance instance = Context.Rollback.EventLogOps.AddEventSourceOnRollback(this.Source);
                EventLog.DeleteEventSource(this.Source);
                // Commit the rollback instance on success
                instance.Commit();
            } // if...
        } // DeleteSource...
    } // EventLogCommand...
} // namspace...
