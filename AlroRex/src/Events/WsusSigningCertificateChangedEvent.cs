namespace AlroRex.Events
{
    /// <summary>
    /// Raised after the WSUS signing certificate is selected or cleared (daemon commit).
    /// WSUS settings tab subscribes to refresh the name / remove button.
    /// </summary>
    public class WsusSigningCertificateChangedEvent
    {
    }
}
