/*
 * Pairs a fixed-length array, allocated once in the constructor and never replaced, with a flag
 * that records whether it is currently rented out.
 */
namespace TallaLin.Implementations
{
    internal class ArrayPoolItem<T> where T : new()
    {
        internal ArrayPoolItem(int length)
        {
            Array = new T[length];
        }

        internal T[] Array { get; private set; }
        internal bool IsRented { get; set; }

        public override string ToString()
        {
            return string.Format("Array of {0}, IsRented: {1}", nameof(T), IsRented);
        }
    }
}
