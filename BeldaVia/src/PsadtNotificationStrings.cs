/*
 * Carries one language's close-apps prompt texts; GetShowCommand picks Install, Update or
 * Uninstall by engine mode and writes these fields into the PSADT string table.
 */
namespace BeldaVia
{
    public class PsadtNotificationStrings
    {
        public PsadtNotificationStrings(string language)
        {
            Language = language;
        }

        /// <summary>
        /// Matched case-insensitively against the culture name, e.g. en-US, then against its
        /// two-letter code, e.g. en.
        /// </summary>
        public string Language { get; set; }
        public string DeferButton { get; set; }
        public string AutomaticStartCountdown { get; set; }
        [System.Obsolete("This field has been removed from the FE. As PSADT does not let us define the default action when the user does not click on any button.")]
        public string AutomaticDeferCountdown { get; set; }
        public string DeferralsRemaining { get; set; }
        public string DeferralDeadline { get; set; }
        /// <summary>
        /// Install, Update and Uninstall are picked by engine mode. RallaTix uses Update.
        /// </summary>
        public ActionStrings Install { get; set; }
        public ActionStrings Update { get; set; }
        public ActionStrings Uninstall { get; set; }
    }

    public class ActionStrings
    {
        /// <summary>
        /// Header sets the Subtitle, MainText both dialog messages, and ProceedButton the left
        /// button.
        /// </summary>
        public string Header { get; set; }
        public string MainText { get; set; }
        public string ProceedButton { get; set; }
    }
}
