/*
 * Classifies a settings save failure; None is value zero, so default instances report None.
 */
namespace AlroRex.Settings
{
    public enum SettingsSaveFailureKind
    {
        None,
        ServiceUnreachable,
        NotAuthorized,
        EndpointNotFound,
        ValidationFailed,
        PersistFailed,
        Conflict,
        Unknown
    }
}
