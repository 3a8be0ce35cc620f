/*
 * Chooses the notification displayer: the Psadt one only when a script runner is given and the
 * Psadt module is found, otherwise the legacy one, which the parameterless overload always
 * returns.
 */
using BeldaVia.Helpers.PsAppDeployToolkit;

namespace BeldaVia
{
	internal class NotificationDisplayerFactory : INotificationDisplayerFactory
	{
		public INotificationDisplayer GetInstance(IPowerShellScriptRunner psScriptRunner)
		{
			return psScriptRunner != null && PsadtHelper.IsPsadtModulePresent()
				? new PsadtNotificationDisplayer(psScriptRunner)
				: (INotificationDisplayer) new LegacyNotificationDisplayer();
		}

		public INotificationDisplayer GetInstance()
		{
			return new LegacyNotificationDisplayer();
		}
	}
}
