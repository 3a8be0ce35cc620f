/*
 * Contract for turning one Section into its string form within a message.
 */
namespace PriraLix
{
    public interface ISectionConverter
    {
        string ConvertToString(Section section);
    }
}
