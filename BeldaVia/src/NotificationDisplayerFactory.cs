namespace BeldaVia
{
    /// <summary>
    /// Class for the notification displayer factory.
    /// </summary>
    internal class NotificationDisplayerFactory : INotificationDisplayerFactory
    {
        /// <summary>
        /// Returns an instance of the notification system displayer.
        /// </summary>
        /// <param name="psScriptRunner">The PowerShell script runner if PSADT should be used.</param>
        /// <returns>An instance of the notification displayer interface.</returns>
        public INotificationDisplayer GetInstance(IPowerShellScriptRunner psScriptRunner) =>
            psScriptRunner != null && PsadtHelper.IsPsadtModulePresent()
                ? (INotificationDisplayer)new PsadtNotificationDisplayer(psScriptRunner)
                : new LegacyNotificationDisplayer();

        /// <summary>
        /// Returns an instance of the notification system displayer.
        /// </summary>
        /// <returns>An instance of the notification displayer interface.</returns>
        public INotificationDisplayer GetInstance()
        {
            // This overload never checks for the module, so it always returns the legacy
            // displayer. The overload above returns the PSADT displayer only when a runner is
            // given and the module is present, and falls back to legacy otherwise.
            return new LegacyNotificationDisplayer();
        }
    }
}
