/*
 * Abstract base whose subclasses each carry out one action through Run.
 */
namespace BeldaVia
{
    public abstract class SelfUpdaterAction
    {
        public abstract void Run();
    }
}
