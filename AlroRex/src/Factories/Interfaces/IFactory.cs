/*
 * Declares generic factory contracts, one parameterless and one taking a contravariant parameter,
 * both returning covariant reference types.
 */
namespace AlroRex.Factories.Interfaces
{
    public interface IFactory<out ReturnType> where ReturnType : class
    {
        ReturnType CreateInstance();
    }

    public interface IFactory<out ReturnType, in ParamType> where ReturnType : class
    {
        ReturnType CreateInstance(ParamType param);
    }
}
