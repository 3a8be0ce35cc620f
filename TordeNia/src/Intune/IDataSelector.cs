/*
 * A generic contract that returns a list of items of one type.
 */
using System.Collections.Generic;

namespace TordeNia.Intune
{
    public interface IDataSelector<T>
    {
        List<T> GetData();
    }
}
