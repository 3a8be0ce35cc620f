/*
 * Post-run actions; members after BasedOnExitCode take implicit values 1 through 4.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMPostExecutionBehavior
    {
        BasedOnExitCode = 0,
        NoAction,
        ProgramReboot,
        ForceReboot,
        ForceLogOff
    }
}
