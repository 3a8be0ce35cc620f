/*
 * Defines one check that reports whether an Adt session has closed.
 */
namespace BeldaVia
{
    public interface IAdtSession
    {
        bool IsAdtSessionClosed();
    }
}
