namespace AlroRex.Utilities
{
    /// <summary>
    /// The "&lt;Product&gt; : &lt;Component&gt; : Version &lt;N&gt;" convention used by the service and UI
    /// startup logs, so the two applications log their versions the same way.
    /// </summary>
    public static class VersionLogFormatter
    {
        /// <summary>
        /// Scenario values passed in as the first part of the log line.
        /// </summary>
        public const string Service = "Service";
        public const string Ui = "UI";

        public static string Format(string scenario, string component, object version)
            => $"{scenario} : {component} : Version {version}";
    }
}
