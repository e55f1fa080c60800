/*
 * Returns a RollbackInstance holding a deferred command that writes a stop element for the process
 * id.
 */
using Fendelor.InstallManager.InstallTool.ElementFactories;

namespace Fendelor.InstallManager.InstallTool.Rollback
{
    public class ProcessRollbackHelper : CommandRollbackHelper
    {
        public ProcessRollbackHelper(RollbackManager manager) : base(manager)
        {
        }

        public RollbackInstance StopProcessOnRollback(int pid)
        {
            RollbackInstance instance = new RollbackInstance();
            // Without rollback recording, the returned instance has no commands.
            if (CanWrite)
            {
                instance.Commands.Add(() => ProcessElementFactory.StopProcess(pid).WriteTo(RollbackWriter));
            }
            return instance;
        }
    }
}
