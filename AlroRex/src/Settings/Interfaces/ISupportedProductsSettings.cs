namespace AlroRex.Settings.Interfaces
{
    /// <summary>
    /// Marks the settings that hold the supported product selections. CoreSettings declares it; no
    /// member is called through it.
    /// </summary>
    public interface ISupportedProductsSettings
    {
    }
}
