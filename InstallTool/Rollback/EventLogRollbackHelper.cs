/*
 * Produces RollbackInstance objects that undo event-log changes: deleting a log, deleting a
 * source, or re-adding a source. Each method, when CanWrite is true, queues a delegate that writes
 * the matching EventLogElementFactory element to RollbackWriter; otherwise it returns an empty
 * instance. The element is written only when the queued delegate runs.
 */
using System.Diagnostics;

using Fendelor.InstallManager.InstallTool.ElementFactories;

namespace Fendelor.InstallManager.InstallTool.Rollback
{
    /// <summary>
    /// Commands to undo event log related actions during rollback
    /// </summary>
    public class EventLogRollbackHelper : CommandRollbackHelper
    {
        #region Construction and Initialization

        public EventLogRollbackHelper(RollbackManager manager)
            : base(manager)
        { }

        #endregion

        public RollbackInstance DeleteEventLogOnRollback(string logname)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                instance.Commands.Add(() => EventLogElementFactory.DeleteEventLog(logname).WriteTo(RollbackWriter));
            }

            return instance;
        }

        public RollbackInstance DeleteEventSourceOnRollback(string source)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                instance.Commands.Add(() => EventLogElementFactory.DeleteEventSource(source).WriteTo(RollbackWriter));
            }

            return instance;
        }

        public RollbackInstance AddEventSourceOnRollback(string source)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                // The source's log name is looked up now on the local machine ("."), while the
                // source still exists, and captured for the delegate that runs later.
                string logname = EventLog.LogNameFromSourceName(source, ".");
                instance.Commands.Add(() => EventLogElementFactory.AddEventSource(logname, source).WriteTo(RollbackWriter));
            }

            return instance;
        }
    }
}
