/*
 * Base class giving models a shallow Clone through MemberwiseClone; subclasses override it for
 * nested objects.
 */
namespace TordeNia
{
    public abstract class Model<T>
    {
        public virtual T Clone()
        {
            return (T)MemberwiseClone();
        }
    }
}
