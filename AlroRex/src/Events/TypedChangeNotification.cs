/*
 * NotifyChange<T> raises the static ChangeDetected event with a notification whose type property
 * returns typeof(T). The sender is null, and when there are no subscribers the call does nothing.
 */
using AlroRex.Events.Interfaces;
using System;

namespace AlroRex.Events
{
    public class TypedChangeNotification<T> : ITypedChangeNotification
    {
        public Type type => typeof(T);
    }

    public static class TypedChangeNotifier
    {
        public static event EventHandler<ITypedChangeNotification> ChangeDetected;

        public static void NotifyChange<T>()
        {
            ChangeDetected?.Invoke(null, new TypedChangeNotification<T>());
        }
    }

}
