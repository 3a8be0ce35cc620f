/*
 * Contract for lending and returning arrays of a given element type.
 */
namespace TallaLin.Interfaces
{
    public interface IArrayPool<T> where T : new()
    {
        int Count { get; }
        int CountRented { get; }
        void ClearPool();
        T[] Rent(int minimumLength);
        void Return(T[] array);
    }
}
