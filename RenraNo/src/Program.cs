/*
 * Declares the service states and status-light colours that the tray code works with.
 */
namespace RenraNo
{
    public enum TrayStatusLight
    {
        Green,
        Amber,
        Red,
        Grey
    }

    public enum TrayServiceStatus
    {
        Unknown,
        NotInstalled,
        Stopped,
        Starting,
        Stopping,
        Running
    }
}
