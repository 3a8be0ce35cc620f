/*
 * Declares a notification contract that exposes a runtime Type through a lowercase property.
 */
using System;

namespace AlroRex.Events.Interfaces
{
    public interface ITypedChangeNotification
    {
        Type type { get; }
    }
}
