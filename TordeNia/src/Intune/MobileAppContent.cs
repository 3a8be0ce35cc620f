namespace TordeNia.Intune
{
    /// <summary>
    /// A content version of an Intune app, as the contentVersions list and create calls return it.
    /// </summary>
    public class MobileAppContent
    {
        public string id { get; set; }
    }
}
