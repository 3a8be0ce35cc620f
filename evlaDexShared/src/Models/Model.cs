/*
 * Gives models a default Clone that returns a shallow MemberwiseClone cast to T.
 */
using System;

namespace evlaDex.Shared.Models
{
    [Serializable]
    public abstract class Model<T>
    {
        public virtual T Clone()
        {
            return (T)MemberwiseClone();
        }

        protected Model()
        {
        }
    }
}
