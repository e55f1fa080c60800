/*
 * Starts or stops the service named by the ServiceName parameter, depending on the command's
 * Action. Each direction first waits out a pending state. It records the opposite action for
 * rollback only when it is about to change the service itself, and commits that record once the
 * target state is reached. If the final status is not the target, it throws. Waits are limited by
 * the TimeOut parameter in seconds.
 */
namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    using System;
    using System.ServiceProcess;
    using Rollback;
    using Utility;

    public class ServiceCommand : ScriptCommandBase, IScriptCommand
    {
        const int DefaultServiceTimeout = 30;

        public ServiceCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.Service;

            ParseXML(xml);
        }

        public override void Start()
        {
            // Matching is case-insensitive, so "Start" and "STOP" both work. Any other action
            // throws before base.Start runs.
            switch (Action.ToLower())
            {
                case "start":
                    StartService();
                    break;
                case "stop":
                    StopService();
                    break;
                default:
                    throw new Exception(ErrorString(string.Format("Unknown action {0}", Action)));
            }

            // Reached only when the service action finished without throwing.
            base.Start();
        }

        private void StartService()
        {
            InstallUtility.ValidateParameter(ServiceName, "ServiceName", LineNumber);

            // TimeOut="45" gives a 45-second limit. A missing or non-numeric value gives 30
            // seconds.
            TimeSpan controlTimeout = new TimeSpan(0, 0, Timeout);

            using (ServiceController sc = new ServiceController(ServiceName))
            {
                // The service is already starting, so it only waits. No rollback is recorded
                // because this command made no change.
                if (sc.Status == ServiceControllerStatus.StartPending)
                {
                    sc.WaitForStatus(ServiceControllerStatus.Running, controlTimeout);
                }
                else if (sc.Status != ServiceControllerStatus.Running)
                {
                    // save the current status
                    RollbackInstance rollback = Context.Rollback.ServiceOps.StopServiceOnRollback(ServiceName, Timeout);

                    // A stopping service has to finish stopping before Start can be issued on it.
                    if (sc.Status == ServiceControllerStatus.StopPending)
                    {
                        sc.WaitForStatus(ServiceControllerStatus.Stopped, controlTimeout);
                    }

                    sc.Start();
                    sc.Refresh();

                    sc.WaitForStatus(ServiceControllerStatus.Running, controlTimeout);

                    // If WaitForStatus times out and throws, this line is skipped and the rollback
                    // entry is not committed.
                    rollback.Commit();
                }

                // Covers every branch above, including the case of a service that was already
                // running.
                if (sc.Status != ServiceControllerStatus.Running)
                {
                    throw new InvalidOperationException(string.Format("The {0} service could not be started. The current state is {1}.", ServiceName, sc.Status));
                }
            }
        }

        private void StopService()
        {
            InstallUtility.ValidateParameter(ServiceName, "ServiceName", LineNumber);

            TimeSpan controlTimeout = new TimeSpan(0, 0, Timeout);

            using (ServiceController sc = new ServiceController(ServiceName))
            {
                // The service is already stopping, so it only waits, with no rollback entry.
                if (sc.Status == ServiceControllerStatus.StopPending)
                {
                    sc.WaitForStatus(ServiceControllerStatus.Stopped, controlTimeout);
                }
                else if (sc.Status != ServiceControllerStatus.Stopped)
                {
                    // save the current status
                    RollbackInstance rollback = Context.Rollback.ServiceOps.StartServiceOnRollback(ServiceName, Timeout);

                    // A starting service is allowed to reach Running before Stop is sent.
                    if (sc.Status == ServiceControllerStatus.StartPending)
                    {
                        sc.WaitForStatus(ServiceControllerStatus.Running, controlTimeout);
                    }

                    sc.Stop();
                    sc.Refresh();

                    sc.WaitForStatus(ServiceControllerStatus.Stopped, controlTimeout);

                    // Committed only after Stopped is reached within the limit.
                    rollback.Commit();
                }

                if (sc.Status != ServiceControllerStatus.Stopped)
                {
                    throw new InvalidOperationException(string.Format("The {0} service could not be stopped. The current state is {1}.", ServiceName, sc.Status));
                }
            }
        }

        private string ServiceName { get { return GetParam("ServiceName"); } }
        private int Timeout
        {
            get
            {
                string timeout = GetParam("TimeOut");

                int result;

                // An empty string and unparsable text such as "abc" both fall back to 30 seconds.
                return (timeout == string.Empty || !int.TryParse(timeout, out result)) ? DefaultServiceTimeout : result;
            }
        }
        private string Type { get { return GetParam("Type"); } }
    }
}
