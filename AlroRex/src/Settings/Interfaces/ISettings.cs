namespace AlroRex.Settings.Interfaces
{
    /// <summary>
    /// Marks the service's settings class. CoreSettings declares it; no member is called through it.
    /// </summary>
    public interface ISettings
    {
    }
}
