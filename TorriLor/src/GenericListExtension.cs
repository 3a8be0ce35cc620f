using System.Collections.Generic;

namespace TorriLor
{
    /// <summary>
    /// Provides useful extensions to <seealso cref="List{T}"/>
    /// </summary>
    public static class GenericListExtension
    {
        /// <summary>
        /// Clears <paramref name="source"/> and adds all <paramref name="newItems"/> to <paramref name="source"/>
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="source">The list to clear and populate with <paramref name="newItems"/></param>
        /// <param name="newItems"></param>
        public static void Replace<T>(this List<T> source, IEnumerable<T> newItems)
        {
            // Clearing first means passing the same list as newItems leaves it empty.
            source.Clear();
            source.AddRange(newItems);
        }

    }
}
