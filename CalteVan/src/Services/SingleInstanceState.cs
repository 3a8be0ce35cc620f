/*
 * Three outcomes of trying to take a single-instance hold.
 */
namespace CalteVan.Services
{
    internal enum SingleInstanceState
    {
        Acquired,
        AlreadyHeld,
        Unavailable
    }
}
