/*
 * Builds rollback steps that start or stop a named service. Each step is added to the returned
 * RollbackInstance as a deferred command, and the lambda captures serviceName and timeout. Nothing
 * is written to the rollback writer until that command is invoked. When CanWrite is false, an
 * empty instance is returned.
 */
namespace Fendelor.InstallManager.InstallTool.Rollback
{
    using Fendelor.InstallManager.InstallTool.ElementFactories;

    public class ServiceRollbackHelper : CommandRollbackHelper
    {
        public ServiceRollbackHelper(RollbackManager manager) : base(manager)
        {
        }

        public RollbackInstance StartServiceOnRollback(string serviceName, int timeout)
        {
            RollbackInstance instance = new RollbackInstance();
            if (this.CanWrite)
            {
                instance.Commands.Add(() => ServiceElementFactory.StartService(serviceName, timeout).WriteTo(base.RollbackWriter));
            }
            return instance;
        }

        public RollbackInstance StopServiceOnRollback(string serviceName, int timeout)
        {
            RollbackInstance instance = new RollbackInstance();
            if (this.CanWrite)
            {
                // Queued ahead of the stop, so on rollback a wait of 10 is written before the stop
                // element.
                instance.Commands.Add(() => MiscElementFactory.Wait(10).WriteTo(base.RollbackWriter));
                instance.Commands.Add(() => ServiceElementFactory.StopService(serviceName, timeout).WriteTo(base.RollbackWriter));
            }
            return instance;
        }
    }
}
