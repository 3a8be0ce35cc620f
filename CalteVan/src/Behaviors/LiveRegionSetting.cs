namespace CalteVan.Behaviors
{
    /// <summary>
    /// How a live region announces its changes; the values keep the order of the runtime's own
    /// live setting (Off, Polite, Assertive), which LiveRegion converts by number.
    /// </summary>
    public enum LiveRegionSetting
    {
        Off,
        Polite,
        Assertive
    }
}
