using System.ServiceProcess;

namespace RenraNo
{
    /// <summary>
    /// Turns the service controller's state into the tray's service status.
    /// </summary>
    internal static class TrayServiceStatusPresenter
    {
        internal static TrayServiceStatus FromServiceControllerStatus(ServiceControllerStatus status)
        {
            switch (status)
            {
                case ServiceControllerStatus.Running:
                    return TrayServiceStatus.Running;
                case ServiceControllerStatus.Stopped:
                    return TrayServiceStatus.Stopped;
                case ServiceControllerStatus.StartPending:
                case ServiceControllerStatus.ContinuePending:
                    return TrayServiceStatus.Starting;
                case ServiceControllerStatus.StopPending:
                case ServiceControllerStatus.PausePending:
                    return TrayServiceStatus.Stopping;
                default:
                    return TrayServiceStatus.Unknown;
            }
        }
    }
}
