/*
 * Exit code classes numbered implicitly from zero, so Failure is the default.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMExitCodeClass
    {
        Failure,
        Success,
        FastRetry,
        HardReboot,
        SoftReboot
    }
}
