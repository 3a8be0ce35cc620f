/*
 * Supplies notification displayers, either bound to a given PowerShell script runner or not.
 */
namespace BeldaVia
{
    public interface INotificationDisplayerFactory
    {
        INotificationDisplayer GetInstance(IPowerShellScriptRunner psScriptRunner);
        INotificationDisplayer GetInstance();
    }
}
