namespace AlroRex.ConfigApi
{
    /// <summary>
    /// Request-header names exchanged between the ConfigAPI and the connected WPF UI.
    /// Kept centralized so both sides agree on the wire contract.
    /// </summary>
    public static class UiSessionHeaders
    {
        /// <summary>GUID for the active UI/API window.</summary>
        public const string SessionId = "X-VELVEREN-UI-Session-Id";

        /// <summary>Distinguishes the Configuration window from UI App in shared endpoints.</summary>
        public const string ClientMarker = "X-VELVEREN-Client";

        /// <summary>RV returned on Settings/GET and required on resource-changing writes after SignalR start.</summary>
        public const string SettingsRevision = "X-VELVEREN-Settings-Revision";

        /// <summary>Settings RV rendered by a stacked UI targeting a new ScopedResource.</summary>
        public const string SettingsBaseRevision = "X-VELVEREN-Settings-Base-Revision";
    }
}
