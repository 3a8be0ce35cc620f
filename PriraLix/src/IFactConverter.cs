/*
 * Contract for turning one Fact into its string form within a message.
 */
namespace PriraLix
{
    public interface IFactConverter
    {
        string ConvertToString(Fact section);
    }
}
