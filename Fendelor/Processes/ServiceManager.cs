using System;
using System.ServiceProcess;

using Fendelor.Security;

namespace Fendelor.Processes
{
	public class ServiceManager
	{
		private ServiceManager()
		{
		}

		/// <summary>
		/// Starts the service and returns success of the operation
		/// </summary>
		/// <param name="serviceName">The service</param>
		/// <returns>True if the service started or is already started</returns>
		public static bool StartService(string serviceName)
		{
			bool success = false;
			// Targets the local machine by name and needs rights to control services there.
			using (ServiceController serviceController = new ServiceController(serviceName, Environment.MachineName))
			{
				if (serviceController.Status == ServiceControllerStatus.Stopped)
				{
					serviceController.Start();
					// WaitForStatus throws System.ServiceProcess.TimeoutException if the service
					// is not running within 30 seconds.
					serviceController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
				}

				// Refresh is needed because Status is cached by the controller and would otherwise
				// show the old value.
				serviceController.Refresh();
				success = serviceController.Status == ServiceControllerStatus.Running;
			}

			return success;
		}

		/// <summary>
		/// Restarts the service and returns success of the operation
		/// </summary>
		/// <param name="serviceName">The service</param>
		/// <returns>True if the service was restarted</returns>
		public static bool RestartService(string serviceName)
		{
			bool success = false;
			using (ServiceController serviceController = new ServiceController(serviceName, Environment.MachineName))
			{
				// A service in a pending state is also asked to stop, and Stop can throw if it
				// does not accept that request.
				if (serviceController.Status != ServiceControllerStatus.Stopped)
				{
					serviceController.Stop();
					serviceController.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
				}

				// Status has not been refreshed after the wait, so this check uses the value
				// cached by WaitForStatus.
				if (serviceController.Status == ServiceControllerStatus.Stopped)
				{
					serviceController.Start();
					serviceController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
				}

				serviceController.Refresh();
				success = serviceController.Status == ServiceControllerStatus.Running;
			}

			return success;
		}

		/// <summary>
		/// Gets the status of the specified service
		/// </summary>
		/// <param name="serviceName">The service</param>
		/// <returns>current status</returns>
		public static string GetServiceStatus(string serviceName)
		{
			string status = string.Empty;
			using (UserImpersonator impersonator = new UserImpersonator())
			{
				// The status query runs under the impersonated identity, which is released when
				// the using block ends.
				impersonator.Impersonate();
				using (ServiceController serviceController = new ServiceController(serviceName))
				{
					// A constructor never returns null, so this check is always true; an unknown
					// service throws when Status is read.
					if (serviceController != null)
					{
						status = serviceController.Status.ToString();
					}
				}
			}
			return status;
		}
	}
}
